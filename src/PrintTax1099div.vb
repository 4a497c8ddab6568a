' Builds and prints 1099-DIV forms for a filer from rows read through the MDI host view model.
' PopulateRecipientsForPrinting fills two list boxes, one with the filer's unprinted forms and one
' with the printed forms, and SetPrinted99Div and SetNotPrinted99Div move a form between them by
' flipping IsPrinted. For printing, Prepare1099Div appends each recipient's form rows to the
' shared table Dt, and Combined1099Div collects the same rows in Dt2. PrintTotal adds a summary
' row to Dt when called with transid "99". PrintOnSecondForm and PrintLast4Ssn adjust Dt, and one
' of the two print methods then binds Dt to a Crystal report, prints it and empties it for the
' next run.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports LanraNix.Utilities

Public Class PrintTax1099div
    Inherits _BaseVM

    ''' <summary>
    ''' Set only by the MdiHostVM constructor; every query and update in this class goes through it,
    ''' so instances built with the other constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Shared by every instance, so rows merged in by one instance are printed by whichever
    ''' instance calls a print method; those methods clear it afterwards.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Holds the rows from the most recent Prepare1099Div query; it is cleared after printing.
    ''' </summary>
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        Me.CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Return errors
    End Function

    ''' <summary>
    ''' Rebuilds Filers from scratch, with one FilerVm per filer id, so calling it again does not
    ''' duplicate entries. It returns a message when there are no filers and an empty string
    ''' otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim mesg As String
        Dim filerids = (From f In _Context.Filers Select f.Id)
        Filers.Clear()
        If filerids.Any = False Then
            mesg = "There are no filers/payers"
        Else
            For Each fId In filerids
                Filers.Add(New FilerVm(_currMdiHostVm, fId))
            Next
            mesg = String.Empty
        End If
        Return mesg
    End Function

    ''' <summary>
    ''' Runs the same recipient query twice, once for IsPrinted 'False' into lstTop and once for
    ''' 'True' into lstBottom. isEfiled 2 means no IsEfile filter, and isCorrected False adds no
    ''' IsCorrected filter at all.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Int32, ByRef lstTop As ListBox, ByRef lstBottom As ListBox, ByRef taxform As String, ByRef sorting As String,
                                               ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Try
            Dim strSql As String
            Dim taxyear As String = String.Empty
            Dim strOrdering As String = String.Empty
            Dim strPad As String = New String(" "c, 100)

            ' "Select Sort Option" and "TIN" both order by TaxId; any other unmatched value leaves
            ' the query unordered.
            If sorting = "Select Sort Option" Then strOrdering = "ORDER BY bus.TaxId"

            If sorting = "TIN" Then strOrdering = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then strOrdering = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then strOrdering = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then strOrdering = "ORDER BY bus.EntityName2"

            taxyear = "IrsFormData1099Div"

            If taxyear = String.Empty Then Exit Try

            ' The display column joins TaxId, the person's names and EntityName2, then 100 spaces
            ' and the ClientId, so the ClientId always sits at the end of the text.
            strSql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + " &
            "bus.EntityName2 + '" & strPad & "' + " & taxyear & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & taxyear & " where recip.RecipientEntityId = bus.Id And " &
            taxyear & ".RecipientId = recip.Id  And " & taxyear & ".IsPrinted = 'False' and recip.FilerId = " & id

            If isCorrected = True Then strSql += " And " & taxyear & ".IsCorrected = 'True' "
            If isEfiled <> 2 Then
                strSql += " And " & taxyear & ".IsEfile = " & isEfiled & " " & strOrdering
            Else
                strSql += strOrdering
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)

            Dim taxId As String
            Dim deTaxId As Object

            ' The first 24 characters of the display text are taken as the stored TaxId and
            ' replaced by the result of DataEncryption.Decrypt. A row shorter than 24 characters
            ' throws, and the catch block shows it in a message box.
            For x = 0 To DtNotPrintRecipients.Rows.Count - 1
                taxId = DtNotPrintRecipients.Rows(x)("TaxIdAndEntityName").ToString.Substring(0, 24)
                deTaxId = DataEncryption.Decrypt(taxId)
                DtNotPrintRecipients.Rows.Item(x)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(x)("TaxIdAndEntityName").ToString.Replace(taxId, CStr(deTaxId))
            Next

            Dim ds1 As New DataSet
            ' The table is added to a DataSet because it is reached as Tables(0) below, and the
            ' printed table added later becomes Tables(1).
            ds1.Tables.Add(DtNotPrintRecipients)
            Dim bs1 As New BindingSource
            bs1.DataSource = ds1.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs1
            ' Clears the selection that binding would otherwise give to the first item.
            lstTop.SelectedIndex = -1

            ' "Search for Recipient" is treated as no search text. searchtop decides which list
            ' gets the filter, and the other list has its filter removed.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                bs1.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                bs1.RemoveFilter()
            End If
            ' This sort orders by the display text after the TaxId has been replaced, while the
            ' SQL ORDER BY used the stored TaxId column.
            If sorting = "TIN" Then bs1.Sort = "TaxIdAndEntityName ASC"

            strSql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + " &
            "bus.EntityName2 + '" & strPad & "' + " & taxyear & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & taxyear & " where recip.RecipientEntityId = bus.Id And  " &
            taxyear & ".RecipientId = recip.Id  And " & taxyear & ".IsPrinted = 'True' and recip.FilerId = " & id

            If isCorrected = True Then strSql += " And " & taxyear & ".IsCorrected = 'True' "
            If isEfiled <> 2 Then
                strSql += " And " & taxyear & ".IsEfile = " & isEfiled & " " & strOrdering
            Else
                strSql += strOrdering
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)

            For x = 0 To DtPrintedRecipients.Rows.Count - 1
                taxId = DtPrintedRecipients.Rows(x)("TaxIdAndEntityName").ToString.Substring(0, 24)
                deTaxId = DataEncryption.Decrypt(taxId)
                DtPrintedRecipients.Rows.Item(x)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(x)("TaxIdAndEntityName").ToString.Replace(taxId, CStr(deTaxId))
            Next

            ds1.Tables.Add(DtPrintedRecipients)
            Dim bs2 As New BindingSource
            bs2.DataSource = ds1.Tables(1)

            lstBottom.ValueMember = "Id"
            lstBottom.DisplayMember = "TaxIdAndEntityName"
            lstBottom.DataSource = bs2
            lstBottom.SelectedIndex = -1

            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bs2.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                bs2.RemoveFilter()
            End If
            If sorting = "TIN" Then bs2.Sort = "TaxIdAndEntityName ASC"

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' RecipientId and ClientId together pick the form row to mark. Failures are shown in a
    ''' message box.
    ''' </summary>
    Public Function SetPrinted99Div(ByRef id As String, ByRef trans As String) As String
        Try

            Dim strSql As String

            strSql = "UPDATE IrsFormData1099Div SET IsPrinted = 'True' "
            strSql = strSql & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors SetPrinted99Div, setting IsPrinted back to 'False' so the form returns to the
    ''' unprinted list on the next PopulateRecipientsForPrinting call.
    ''' </summary>
    Public Function SetNotPrinted99Div(ByRef id As String, ByRef trans As String) As String
        Try

            Dim strSql As String

            strSql = "UPDATE IrsFormData1099Div SET IsPrinted = 'False' "
            strSql = strSql & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads one form from the view, selected by payer CompFedId, recipient PERSID and ID_CLIENT.
    ''' R_SSN and FEDERALID are replaced by their Decrypt results before the rows are appended to
    ''' the shared Dt.
    ''' </summary>
    Public Sub Prepare1099Div(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim query As String
            query = "select * from vwTEMP_IrsForm1099divPerRecipientPerFiler "
            query = query & "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(query)

            For z = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows.Item(z)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(z)("R_SSN").ToString)
                DtListbox.Rows.Item(z)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(z)("FEDERALID").ToString)
            Next

            ' Dt has no primary key, so Merge appends these rows and adds any columns Dt does not
            ' yet have, which sets up Dt's schema on the first call.
            Dt.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Masks R_SSN on every row of Dt. An 11-character value not starting "000" becomes "***-**-"
    ''' plus its last four characters, so "987-65-4321" gives "***-**-6789" style output, here
    ''' "***-**-4321". A 10-character value not starting "00" is kept unchanged, and anything else
    ''' becomes empty. Exceptions are ignored.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim ssn As String
            Dim newssn As String = String.Empty
            For n = 0 To Dt.Rows.Count - 1
                ssn = Dt.Rows(n).Item("R_SSN").ToString
                newssn = String.Empty
                If Len(ssn) = 11 AndAlso ssn.Substring(0, 3) <> "000" Then
                    newssn = "***-**-" & StringUtil.GetRight(ssn, 4)
                ElseIf Len(ssn) = 10 AndAlso ssn.Substring(0, 2) <> "00" Then
                    newssn = ssn
                End If
                Dt.Rows.Item(n).Item("R_SSN") = newssn
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Accumulates raw form rows in Dt2 for the totals row. The transId "99" is skipped because
    ''' that value is the call that asks PrintTotal to write the totals.
    ''' </summary>
    Public Sub Combined1099Div(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "99" Then
                Dim query As String
                query = "select * from vwTEMP_IrsForm1099divPerRecipientPerFiler "
                query = query & "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(query)
                Dt2.Merge(DtWorking)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only for transid "99" when Dt2 has rows. It appends one summary row to Dt and then
    ''' always empties Dt2, even on error, so totals do not carry over to the next filer.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If Dt2.Rows.Count <> 0 AndAlso transid = "99" Then
            Dim dt3 As DataTable = Dt2.Copy
            Try
                Dim varvoid As Boolean = True
                Dim desc As String = "Total number of recipients "
                Dim c As String
                ' The summary row takes its payer name from the first collected row.
                Dim CompanyName As String = dt3.Rows(0).Item("P_NAME").ToString

                c = dt3.Rows.Count.ToString
                ' SUM over a column whose values are all null returns DBNull, whose text is "", so
                ' the If tests below leave that field unset instead of writing an empty string.
                Dim mtd As String = dt3.Compute("SUM(AmtTotalDividends)", "").ToString
                Dim mqd As String = dt3.Compute("SUM(AmtQualifiedDividends)", "").ToString
                Dim mtcg As String = dt3.Compute("SUM(AmtTotalCapital)", "").ToString
                Dim msec1250 As String = dt3.Compute("SUM(AmtSec1250Gain)", "").ToString
                Dim msec1202 As String = dt3.Compute("SUM(AmtSec1202Gain)", "").ToString
                Dim mcollect As String = dt3.Compute("SUM(AmtCollectibles)", "").ToString
                Dim mndiv As String = dt3.Compute("SUM(AmtNonDividend)", "").ToString
                Dim mftax As String = dt3.Compute("SUM(AmtFederalTax)", "").ToString
                Dim mexp As String = dt3.Compute("SUM(AmtExpenses)", "").ToString
                Dim mfortax As String = dt3.Compute("SUM(AmtForeignTax)", "").ToString
                Dim mcash As String = dt3.Compute("SUM(AmtCashLiquidation)", "").ToString
                Dim mnoncash As String = dt3.Compute("SUM(AmtNonCashLiquidation)", "").ToString
                Dim mexint As String = dt3.Compute("SUM(AmtExemptInterest)", "").ToString
                Dim mint As String = dt3.Compute("SUM(AmtBondInterest)", "").ToString
                Dim mstate1 As String = dt3.Compute("SUM(StateTaxWithheld1)", "").ToString
                Dim mstate2 As String = dt3.Compute("SUM(StateTaxWithheld2)", "").ToString

                Dim dtwr As DataRow = Dt.NewRow

                dtwr("P_NAME") = CompanyName
                dtwr("P_NAME2") = String.Empty
                ' Reuses FilerCity for the caption text and Phone for the recipient count, so for
                ' three collected rows Phone holds "3".
                dtwr("FilerCity") = desc
                dtwr("Phone") = c
                If mtd <> "" Then dtwr("AmtTotalDividends") = mtd
                If mqd <> "" Then dtwr("AmtQualifiedDividends") = mqd
                If mtcg <> "" Then dtwr("AmtTotalCapital") = mtcg
                If msec1250 <> "" Then dtwr("AmtSec1250Gain") = msec1250
                If msec1202 <> "" Then dtwr("AmtSec1202Gain") = msec1202
                If mcollect <> "" Then dtwr("AmtCollectibles") = mcollect
                If mndiv <> "" Then dtwr("AmtNonDividend") = mndiv
                If mftax <> "" Then dtwr("AmtFederalTax") = mftax
                If mexp <> "" Then dtwr("AmtExpenses") = mexp
                If mfortax <> "" Then dtwr("AmtForeignTax") = mfortax
                If mcash <> "" Then dtwr("AmtCashLiquidation") = mcash
                If mnoncash <> "" Then dtwr("AmtNonCashLiquidation") = mnoncash
                If mexint <> "" Then dtwr("AmtExemptInterest") = mexint
                If mint <> "" Then dtwr("AmtBondInterest") = mint
                If mstate1 <> "" Then dtwr("StateTaxWithheld1") = mstate1
                If mstate2 <> "" Then dtwr("StateTaxWithheld2") = mstate2
                dtwr("IsVoid") = varvoid

                Dt.Rows.Add(dtwr)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                Dt2.Clear()
                dt3.Clear()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Inserts a row at the top of Dt that has only IsVoid set, which moves every real form down
    ''' one position on the printed output.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try

            Dim varvoid As Boolean = True
            Dim insertat As Integer = 0
            Dim dtwr As DataRow = Dt.NewRow

            dtwr("IsVoid") = varvoid
            Dt.Rows.InsertAt(dtwr, insertat)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The top and bottom margin strings become the heights of the group header and footer
    ''' sections, and leftright becomes the page's left margin. A non-numeric value makes CInt
    ''' throw, which goes to the catch block.
    ''' </summary>
    Public Sub Print1099DivPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim oMargin As CrystalDecisions.Shared.PageMargins
            oMargin = cr.PrintOptions.PageMargins
            Dim grphead As CrystalDecisions.CrystalReports.Engine.Section
            grphead = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim grpfoot As CrystalDecisions.CrystalReports.Engine.Section
            grpfoot = cr.ReportDefinition.Sections("GroupFooterSection1")

            grphead.Height = CInt(topmargin)
            grpfoot.Height = CInt(bottommargin)
            oMargin.leftMargin = CInt(leftright)

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(oMargin)

            ' Dt is placed in a new DataSet each time because a DataTable can belong to only one
            ' DataSet; removing it after printing lets the next print add it again.
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            _dataset1.Tables.Add(Dt)

            'Set the datasource for the report
            cr.SetDataSource(_dataset1.Tables(0))
            'Print the Crystal Report without prompts.
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            'Close the Report Document
            cr.Close()
            'Dispose the Report Document
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' The guard covers a failure that happens before Dt has been added to the DataSet.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(Dt)
            'Close the Report Document
            cr.Close()
            'Dispose the Report Document
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as Print1099DivPreprinted but without any margin or section height changes,
    ''' printing Dt as it stands to the printer from PrintTaxForms.GetPrinterName.
    ''' </summary>
    Public Sub Print1099DivLaserGenerated(ByRef cr As ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' Unlike the preprinted variant, this does not check _dataset1 for Nothing, so an
            ' exception thrown before _dataset1 is assigned would make this line throw inside the
            ' catch block.
            If _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
