' Builds and prints 1099-CAP forms for one filer's recipients through a Crystal Reports document.
' PopulateRecipientsForPrinting fills two list boxes, the upper one with not-yet-printed
' recipients and the lower one with printed ones. For each chosen recipient, Prepare1099Cap
' appends decrypted form rows to the shared Dt, and Combined1099Cap gathers the same rows into Dt2
' for totals. The transId values "98" and "99" are markers rather than real ids: "98" arms a void
' row and "99" makes PrintTotal append a totals row. PrintLast4Ssn then masks SSNs in Dt, a print
' method binds Dt to the report and prints it, and Dt is cleared afterwards.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.TaxSoftware.Model
Imports System.Data.Entity ' Entity Framework 
Imports LanraNix.TaxSoftware.ViewModel.PrintTaxForms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class PrintTax1099cap
    Inherits _BaseVM

#Region "Variables"
    ''' <summary>
    ''' controls the quantity of Filer edit rows and holds the data (see FilerVm class) for the Rows property.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm

    ''' <summary>
    ''' this is the list of Filers presented in the filerlist form.
    ''' </summary>
    Public Filers As New List(Of FilerVm)

    Private _dataset1 As DataSet 'This comes from Data1 as filled when user clicks on button
    ''' <summary>
    ''' Shared by every instance. Prepare1099Cap and PrintTotal keep adding rows to it until a print
    ''' method clears it.
    ''' </summary>
    Public Shared Dt As New DataTable 'This is filled here during user's request
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects rows from Combined1099Cap across calls so that PrintTotal can count and sum them.
    ''' PrintTotal clears it in its Finally block, including when it throws.
    ''' </summary>
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set by transId "98" and read by PrintTotal to add a void row. Combined1099Cap resets it only
    ''' when it merges data, and PrintTotal itself never resets it.
    ''' </summary>
    Private _bVoid As Boolean = False
#End Region

#Region "Constructor"

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm

    End Sub
    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

#End Region


#Region "Recipients to print"

    'This is the Default IsValid procedure.  it was inherited from BaseVm.  this here will override the IsValid procedure in BaseVm.
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        'IsValid returns a dictionary object with key/value pairs.
        'If it exists then the key is the column name and the value is the column-specific validation complaint message.
        'If there are no complaints then it returns an empty dictionary,
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per filer Id. It clears the list before checking, so when
    ''' there are no filers the list stays empty and the message is returned. Otherwise it returns
    ''' an empty string.
    ''' </summary>
    Public Function GetFilers() As String
        ' Populates the Filers dropdown
        Dim filerQuery = From f In _Context.Filers
                         Select f.Id

        Filers.Clear()
        If filerQuery.Any = False Then
            Return "There are no filers/payers"
        End If
        For Each aFilerID As Integer In filerQuery
            Filers.Add(New FilerVm(_currMdiHostVm, aFilerID))
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs two queries that differ only in the IsPrinted test. The rows with 'False' are bound to
    ''' lstTop and the rows with 'True' to lstbottom, and each list's Id is the Recipient Id. An
    ''' isEfiled of 2 means no IsEfile filter at all. Any exception is shown in a message box and
    ''' nothing is rethrown.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        'This routine populates Listbox for printing tax form
        ' Note that combobox Sort is the sort order for the two listboxes

        Try
            Dim strQuery As String
            Dim strTaxTable As String = String.Empty
            Dim OrderBy As String = String.Empty
            Dim strClientIdPath As String
            ' The 100 spaces separate the names from ClientId inside the single display string.
            ' ClientId therefore trails far to the right of the name while still being part of the
            ' text that searching matches.
            strClientIdPath = New String(" "c, 100)


            ' A sorting value outside these five leaves OrderBy empty, and the query then runs
            ' without an ORDER BY.
            If sorting = "Select Sort Option" Then OrderBy = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then OrderBy = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then OrderBy = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then OrderBy = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then OrderBy = "ORDER BY bus.EntityName2"


            strTaxTable = "IrsFormData1099Cap"
            If strTaxTable = String.Empty Then
                Exit Try
            End If


            ' Joins BusinessEntity, Recipient and the form table through WHERE conditions. TaxId
            ' comes out of the database still encrypted and forms the start of the display string.
            ' IsPrinted is compared as the text 'False'.
            strQuery = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  " &
                "bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & strClientIdPath & "' + " & strTaxTable & ".ClientId as TaxIdAndEntityName " &
                " From BusinessEntity bus, Recipient recip, " & strTaxTable & " where recip.RecipientEntityId = bus.Id " &
                "And " & strTaxTable & ".RecipientId = recip.Id " &
                " And " & strTaxTable & ".IsPrinted = 'False' and recip.FilerId = " & id

            If isCorrected = True Then
                strQuery = strQuery & " And " & strTaxTable & ".IsCorrected = 'True' "

            End If

            ' OrderBy is appended in both branches, so it always comes after the optional
            ' IsCorrected and IsEfile conditions.
            If isEfiled <> 2 Then

                strQuery = strQuery & " And " & strTaxTable & ".IsEfile = " & isEfiled & " " & OrderBy

            Else
                strQuery = strQuery & OrderBy
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strQuery)
            Dim bsrc2 As BindingSource

            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' Treats the first 24 characters of the display text as the encrypted TaxId,
                ' decrypts them and swaps them in. For example, "<24-char cipher> - Name ..."
                ' becomes "<plain TIN> - Name ...". A display string shorter than 24 characters
                ' throws here, and the Catch block reports it.
                Dim fedIdtoReplace As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim strFEDID As Object = DataEncryption.Decrypt(fedIdtoReplace)

                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(fedIdtoReplace, strFEDID)
            Next

            ' One DataSet holds both results. Table 0 feeds the top list, and table 1 is added
            ' later for the bottom list.
            Dim DS As New DataSet
            DS.Tables.Add(DtNotPrintRecipients)
            bsrc2 = New BindingSource
            bsrc2.DataSource = DS.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsrc2
            ' Clears the first item that binding selects automatically, so nothing looks chosen
            ' until the user picks a row.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search. searchtop decides which
            ' list gets the filter, and the other list's filter is removed. Single quotes are
            ' doubled so the Like expression stays valid, and the % wildcards match the text
            ' anywhere in the display string.
            If searchtext <> "Search for Recipient" AndAlso searchtop = True Then
                bsrc2.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                bsrc2.RemoveFilter()
            End If

            ' The SQL ORDER BY sorted on the encrypted TaxId. Sorting the decrypted display string
            ' again gives real TIN order, but only for "TIN" and not for "Select Sort Option".
            If sorting = "TIN" Then
                bsrc2.Sort = "TaxIdAndEntityName ASC"

            End If

            ' For Printed Recipient
            strQuery = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  " &
                "bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & strClientIdPath & "' + " & strTaxTable & ".ClientId as TaxIdAndEntityName " &
                " From BusinessEntity bus, Recipient recip, " & strTaxTable & " where recip.RecipientEntityId = bus.Id " &
                "And  " & strTaxTable & ".RecipientId = recip.Id " &
                " And " & strTaxTable & ".IsPrinted = 'True' and recip.FilerId = " & id

            If isCorrected = True Then
                strQuery = strQuery & " And " & strTaxTable & ".IsCorrected = 'True' "

            End If

            If isEfiled <> 2 Then

                strQuery = strQuery & " And " & strTaxTable & ".IsEfile = " & isEfiled & " " & OrderBy

            Else
                strQuery = strQuery & OrderBy
            End If

            'On Recipients Printed
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strQuery)

            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim fedIdtoReplace As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim strFEDID As Object = DataEncryption.Decrypt(fedIdtoReplace)

                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(fedIdtoReplace, strFEDID)

            Next

            DS.Tables.Add(DtPrintedRecipients)
            Dim bsrc3 As New BindingSource
            bsrc3.DataSource = DS.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsrc3
            lstbottom.SelectedIndex = -1

            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bsrc3.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                bsrc3.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bsrc3.Sort = "TaxIdAndEntityName ASC"

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

#End Region


#Region "PREPARE DATATABLE"
    ''' <summary>
    ''' Checks that a value is a whole number before it goes into a query
    ''' </summary>
    Private Shared Function IsWholeNumber(ByVal value As String) As Boolean
        ' Long.TryParse accepts an optional sign and surrounding white space. It rejects Nothing,
        ' an empty string, decimals and any value beyond the Long range.
        Dim number As Long
        Return Long.TryParse(value, number)
    End Function

    ''' <summary>
    ''' Set Printed for Each Recipient
    ''' </summary>
    ''' <param name="id">RecipientId</param>
    ''' <param name="trans">TransId</param>
    ''' <returns>error message</returns>
    ''' <remarks></remarks>
    Public Function SetPrinted1099Cap(ByRef id As String, ByRef trans As String) As String
        Try
            ' Both values go into the SQL text unquoted, so anything that is not a whole number
            ' skips the update. An update failure returns its message.
            If Not IsWholeNumber(id) OrElse Not IsWholeNumber(trans) Then
                Exit Try
            End If

            ' IsPrinted is stored as the text 'True' or 'False', which matches the comparisons in
            ' PopulateRecipientsForPrinting. The next populate therefore moves this recipient to
            ' the lower list.
            Dim sqlQuery As String = "UPDATE IrsFormData1099Cap SET IsPrinted = 'True' "
            ' trans is matched against ClientId, the value shown at the end of each list entry.
            sqlQuery = sqlQuery & "WHERE RecipientId = " & id & " And ClientId = " & trans
            _currMdiHostVm.UpdateDetails(sqlQuery)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Set Not Printed
    ''' </summary>
    ''' <param name="id">RecipientId</param>
    ''' <param name="trans">Transid</param>
    ''' <returns>error message</returns>
    ''' <remarks></remarks>
    Public Function SetNotPrinted1099Cap(ByRef id As String, ByRef trans As String) As String
        Try
            If Not IsWholeNumber(id) OrElse Not IsWholeNumber(trans) Then
                Exit Try
            End If

            Dim sqlQuery As String = "UPDATE IrsFormData1099Cap SET IsPrinted = 'False' "
            sqlQuery = sqlQuery & "WHERE RecipientId = " & id & " And ClientId = " & trans
            _currMdiHostVm.UpdateDetails(sqlQuery)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Queries one payer/payee/transaction from the view, decrypts its TIN columns and merges the
    ''' rows into the shared Dt. Marker ids "98" and "99", and non-numeric payer or payee ids, skip
    ''' the query. transId is quoted with its quotes doubled because it is compared as text.
    ''' </summary>
    Public Sub Prepare1099Cap(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            Dim strQuery As String

            If transId = "98" OrElse transId = "99" Then
                GoTo nextstartPrint
            End If
            If Not IsWholeNumber(payerId) OrElse Not IsWholeNumber(payeeId) Then
                GoTo nextstartPrint
            End If


            'Open datatable
            strQuery = "select * from vwTEMP_IrsForm1099CapPerRecipientPerFiler "

            strQuery = strQuery & "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(strQuery)

            'DECRYPT TIN
            For i As Integer = 0 To DtListbox.Rows.Count - 1
                ' Decrypting before the merge keeps plain TINs in Dt. This is required, since
                ' PrintLast4Ssn checks the length and prefix of the plain value.
                DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)
            Next
            Dt.Merge(DtListbox)
' Both the normal path and the skip paths reach this label, but only "98" arms the void row.
nextstartPrint:
            If transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Call this after the rows are collected and before printing. An 11-character value not
    ''' starting "000" is masked, so "123-45-6789" becomes "***-**-6789". A 10-character value not
    ''' starting "00" is kept as is. Anything else is blanked, including the "XTF" used by void and
    ''' total rows. Errors are swallowed silently.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        ' Reformat R_SSN with asterisks in address field
        Dim Work1 As String
        Dim Work2 As String = String.Empty
        Try
            For i As Integer = 0 To Dt.Rows.Count - 1
                Work1 = Dt.Rows(i)("R_SSN").ToString
                Work2 = String.Empty
                If Len(Work1) = 11 AndAlso Work1.Substring(0, 3) <> "000" Then
                    Work2 = "***-**-" & StringUtil.GetRight(Work1, 4)
                ElseIf Len(Work1) = 10 AndAlso Work1.Substring(0, 2) <> "00" Then
                    Work2 = Work1
                End If
                Dt.Rows(i)("R_SSN") = Work2
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Runs the same query as Prepare1099Cap but merges the undecrypted rows into Dt2, which is
    ''' used only for totals. Merging clears _bVoid. Non-numeric ids jump straight to the end, so
    ''' they also skip the "98" check.
    ''' </summary>
    Public Sub Combined1099Cap(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            Dim strQuery As String

            If transId = "98" OrElse transId = "99" Then
                GoTo nextstart
            End If
            If Not IsWholeNumber(payerId) OrElse Not IsWholeNumber(payeeId) Then
                GoTo nextend
            End If


            'Open datatable
            strQuery = "select * from vwTEMP_IrsForm1099CapPerRecipientPerFiler "

            strQuery = strQuery & "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtWorking = _currMdiHostVm.GetDetails(strQuery)
            Dt2.Merge(DtWorking)
            _bVoid = False
            GoTo nextend
nextstart:
            If transId = "98" Then
                _bVoid = True
            End If
nextend:
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Appends a placeholder row to Dt with filler names, IsVoid True and ID_CLIENT "98". Errors
    ''' are only shown in a message box.
    ''' </summary>
    Private Sub CreateVoidRecord1099Cap(ByRef payerid As String)
        Try
            Dim VoidDr As DataRow
            VoidDr = Dt.NewRow()
            VoidDr("ACCT_NO") = "ZZZZZZZ"
            VoidDr("R_SSN") = "XTF"
            VoidDr("R_FNAME") = "ZZZ"
            VoidDr("R_LNAME") = "ZZZ"
            VoidDr("R_NAME2") = "ZZZ"
            VoidDr("ID_CLIENT") = "98"
            VoidDr("IsVoid") = True
            Dt.Rows.Add(VoidDr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Appends the void row first if one is armed. The totals row is added only when Dt2 has rows
    ''' and transid is "99"; every other case exits after the void step.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        Dim TotalDr As DataRow
        Dim StateTotal As String
        Dim AmtAggregateTotal As String
        Dim NumberofshareTotal As String
        Dim P_NAME1 As String
        Dim StateDt As DataTable
        If _bVoid = True Then
            CreateVoidRecord1099Cap(payerId)
        End If
        If Dt2.Rows.Count = 0 Then
            GoTo nextexit
        End If
        If transid = "98" Then
            GoTo nextexit
        End If
        If transid = "99" Then
            GoTo contprint
        Else
            GoTo nextexit
        End If

