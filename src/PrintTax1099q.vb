' Builds the 1099-Q print run. It lists a filer's recipients in two list boxes, split by their
' IsPrinted flag, gathers the chosen recipients' form rows into the shared PrintRows table, adds
' void and total rows, and sends that table to a Crystal report. Prepare1099Q and Combined1099Q
' take a transaction id: ordinary ids pull rows from the per-recipient view, "98" only raises the
' _bVoid flag that PrintTotal turns into a void row, and "99" is the id at which PrintTotal
' appends a totals row built from CombinedRows. PrintRows gets its columns only from its first
' Merge, so a real recipient must be prepared before any void or total row is added. Both print
' methods clear PrintRows afterwards, so each run starts empty, and the SQL calls go through the
' MdiHostVM given to the first constructor.
#Region "Imports"

Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

#End Region

Public Class PrintTax1099q
    Inherits _BaseVM


#Region "Constructors"

    ''' <summary>
    ''' Only this constructor sets _currMdiHostVm, which the recipient-list, flag-update, prepare
    ''' and print-total methods all call into, and which GetFilers passes to each FilerVm it builds.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Leaves _currMdiHostVm as Nothing, so the SQL-backed methods here need an instance made with
    ''' the MdiHostVM constructor.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub


#End Region

    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt from scratch by GetFilers, with one FilerVm per filer id found.
    ''' </summary>
    Public Filers As New List(Of FilerVm)

#Region "Properties"
    ''' <summary>
    ''' Holds PrintRows only while a print method runs; the table is removed again afterwards.
    ''' </summary>
    Private _dataset1 As Data.DataSet
   
    ''' <summary>
    ''' Receives the view rows for one recipient in Combined1099Q before they are merged into
    ''' CombinedRows.
    ''' </summary>
    Protected DtWorking As New Data.DataTable
    ''' <summary>
    ''' Collects raw view rows across calls to Combined1099Q; PrintTotal reads its payer name and
    ''' column sums, then empties it.
    ''' </summary>
    Protected CombinedRows As New Data.DataTable
    Protected DtListbox As New Data.DataTable
    Protected DtNotPrintRecipients As New Data.DataTable
    Protected DtPrintedRecipients As New Data.DataTable
    Public StrWhere As String = "0"
   
    ''' <summary>
    ''' Shared by every instance, so rows merged by one instance are printed by whichever instance
    ''' calls a print method next; a new table has no columns until the first Merge supplies them.
    ''' </summary>
    Public Shared PrintRows As New DataTable
    ''' <summary>
    ''' Raised when transaction id "98" is seen; PrintTotal reads it to decide whether to append a
    ''' void row.
    ''' </summary>
    Private _bVoid As Boolean = False

