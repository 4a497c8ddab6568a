' Loads 1099-INT recipient rows from the database, decrypts their identifiers and prints them
' through Crystal Reports on either a preprinted or a laser-generated form.
' PopulateRecipientsForPrinting fills two list boxes with a filer's unprinted and printed
' recipients. SetPrinted99Int and SetNotPrinted99Int flip the IsPrinted flag that decides which
' list a recipient appears in. To print, Prepare1099Int appends each recipient's rows to the
' shared ReportRows table, and PrintLast4Ssn may mask SSNs there. Combined1099Int and PrintTotal
' add a summary row. One of the two print methods then binds ReportRows to the report, prints it
' and clears it, so the next batch starts empty.
Imports LanraNix.Utilities
Imports CrystalDecisions.Shared
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports LanraNix.TaxSoftware.Model

Public Class PrintTax1099int
     Inherits _BaseVM
#Region "Declarations and constructors"

    ''' <summary>
    ''' Only the MdiHostVM constructor sets this field, and every query and update below goes
    ''' through it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Private _viewer As CrystalViewerVM
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by all instances. Prepare1099Int, PrintTotal and PrintOnSecondForm add rows to it
    ''' until a print method clears it.
    ''' </summary>
    Public Shared ReportRows As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects rows from successive Combined1099Int calls. PrintTotal sums them and then clears
    ''' the table.
    ''' </summary>
    Protected CombinedRows As New DataTable

    ''' <summary>
    ''' Holds the decrypted rows from the latest Prepare1099Int call, and is cleared after each
    ''' print attempt.
    ''' </summary>
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

#End Region

#Region "Properties"


#End Region

#Region "Functions"

    ''' <summary>
    ''' No rules are checked, so this always returns an empty dictionary.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)

        Return errors
    End Function

    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per filer id. It returns a message when there are no filers
    ''' and an empty string otherwise, so callers can test for an empty result.
    ''' </summary>
    Public Function GetFilers() As String
        Dim results As String

        Dim queryable As IQueryable(Of Integer) = From f In _Context.Filers
                                                  Select f.Id

        Filers.Clear()
        If Not queryable.Any Then
            results = "There are no filers/payers"
        Else
            For Each id As Integer In queryable
                Filers.Add(New FilerVm(_currMdiHostVm, id))
            Next
            results = String.Empty
        End If

        Return results
    End Function

    ''' <summary>
    ''' Both lists use the same query text and differ only in the IsPrinted value, 'False' for the
    ''' top list and 'True' for the bottom one. Each list gets its own BindingSource over its own
    ''' table, so the search filter can apply to one list while the other stays unfiltered.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Try
            Dim sqlstring As String = String.Empty
            Dim justonerecipient As String = String.Empty
            Dim extraspaces As String = New String(" "c, 100)
            Dim table As String = String.Empty
            Dim orderby As String = String.Empty

            ' ************************** populate the top listbox  ********************************
            If sorting = "Select Sort Option" Then orderby = "ORDER BY bus.TaxId"
            ' "Select Sort Option" and "TIN" both order by TaxId. Any other value leaves orderby
            ' empty, so rows keep the database's order.
            If sorting = "TIN" Then orderby = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then orderby = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then orderby = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then orderby = "ORDER BY bus.EntityName2"
            table = "IrsFormData1099Int"

            If table = String.Empty Then GoTo NoFilers
            ' The display text is the tax ID, the name parts, then 100 spaces and the ClientId at
            ' the end.
            sqlstring = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & extraspaces & "' + " & table & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & table & " where recip.RecipientEntityId = bus.Id And " & table & ".RecipientId = recip.Id " & " And " & table & ".IsPrinted = 'False' and recip.FilerId = " & id
            If isCorrected = True Then
                sqlstring = sqlstring & " And " & table & ".IsCorrected = 'True' "
            End If
            ' An isEfiled of 2 drops the e-file filter. For example, 0 appends "And
            ' IrsFormData1099Int.IsEfile = 0 ORDER BY bus.TaxId" when sorting is "TIN".
            If Not isEfiled = 2 Then

                sqlstring = sqlstring & " And " & table & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sqlstring = sqlstring & orderby
            End If
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlstring)

            ' The first 24 characters of each display string are taken as the stored tax ID,
            ' decrypted, and replaced in place. A string shorter than 24 characters throws and
            ' ends in the message box below.
            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim strTemp As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim str = DataEncryption.Decrypt(strTemp)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(strTemp, str)
            Next


            Dim dsnew As New DataSet

            dsnew.Tables.Add(DtNotPrintRecipients)

            Dim bs As New Windows.Forms.BindingSource
            bs.DataSource = dsnew.Tables.Item(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            lstTop.SelectedIndex = -1
            ' The search text filters the top list only when searchtop is True. The placeholder
            ' text "Search for Recipient" counts as no search.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                ' Apostrophes are doubled so the text stays a valid string literal in the filter
                ' expression.
                bs.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs.RemoveFilter()
            End If

            ' The SQL ORDER BY sorts on the stored TaxId values before the loop decrypts them, so
            ' for TIN the list is re-sorted on the decrypted display text.
            If sorting = "TIN" Then
                bs.Sort = "TaxIdAndEntityName ASC"

            End If

            ' ************************** populate the bottom listbox  ********************************
            sqlstring = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & extraspaces & "' + " & table & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & table & " where recip.RecipientEntityId = bus.Id And  " & table & ".RecipientId = recip.Id " & " And " & table & ".IsPrinted = 'True' and recip.FilerId = " & id
            If isCorrected = True Then
                sqlstring = sqlstring & " And " & table & ".IsCorrected = 'True' "
            End If
            If Not isEfiled = 2 Then

                sqlstring = sqlstring & " And " & table & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sqlstring = sqlstring & orderby
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlstring)

            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim strTemp As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim str = DataEncryption.Decrypt(strTemp)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(strTemp, str)
            Next
            dsnew.Tables.Add(DtPrintedRecipients)


            Dim bs1 As New Windows.Forms.BindingSource
            bs1.DataSource = dsnew.Tables.Item(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs1
            lstbottom.SelectedIndex = -1
            ' This is the mirror of the top-list condition: the search applies to the bottom list
            ' only when searchtop is False.
            If searchtext <> "Search for Recipient" AndAlso Not searchtop Then
                bs1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs1.RemoveFilter()
            End If
            If sorting = "TIN" Then
                bs1.Sort = "TaxIdAndEntityName ASC"

            End If

        Catch ex As Exception
            ' If an error occurs partway through, the top list may already be bound while the
            ' bottom list still shows its old data.
            MsgBox(ex.Message)

        End Try
NoFilers:
    End Function

    ''' <summary>
    ''' Marks a single recipient/ClientId row of IrsFormData1099Int as printed, which moves it to
    ''' the bottom list on the next PopulateRecipientsForPrinting call.
    ''' </summary>
    Public Function SetPrinted99Int(ByRef id As String, ByRef trans As String) As String


        Try

            Dim strsql As String = "UPDATE IrsFormData1099Int SET IsPrinted = 'True' "
            ' SqlWholeNumber throws before any update is sent when either argument is not a whole
            ' number, and the catch below reports it.
            strsql = strsql & "WHERE RecipientId = " & SqlWholeNumber(id) & " And ClientId = " & SqlWholeNumber(trans)
            _currMdiHostVm.UpdateDetails(strsql)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function SetNotPrinted99Int(ByRef id As String, ByRef trans As String) As String


        Try

            Dim strsql As String = "UPDATE IrsFormData1099Int SET IsPrinted = 'False' "
            strsql = strsql & "WHERE RecipientId = " & SqlWholeNumber(id) & " And ClientId = " & SqlWholeNumber(trans)
            ' Any failure here, including a non-numeric argument, leaves the row unchanged and
            ' shows the message.
            _currMdiHostVm.UpdateDetails(strsql)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Appends one recipient's form rows for a payer to ReportRows, so repeated calls build up a
    ''' multi-recipient print batch.
    ''' </summary>
    Public Sub Prepare1099Int(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim strsql As String = "select * from vwTEMP_IrsForm1099intPerRecipientPerFiler "
            ' Payer and payee ids are inserted as validated numbers. transId is inserted as quoted
            ' text with its apostrophes doubled.
            strsql = strsql & "Where CompFedId = " & SqlWholeNumber(payerId) & " AND PERSID = " & SqlWholeNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(strsql)
            ' Both identifier columns are replaced with their decrypted values before merging, so
            ' ReportRows holds plain values that PrintLast4Ssn can mask.
            For index = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(index)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(index)("R_SSN").ToString)
                DtListbox.Rows(index)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(index)("FEDERALID").ToString)
            Next
            ReportRows.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Normalises a numeric id before it is put into SQL text, using the invariant culture. For
    ''' example, "0042" becomes "42", " 7" becomes "7", "-3" stays "-3", and "1.5" or "" throw
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function SqlWholeNumber(value As String) As String
        Dim parsed As Long
        If Not Long.TryParse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, parsed) Then
            Throw New ArgumentException("Expected a whole number.", "value")
        End If
        Return parsed.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Run this after Prepare1099Int has filled ReportRows, because it edits R_SSN in place there.
    ''' Any error is swallowed, so rows already processed stay masked.
    ''' </summary>
    Public Sub PrintLast4Ssn()

        Try
            Dim tempSSN As String
            Dim str As String

            For i = 0 To ReportRows.Rows.Count - 1
                tempSSN = ReportRows.Rows(i)("R_SSN").ToString()
                str = tempSSN

                ' Only an 11-character value that does not start with "000" is masked; for
                ' example, "111-22-3333" becomes "***-**-3333". A 10-character value and any other
                ' length are written back unchanged.
                If Len(tempSSN) = 11 AndAlso tempSSN.Substring(0, 3) <> "000" Then
                    str = "***-**-" & StringUtil.GetRight(tempSSN, 4)
                ElseIf Len(tempSSN) = 10 AndAlso tempSSN.Substring(0, 2) <> "00" Then
                    str = tempSSN
                End If
                ReportRows.Rows(i)("R_SSN") = str

            Next

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Collects one recipient's raw rows into CombinedRows for PrintTotal. A transId of "99" adds
    ''' nothing and returns early.
    ''' </summary>
    Public Sub Combined1099Int(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId = "99" Then Exit Sub
            Dim strsql As String = "select * from vwTEMP_IrsForm1099intPerRecipientPerFiler "
            strsql = strsql & "Where CompFedId = " & SqlWholeNumber(payerId) & " AND PERSID = " & SqlWholeNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtWorking = _currMdiHostVm.GetDetails(strsql)
            CombinedRows.Merge(DtWorking)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Adds one summary row to ReportRows, built from the rows gathered by Combined1099Int. It acts
    ''' only when CombinedRows has rows and transid is "99", which is the one value Combined1099Int
    ''' ignores.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If CombinedRows.Rows.Count = 0 Then Exit Sub
        If transid <> "99" Then Exit Sub
        Dim dt1 As DataTable
        dt1 = CombinedRows.Copy

        Try
            Dim isVoid As Boolean = True
            Dim PayerAddress As String = "Total number of recipients "
            Dim P_name As String
            Dim phone As String

            Dim dr As DataRow
            P_name = dt1.Rows(0)("P_NAME").ToString
            ' The Phone column carries the recipient count, and FilerCity carries the label "Total
            ' number of recipients ", so the report shows the count in those fields of the summary
            ' row.
            phone = dt1.Rows.Count.ToString

            ' Each SUM skips null cells. When every cell is null the result is DBNull, whose text
            ' is "", and the column is then left unset. For example, InterestIncome values 100, 50
            ' and null give "150".
            Dim strInterestIncome = dt1.Compute("SUM(InterestIncome)", "").ToString()
            Dim strEarlyWithdrawal = dt1.Compute("SUM(EarlyWithdrawal)", "").ToString()

            Dim strUSSavingsAndTreas = dt1.Compute("SUM(USSavingsAndTreas)", "").ToString()
            Dim strFederalIncome = dt1.Compute("SUM(FederalIncome)", "").ToString()

            Dim strInvestment = dt1.Compute("SUM(Investment)", "").ToString()
            Dim strForeignTax = dt1.Compute("SUM(ForeignTax)", "").ToString()

            Dim strTaxExempt = dt1.Compute("SUM(TaxExempt)", "").ToString()
            Dim strSpecifiedPrivate = dt1.Compute("SUM(SpecifiedPrivate)", "").ToString()
            Dim strMarketDiscount = dt1.Compute("SUM(MarketDiscount)", "").ToString()
            Dim strBondPremium = dt1.Compute("SUM(BondPremium)", "").ToString()
            Dim strBondPremiumOnTreasury = dt1.Compute("SUM(BondPremiumOnTreasury)", "").ToString()
            Dim strBondPremiumOnTaxExempt = dt1.Compute("SUM(BondPremiumOnTaxExempt)", "").ToString()
            Dim strStateTaxWithheld1 = dt1.Compute("SUM(StateTaxWithheld1)", "").ToString()
            Dim strStateTaxWithheld2 = dt1.Compute("SUM(StateTaxWithheld2)", "").ToString()


            ' The summary row uses ReportRows' schema, so every column named here must already
            ' exist there, which means Prepare1099Int must have run first.
            dr = ReportRows.NewRow()
            dr("P_NAME") = P_name
            dr("P_NAME2") = String.Empty
            dr("FilerCity") = PayerAddress
            dr("Phone") = phone

            If strInterestIncome <> "" Then
                dr("InterestIncome") = strInterestIncome
            End If
            If strEarlyWithdrawal <> "" Then
                dr("EarlyWithdrawal") = strEarlyWithdrawal
            End If


            If strUSSavingsAndTreas <> "" Then
                dr("USSavingsAndTreas") = strUSSavingsAndTreas

            End If
            If strFederalIncome <> "" Then
                dr("FederalIncome") = strFederalIncome
            End If

            If strInvestment <> "" Then
                dr("Investment") = strInvestment

            End If
            If strForeignTax <> "" Then
                dr("ForeignTax") = strForeignTax
            End If

            If strTaxExempt <> "" Then
                dr("TaxExempt") = strTaxExempt

            End If

            If strSpecifiedPrivate <> "" Then
                dr("SpecifiedPrivate") = strSpecifiedPrivate
            End If

            If strMarketDiscount <> "" Then
                dr("MarketDiscount") = strMarketDiscount
            End If

            If strBondPremium <> "" Then
                dr("BondPremium") = strBondPremium
            End If

            If strBondPremiumOnTreasury <> "" Then
                dr("BondPremiumOnTreasury") = strBondPremiumOnTreasury
            End If

            If strBondPremiumOnTaxExempt <> "" Then
                dr("BondPremiumOnTaxExempt") = strBondPremiumOnTaxExempt
            End If

            If strStateTaxWithheld1 <> "" Then
                dr("StateTaxWithheld1") = strStateTaxWithheld1
            End If
            If strStateTaxWithheld2 <> "" Then
                dr("StateTaxWithheld2") = strStateTaxWithheld2
            End If
            ' The summary row is flagged IsVoid = True, like the row from PrintOnSecondForm.
            dr("IsVoid") = isVoid
            ReportRows.Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' CombinedRows is cleared even after an error, so the next payer's totals do not
            ' include these rows.
            CombinedRows.Clear()
            dt1.Clear()
        End Try
    End Sub


    ''' <summary>
    ''' Inserts an empty row flagged IsVoid = True at the top of ReportRows, which shifts every
    ''' recipient row down by one. Errors are ignored.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)

        Try

            Dim isVoid As Boolean = True
            Dim rowcount As Integer = 0
            Dim dr As DataRow
            dr = ReportRows.NewRow
            dr("IsVoid") = isVoid
            ReportRows.Rows.InsertAt(dr, rowcount)

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Uses the group header and footer heights as the top and bottom margins and sets the left
    ''' margin, then prints ReportRows. The margin strings are converted to numbers implicitly, so
    ''' non-numeric text throws and is handled in the catch.
    ''' </summary>
    Public Sub Print1099IntPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)

        Dim objInfo As PageMargins
        Dim hsect As Section
        Dim fsect As Section


        Try

            objInfo = cr.PrintOptions.PageMargins
            hsect = cr.ReportDefinition.Sections("GroupHeaderSection1")
            fsect = cr.ReportDefinition.Sections("GroupFooterSection1")
            hsect.Height = topmargin
            fsect.Height = bottommargin
            objInfo.leftMargin = leftright
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(objInfo)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A DataTable can belong to only one DataSet. ReportRows is shared, so it is removed
            ' from _dataset1 after printing, which lets the next print add it to a new DataSet.
            _dataset1.Tables.Add(ReportRows)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints all pages, as the laser version does.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            ReportRows.Clear()
            _dataset1.Tables.Remove(ReportRows)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            ReportRows.Clear()
            ' The check skips the removal when the error happened before ReportRows was added,
            ' since removing a table the DataSet does not hold would throw again.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(ReportRows)
            End If

            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Prints ReportRows with the report's own layout and margins, unlike Print1099IntPreprinted.
    ''' On success and on failure it clears the batch, detaches the shared table and disposes the
    ''' report.
    ''' </summary>
    Public Sub Print1099IntLaserGenerated(ByRef cr As ReportDocument)


        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(ReportRows)
            cr.SetDataSource(_dataset1.Tables(0))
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
