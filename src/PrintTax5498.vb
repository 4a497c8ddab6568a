' Loads form 5498 recipient rows for one filer, lists them in two list boxes split by printed
' state, and prints the selected records through a report document. PopulateRecipientsForPrinting
' fills the lists, and SetPrinted5498 and SetNotPrinted5498 flip the IsPrinted flag that decides
' which list a recipient appears in. Prepare5498 appends each selected recipient's decrypted row
' to the shared table Dt, and PrintLast4Ssn masks its SSNs. Combined5498 collects rows in Dt2, and
' PrintTotal turns them into one totals row in Dt. The print methods bind Dt to the report, print
' it and clear the tables, so Dt must be filled first and is empty afterwards.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Public Class PrintTax5498
    Inherits _BaseVM

    ''' <summary>
    ''' Set only by the MdiHostVM constructor, but every query and update goes through it, so those
    ''' methods need an instance built with that constructor.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt by GetFilers, which wraps one FilerVm around each filer id.
    ''' </summary>
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' Shared, so every instance appends to and clears this same table. It starts with no columns
    ''' and takes its schema from the first Merge in Prepare5498.
    ''' </summary>
    Public Shared Dt As New DataTable

    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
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
    ''' Always returns an empty dictionary, so no validation errors are ever reported.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)

        Return dict
    End Function

    ''' <summary>
    ''' Clears Filers before refilling it, so repeated calls do not duplicate entries. Returns a
    ''' message when no filers exist and an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim results = From f In _Context.Filers Select f.Id
        Filers.Clear()

        If Not results.Any() Then
            Return "There are no filers/payers"
        Else
            For Each i In results
                Filers.Add(New FilerVm(_currMdiHostVm, i))
            Next
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Fills lstTop with unprinted and lstbottom with printed recipients of filer Id. An isEfiled
    ''' of 2 skips the e-file condition, and any other value must equal IsEfile. searchtop decides
    ''' which list the search text filters. No path returns a value, so the result is Nothing, and
    ''' errors are shown in a message box.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting _
                (ByRef Id As Integer, ByRef lstTop As ListBox,
                 ByRef lstbottom As ListBox, ByRef taxform As String,
                 ByRef sorting As String, ByVal searchtext As String,
                 ByRef isCorrected As Boolean, ByRef isEfiled As Integer,
                 ByRef searchtop As Boolean) As String

        Try
            Dim str As String
            Dim formTable As String
            Dim sortstring As String
            Dim tiddb As String
            Dim decryptedTin As Object
            Dim blankspace As String

            formTable = String.Empty
            sortstring = String.Empty
            ' The 100 spaces push ClientId far to the right of the name inside the display text,
            ' yet it stays part of that text.
            blankspace = New String(" "c, 100)

            ' Any other sort option leaves sortstring empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then sortstring = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then sortstring = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then sortstring = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then sortstring = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then sortstring = "ORDER BY bus.EntityName2"

            formTable = "IrsFormData5498"

            If formTable = String.Empty Then
                Exit Function
            End If

            ' Display text starts with the stored TaxId, which is encrypted. The loop below relies
            ' on its first 24 characters being exactly that encrypted value, e.g. "<24 chars> -
            ' Last First Middle  Company<spaces>ClientId".
            str = _
                "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " &
                " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & blankspace & "' || " & _
                formTable & ".ClientId as TaxIdAndEntityName  " &
                "From BusinessEntity bus, Recipient recip, " & formTable & " " &
                "where recip.RecipientEntityId = bus.Id And " & _
                formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 0 " &
                "and recip.FilerId = " & CStr(Id)

            If isCorrected Then
                str = str & " And " & formTable & ".IsCorrected = 1 "
            End If

            ' The extra conditions are appended before sortstring, because ORDER BY has to come
            ' last in the query.
            If isEfiled <> 2 Then
                str = str & " And " & formTable & ".IsEfile = " & isEfiled & " " & sortstring
            Else
                str = str & " " & sortstring
            End If

            ' this dataset will be used for filling in the textfiles, hence, the index should remain
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(str)

            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' Substring throws if the text is shorter than 24 characters, and the outer Catch
                ' reports it. Replace swaps every occurrence of the encrypted text for the
                ' decrypted TIN.
                tiddb = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                decryptedTin = DataEncryption.Decrypt(tiddb)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") =
                    DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(tiddb, CStr(decryptedTin))
            Next

            ' Both tables share this DataSet: the unprinted recipients are Tables(0) and the
            ' printed ones, added later, are Tables(1).
            Dim ds1 As New DataSet
            ds1.Tables.Add(DtNotPrintRecipients)

            Dim bind1 As New BindingSource
            bind1.DataSource = ds1.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bind1

            ' Clears the first item that binding selects automatically, so nothing starts out
            ' selected.
            lstTop.SelectedIndex = -1

            'will filter the recipient
            'based on the text from the text box filtertext

            If searchtext <> "Search for Recipient" Then
                ' The placeholder text means no search. Otherwise only the list chosen by
                ' searchtop is filtered and the other is unfiltered. Quotes are doubled, so
                ' "O'Neil" becomes the pattern '%O''Neil%'.
                If searchtop Then
                    bind1.Filter = "TaxIdAndEntityName Like " & "'" & "%" & Replace(searchtext, "'", "''") & "%" & "'"
                Else
                    bind1.RemoveFilter()
                End If
            Else
                bind1.RemoveFilter()
            End If

            ' The SQL sort ran on the encrypted TaxId, so sorting by TIN is redone on the display
            ' text, which now begins with the decrypted TIN.
            If sorting = "TIN" Then
                bind1.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Same query as above, but for recipients whose IsPrinted is 1.
            str = _
                "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " &
                " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & blankspace & "' || " & _
                formTable & ".ClientId as TaxIdAndEntityName  " &
                "From BusinessEntity bus, Recipient recip, " & formTable & " " &
                "where recip.RecipientEntityId = bus.Id And " & _
                " " & formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 1 " &
                "and recip.FilerId = " & CStr(Id)

            If isCorrected Then
                str = str & " And " & formTable & ".IsCorrected = 1 "
            End If

            If isEfiled <> 2 Then
                str = str & " And " & formTable & ".IsEfile = " & isEfiled & " " & sortstring
            Else
                str = str & " " & sortstring
            End If

            ' this dataset will be used for filling in the textfiles, hence, the index should remain
            DtPrintedRecipients = _currMdiHostVm.GetDetails(str)

            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                tiddb = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                decryptedTin = DataEncryption.Decrypt(tiddb)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") =
                    DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(tiddb, CStr(decryptedTin))
            Next

            ds1.Tables.Add(DtPrintedRecipients)

            Dim bind2 As New BindingSource
            bind2.DataSource = ds1.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bind2

            lstbottom.SelectedIndex = -1

            'will filter the recipient
            'based on the text from the text box filtertext
            If searchtext <> "Search for Recipient" Then
                ' Mirror of the top list: the search applies here only when searchtop is False.
                If Not searchtop Then
                    bind2.Filter = "TaxIdAndEntityName Like " & "'" & "%" & Replace(searchtext, "'", "''") & "%" & "'"
                Else
                    bind2.RemoveFilter()
                End If
            Else
                bind2.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bind2.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' A non-numeric id or trans throws in SqlInteger, so nothing is updated and the message
    ''' is returned.
    ''' </summary>
    Public Function SetPrinted5498(ByRef id As String, ByRef trans As String) As String
        Try
            Dim str As String

            ' Both keys must match, so only the form row for that recipient and ClientId changes.
            ' On success the function falls through and returns Nothing, so a non-Nothing result
            ' is error text.
            str = "UPDATE IrsFormData5498 SET IsPrinted = 1 "
            str = str & "WHERE RecipientId = " & SqlInteger(id) & " And ClientId = " & SqlInteger(trans)

            _currMdiHostVm.UpdateDetails(str)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A non-numeric id or trans throws in SqlInteger, so nothing is updated and the message
    ''' is returned.
    ''' </summary>
    Public Function SetNotPrinted5498(ByRef id As String, ByRef trans As String) As String
        Try
            Dim str As String

            ' Same match as SetPrinted5498, and it moves the recipient back to the unprinted list
            ' on the next populate.
            str = "UPDATE IrsFormData5498 SET IsPrinted = 0 "
            str = str & "WHERE RecipientId = " & SqlInteger(id) & " And ClientId = " & SqlInteger(trans)

            _currMdiHostVm.UpdateDetails(str)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads the view rows for one payer, payee and transaction, decrypts R_SSN and FEDERALID in
    ''' place, and appends them to the shared Dt. Each call adds one more recipient's rows to the
    ''' batch that is printed next.
    ''' </summary>
    Public Sub Prepare5498(ByRef payerId As String,
                           ByRef payeeId As String,
                           ByRef transId As String)
        Try
            Dim str As String

            str = "select * from vwTEMP_IrsForm5498PerRecipientPerFiler "
            ' payerId and payeeId must parse as integers, while transId is embedded as quoted text
            ' with its quotes doubled.
            str = str & "Where CompFedId = " & SqlInteger(payerId) & " AND PERSID = " & SqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(str)

            For i = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString())
                DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
            Next

            ' The first merge into the column-less Dt also copies the view's schema, and NewRow in
            ' PrintTotal and PrintOnSecondForm depends on that schema.
            Dt.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Parses with invariant culture, allowing surrounding spaces and a sign, and writes back plain
    ''' digits, so " 042" becomes "42". Non-numeric text throws FormatException, and values outside
    ''' Long throw OverflowException.
    ''' </summary>
    Private Shared Function SqlInteger(ByVal value As String) As String
        Return Long.Parse(value, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rewrites every R_SSN in Dt for printing. An 11-character value such as "123-45-6789" becomes
    ''' "***-**-" plus GetRight(chk, 4), but blank if it starts with "000". A 10-character value is
    ''' kept unless it starts with "00". Any other length becomes blank. Errors are swallowed, so
    ''' rows already rewritten stay changed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim chk As String
            Dim str As String = String.Empty

            For i = 0 To Dt.Rows.Count - 1
                str = String.Empty
                chk = Dt.Rows(i).Item("R_SSN").ToString()

                If Len(chk) = 11 Then
                    If chk.Substring(0, 3) <> "000" Then
                        str = "***-**-" & StringUtil.GetRight(chk, 4)
                    End If
                Else
                    If Len(chk) = 10 Then
                        If chk.Substring(0, 2) <> "00" Then
                            str = chk
                        End If
                    End If
                End If
                Dt.Rows(i).Item("R_SSN") = str
            Next
        Catch ex As Exception

        End Try
    End Sub
    '5498 Modifications
    Public Sub Combined5498(ByRef payerId As String,
                            ByRef payeeId As String,
                            ByRef transId As String)
        ' The transaction id "99" adds nothing here; it is the value at which PrintTotal builds
        ' the totals row. Rows collect in Dt2 without decryption, because only P_NAME and the
        ' amount sums are read from them.
        Try
            Dim str As String

            If transId <> "99" Then
                str = "select * from vwTEMP_IrsForm5498PerRecipientPerFiler "
                str = str & "Where CompFedId = " & SqlInteger(payerId) & " AND PERSID = " & SqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(str)
                Dt2.Merge(DtWorking)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub PrintTotal(ByRef payerId As String,
                          ByRef transid As String)
        ' Runs only once rows have been collected and only for the "99" call, so the totals row is
        ' added once per batch.
        If Dt2.Rows.Count = 0 Then Exit Sub
        If transid <> "99" Then Exit Sub

        Dim Dt4 As DataTable = Dt2.Copy
        Dim IsVoid As Boolean
        Dim Phone As String
        Dim FilerCity As String
        Dim P_NAME As String
        Dim IraContributions As String
        Dim Rollover As String
        Dim RothIraConversion As String
        Dim Recharacterized As String
        Dim FairMarket As String
        Dim LifeInsurance As String
        Dim AmtSEP As String
        Dim AmtSIMPLE As String
        Dim AmtRothIRA As String
        Dim AmtRMD As String
        Dim Postponed As String
        Dim Repayments As String
        Dim AssetFairMarket As String

        Try
            IsVoid = True
            'Amounts
            FilerCity = "Total number of recipients "
            ' The payer name is taken from the first collected row.
            P_NAME = Dt4.Rows(0).Item("P_NAME").ToString()
            ' The Phone column carries the recipient count and FilerCity carries its label, so
            ' three collected rows print as "Total number of recipients " with "3".
            Phone = Dt4.Rows.Count.ToString

            ' SUM over a column whose values are all null yields DBNull, whose ToString is "", so
            ' the checks below leave such columns unset on the totals row.
            IraContributions = Dt4.Compute("SUM(IraContributions)", "").ToString
            Rollover = Dt4.Compute("SUM(Rollover)", "").ToString
            RothIraConversion = Dt4.Compute("SUM(RothIraConversion)", "").ToString
            Recharacterized = Dt4.Compute("SUM(Recharacterized)", "").ToString
            FairMarket = Dt4.Compute("SUM(FairMarket)", "").ToString
            LifeInsurance = Dt4.Compute("SUM(LifeInsurance)", "").ToString
            AmtSEP = Dt4.Compute("SUM(AmtSEP)", "").ToString
            AmtSIMPLE = Dt4.Compute("SUM(AmtSIMPLE)", "").ToString
            AmtRothIRA = Dt4.Compute("SUM(AmtRothIRA)", "").ToString
            AmtRMD = Dt4.Compute("SUM(AmtRMD)", "").ToString
            Postponed = Dt4.Compute("SUM(Postponed)", "").ToString
            Repayments = Dt4.Compute("SUM(Repayments)", "").ToString
            AssetFairMarket = Dt4.Compute("SUM(AssetFairMarket)", "").ToString

            ' NewRow uses Dt's schema, so Prepare5498 must have merged at least once before this
            ' point. A missing column throws here and the Catch reports it.
            Dim Row1 As DataRow = Dt.NewRow()
            Row1("P_NAME") = P_NAME
            'This should be blank for now
            Row1("P_NAME2") = String.Empty
            Row1("FilerCity") = FilerCity
            Row1("Phone") = Phone

            If IraContributions <> "" Then
                Row1("IraContributions") = IraContributions
            End If

            If Rollover <> "" Then
                Row1("Rollover") = Rollover
            End If

            If RothIraConversion <> "" Then
                Row1("RothIraConversion") = RothIraConversion
            End If

            If Recharacterized <> "" Then
                Row1("Recharacterized") = Recharacterized
            End If

            If FairMarket <> "" Then
                Row1("FairMarket") = FairMarket
            End If

            If LifeInsurance <> "" Then
                Row1("LifeInsurance") = LifeInsurance
            End If

            If AmtSEP <> "" Then
                Row1("AmtSEP") = AmtSEP
            End If

            If AmtSIMPLE <> "" Then
                Row1("AmtSIMPLE") = AmtSIMPLE
            End If

            If AmtRothIRA <> "" Then
                Row1("AmtRothIRA") = AmtRothIRA
            End If

            If AmtRMD <> "" Then
                Row1("AmtRMD") = AmtRMD
            End If

            If Postponed <> "" Then
                Row1("Postponed") = Postponed
            End If

            If Repayments <> "" Then
                Row1("Repayments") = Repayments
            End If

            If AssetFairMarket <> "" Then
                Row1("AssetFairMarket") = AssetFairMarket
            End If

            ' The totals row carries IsVoid True, the same flag PrintOnSecondForm sets on its
            ' blank row.
            Row1("IsVoid") = IsVoid

            Dt.Rows.Add(Row1)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs even after a failure, so the next batch starts with an empty Dt2.
            Dt2.Clear()
            Dt4.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a row holding only IsVoid at position 0, which shifts every data row down one slot.
    ''' Any error is ignored.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim IsVoid As Boolean
            Dim Row As DataRow

            'This makes the totals print on the second form.
            IsVoid = True
            Row = Dt.NewRow()
            Row("IsVoid") = IsVoid

            Dim intposition As Integer = 0
            Dt.Rows.InsertAt(Row, intposition)

        Catch ex As Exception
            'nothing required here
        End Try
    End Sub

    ''' <summary>
    ''' topmargin, bottommargin and leftright go through CInt, so non-numeric text throws. The Catch
    ''' then does the same cleanup as the normal path and shows the message.
    ''' </summary>
    Public Sub Print5498Preprinted(ByRef cr As ReportDocument, ByRef topmargin As String,
                                   ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim margins As PageMargins = cr.PrintOptions.PageMargins

            Dim GroupHeaderSection1 As Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim GroupFooterSection1 As Section = cr.ReportDefinition.Sections("GroupFooterSection1")

            'Header and footer
            GroupHeaderSection1.Height = CInt(topmargin)
            GroupFooterSection1.Height = CInt(bottommargin)
            margins.leftMargin = CInt(leftright)

            'Select the correct printer
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            cr.PrintOptions.ApplyPageMargins(margins)

            ' Dt is added to a fresh DataSet for binding. A DataTable can belong to only one
            ' DataSet at a time, so it is removed again after printing so the next print can add
            ' it.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' One uncollated copy of all pages.
            cr.PrintToPrinter(1, False, 0, 0)

            ' Clear removes the rows but keeps the schema, so later merges and NewRow calls still
            ' work.
            DtListbox.Clear()
            Dt.Clear()

            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' Removal is attempted only when the DataSet exists and still holds a table, because
            ' the failure may have happened before Dt was added.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()

            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prints Dt without changing margins or section heights. On success it also clears DtWorking
    ''' and Dt2, so the next combined batch starts empty.
    ''' </summary>
    Public Sub Print5498LaserGenerated(ByRef cr As ReportDocument)
        Try
            'Select the correct printer
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            DtWorking.Clear()
            Dt.Clear()
            Dt2.Clear()

            ' Dt is removed from the DataSet after printing so the next print can add it to a new
            ' DataSet.
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()

            MsgBox(ex.Message)
        End Try
    End Sub

End Class