#End Region

    Public Overrides Function IsValid() As Dictionary(Of String, String)

        Return New Dictionary(Of String, String)
    End Function

   
    ''' <summary>
    ''' Returns a message when the Filers table is empty, otherwise an empty string after refilling
    ''' Filers.
    ''' </summary>
    Public Function GetFilers() As String

        Dim thisFilerId As IQueryable(Of Integer) = (From f In _Context.Filers Select f.Id)

        ' Cleared before the emptiness check, so a database with no filers leaves the list empty
        ' rather than stale.
        Filers.Clear()
        If Not thisFilerId.Any Then
            Return "There are no filers/payers"
        End If
        For Each i As Integer In thisFilerId
            Filers.Add(New FilerVm(_currMdiHostVm, i))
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

    Public Overrides Function GetData(id As Int32) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' Fills lstTop with recipients whose 1099-Q rows are not yet printed and lstbottom with those
    ''' already printed, applying the same corrected, e-file and sort criteria to both queries and
    ''' the search text to only one list.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Int32, ByRef lstTop As Windows.Forms.ListBox, ByRef lstbottom As Windows.Forms.ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim i As Integer
            Dim strsql As String = String.Empty
            Dim strsql2 As String = String.Empty
            Dim sp As String
            Dim tablename As String = String.Empty

            ' The display text puts 100 spaces between the name and the ClientId, so the ClientId
            ' sits far to the right of the visible name.
            sp = New String(" "c, 100)

            ' Unrecognised sort text leaves strsql2 empty, so no ORDER BY clause is added.
            If sorting = "Select Sort Option" Then
                strsql2 = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strsql2 = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strsql2 = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strsql2 = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strsql2 = "ORDER BY bus.EntityName2"
            End If
            tablename = "IrsFormData1099Q"
            If tablename = String.Empty Then
                Exit Try
            End If

            ''Get recipients only that are not yet printed
            strsql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & sp & "' + " & tablename & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, " & "Recipient recip, " & tablename & " where recip.RecipientEntityId = bus.Id And " & tablename & ".RecipientId = recip.Id  And " & tablename & ".IsPrinted = 'False' and recip.FilerId = " & id

            ' Add check box criteria for "CORRECTED" and "EFILED"
            '----------------------------------------------
            ' CHECKBOX Criteria                            
            '              CORRECTED                         EFILED
            '000           0 RECORDS                         0 RECORDS
            '001           0 RECORDS                         ALL EFILES
            '010           ALL CORRECTIONS                   0 RECORDS
            '011           ALL CORRECTIONS AND EFILES        ALL EFILES
            '100           0 RECORDS                       ALL NONEFILES
            '101           0 RECORDS                       ALL NONEFILES AND EFILES
            '110           ALL CORRECTIONS              ALL NONEFILES 
            '111           ALL CORRECTIONS AND EFILES    ALL NONEFILES AND EFILES
            '---------------------------------------------
            If isCorrected = True Then
                strsql = strsql + " And " & tablename & ".IsCorrected = 'True' "
            End If
            ' A value of 2 drops the IsEfile test entirely; any other value is compared directly,
            ' so isEfiled = 1 with "Last Name" sorting appends " And IrsFormData1099Q.IsEfile = 1
            ' ORDER BY bus.PersNameLast".
            If Not isEfiled = 2 Then
                strsql = strsql + " And " & tablename & ".IsEfile = " & isEfiled & " " & strsql2
            Else
                strsql = strsql + strsql2
            End If
            ' End - Add check box criteria for "CORRECTED" and "EFILED"

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strsql)

            ' The first 24 characters of each display string are decrypted and replaced in place,
            ' leaving the name and ClientId text after them as they were.
            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim s As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim d As Object = DataEncryption.Decrypt(s)
                DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Replace(s, CStr(d))
            Next
            ' The unprinted table becomes ds.Tables(0) here and the printed table becomes
            ' ds.Tables(1) below; bs2 relies on that index.
            Dim ds As New System.Data.DataSet
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As New System.Windows.Forms.BindingSource
            bs.DataSource = ds.Tables(0)
            ''set the combobox text values
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Clears the selection that binding would otherwise place on the first row.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search; searchtop picks whether
            ' this top list or the bottom list gets the filter, and doubling single quotes keeps
            ' the Like pattern valid for names such as O'Neil.
            If searchtext <> "Search for Recipient" AndAlso searchtop = True Then
                bs.Filter = ("TaxIdAndEntityName Like " & "'%" & Replace(searchtext, "'", "''") & "%'")
            Else
                bs.RemoveFilter()
            End If
            ' Sorts on the display text, whose leading part is the decrypted TaxId, on top of
            ' whatever order the query returned.
            If sorting = "TIN" Then
                bs.Sort = "TaxIdAndEntityName ASC"
            End If


            ''Get recipients only that are already printed
            strsql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & sp & "' + " & tablename & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & tablename & " where recip.RecipientEntityId = bus.Id And  " & tablename & ".RecipientId = recip.Id  And " & tablename & ".IsPrinted = 'True' and recip.FilerId = " & id

            ' Add check box criteria for "CORRECTED" and "EFILED"
            '----------------------------------------------
            ' CHECKBOX Criteria                            
            '              CORRECTED                         EFILED
            '000           0 RECORDS                         0 RECORDS
            '001           0 RECORDS                         ALL EFILES
            '010           ALL CORRECTIONS                   0 RECORDS
            '011           ALL CORRECTIONS AND EFILES        ALL EFILES
            '100           0 RECORDS                       ALL NONEFILES
            '101           0 RECORDS                       ALL NONEFILES AND EFILES
            '110           ALL CORRECTIONS              ALL NONEFILES 
            '111           ALL CORRECTIONS AND EFILES    ALL NONEFILES AND EFILES
            '---------------------------------------------
            If isCorrected = True Then
                strsql = strsql + " And " & tablename & ".IsCorrected = 'True' "
            End If
            If Not isEfiled = 2 Then
                strsql = strsql + " And " & tablename & ".IsEfile = " & isEfiled & " " & strsql2
            Else
                strsql = strsql + strsql2
            End If
            ' End - Add check box criteria for "CORRECTED" and "EFILED"
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strsql)

            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim a As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim r As Object = DataEncryption.Decrypt(a)
                DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Replace(a, CStr(r))
            Next
            ds.Tables.Add(DtPrintedRecipients)
            Dim bs2 As New System.Windows.Forms.BindingSource
            bs2.DataSource = ds.Tables(1)
            ''set the combobox text values
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs2
            lstbottom.SelectedIndex = -1

            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bs2.Filter = ("TaxIdAndEntityName Like " & "'%" & Replace(searchtext, "'", "''") & "%'")
            Else
                bs2.RemoveFilter()
            End If
            If sorting = "TIN" Then
                bs2.Sort = "TaxIdAndEntityName ASC"
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks one recipient's 1099-Q row as printed; the row is matched on both RecipientId and
    ''' ClientId, so only that transaction changes.
    ''' </summary>
    Public Function SetPrinted1099Q(ByRef id As String, ByRef trans As String) As String

        Try
            Dim strsql As String

            strsql = "UPDATE IrsFormData1099Q SET IsPrinted = 'True' "
            strsql = strsql & "WHERE RecipientId = " & SqlLiteral(id) & " And ClientId = " & SqlLiteral(trans)

            _currMdiHostVm.UpdateDetails(strsql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reverses SetPrinted1099Q for the same RecipientId and ClientId pair.
    ''' </summary>
    Public Function SetNotPrinted1099Q(ByRef id As String, ByRef trans As String) As String

        Try
            Dim strsql As String

            strsql = "UPDATE IrsFormData1099Q SET IsPrinted = 'False' "
            strsql = strsql & "WHERE RecipientId = " & SqlLiteral(id) & " And ClientId = " & SqlLiteral(trans)

            _currMdiHostVm.UpdateDetails(strsql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Adds one recipient's view rows to PrintRows, with R_SSN and FEDERALID decrypted first; ids
    ''' "98" and "99" skip the query.
    ''' </summary>
    Public Sub Prepare1099Q(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim strsql As String = "select * from vwTEMP_IrsForm1099qPerRecipientPerFiler "
                strsql = strsql & "Where CompFedId = " & SqlLiteral(payerId) & " AND PERSID = " & SqlLiteral(payeeId) & " AND ID_CLIENT = " & SqlLiteral(transId)
                DtListbox = _currMdiHostVm.GetDetails(strsql)
                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    DtListbox.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("R_SSN").ToString)
                    DtListbox.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("FEDERALID").ToString)
                Next
                ' Merge also copies the view's columns into PrintRows on the first call, and the
                ' void and total rows depend on those columns.
                PrintTax1099q.PrintRows.Merge(DtListbox)

            End If
            ' Only sets the flag and never clears it, so once "98" is seen the flag stays raised
            ' on this instance.
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Masks R_SSN in every PrintRows row: an 11-character value not starting "000", such as
    ''' "123-45-6789", becomes "***-**-6789"; a 10-character value not starting "00" is kept
    ''' unchanged; anything else becomes empty.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim str As String = String.Empty
            Dim strlast4ssn As String = String.Empty
            For i As Integer = 0 To PrintTax1099q.PrintRows.Rows.Count - 1
                strlast4ssn = String.Empty
                str = PrintTax1099q.PrintRows.Rows(i).Item("R_SSN").ToString
                If Len(str) = 11 Then
                    If Not str.Substring(0, 3) = "000" Then
                        strlast4ssn = "***-**-" + StringUtil.GetRight(str, 4)
                    End If
                ElseIf Len(str) = 10 Then
                    If Not str.Substring(0, 2) = "00" Then
                        strlast4ssn = str
                    End If
                End If
                ' Runs for every row, so void and total rows carrying "XTF" are blanked as well.
                PrintTax1099q.PrintRows.Rows(i).Item("R_SSN") = strlast4ssn
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gathers raw rows for the totals in CombinedRows rather than PrintRows; unlike Prepare1099Q
    ''' it both raises and clears _bVoid.
    ''' </summary>
    Public Sub Combined1099Q(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim strsql As String = "select * from vwTEMP_IrsForm1099qPerRecipientPerFiler "
                strsql = strsql & "Where CompFedId = " & SqlLiteral(payerId) & " AND PERSID = " & SqlLiteral(payeeId) & " AND ID_CLIENT = " & SqlLiteral(transId)
                DtWorking = _currMdiHostVm.GetDetails(strsql)
                CombinedRows.Merge(DtWorking)
                _bVoid = False
            ElseIf transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Quotes a value for SQL by doubling embedded quotes, so O'Neil becomes 'O''Neil' and Nothing
    ''' becomes ''.
    ''' </summary>
    Private Shared Function SqlLiteral(value As String) As String
        Return "'" & Replace(If(value, String.Empty), "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Appends a void row with fixed placeholder fields and ID_CLIENT "98"; the payerid argument is
    ''' not read.
    ''' </summary>
    Private Sub CreateVoidRecord1099Q(ByRef payerid As String)
        Try

            ' Setting these named columns throws if PrintRows has not yet received the view's
            ' schema through a Merge; the error is shown in a message box.
            Dim ditem As DataRow = PrintTax1099q.PrintRows.NewRow
            ditem("ACCT_NO") = "ZZZZZZZ"
            ditem("R_SSN") = "XTF"
            ditem("R_FNAME") = "ZZZ"
            ditem("R_LNAME") = "ZZZ"
            ditem("R_NAME2") = "ZZZ"
            ditem("ID_CLIENT") = "98"
            ditem("IsVoid") = True
            PrintTax1099q.PrintRows.Rows.Add(ditem)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the void row when _bVoid is set, then, only for transid "99" with collected rows,
    ''' appends one totals row.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid = True Then
            CreateVoidRecord1099Q(payerId)
        End If
        ' A void row can still be added when this returns early, because the void check runs
        ' before it.
        If CombinedRows.Rows.Count = 0 OrElse transid <> "99" Then Return
        ''Create list of void records and totals
        ''and merge data with data
        Dim dt3 As DataTable = CombinedRows.Copy
        Try
            Dim totalrecords, totalgrossdistributions, totalearnings, totalbasis, totalfairmarket As String
            Dim payer As String = dt3.Rows(0).Item("P_NAME").ToString
            totalrecords = dt3.Rows.Count.ToString
            ' Compute yields DBNull when every value is null, whose text is empty, so the column
            ' is left unset; for three rows with GrossDistribution 100, 250 and 50 it yields "400"
            ' and Phone gets "3".
            totalgrossdistributions = dt3.Compute("SUM(GrossDistribution)", "").ToString
            totalearnings = dt3.Compute("SUM(Earnings)", "").ToString
            totalbasis = dt3.Compute("SUM(Basis)", "").ToString
            totalfairmarket = dt3.Compute("SUM(FairMarket)", "").ToString

            Dim ditem As DataRow = PrintTax1099q.PrintRows.NewRow
            ditem("P_NAME") = payer
            ditem("P_NAME2") = String.Empty
            ' The totals row reuses the FilerCity and Phone columns for the label and the count.
            ditem("FilerCity") = "Total number of recipients "
            ditem("Phone") = totalrecords
            If totalgrossdistributions <> "" Then
                ditem("GrossDistribution") = totalgrossdistributions
            End If
            If totalearnings <> "" Then
                ditem("Earnings") = totalearnings
            End If
            If totalbasis <> "" Then
                ditem("Basis") = totalbasis
            End If
            If totalfairmarket <> "" Then
                ditem("FairMarket") = totalfairmarket
            End If
            ditem("IsVoid") = True
            ditem("R_SSN") = "XTF"
            ditem("PERSID") = "99999"
            ditem("ID_CLIENT") = "99"
            PrintTax1099q.PrintRows.Rows.Add(ditem)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs even when summing fails, so the next totals batch starts from an empty
            ' CombinedRows.
            CombinedRows.Clear()
            dt3.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' topmargin and bottommargin set the heights of the first group header and footer, and
    ''' leftright sets the left page margin; CInt throws on non-numeric text, which sends control to
    ''' the cleanup in the Catch.
    ''' </summary>
    Public Sub Print1099QPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim pagemargin As CrystalDecisions.Shared.PageMargins = cr.PrintOptions.PageMargins
            Dim Grouphead As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim Groupfooter As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupFooterSection1")
            Grouphead.Height = CInt(topmargin)
            Groupfooter.Height = CInt(bottommargin)
            pagemargin.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            cr.PrintOptions.ApplyPageMargins(pagemargin)
            ' PrintRows is attached to a new DataSet here and removed again after printing,
            ' because a DataTable can belong to only one DataSet at a time and the next run must
            ' add it again.
            _dataset1 = New Data.DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintTax1099q.PrintRows)

            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one uncollated copy of all pages, as the laser version does.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()

            PrintTax1099q.PrintRows.Clear()
            _dataset1.Tables.Remove(PrintTax1099q.PrintRows)
            ' The caller's report document is closed and disposed on both paths, so it cannot be
            ' reused afterwards.
            cr.Close()
            cr.Dispose()
        Catch ex As Exception

            DtListbox.Clear()
            PrintTax1099q.PrintRows.Clear()
            ' Tables.Remove throws if the table is not in the collection, so removal runs only
            ' when the DataSet holds at least one table.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintTax1099q.PrintRows)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Same data binding, printing and cleanup as Print1099QPreprinted, without the section heights
    ''' or page margins.
    ''' </summary>
    Public Sub Print1099QLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New Data.DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintTax1099q.PrintRows)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            PrintTax1099q.PrintRows.Clear()
            _dataset1.Tables.Remove(PrintTax1099q.PrintRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintTax1099q.PrintRows.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintTax1099q.PrintRows)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub

End Class