contprint:
        StateDt = Dt2.Copy()

        Try
            ' The payer name comes from the first collected row, so Dt2 is expected to hold one
            ' payer's rows.
            P_NAME1 = StateDt.Rows(0).Item("P_NAME").ToString
            StateTotal = StateDt.Rows.Count.ToString
            ' Compute returns DBNull when there is nothing to sum, and its ToString is "", hence
            ' the checks below. For example, AmtAggregate values of 100, 250 and 50 give "400",
            ' with StateTotal "3".
            AmtAggregateTotal = StateDt.Compute("SUM(AmtAggregate)", "").ToString
            NumberofshareTotal = StateDt.Compute("SUM(NumberOfShares)", "").ToString
            TotalDr = Dt.NewRow()

            TotalDr("P_NAME") = P_NAME1
            TotalDr("P_NAME2") = String.Empty
            ' Existing columns are reused to carry the label and the count into the report:
            ' FilerCity holds the text and Phone holds the count.
            TotalDr("FilerCity") = "Total number of recipients "
            TotalDr("Phone") = StateTotal
            If AmtAggregateTotal <> "" Then
                TotalDr("AmtAggregate") = AmtAggregateTotal
            End If
            If NumberofshareTotal <> "" Then
                TotalDr("NumberOfShares") = NumberofshareTotal
            End If

            TotalDr("IsVoid") = True
            TotalDr("R_SSN") = "XTF"
            TotalDr("PERSID") = "99999"
            TotalDr("ID_CLIENT") = "99"
            Dt.Rows.Add(TotalDr)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Dt2.Clear()
            StateDt.Clear()
        End Try
