' Lists the recipients in IrsFormData1099Ltc for a filer in two list boxes, one for unprinted and
' one for printed, lets callers flip a recipient's printed flag, and builds the rows that a
' Crystal Reports document prints. Prepare1099Ltc reads recipient rows through the MDI host's
' GetDetails, decrypts them and merges them into the shared Dt table. Combined1099Ltc collects the
' same rows, without decrypting them, in CombinedRecipients so they can be totalled. PrintLast4Ssn
' can mask the decrypted numbers, and PrintTotal appends a void row and, for transaction "99", a
' summary row. One of the two print methods then binds Dt to the report, prints it and empties Dt
' for the next batch, while the _bVoid flag carries the "98" case from the loading methods to
' PrintTotal.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports System.Windows.Forms


''' <summary>
''' Every query and update goes through _currMdiHostVm, which only the MdiHostVM constructor sets.
''' An instance built with the FilerVm constructor or the empty constructor has it as Nothing.
''' </summary>
Public Class PrintTax1099ltc
    Inherits _BaseVM

    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm

    Public Filers As List(Of FilerVm) = New List(Of FilerVm)
    Private _dataset1 As DataSet

    Protected DtWorking As DataTable = New DataTable
    Protected CombinedRecipients As DataTable = New DataTable
    ''' <summary>
    ''' Dt is Shared, so rows merged by any instance build up here until a print method clears it.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    Protected DtListbox As DataTable = New DataTable
    Protected DtNotPrintRecipients As DataTable = New DataTable
    Protected DtPrintedRecipients As DataTable = New DataTable

    Public StrWhere As String = "0"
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
        ' An empty dictionary means no validation errors.
        Return New Dictionary(Of String, String)
    End Function

    Public Function GetFilers() As String
        Dim filerids = (From f In _Context.Filers Select f.Id)
        ' Filers is cleared first so that repeated calls do not add duplicates. The method returns
        ' String.Empty on success and a message when there are no filers.
        Filers.Clear()

        If Not filerids.Any Then Return "There are no filers/payers"

        For Each id In filerids
            Filers.Add(New FilerVm(_currMdiHostVm, id))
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

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ' Returns True when the value is a whole number that can be placed in SQL as it is.
    Private Shared Function IsWholeNumber(ByVal value As String) As Boolean
        Dim number As Long
        Return Long.TryParse(value, number)
    End Function

    ' Populates the recipients in the list box for printing according to the setting( sorting option, search text, tax form....ect ).
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Dim TableName As String
        Dim StrSql As String
        Dim OrderString As String

        Try

            Dim Space100 As String
            Dim i As Integer
            StrSql = String.Empty
            OrderString = String.Empty
            Space100 = New String(" "c, 100)

            ' Any sorting value not listed here leaves OrderString empty, and the query then has
            ' no ORDER BY.
            If sorting = "Select Sort Option" Then OrderString = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then OrderString = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then OrderString = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then OrderString = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then OrderString = "ORDER BY bus.EntityName2"

            TableName = "IrsFormData1099Ltc"

            If TableName = String.Empty Then Exit Function


            ' Each display string starts with the encrypted TaxId, followed by the name parts and
            ' then 100 spaces and the ClientId, so the ClientId travels inside the same item text.
            ' ISNULL keeps a missing name part from making the whole concatenation NULL.
            StrSql = "Select recip.Id as Id, bus.TaxId + ' - ' + ISNULL(bus.PersNameLast, '') + ' ' + ISNULL(bus.PersNameFirst, '') + ' ' +  ISNULL(bus.PersNameMiddle, '') + '  ' + ISNULL(bus.EntityName2, '') + '" & Space100 & "' + " & TableName & ".ClientId as TaxIdAndEntityName  " &
                              "From BusinessEntity bus, Recipient recip, " & TableName & " " &
                              "where recip.RecipientEntityId = bus.Id And " &
                              "" & TableName & ".RecipientId = recip.Id  And " &
                              "" & TableName & ".IsPrinted = 'False' and recip.FilerId = " & id &
                              ""

            ' When isCorrected is True, only corrected rows are listed; when it is False,
            ' corrected and uncorrected rows are both listed.
            If isCorrected Then
                StrSql += " And " & TableName & ".IsCorrected = 'True' "
            End If

            ' The value 2 means no IsEfile filter. Any other value is compared directly, so
            ' isEfiled = 0 with "TIN" sorting appends " And IrsFormData1099Ltc.IsEfile = 0 ORDER
            ' BY bus.TaxId".
            If isEfiled <> 2 Then
                StrSql += " And " & TableName & ".IsEfile = " & isEfiled & " " & OrderString
            Else
                StrSql += OrderString
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(StrSql)

            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The first 24 characters of the display string are taken as the encrypted TaxId.
                ' They are decrypted, and every occurrence in the row is replaced with the plain
                ' value.
                Dim theSsn As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim orignalSsn = DataEncryption.Decrypt(theSsn)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(theSsn, orignalSsn)
            Next

            Dim ds As DataSet = New DataSet
            ' Both result tables go into one DataSet, with the unprinted table at index 0 and the
            ' printed table added later at index 1. The two BindingSources rely on those indexes.
            ds.Tables.Add(DtNotPrintRecipients)

            Dim bind As BindingSource = New BindingSource()
            bind.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bind
            ' SelectedIndex -1 keeps any item from being preselected after binding.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search. Otherwise the filter
            ' applies only to the top list when searchtop is True, and single quotes are doubled
            ' so the filter expression stays valid.
            If searchtext <> "Search for Recipient" Then
                If searchtop = True Then
                    bind.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bind.RemoveFilter()
                End If
            Else
                bind.RemoveFilter()
            End If

            ' With "TIN" sorting, the bound view is also sorted by the display text, which now
            ' starts with the decrypted TaxId rather than the encrypted value the SQL ordered by.
            If sorting = "TIN" Then bind.Sort = "TaxIdAndEntityName ASC"

            'Populate recipients that were printed
            StrSql = "Select recip.Id as Id, bus.TaxId + ' - ' + ISNULL(bus.PersNameLast, '') + ' ' + ISNULL(bus.PersNameFirst, '') + ' ' +  ISNULL(bus.PersNameMiddle, '') + '  ' + ISNULL(bus.EntityName2, '') + '" & Space100 & "' + " & TableName & ".ClientId as TaxIdAndEntityName  " &
                              "From BusinessEntity bus, Recipient recip, " & TableName & " " &
                              "where recip.RecipientEntityId = bus.Id And  " &
                              "" & TableName & ".RecipientId = recip.Id  And " &
                              "" & TableName & ".IsPrinted = 'True' and recip.FilerId = " & id &
                              ""


            If isCorrected Then
                StrSql += " And " & TableName & ".IsCorrected = 'True' "
            End If

            If isEfiled <> 2 Then
                StrSql += " And " & TableName & ".IsEfile = " & isEfiled & " " & OrderString
            Else
                StrSql += OrderString
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(StrSql)

            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim theSsn As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim orignalSsn = DataEncryption.Decrypt(theSsn)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(theSsn, orignalSsn)
            Next

            ds.Tables.Add(DtPrintedRecipients)

            Dim bind1 As BindingSource = New BindingSource()
            bind1.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bind1
            lstbottom.SelectedIndex = -1

            If searchtext <> "Search for Recipient" Then
                ' The search filters the bottom list only when searchtop is False, so just one
                ' list is filtered at a time.
                If searchtop = False Then
                    bind1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bind1.RemoveFilter()
                End If
            Else
                bind1.RemoveFilter()
            End If
            If sorting = "TIN" Then bind1.Sort = "TaxIdAndEntityName ASC"

        Catch e As Exception
            MsgBox(e.Message)
        End Try

    End Function


    ''' <summary>
    ''' Both values must parse as Long, otherwise nothing is updated. Every row for that
    ''' recipient and ClientId is marked, and any error is shown in a message box.
    ''' </summary>
    Public Function SetPrinted1099Ltc(ByRef id As String, ByRef trans As String) As String
        Try
            If Not IsWholeNumber(id) OrElse Not IsWholeNumber(trans) Then Exit Function

            ' With id "12" and trans "5" the statement becomes "UPDATE IrsFormData1099Ltc SET
            ' IsPrinted = 'True' WHERE RecipientId = 12 And ClientId = 5".
            Dim newsql As String = "UPDATE IrsFormData1099Ltc SET IsPrinted = 'True' "
            newsql += "WHERE RecipientId = " & id & " And ClientId = " & trans

            _currMdiHostVm.UpdateDetails(newsql)

        Catch e As Exception
            MsgBox(e.Message)
        End Try
    End Function


    ''' <summary>
    ''' Mirrors SetPrinted1099Ltc. It writes 'False', which moves the recipient back to the top list
    ''' the next time the lists are populated.
    ''' </summary>
    Public Function SetNotPrinted1099Ltc(ByRef id As String, ByRef trans As String) As String
        Try
            If Not IsWholeNumber(id) OrElse Not IsWholeNumber(trans) Then Exit Function

            Dim newsql As String = "UPDATE IrsFormData1099Ltc SET IsPrinted = 'False' "
            newsql += "WHERE RecipientId = " & id & " And ClientId = " & trans

            _currMdiHostVm.UpdateDetails(newsql)

        Catch e As Exception
            MsgBox(e.Message)
        End Try
    End Function

    Public Sub Prepare1099Ltc(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            ' Get distinct records from from vwTEMP_IrsForm1099LtcPerRecipientPerFiler table and save to Dt datatable
            If Not (transId = "98" Or transId = "99") Then
                If Not IsWholeNumber(payerId) OrElse Not IsWholeNumber(payeeId) Then Exit Sub

                Dim sSql1 As String = "select * from vwTEMP_IrsForm1099LtcPerRecipientPerFiler "

                ' The payer and payee ids are inserted as numbers once they pass IsWholeNumber,
                ' while transId is quoted as text with its single quotes doubled.
                sSql1 += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListbox = _currMdiHostVm.GetDetails(sSql1)


                For iCounter As Integer = 0 To (DtListbox.Rows.Count - 1)
                    ' R_SSN and FEDERALID are decrypted in place before merging, so Dt holds plain
                    ' values that PrintLast4Ssn and the report can use.
                    DtListbox.Rows(iCounter).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(iCounter).Item("R_SSN").ToString)
                    DtListbox.Rows(iCounter).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(iCounter).Item("FEDERALID").ToString)
                Next

                ' Merge appends the rows to the shared Dt, so calling this once per recipient
                ' builds up a whole batch.
                Dt.Merge(DtListbox)

            End If

            If transId = "98" Then
                _bVoid = True
            End If
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    Public Sub PrintLast4Ssn()

        ' Any exception ends the loop without a message, leaving rows after the failing one
        ' unmasked.
        Try
            Dim SSN As String

            Dim strSSNMask As String = String.Empty

            ' An 11-character value not starting with 000, for example "123-45-6789", becomes
            ' "***-**-6789". A 10-character value not starting with 00 is kept as is. Any
            ' other value becomes an empty string.
            For iCounter As Integer = 0 To (Dt.Rows.Count - 1)
                SSN = Dt.Rows(iCounter).Item("R_SSN").ToString
                If Len(SSN) = 11 AndAlso SSN.Substring(0, 3) <> "000" Then
                    strSSNMask = "***-**-" & StringUtil.GetRight(SSN, 4)
                ElseIf Len(SSN) = 10 AndAlso SSN.Substring(0, 2) <> "00" Then
                    strSSNMask = SSN
                Else
                    strSSNMask = String.Empty
                End If


                Dt.Rows(iCounter).Item("R_SSN") = strSSNMask
            Next

        Catch exp As Exception

        End Try
    End Sub

    Public Sub Combined1099Ltc(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            ' The same view rows are gathered without decryption. They only feed the count and
            ' sums in PrintTotal.
            If Not (transId = "98" Or transId = "99") Then
                If Not IsWholeNumber(payerId) OrElse Not IsWholeNumber(payeeId) Then Exit Sub

                'loads full data 
                Dim sSql1 As String = "select * from vwTEMP_IrsForm1099LtcPerRecipientPerFiler "

                sSql1 += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(sSql1)

                CombinedRecipients.Merge(DtWorking)


                ' An ordinary transaction clears _bVoid, "98" sets it, and "99" leaves it
                ' unchanged.
                _bVoid = False
            ElseIf transId = "98" Then
                _bVoid = True

            End If

        Catch e As Exception
            MsgBox(e.Message)
        End Try

    End Sub

    Private Sub CreateVoidRecord1099Ltc(ByRef payerid As String)
        Try

            ' Dt.NewRow gives the row Dt's columns, so Dt must already have its columns from an
            ' earlier merge, or these column assignments throw. The exception is caught below.
            Dim dr As DataRow = Dt.NewRow
            dr("ACCT_NO") = "ZZZZZZZ"
            dr("R_SSN") = "XTF"
            dr("R_FNAME") = "ZZZ"
            dr("R_LNAME") = "ZZZ"
            dr("R_NAME2") = "ZZZ"
            dr("ID_CLIENT") = "98"
            dr("IsVoid") = True

            Dt.Rows.Add(dr)

        Catch e As Exception
            MsgBox(e.Message)
        End Try
    End Sub

    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        ' _bVoid is not reset here, so every call adds another void row until Combined1099Ltc
        ' clears the flag.
        If _bVoid = True Then
            CreateVoidRecord1099Ltc(payerId)
        End If


        If CombinedRecipients.Rows.Count <> 0 Then
            If transid = "99" Then

                ' The totals are computed on a copy, and the Finally block empties both tables so
                ' the next group starts its totals from zero.
                Dim dt3 As DataTable = CombinedRecipients.Copy

                Try

                    Dim pname As String = dt3.Rows(0).Item("P_NAME").ToString
                    Dim MyCount As String = dt3.Rows.Count.ToString

                    ' SUM skips nulls, so GrossBenefits of 100, 200 and null give "300". If every
                    ' value is null, Compute returns DBNull, whose ToString is "", and the column
                    ' is left unset.
                    Dim sum1 As String = dt3.Compute("SUM(GrossBenefits)", "").ToString
                    Dim sum2 As String = dt3.Compute("SUM(DeathBenefits)", "").ToString

                    Dim dr As DataRow = Dt.NewRow

                    dr("P_NAME") = pname
                    dr("P_NAME2") = String.Empty
                    ' The summary row reuses filer columns for its label, with FilerCity holding
                    ' the caption and Phone holding the recipient count, for example "3".
                    dr("FilerCity") = "Total number of recipients "
                    dr("Phone") = MyCount

                    'print money fields only if there is a sum
                    If sum1 <> "" Then dr("GrossBenefits") = sum1
                    If sum2 <> "" Then dr("DeathBenefits") = sum2

                    dr("IsVoid") = True
                    dr("R_SSN") = "XTF"
                    dr("PERSID") = "99999"

                    dr("ID_CLIENT") = "99"

                    Dt.Rows.Add(dr)

                Catch e As Exception
                    MsgBox(e.Message)

                Finally
                    CombinedRecipients.Clear()
                    dt3.Clear()
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Margin values arrive as strings and are converted implicitly when assigned. An unconvertible
    ''' value throws and goes to the Catch block.
    ''' </summary>
    Public Sub Print1099LtcPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim mypagemargins As CrystalDecisions.Shared.PageMargins

            Dim rptheader As CrystalDecisions.CrystalReports.Engine.Section
            Dim rptfooter As CrystalDecisions.CrystalReports.Engine.Section

            mypagemargins = cr.PrintOptions.PageMargins

            ' Get a handle on the report header and footer sections
            rptheader = cr.ReportDefinition.Sections("GroupHeaderSection1")
            ' The group header and footer heights act as the top and bottom offsets, while the
            ' page margin sets only the left edge.
            rptfooter = cr.ReportDefinition.Sections("GroupFooterSection1")

            'Set section heights based on user input
            rptheader.Height = topmargin
            rptfooter.Height = bottommargin
            mypagemargins.leftMargin = leftright

            'Set printer
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(mypagemargins)
            _dataset1 = New DataSet

            _dataset1.Tables.Clear()
            ' A fresh DataSet wraps the shared Dt only long enough to hand it to the report.
            _dataset1.Tables.Add(Dt)

            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints all pages of the preprinted layout, one copy, uncollated.
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            Dt.Clear()
            ' Dt is taken back out of the DataSet because a DataTable can belong to only one
            ' DataSet, and the next print would otherwise fail when adding it again.
            _dataset1.Tables.Remove(Dt)
            cr.Close()

            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' The failure may have happened before Dt was added, so removal is skipped when
            ' the DataSet is missing or empty.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the same way as Print1099LtcPreprinted, but without section heights or margins, and
    ''' leaves Dt empty and detached afterwards.
    ''' </summary>
    Public Sub Print1099LtcLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try
            'Set printer
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            _dataset1 = New DataSet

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
