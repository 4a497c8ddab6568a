' Builds the data for printing 1099-R forms. It fills two list boxes with a filer's recipients,
' split by IsPrinted, and flips a recipient's IsPrinted flag. It also gathers per-recipient rows
' from the vwTEMP view into the shared PrintData table for a Crystal Reports document.
' Prepare1099R merges rows straight into PrintData, while Combined1099R collects rows into
' CombinedData that PrintTotal later sums into one totals row on PrintData. PrintLast4Ssn and
' PrintOnSecondForm then reshape PrintData, and one of the two print methods binds it to the
' report, prints and clears the working tables. SQL runs through the MdiHostVM passed to the first
' constructor, and PrintData is Shared, so rows from every instance collect in one table until a
' print method clears it.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.ComponentModel
Imports System.Globalization

Public Class PrintTax1099R

    Inherits _BaseVM
    ''' <summary>
    ''' Used by every method here that runs SQL. Only the MdiHostVM constructor sets it, so an
    ''' instance built with another constructor must not call those methods.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Filled by GetFilers with one FilerVm per filer Id.
    ''' </summary>
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' Wrapper DataSet that each print method rebuilds only to hand PrintData to the report.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Accumulates raw view rows from Combined1099R until PrintTotal sums them; PrintTotal and the
    ''' laser print method clear it.
    ''' </summary>
    Protected CombinedData As New DataTable
    ''' <summary>
    ''' Shared by all instances and holds the rows the report prints. Its columns come from the
    ''' first table merged into it, so Prepare1099R must run before PrintTotal or PrintOnSecondForm
    ''' add rows by column name.
    ''' </summary>
    Public Shared PrintData As New DataTable
    ''' <summary>
    ''' Last result of Prepare1099R's query; each print method clears it.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Rebuilt on every PopulateRecipientsForPrinting call: the unprinted recipients here feed the
    ''' top list, and the printed ones below feed the bottom list.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Round-trips the text through Long with the invariant culture, so only a plain integer
    ''' reaches the SQL. For example, " 42 " becomes "42" and "-7" stays "-7", while "4.2", "abc" or
    ''' Nothing throw ArgumentException.
    ''' </summary>
    Private Shared Function ToSqlNumber(ByVal value As String) As String
        Dim number As Long
        If value Is Nothing OrElse Not Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
            Throw New ArgumentException("A numeric value is required.")
        End If
        Return number.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rebuilds Filers from _Context. It returns a message when there are no filers and an empty
    ''' string otherwise.
    ''' </summary>
    Public Function GetFilers() As String

        ' The query is deferred, so Any and the loop below each run it.
        Dim q = From f In _Context.Filers
                Select f.Id
        ' Cleared first so that repeated calls do not duplicate entries.
        Filers.Clear()
        If Not q.Any() Then
            Return "There are no filers/payers"
        End If

        For Each i As Integer In q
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

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Runs two queries for filer Id, one for IsPrinted = 0 and one for IsPrinted = 1, and binds
    ''' them to lstTop and lstbottom through BindingSources. Each row's display text starts with
    ''' bus.TaxId, which is passed through DataEncryption.Decrypt before binding. Errors are shown
    ''' in a message box, and no value is returned on any path.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef Id As Integer,
                                                  ByRef lstTop As System.Windows.Forms.ListBox,
                                                  ByRef lstbottom As System.Windows.Forms.ListBox,
                                                  ByRef taxform As String,
                                                  ByRef sorting As String, _
                                                  ByVal searchtext As String, _
                                                  ByRef isCorrected As Boolean,
                                                  ByRef isEfiled As Integer,
                                                  ByRef searchtop As Boolean) As String
        Try

            Dim sSQL2 As String
            Dim sSpaces As String
            Dim strsource As String = String.Empty
            Dim StrOrderBy As String = String.Empty
            sSpaces = New String(" "c, 100)

            ' "Select Sort Option" and "TIN" both order by TaxId. Any other unmatched text leaves
            ' StrOrderBy empty, so the SQL has no ORDER BY.
            If sorting = "Select Sort Option" Then
                StrOrderBy = "ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                StrOrderBy = "ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                StrOrderBy = "ORDER BY bus.PersNameFirst"
            End If

            If sorting = "Last Name" Then
                StrOrderBy = "ORDER BY bus.PersNameLast"
            End If

            If sorting = "Company Name" Then
                StrOrderBy = "ORDER BY bus.EntityName2"
            End If

            strsource = "IrsFormData1099r"


            If strsource = String.Empty Then
                Exit Function
            End If

            ' The display text is TaxId, the name parts and then 100 spaces before ClientId.
            ' ClientId therefore stays inside TaxIdAndEntityName, and the Like filter below can
            ' match on it.
            sSQL2 = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & sSpaces & "' || " & strsource & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strsource & " " _
                       & "where recip.RecipientEntityId = bus.Id And " & strsource & ".RecipientId = recip.Id  And " & strsource & ".IsPrinted = 0 and recip.FilerId = " & Id & ""

            ' When isCorrected is True, only corrected forms are kept. When it is False, corrected
            ' and uncorrected forms are both returned.
            If isCorrected Then
                sSQL2 = sSQL2 & " And " & strsource & ".IsCorrected = 1 "
            End If

            ' An isEfiled of 2 drops the IsEfile condition; any other value must match IsEfile
            ' exactly. StrOrderBy is appended last in both branches because ORDER BY must end the
            ' statement.
            If isEfiled <> 2 Then
                sSQL2 = sSQL2 & " And " & strsource & ".IsEfile = " & isEfiled & " " & StrOrderBy
            Else
                sSQL2 = sSQL2 & " " & StrOrderBy
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sSQL2)

            ' The first 24 characters of each display string, where the query puts bus.TaxId, are
            ' sent to Decrypt, and the result replaces them in place. A string shorter than 24
            ' characters makes Substring throw, which ends in the Catch block.
            For ctr As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim SSN As String = (DtNotPrintRecipients.Rows(ctr)("TaxIdAndEntityName").ToString().Substring(0, 24))
                Dim newSSN = (DataEncryption.Decrypt(SSN))
                DtNotPrintRecipients.Rows(ctr)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(ctr)("TaxIdAndEntityName").ToString().Replace(SSN, newSSN)
            Next
            ' The order of the tables matters: the unprinted table is Tables(0) for the top list,
            ' and the printed table, added later, is Tables(1).
            Dim DsTop As New DataSet
            DsTop.Tables.Add(DtNotPrintRecipients)
            Dim BsTop As New BindingSource
            BsTop.DataSource = DsTop.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = BsTop
            ' Clears the selection that binding sets, so no recipient starts out selected.
            lstTop.SelectedIndex = -1
            ' The placeholder text means no search. Otherwise searchtop decides which list gets
            ' the filter, and the other list's filter is removed. Single quotes are doubled to
            ' keep the filter expression valid, and %…% matches the text anywhere in the string.
            If searchtext <> "Search for Recipient" AndAlso searchtop Then
                BsTop.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                BsTop.RemoveFilter()
            End If
            ' For TIN this sorts on the display string after decryption, so the list order follows
            ' the decrypted TaxId rather than the SQL ORDER BY.
            If sorting = "TIN" Then
                BsTop.Sort = "TaxIdAndEntityName ASC"
            End If
            'Printed recipients (bottom list)
            sSQL2 = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & sSpaces & "' || " & strsource & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strsource & " " _
                 & "where recip.RecipientEntityId = bus.Id And  " & strsource & ".RecipientId = recip.Id  And " & strsource & ".IsPrinted = 1 and recip.FilerId = " & Id & ""

            ' Same conditions as the top query, applied to the printed rows.
            If isCorrected Then
                sSQL2 = sSQL2 & " And " & strsource & ".IsCorrected = 1 "
            End If
            If isEfiled <> 2 Then
                sSQL2 = sSQL2 & " And " & strsource & ".IsEfile = " & isEfiled & " " & StrOrderBy
            Else
                sSQL2 = sSQL2 & " " & StrOrderBy
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(sSQL2)

            For ctr As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim SSN As String = (DtPrintedRecipients.Rows(ctr)("TaxIdAndEntityName").ToString().Substring(0, 24))
                Dim newSSN = (DataEncryption.Decrypt(SSN))
                DtPrintedRecipients.Rows(ctr)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(ctr)("TaxIdAndEntityName").ToString().Replace(SSN, newSSN)
            Next
            DsTop.Tables.Add(DtPrintedRecipients)
            Dim BsBottom As New BindingSource
            BsBottom.DataSource = DsTop.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = BsBottom
            lstbottom.SelectedIndex = -1
            'filter
            If searchtext <> "Search for Recipient" AndAlso Not searchtop Then
                ' Mirror of the top-list rule: the bottom list is filtered only when searchtop is
                ' False.
                BsBottom.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                BsBottom.RemoveFilter()
            End If
            '(TIN sort)
            If sorting = "TIN" Then
                BsBottom.Sort = "TaxIdAndEntityName ASC"
            End If


        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks the 1099-R row for this recipient and ClientId as printed. It returns the exception
    ''' message on failure, including non-numeric input rejected by ToSqlNumber, and Nothing on
    ''' success.
    ''' </summary>
    Public Function SetPrinted99R(ByRef id As String, ByRef trans As String) As String
        Try

            Dim sSQL2 As String


            sSQL2 = "UPDATE IrsFormData1099r SET IsPrinted = 1 "
            sSQL2 = sSQL2 & "WHERE RecipientId = " & ToSqlNumber(id) & " And ClientId = " & ToSqlNumber(trans) & ""

            _currMdiHostVm.UpdateDetails(sSQL2)

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Reverses SetPrinted99R by setting IsPrinted back to 0, with the same validation and the same
    ''' return rules.
    ''' </summary>
    Public Function SetNotPrinted99R(ByRef id As String, ByRef trans As String) As String
        Try

            Dim sSQL2 As String


            sSQL2 = "UPDATE IrsFormData1099r SET IsPrinted = 0 "
            sSQL2 = sSQL2 & "WHERE RecipientId = " & ToSqlNumber(id) & " And ClientId = " & ToSqlNumber(trans) & ""

            _currMdiHostVm.UpdateDetails(sSQL2)

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Loads the view rows for one payer, one payee and one ClientId, runs R_SSN and FEDERALID
    ''' through Decrypt, and appends them to the shared PrintData.
    ''' </summary>
    Public Sub Prepare1099R(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            Dim sSQL As String

            sSQL = "select * from vwTEMP_IrsForm1099rPerRecipientPerFiler " 'disregard of original and correct

            ' transId is compared as quoted text with single quotes doubled, while payerId and
            ' payeeId must be integers.
            sSQL = sSQL & "Where CompFedId = " & ToSqlNumber(payerId) & " AND PERSID = " & ToSqlNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(sSQL)
            For ctr As Integer = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(ctr)("R_SSN") = (DataEncryption.Decrypt(DtListbox.Rows(ctr)("R_SSN").ToString()))
                DtListbox.Rows(ctr)("FEDERALID") = (DataEncryption.Decrypt(DtListbox.Rows(ctr)("FEDERALID").ToString()))
            Next
            ' When PrintData has no columns yet, Merge adds this table's schema, which is what
            ' gives PrintData the columns later methods use.
            PrintData.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Masks R_SSN on every PrintData row. An 11-character value keeps only its last four
    ''' characters, and a 10-character value is kept as it is. Values starting with "000" or "00"
    ''' respectively, values of any other length and missing values all become an empty string.
    ''' Errors are ignored.
    ''' </summary>
    Public Sub PrintLast4Ssn()

        Try
            Dim ssn As String
            Dim right4 As String = String.Empty
            Dim ctr As Integer

            For ctr = 0 To PrintData.Rows.Count - 1

                right4 = String.Empty
                ssn = PrintData.Rows(ctr)("R_SSN").ToString()

                ' For example, "123-45-6789" becomes "***-**-6789".
                If Len(ssn) = 11 Then
                    If ssn.Substring(0, 3) = "000" Then
                        GoTo Skip
                    End If
                    right4 = "***-**-" & StringUtil.GetRight(ssn, 4)
                End If

                ' A 10-character value that does not start with "00" is copied unchanged.
                If Len(ssn) = 10 Then
                    If ssn.Substring(0, 2) = "00" Then
                        GoTo Skip
                    End If
                    right4 = ssn
                End If

Skip:           PrintData.Rows(ctr)("R_SSN") = right4
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects unmasked view rows into CombinedData for a later PrintTotal. A transId of "99" adds
    ''' nothing, because that value is the trigger PrintTotal waits for.
    ''' </summary>
    Public Sub Combined1099R(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            Dim sSQL As String


            If Not transId = "99" Then
                sSQL = "select * from vwTEMP_IrsForm1099rPerRecipientPerFiler " 'disregard of original and correct

                sSQL = sSQL & "Where CompFedId = " & ToSqlNumber(payerId) & " AND PERSID = " & ToSqlNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(sSQL)
                CombinedData.Merge(DtWorking)
            End If

        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one totals row to PrintData, but only when called with transid "99" after Combined1099R
    ''' has gathered rows. The rows are summed from a copy of CombinedData, and CombinedData is then
    ''' emptied.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If CombinedData.Rows.Count = 0 Then
            Exit Sub
        End If

        If Not transid = "99" Then
            Exit Sub
        End If
        ' The Finally block clears both tables, so the sums must be read here before that.
        Dim DtEval As DataTable = CombinedData.Copy()

        Try
            Dim isVoid As Boolean = True
            Dim totalLabel As String = "Total number of recipients "

            Dim totalrecipients As String

            ' general qualifiers
            Dim company As String = DtEval.Rows(0)("P_NAME").ToString()

            totalrecipients = DtEval.Rows.Count.ToString()

            ' Compute returns DBNull when every value is null or there are no rows, and its
            ' ToString is "". The If checks below then leave that column unset. For example, rows
            ' with AmtTaxable 100 and 250.5 store "350.5".
            Dim AmtGrossDistribution As String = DtEval.Compute("SUM(AmtGrossDistribution)", "").ToString
            Dim AmtTaxable As String = ""
            Dim AmtCapitalGain As String = ""
            Dim AmtFederalTax As String = ""
            Dim AmtInsurance As String = ""
            Dim AmtSecurities As String = ""
            Dim AmtOther As String = ""
            Dim AmtTotalContribution As String = ""
            Dim AmtToIRR As String = ""
            Dim StateTaxWithheld1 As String = ""
            Dim StateTaxWithheld2 As String = ""
            Dim StateDistribution1 As String = ""
            Dim StateDistribution2 As String = ""
            Dim LocalTaxWithheld1 As String = ""
            Dim LocalTaxWithheld2 As String = ""
            Dim LocalDistribution1 As String = ""
            Dim LocalDistribution2 As String = ""

            AmtTaxable = DtEval.Compute("SUM(AmtTaxable)", "").ToString
            AmtCapitalGain = DtEval.Compute("SUM(AmtCapitalGain)", "").ToString
            AmtFederalTax = DtEval.Compute("SUM(AmtFederalTax)", "").ToString
            AmtInsurance = DtEval.Compute("SUM(AmtInsurance)", "").ToString
            AmtSecurities = DtEval.Compute("SUM(AmtSecurities)", "").ToString
            AmtOther = DtEval.Compute("SUM(AmtOther)", "").ToString
            AmtTotalContribution = DtEval.Compute("SUM(AmtTotalContribution)", "").ToString
            AmtToIRR = DtEval.Compute("SUM(AmtToIRR)", "").ToString
            StateTaxWithheld1 = DtEval.Compute("SUM(StateTaxWithheld1)", "").ToString
            StateTaxWithheld2 = DtEval.Compute("SUM(StateTaxWithheld2)", "").ToString
            StateDistribution1 = DtEval.Compute("SUM(StateDistribution1)", "").ToString
            StateDistribution2 = DtEval.Compute("SUM(StateDistribution2)", "").ToString
            LocalTaxWithheld1 = DtEval.Compute("SUM(LocalTaxWithheld1)", "").ToString
            LocalTaxWithheld2 = DtEval.Compute("SUM(LocalTaxWithheld2)", "").ToString
            LocalDistribution1 = DtEval.Compute("SUM(LocalDistribution1)", "").ToString
            LocalDistribution2 = DtEval.Compute("SUM(LocalDistribution2)", "").ToString

            Dim row As DataRow
            row = PrintData.NewRow()

            ' The totals row reuses columns: the company comes from the first collected row,
            ' FilerCity holds the label and Phone holds the recipient count.
            row("P_NAME") = company
            row("P_NAME2") = String.Empty
            row("FilerCity") = totalLabel
            row("Phone") = totalrecipients

            If Not AmtGrossDistribution = "" Then
                row("AmtGrossDistribution") = AmtGrossDistribution
            End If

            If Not AmtTaxable = "" Then
                row("AmtTaxable") = AmtTaxable
            End If

            If Not AmtCapitalGain = "" Then
                row("AmtCapitalGain") = AmtCapitalGain
            End If

            If Not AmtFederalTax = "" Then
                row("AmtFederalTax") = AmtFederalTax
            End If

            If Not AmtInsurance = "" Then
                row("AmtInsurance") = AmtInsurance
            End If

            If Not AmtSecurities = "" Then
                row("AmtSecurities") = AmtSecurities
            End If

            If Not AmtOther = "" Then
                row("AmtOther") = AmtOther
            End If

            If Not AmtTotalContribution = "" Then
                row("AmtTotalContribution") = AmtTotalContribution
            End If

            If Not AmtToIRR = "" Then
                row("AmtToIRR") = AmtToIRR
            End If

            If Not StateTaxWithheld1 = "" Then
                row("StateTaxWithheld1") = StateTaxWithheld1
            End If

            If Not StateTaxWithheld2 = "" Then
                row("StateTaxWithheld2") = StateTaxWithheld2
            End If

            If Not StateDistribution1 = "" Then
                row("StateDistribution1") = StateDistribution1
            End If

            If Not StateDistribution2 = "" Then
                row("StateDistribution2") = StateDistribution2
            End If

            If Not LocalTaxWithheld1 = "" Then
                row("LocalTaxWithheld1") = LocalTaxWithheld1
            End If

            If Not LocalTaxWithheld2 = "" Then
                row("LocalTaxWithheld2") = LocalTaxWithheld2
            End If

            If Not LocalDistribution1 = "" Then
                row("LocalDistribution1") = LocalDistribution1
            End If

            If Not LocalDistribution2 = "" Then
                row("LocalDistribution2") = LocalDistribution2
            End If

            ' Every totals row is flagged IsVoid True.
            row("IsVoid") = isVoid

            PrintData.Rows.Add(row)

        Catch ex As System.Exception
            MsgBox(ex.Message)

        Finally
            ' Runs even after an error, so the next payer's totals start from an empty
            ' CombinedData.
            CombinedData.Clear()
            DtEval.Clear()

        End Try


    End Sub

    ''' <summary>
    ''' Inserts an empty row flagged IsVoid True at the front of PrintData, which makes it the first
    ''' record the report receives. Errors are ignored.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)

        Try
            Dim isVoid As Boolean = True
            Dim rowIndex As Integer = 0

            Dim row As DataRow
            row = PrintData.NewRow()

            row("IsVoid") = isVoid
            PrintData.Rows.InsertAt(row, rowIndex)

        Catch ex As System.Exception

        End Try


    End Sub

    ''' <summary>
    ''' Applies the caller's offsets: the group header height from topmargin, the group footer
    ''' height from bottommargin and the left margin from leftright. It then prints PrintData on
    ''' preprinted stock to the printer named by PrintTaxForms.GetPrinterName. Both the success and
    ''' failure paths close and dispose cr, so the caller must not reuse it.
    ''' </summary>
    Public Sub Print1099rPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim m_margins As CrystalDecisions.Shared.PageMargins
            Dim pghdr, FooterSection As CrystalDecisions.CrystalReports.Engine.Section
            m_margins = cr.PrintOptions.PageMargins
            pghdr = cr.ReportDefinition.Sections("GroupHeaderSection1")
            FooterSection = cr.ReportDefinition.Sections("GroupFooterSection1")

            ' CInt throws on text that is not numeric, which sends control to the Catch block.
            pghdr.Height = CInt(topmargin)
            FooterSection.Height = CInt(bottommargin)
            m_margins.leftMargin = CInt(leftright)

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(m_margins)

            ' PrintData is wrapped in a new DataSet only to pass it to SetDataSource.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            _dataset1.Tables.Add(PrintData)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one copy of every page (0, 0), as the laser method does.
            cr.PrintToPrinter(1, False, 0, 0)
            ' PrintData is cleared and removed from the DataSet here because a DataTable can
            ' belong to only one DataSet, and the next print call adds it to a new one.
            DtListbox.Clear()
            PrintData.Clear()
            _dataset1.Tables.Remove(PrintData)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintData.Clear()
            ' The table is removed only if it was added, since the failure may have happened
            ' before the Add.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintData)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prints PrintData with the report's own layout to the printer named by
    ''' PrintTaxForms.GetPrinterName. It follows the preprinted path but does not change margins.
    ''' </summary>
    Public Sub Print1099RLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            _dataset1.Tables.Add(PrintData)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            ' Unlike the preprinted path, this one also clears DtWorking and CombinedData on
            ' success.
            DtWorking.Clear()
            PrintData.Clear()
            CombinedData.Clear()

            _dataset1.Tables.Remove(PrintData)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            PrintData.Clear()
            ' The table is removed from _dataset1 only when it holds one, then cr is closed and
            ' disposed.
            If _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintData)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)

        End Try



    End Sub

End Class
