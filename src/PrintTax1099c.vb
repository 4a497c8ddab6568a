' Drives printing of 1099-C forms. It lists a filer's recipients as unprinted and printed,
' switches each form's IsPrinted flag, and gathers form rows from a view into the Shared PrintRows
' table. It can also append a void row and a totals row, then hands PrintRows to a Crystal Reports
' document and empties it. Prepare1099C and Combined1099C feed the rows, PrintLast4Ssn can mask
' them, PrintTotal adds the extra rows, and either Print method consumes them. The void flag set
' while rows are gathered is what PrintTotal later reads.
Imports System.ComponentModel
Imports LanraNix.TaxSoftware.Enums


Public Class PrintTax1099c
    Inherits _BaseVM
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared by every instance, so rows from any instance accumulate here until a Print method
    ''' clears it. Its columns come from the first table merged into it, so the rows built by
    ''' CreateVoidRecord1099c and PrintTotal need the view columns to be present already.
    ''' </summary>
    Public Shared PrintRows As New DataTable()
    ''' <summary>
    ''' Recreated on each print so that PrintRows can be attached to it and detached again.
    ''' </summary>
    Private _dataset1 As DataSet

    ''' <summary>
    ''' Holds the latest Combined1099C result before it is merged into MergedWorkingRows.
    ''' </summary>
    Protected DtWorking As New DataTable

    ''' <summary>
    ''' Collects rows from every Combined1099C call; PrintTotal sums them when transid is "99" and
    ''' then clears them.
    ''' </summary>
    Protected MergedWorkingRows As New DataTable

    ''' <summary>
    ''' Holds the latest Prepare1099C result after decryption; both Print methods clear it.
    ''' </summary>
    Protected DtListbox As New DataTable

    ''' <summary>
    ''' Rows behind the top list box (IsPrinted = 'False'); it becomes table 0 of the binding
    ''' DataSet.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable

    ''' <summary>
    ''' Rows behind the bottom list box (IsPrinted = 'True'); it becomes table 1 of the binding
    ''' DataSet.
    ''' </summary>
    Protected DtPrintedRecipients As New DataTable

    Public StrWhere As String = "0"

    ''' <summary>
    ''' Set when transId is "98". Only Combined1099C resets it, so each later PrintTotal call adds
    ''' another void row until that happens.
    ''' </summary>
    Private _bVoid As Boolean = False

    ''' <summary>
    ''' Every method that queries or updates goes through _currMdiHostVm, and only this constructor
    ''' sets it.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm

    End Sub
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Always returns an empty dictionary, so validation never reports an error.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        IsValid = New Dictionary(Of String, String)

    End Function


    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per filer Id. It returns a message when no filers exist and
    ''' an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String

        Dim filerIds = From f In _Context.Filers
        Select f.Id

        Filers.Clear()
        If filerIds.Any = False Then
            Return "There are no filers/payers"
        End If
        For Each fId In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, fId))
        Next
        Return String.Empty
    End Function


    ''' <summary>
    ''' Runs the same query twice, differing only in IsPrinted. The top list gets the unprinted
    ''' forms and the bottom list the printed ones, both for filer id. The function result is never
    ''' assigned, and errors are shown and swallowed.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try

            Dim strSQL As String = String.Empty
            Dim strOrderBy As String = String.Empty
            Dim tbl As String = String.Empty
            ' A run of 100 spaces separates the name text from the ClientId appended at the end of
            ' each display string.
            Dim x As String = New String(" "c, 100)
            'SORTING

            If sorting = "Select Sort Option" Then
                ' A sorting value that matches none of these leaves strOrderBy empty, so the query
                ' has no ORDER BY.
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


            'SELECT taxform 
            tbl = "IrsFormData1099c"

            If tbl = String.Empty Then
                Exit Function
            End If

            strSQL = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & x & "' + " & tbl & ".ClientId as " & "TaxIdAndEntityName" & " " &
                     " From BusinessEntity bus, Recipient recip, " & tbl & " where recip.RecipientEntityId = bus.Id And " & tbl & ".RecipientId = recip.Id  And " & tbl & ".IsPrinted = 'False' " &
                     "and recip.FilerId = " & id

            If isCorrected = True Then
                strSQL = strSQL & " And " & tbl & ".IsCorrected = 'True' "
            End If

            ' An isEfiled of 2 means no IsEfile filter; any other value must equal the column.
            ' ORDER BY is appended in both branches.
            If isEfiled <> 2 Then
                strSQL = strSQL & " And " & tbl & ".IsEfile = " & isEfiled & " " & strOrderBy
            Else
                strSQL = strSQL & strOrderBy
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSQL)


            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1 Step 1
                ' The first 24 characters of the display text are taken as the stored TaxId and
                ' decrypted. Replace then swaps every occurrence of them in the text, so a row
                ' that starts with those 24 characters ends up starting with the decrypted TIN.
                Dim vTin As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)

                Dim vTinDecrypted As Object = Utilities.DataEncryption.Decrypt(vTin)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(vTin, CStr(vTinDecrypted))

            Next

            Dim ds1 As New DataSet
            ' Added first, so this table is index 0; the printed table added later becomes index
            ' 1.
            ds1.Tables.Add(DtNotPrintRecipients)

            Dim bind As New BindingSource
            bind.DataSource = ds1.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bind
            ' Index -1 leaves nothing selected after rebinding.
            lstTop.SelectedIndex = -1

            ' searchtop picks which list the search applies to, and the prompt text counts as no
            ' search. Quotes are doubled so the filter expression stays valid, and the surrounding
            ' % signs match the text anywhere in the display string.
            If searchtext <> "Search for Recipient" AndAlso searchtop = True Then
                bind.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bind.RemoveFilter()
            End If

            If sorting = "TIN" Then
                ' The SQL orders by the TaxId as stored, before decryption, so this sorts again on
                ' the decrypted display text.
                bind.Sort = "TaxIdAndEntityName ASC"
            End If

            strSQL = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & x & "' + " & tbl & ".ClientId as " & "TaxIdAndEntityName" & " " &
                  " From BusinessEntity bus, Recipient recip, " & tbl & " where recip.RecipientEntityId = bus.Id And  " & tbl & ".RecipientId = recip.Id  And " & tbl & ".IsPrinted = 'True' " &
                  "and recip.FilerId = " & id

            If isCorrected = True Then
                strSQL = strSQL & " And " & tbl & ".IsCorrected = 'True' "
            End If

            If isEfiled <> 2 Then
                strSQL = strSQL & " And " & tbl & ".IsEfile = " & isEfiled & " " & strOrderBy
            Else
                strSQL = strSQL & strOrderBy
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSQL)


            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1 Step 1
                Dim vTin As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)

                Dim vTinDecrypted As Object = Utilities.DataEncryption.Decrypt(vTin)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(vTin, CStr(vTinDecrypted))

            Next

            ds1.Tables.Add(DtPrintedRecipients)

            Dim BindB As New BindingSource
            BindB.DataSource = ds1.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = BindB
            lstbottom.SelectedIndex = -1

            ' Filters the bottom list only when the search is not aimed at the top list.
            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                BindB.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                BindB.RemoveFilter()
            End If

            If sorting = "TIN" Then
                BindB.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Function


    ''' <summary>
    ''' Flags one form, found by RecipientId and ClientId, as printed. A non-numeric argument
    ''' becomes NULL, and "= NULL" matches no row, so nothing is updated.
    ''' </summary>
    Public Function SetPrinted1099C(ByRef id As String, ByRef trans As String) As String
        Try

            Dim strSQL As String = "UPDATE IrsFormData1099c SET IsPrinted = 'True' "
            strSQL = strSQL & "WHERE RecipientId = " & ToSqlNumber(id) & " And ClientId = " & ToSqlNumber(trans)
            _currMdiHostVm.UpdateDetails(strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Reverses SetPrinted1099C for the same RecipientId and ClientId pair, with the same NULL
    ''' handling.
    ''' </summary>
    Public Function SetNotPrinted1099C(ByRef id As String, ByRef trans As String) As String
        Try

            Dim strSQL As String = "UPDATE IrsFormData1099c SET IsPrinted = 'False' "
            strSQL = strSQL & "WHERE RecipientId = " & ToSqlNumber(id) & " And ClientId = " & ToSqlNumber(trans)
            _currMdiHostVm.UpdateDetails(strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' For any transId other than "98" or "99", loads the view rows for the payer, payee and client
    ''' and appends them to PrintRows. "98" only sets the void flag, and "99" does nothing here.
    ''' </summary>
    Public Sub Prepare1099C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            If transId <> "98" And transId <> "99" Then
                Dim strSql As String = "select * from vwTEMP_IrsForm1099cPerRecipientPerFiler "
                strSql = strSql & "Where CompFedId = " & ToSqlNumber(payerId) & " AND PERSID = " & ToSqlNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListbox = _currMdiHostVm.GetDetails(strSql)

                For i As Integer = 0 To DtListbox.Rows.Count - 1 Step 1

                    ' Both ids are decrypted in place so the report receives plain values.
                    DtListbox.Rows(i)("R_SSN") = Utilities.DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString())
                    DtListbox.Rows(i)("FEDERALID") = Utilities.DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
                Next

                ' Merge appends the rows; preparing the same recipient twice adds its rows twice.
                PrintRows.Merge(DtListbox)
            End If

            If transId = "98" Then
                _bVoid = True

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites R_SSN in every PrintRows row and ignores any error. For example "123-45-6789" (11
    ''' characters) becomes "***-**-6789", and a 10-character value is kept whole. Any other length,
    ''' or a "000" or "00" prefix, becomes an empty string.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim strSsn4 As String = String.Empty
            Dim ssn As String
            For i As Integer = 0 To PrintRows.Rows.Count - 1 Step 1
                strSsn4 = String.Empty
                ssn = PrintRows.Rows(i)("R_SSN").ToString
                If Len(ssn) = 11 Then
                    ' check for valid ssn prefix

                    If ssn.Substring(0, 3) <> "000" Then
                        strSsn4 = "***-**-" & Utilities.StringUtil.GetRight(ssn, 4)
                    End If

                ElseIf Len(ssn) = 10 Then
                    ' check for valid FEIN prefix
                    If ssn.Substring(0, 2) <> "00" Then
                        strSsn4 = ssn
                    End If
                End If

                PrintRows.Rows(i)("R_SSN") = strSsn4
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the same view as Prepare1099C but does not decrypt, since these rows only feed the
    ''' totals in PrintTotal. A normal transId clears the void flag and "98" sets it.
    ''' </summary>
    Public Sub Combined1099C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            If transId <> "98" And transId <> "99" Then
                Dim strSql As String = "select * from vwTEMP_IrsForm1099cPerRecipientPerFiler "
                strSql = strSql & "Where CompFedId = " & ToSqlNumber(payerId) & " AND PERSID = " & ToSqlNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(strSql)

                MergedWorkingRows.Merge(DtWorking)
                _bVoid = False
            ElseIf transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one row with IsVoid set, ID_CLIENT "98" and fixed text in the account, SSN and name
    ''' columns.
    ''' </summary>
    Private Sub CreateVoidRecord1099c(ByRef payerid As String)
        Try
            Dim tmprow As DataRow = PrintRows.NewRow
            tmprow("ACCT_NO") = "ZZZZZZZ"
            tmprow("R_SSN") = "XTF"
            tmprow("R_FNAME") = "ZZZ"
            tmprow("R_LNAME") = "ZZZ"
            tmprow("R_NAME2") = "ZZZ"
            tmprow("ID_CLIENT") = "98"
            tmprow("IsVoid") = True
            PrintRows.Rows.Add(tmprow)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the void row first if the flag is set. The totals row is built only when transid is
    ''' "99" and combined rows exist. For any other transid, MergedWorkingRows is left in place and
    ''' keeps growing.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then
            CreateVoidRecord1099c(payerId)
        End If

        If MergedWorkingRows.Rows.Count <> 0 Then
            If transid = "99" Then
                Dim trow As DataTable = MergedWorkingRows.Copy
                Dim strAmount As String = String.Empty
                Dim strInterest As String = String.Empty
                Dim strRecipients As String = String.Empty
                Dim strMarket As String = String.Empty

                Try
                    'get payer name from first row
                    Dim strName As String = trow.Rows(0)("P_NAME").ToString

                    strRecipients = trow.Rows.Count.ToString
                    'calculate totals
                    strAmount = trow.Compute("SUM(AmtDebt)", "").ToString
                    strInterest = trow.Compute("SUM(Interest)", "").ToString
                    strMarket = trow.Compute("SUM(Market)", "").ToString
                    Dim tmprow As DataRow = PrintRows.NewRow
                    tmprow("P_NAME") = strName
                    tmprow("P_NAME2") = String.Empty
                    ' FilerCity and Phone carry the label and the recipient count on this totals
                    ' row.
                    tmprow("FilerCity") = "Total number of recipients "
                    tmprow("Phone") = strRecipients

                    If strAmount <> "" Then
                        tmprow("AmtDebt") = strAmount
                    End If

                    If strInterest <> "" Then
                        tmprow("Interest") = strInterest
                    End If

                    If strMarket <> "" Then
                        tmprow("Market") = strMarket
                    End If



                    tmprow("IsVoid") = True
                    tmprow("R_SSN") = "XTF"
                    tmprow("PERSID") = "99999"
                    tmprow("ID_CLIENT") = "99"
                    PrintRows.Rows.Add(tmprow)
                    Return
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Return
                Finally
                    ' Runs after either Return, so the combined rows are always cleared once a
                    ' totals row has been attempted.
                    MergedWorkingRows.Clear()
                    trow.Clear()
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' The margin strings go through CInt, so a non-numeric value throws and is reported through
    ''' the catch. The header and footer heights set the top and bottom offsets, and the left margin
    ''' comes from leftright.
    ''' </summary>
    Public Sub Print1099CPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)

        Try
            Dim myMargins As CrystalDecisions.Shared.PageMargins = cr.PrintOptions.PageMargins
            Dim groupHeader As CrystalDecisions.CrystalReports.Engine.Section
            Dim groupFooter As CrystalDecisions.CrystalReports.Engine.Section

            groupHeader = cr.ReportDefinition.Sections("GroupHeaderSection1")

            groupFooter = cr.ReportDefinition.Sections("GroupFooterSection1")

            groupHeader.Height = CInt(topmargin)
            groupFooter.Height = CInt(bottommargin)
            myMargins.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(myMargins)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintRows)

            cr.SetDataSource(_dataset1.Tables(0))
            ' Passing 0, 0 prints every page, as the laser layout does.
            cr.PrintToPrinter(1, False, 0, 0)
            'clear dataset
            DtListbox.Clear()
            ' PrintRows is emptied so the next batch starts fresh. It is then detached because a
            ' DataTable can belong to only one DataSet, and leaving it attached would make the
            ' next print's Tables.Add throw.
            PrintRows.Clear()
            _dataset1.Tables.Remove(PrintRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintRows.Clear()

            ' Detaches only when PrintRows was actually attached before the failure.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintRows)
            End If

            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as Print1099CPreprinted without the section and margin adjustments.
    ''' </summary>
    Public Sub Print1099CLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintRows)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            'clear dataset
            DtListbox.Clear()
            PrintRows.Clear()
            _dataset1.Tables.Remove(PrintRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintRows.Clear()


            If _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintRows)
            End If


            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Parses value as a Long and returns its invariant digits, so "0042" gives "42". Anything
    ''' unparsable, such as "12a", gives the SQL literal NULL.
    ''' </summary>
    Private Shared Function ToSqlNumber(value As String) As String
        Dim number As Long
        If Long.TryParse(value, number) Then
            Return number.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

End Class
