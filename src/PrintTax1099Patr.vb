' Drives the printing of 1099-PATR forms. It lists a filer's recipients in two list boxes, split
' by printed status, and collects each chosen recipient's form rows into the shared table Dt with
' tax IDs decrypted, while a parallel copy builds up in Dt2 only to feed the totals. Transaction
' IDs "98" and "99" are control values: "98" sets the void flag, and "99" makes PrintTotal add a
' summed total row to Dt. The print methods must run last, because they clear Dt and dispose the
' report.
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class PrintTax1099patr
    Inherits _BaseVM
    ''' <summary>
    ''' Set only by the MdiHostVM constructor. The other two constructors leave it Nothing, so any
    ''' method that queries or updates through it needs an instance built with that constructor.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt from scratch by GetFilers, which clears it before adding one FilerVm per filer id.
    ''' </summary>
    Public Filers As New List(Of FilerVm)

    Dim _dataset1 As DataSet
    ''' <summary>
    ''' Shared, so every instance adds to and prints from the same table. Print1099PatrPreprinted
    ''' and Print1099PatrLaserGenerated empty it after printing.
    ''' </summary>
    Public Shared Dt As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Builds up raw view rows across Combined1099Patr calls and is summed and cleared by
    ''' PrintTotal when transid is "99".
    ''' </summary>
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Set by a transaction ID of "98" and read by PrintTotal to decide whether a void placeholder
    ''' row is added to Dt.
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


    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function
    ''' <summary>
    ''' Returns an empty string on success, or a message when no filers exist. The query is
    ''' deferred, so Any and the loop each run it against the context.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = From f In _Context.Filers Select f.Id
        Filers.Clear()
        If Not filerIds.Any Then Return "There are no filers/payers"
        For Each id As Integer In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, id))
        Next
        Return String.Empty
    End Function


    ''' <summary>
    ''' Fills lstTop with the filer's unprinted recipients and lstbottom with printed ones, each
    ''' bound through its own BindingSource. isEfiled = 2 drops the IsEfile filter; any other value
    ''' is matched exactly. searchtop picks which list gets the search filter, and the other list is
    ''' shown unfiltered. Errors are shown in a message box instead of being thrown.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try

            Dim strsql As String = String.Empty
            Dim strTable As String = String.Empty
            Dim strOrderBy As String = String.Empty
            Dim EntityNameSpace As String
            ' Places 100 spaces between the name text and ClientId, so ClientId stays inside the
            ' display string but is set apart from the name.
            EntityNameSpace = New String(" "c, 100)

            ' Any other sorting text leaves strOrderBy empty, so the query has no ORDER BY clause.
            If sorting = "Select Sort Option" Then strOrderBy = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then strOrderBy = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then strOrderBy = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then strOrderBy = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then strOrderBy = "ORDER BY bus.EntityName2"


            strTable = "IrsFormData1099Patr"

            If strTable = String.Empty Then Exit Function
            ' displays the recipients not yet printed
            strsql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + EntityNameSpace + "' + " + strTable + ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " + strTable + " where recip.RecipientEntityId = bus.Id And " + strTable + ".RecipientId = recip.Id  And " + strTable + ".IsPrinted = 'False' and recip.FilerId = " + CStr(id)
            If isCorrected = True Then
                strsql = strsql + " And " + strTable + ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                strsql = strsql + " And " + strTable + ".IsEfile = " + CStr(isEfiled) + " " + strOrderBy
            Else
                strsql = strsql + strOrderBy
            End If
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strsql)
            ' decrypt taxid for display
            Dim tempTinProperDisplay As String
            Dim transId As String
            For count As Integer = 0 To (DtNotPrintRecipients.Rows.Count - 1) Step 1
                ' The first 24 characters are taken as the stored TaxId, decrypted, and swapped
                ' for the plain value inside the same string. A display string shorter than 24
                ' characters makes Substring throw, which ends up in the catch.
                tempTinProperDisplay = DtNotPrintRecipients.Rows(count)("TaxIdAndEntityName").ToString.Substring(0, 24)
                transId = DataEncryption.Decrypt(tempTinProperDisplay)
                DtNotPrintRecipients.Rows(count)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(count)("TaxIdAndEntityName").ToString.Replace(tempTinProperDisplay, transId)
            Next
            Dim ds As New DataSet
            ' The unprinted table must be added first, because the top list binds to Tables(0) and
            ' the printed list later binds to Tables(1).
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bsTopPanel As New BindingSource
            bsTopPanel.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsTopPanel
            lstTop.SelectedIndex = -1
            ' The placeholder text counts as no search. Doubling single quotes keeps the search
            ' term inside the Like literal, so a search for O'Brien matches "O'Brien".
            If searchtext <> "Search for Recipient" And searchtop <> False Then
                bsTopPanel.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsTopPanel.RemoveFilter()
            End If
            ' The SQL ordered rows by the stored TaxId before decryption, so "TIN" also re-sorts
            ' the list on the display string, which now begins with the decrypted TIN.
            If sorting = "TIN" Then bsTopPanel.Sort = "TaxIdAndEntityName ASC"

            ' displays the Recipients already printed
            strsql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + EntityNameSpace + "' + " + strTable + ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " + strTable + " where recip.RecipientEntityId = bus.Id And  " + strTable + ".RecipientId = recip.Id  And " + strTable + ".IsPrinted = 'True' and recip.FilerId = " + CStr(id)
            If isCorrected = True Then
                strsql = strsql + " And " + strTable + ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                strsql = strsql + " And " + strTable + ".IsEfile = " + CStr(isEfiled) + " " + strOrderBy
            Else
                strsql = strsql + strOrderBy
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strsql)

            ' decrypt taxid for display
            For count As Integer = 0 To (DtPrintedRecipients.Rows.Count - 1) Step 1
                tempTinProperDisplay = DtPrintedRecipients.Rows(count)("TaxIdAndEntityName").ToString.Substring(0, 24)
                transId = DataEncryption.Decrypt(tempTinProperDisplay)
                DtPrintedRecipients.Rows(count)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(count)("TaxIdAndEntityName").ToString.Replace(tempTinProperDisplay, transId)
            Next
            ds.Tables.Add(DtPrintedRecipients)
            Dim bsBottomPanel As New BindingSource
            bsBottomPanel.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsBottomPanel
            lstbottom.SelectedIndex = -1
            ' This is the mirror of the top-list check: the bottom list is filtered only when
            ' searchtop is False.
            If searchtext <> "Search for Recipient" And searchtop <> True Then
                bsBottomPanel.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsBottomPanel.RemoveFilter()
            End If
            If sorting = "TIN" Then bsBottomPanel.Sort = "TaxIdAndEntityName ASC"

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Flags one recipient's form row, found by RecipientId and ClientId, as printed. On failure it
    ''' shows the error and also returns the message.
    ''' </summary>
    Public Function SetPrinted1099Patr(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strsql As String = "UPDATE IrsFormData1099Patr SET IsPrinted = 'True' "
            strsql = strsql & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(strsql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reverses SetPrinted1099Patr for the same RecipientId and ClientId pair. Errors are returned
    ''' without a message box.
    ''' </summary>
    Public Function SetNotPrinted1099Patr(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strsql As String = "UPDATE IrsFormData1099Patr SET IsPrinted = 'False' "
            strsql = strsql & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(strsql)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' For ordinary transaction IDs, loads the view rows for this payer, payee and client, decrypts
    ''' R_SSN and FEDERALID, and merges them into the shared Dt that the print methods use. "98"
    ''' only sets the void flag, and "99" does nothing here.
    ''' </summary>
    Public Sub Prepare1099Patr(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then

                Dim mySqlString As String = "select * from vwTEMP_IrsForm1099PatrPerRecipientPerFiler "
                mySqlString = mySqlString & "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListbox = _currMdiHostVm.GetDetails(mySqlString)
                For k As Integer = 0 To DtListbox.Rows.Count - 1
                    DtListbox.Rows(k)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(k)("R_SSN").ToString)
                    DtListbox.Rows(k)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(k)("FEDERALID").ToString)
                Next
                Dt.Merge(DtListbox)
            End If
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Masks R_SSN in place in Dt, so it must run after the Prepare1099Patr calls. An 11-character
    ''' value not starting with "000", such as "123-45-6789", becomes "***-**-6789". A 10-character
    ''' value not starting with "00" is kept as it is. Anything else, including the void row's
    ''' "XTF", becomes empty. Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            dim in_ssn as string = string.Empty
            dim out_ssn as string = string.empty

            For k As Integer = 0 To Dt.Rows.Count - 1
                in_ssn = Dt.Rows(k)("R_SSN").ToString
                out_ssn = String.Empty
                If Len(in_ssn) = 11 AndAlso Not in_ssn.Substring(0, 3) = "000" Then
                    out_ssn = "***-**-" + StringUtil.GetRight(in_ssn, 4)
                ElseIf Len(in_ssn) = 10 AndAlso Not in_ssn.Substring(0, 2) = "00" Then
                    out_ssn = in_ssn
                End If
                Dt.Rows(k)("R_SSN") = out_ssn
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds Dt2 for the totals page from the same view as Prepare1099Patr, but without
    ''' decryption. Each ordinary transaction clears the void flag and "98" sets it, so the flag
    ''' reflects the most recent call. "99" leaves the flag unchanged.
    ''' </summary>
    Public Sub Combined1099Patr(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then

                Dim mySqlString As String = "select * from vwTEMP_IrsForm1099PatrPerRecipientPerFiler "
                mySqlString = mySqlString & "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(mySqlString)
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
    ''' Appends a placeholder row to Dt with ID_CLIENT "98" and IsVoid True. All other columns are
    ''' left at their defaults.
    ''' </summary>
    Private Sub CreateVoidRecord1099Patr(ByRef payerId As String)
        Try
            Dim row As DataRow = Dt.NewRow()
            row("ACCT_NO") = "ZZZZZZZ"
            row("R_SSN") = "XTF"
            row("R_FNAME") = "ZZZ"
            row("R_LNAME") = "ZZZ"
            row("R_NAME2") = "ZZZ"
            row("ID_CLIENT") = "98"
            row("IsVoid") = True
            Dt.Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the void row first when the flag is set, even if Dt2 is empty. When transid is "99", it
    ''' sums Dt2 into one total row in Dt. Other transid values leave Dt2 growing for a later call.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        Dim strPNAME As String

        Dim strTotalRecip As String
        Dim strPatronage As String
        Dim strNonPatronage As String
        Dim strPerUnit As String
        Dim strFederalTax As String
        Dim strRedemption As String
        Dim strDomestic As String
        Dim strInvestment As String
        Dim strWorkCredit As String
        Dim strAdjustment As String
        Dim strOtherCredits As String

        If _bVoid = True Then
            CreateVoidRecord1099Patr(payerId)
        End If

        If Dt2.Rows.Count = 0 Then
            Exit Sub
        End If

        If transid = "99" Then
            ' Totals are computed on a copy. The Finally block then clears both tables, so the
            ' next batch starts from an empty Dt2.
            Dim x As DataTable = Dt2.Copy()
            Try



                strPNAME = x.Rows(0)("P_NAME").ToString

                strTotalRecip = x.Rows.Count.ToString

                ' SUM skips nulls, so amounts 100, 200 and null give "300". When every value is
                ' null, Compute returns DBNull, which becomes an empty string, and the If checks
                ' below then leave that column unset.
                strPatronage = x.Compute("SUM(Patronage)", "").ToString
                strNonPatronage = x.Compute("SUM(NonPatronage)", "").ToString
                strPerUnit = x.Compute("SUM(PerUnit)", "").ToString
                strFederalTax = x.Compute("SUM(FederalTax)", "").ToString
                strRedemption = x.Compute("SUM(Redemption)", "").ToString
                strDomestic = x.Compute("SUM(Domestic)", "").ToString
                strInvestment = x.Compute("SUM(Investment)", "").ToString
                strWorkCredit = x.Compute("SUM(WorkCredit)", "").ToString
                strAdjustment = x.Compute("SUM(Adjustment)", "").ToString
                strOtherCredits = x.Compute("SUM(OtherCredits)", "").ToString


                ' Fill in the required information on Total page
                Dim row As DataRow = Dt.NewRow()
                row("P_NAME") = strPNAME
                row("P_NAME2") = String.Empty
                ' The total page reuses filer columns as labels: FilerCity holds the caption and
                ' Phone holds the recipient count, for example "3" for three Dt2 rows.
                row("FilerCity") = "Total number of recipients "
                row("Phone") = strTotalRecip
                If strPatronage <> "" Then row("Patronage") = strPatronage
                If strNonPatronage <> "" Then row("NonPatronage") = strNonPatronage
                If strPerUnit <> "" Then row("PerUnit") = strPerUnit
                If strFederalTax <> "" Then row("FederalTax") = strFederalTax
                If strRedemption <> "" Then row("Redemption") = strRedemption
                If strDomestic <> "" Then row("Domestic") = strDomestic
                If strInvestment <> "" Then row("Investment") = strInvestment
                If strWorkCredit <> "" Then row("WorkCredit") = strWorkCredit
                If strAdjustment <> "" Then row("Adjustment") = strAdjustment
                If strOtherCredits <> "" Then row("OtherCredits") = strOtherCredits

                row("IsVoid") = True
                row("R_SSN") = "XTF"
                row("PERSID") = "99999"
                row("ID_CLIENT") = "99"
                Dt.Rows.Add(row)

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                Dt2.Clear()
                x.Clear()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Heights and margin are parsed with CInt, so non-numeric text throws and goes through the
    ''' catch path. Both the success and failure paths clear Dt and DtListbox and dispose cr, so the
    ''' caller cannot reuse the report.
    ''' </summary>
    Public Sub Print1099PatrPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim mmrgin As PageMargins
            Dim textObject As CrystalDecisions.CrystalReports.Engine.Section
            Dim textObject0 As CrystalDecisions.CrystalReports.Engine.Section

            mmrgin = cr.PrintOptions.PageMargins

            textObject = cr.ReportDefinition.Sections("GroupHeaderSection1")
            textObject0 = cr.ReportDefinition.Sections("GroupFooterSection1")
            ' The group header and footer heights act as the top and bottom offsets for the form,
            ' while leftright sets the page's left margin.
            textObject.Height = CInt(topmargin)
            textObject0.Height = CInt(bottommargin)
            mmrgin.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(mmrgin)

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Passing 0, 0 prints every page, as the laser version does.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            Dt.Clear()
            ' Dt is detached from the DataSet because a DataTable can belong to only one DataSet
            ' at a time. If it stayed attached, adding the shared Dt on the next print would
            ' throw.
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' The check prevents a failure before Dt was added from leading to a second error
            ' during cleanup.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Follows the same set-source, print, clear, detach and dispose order as
    ''' Print1099PatrPreprinted, but keeps the report's own layout and margins.
    ''' </summary>
    Public Sub Print1099PatrLaserGenerated(ByRef cr As ReportDocument)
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
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