nextexit:
        'Do Nothing
    End Sub

#End Region

#Region "PRINTER"
    ''' <summary>
    ''' topmargin and bottommargin become the heights of the group header and footer sections, and
    ''' leftright becomes the left page margin. These strings are converted implicitly, so
    ''' non-numeric text throws and lands in the Catch block. The report is closed and disposed on
    ''' both paths, so the caller cannot reuse cr afterwards.
    ''' </summary>
    Public Sub Print1099CapPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
        'This Routine is used to print 1099-CAP
        'formatTwo is used to identify if user is using perforated format 2

        Try


            Dim NewPageMargin As PageMargins
            NewPageMargin = cr.PrintOptions.PageMargins

            Dim obj1 = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim obj2 = cr.ReportDefinition.Sections("GroupFooterSection1")

            obj1.Height = topmargin
            obj2.Height = bottommargin
            NewPageMargin.leftMargin = leftright

            cr.PrintOptions.PrinterName = GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(NewPageMargin)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' Dt goes into a fresh DataSet only long enough to bind it. It is removed again after
            ' printing because a DataTable can belong to only one DataSet, and the next print adds
            ' it again.
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))

            ' Passing 0, 0 prints every page, as the laser routine does.
            cr.PrintToPrinter(1, False, 0, 0)
            ' Clearing Dt here is what starts the next batch empty. Since Dt is Shared, this also
            ' empties it for every other instance.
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

    ''' <summary>
    ''' Same binding, print and cleanup sequence as the preprinted routine, but with the report's
    ''' own margins and section heights left unchanged.
    ''' </summary>
    Public Sub Print1099CapLaserGenerated(ByRef cr As ReportDocument)
        'This routine is used to laser generate 1099-CAP

        Try

            cr.PrintOptions.PrinterName = GetPrinterName()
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
            If _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try


    End Sub
#End Region


End Class
