' Lists W2 recipients for one filer, splits them by print status, and changes the finished flag on
' W2 rows. It also gathers W3 summary data through stored procedures and prints a W3 onto a
' preprinted form with a report document. The shared tables Dt, DtTax and DtTaxStates hold query
' results for every instance of the class. The Prepare methods fill Dt, and PrintW3Preprinted
' binds a copy of Dt and then clears it, so a Prepare call must come before each print. TaxIds
' come back encrypted and are decrypted before they are shown or printed, and most methods show
' exceptions in a message box rather than rethrowing them.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.Utilities
Imports System.ComponentModel
Imports DocumentFormat.OpenXml.Office2010.Word
Public Class PrintTaxW3
    Inherits _BaseVM
    ''' <summary>
    ''' Only the MdiHostVM constructor sets this, and GetFilers and PopulateRecipientsForPrinting
    ''' call through it, so those two need an instance built that way.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)

    Public Shared DtTaxStates As DataTable 'datatable for multi states
    ''' <summary>
    ''' Shared, so a Prepare call on one instance changes what a print on any other instance uses;
    ''' PrintW3Preprinted empties it after every attempt.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    Public Shared DtTax As DataTable 'datatable for single state
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Holds the per-state totals rows that PrepareW3ByFilerByState copies into the first row of
    ''' Dt.
    ''' </summary>
    Protected DtWorking As DataTable = New DataTable
    Protected Dt2 As DataTable = New DataTable
    Protected DtListbox As DataTable = New DataTable
    Protected DtNotPrintRecipients As DataTable = New DataTable
    Protected DtPrintedRecipients As DataTable = New DataTable
    Public StrWhere As String = "0"

    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An empty dictionary means no validation errors are reported for this view model.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Grab the list of filers on the UI
    ''' </summary>
    Public Function GetFilers() As String
        ' The query selects the Id of every filer in the context, and a FilerVm is built from each
        ' Id together with the host view model.
        Dim s As IQueryable(Of Int32) = From f In _Context.Filers Select f.Id

        ' Clearing first keeps repeated calls from adding the same filers twice.
        Filers.Clear()
        If s.Any() Then
            For Each fId As Int32 In s
                Filers.Add(New FilerVm(_currMdiHostVm, fId))
            Next
        Else
            ' The caller gets this message when the table has no filers and an empty string
            ' otherwise, so an empty result means success.
            Return "There are no filers/payers"
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Fills the top list with recipients whose W2 row has IsPrinted = 0 and the bottom list with
    ''' those whose row has IsPrinted = 1, both for filer id and with the same state and
    ''' filing-method filters. Each list's Value is the recipient Id.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Int32, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByRef searchtext As String, ByRef statecode As String, ByRef methodFiling As String, ByRef searchtop As Boolean) As String
        Try
            Dim strsql As String
            Dim strFormDataTable As String = String.Empty
            Dim orderby As String = String.Empty
            Dim spacer As String
            spacer = New String(" "c, 100)
            ' "Select Sort Option" and "TIN" both order by TaxId. Any other value leaves orderby
            ' empty, so no ORDER BY is appended.
            If sorting = "Select Sort Option" Then
                orderby = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                orderby = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                orderby = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                orderby = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                orderby = "ORDER BY bus.EntityName2"
            End If
            strFormDataTable = "IrsFormDataW2"

            If strFormDataTable <> String.Empty Then

                ' The display text is the TaxId, " - ", last, first and middle name (null parts
                ' become empty), 100 spaces, then the W2 ClientId. For example, this gives TaxId -
                ' Doe John A followed by 100 spaces and the ClientId.
                strsql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & spacer & "' || " & strFormDataTable & ".ClientId as TaxIdAndEntityName " & " From BusinessEntity bus, Recipient recip, " & strFormDataTable & " where recip.RecipientEntityId = bus.Id And " &
                    strFormDataTable & ".RecipientId = recip.Id  And " & strFormDataTable & ".IsPrinted = 0 and recip.FilerId = " &
                    id

                If statecode <> String.Empty Then
                    ' The state filter is applied only when the code is exactly two characters
                    ' long, and it matches either state column. Quotes are doubled so a quote
                    ' stays inside the SQL string literal.
                    If Len(statecode) = 2 Then
                        strsql = strsql & " AND (StateCode1 = '" & Replace(statecode, "'", "''") & "' Or StateCode2 = '" & Replace(statecode, "'", "''") & "')"
                    End If
                End If
                ' Any value other than "Paper" or "E-File" adds no IsEfile condition, so both
                ' kinds are listed.
                If methodFiling = "Paper" Then
                    strsql = strsql & " AND IsEfile = 0"
                ElseIf methodFiling = "E-File" Then
                    strsql = strsql & " AND IsEfile = 1"
                End If
                strsql = strsql & " " & orderby
                DtNotPrintRecipients = _currMdiHostVm.GetDetails(strsql)

                For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                    ' The code takes the first 24 characters of the display text to be the stored
                    ' TaxId and swaps in its decrypted form. A shorter text makes Substring throw,
                    ' which ends the whole method at the message box.
                    Dim TaxIdAndEntityName24 = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                    Dim TIN = DataEncryption.Decrypt(TaxIdAndEntityName24)

                    DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") =
                        DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(TaxIdAndEntityName24, TIN)
                Next

                Dim myDataSet =
                        New DataSet
                ' Both result tables go into one DataSet, so the bottom list binds to Tables(1)
                ' after the printed table is added below.
                myDataSet.Tables.Add(DtNotPrintRecipients)
                Dim yourBindingSource As New BindingSource
                yourBindingSource.DataSource =
                        myDataSet.Tables(0)
                lstTop.ValueMember = "Id"
                lstTop.DisplayMember = "TaxIdAndEntityName"
                lstTop.DataSource = yourBindingSource
                ' Setting -1 after binding leaves no recipient selected in place of the first row.
                lstTop.SelectedIndex = -1

                ' This is the same query with IsPrinted = 1, and the same state, filing and order
                ' clauses are added to it.
                strsql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & spacer & "' || " & strFormDataTable & ".ClientId as TaxIdAndEntityName " &
                         " From BusinessEntity bus, Recipient recip, " & strFormDataTable & " where recip.RecipientEntityId = bus.Id And  " & strFormDataTable & ".RecipientId = recip.Id  And " & strFormDataTable & ".IsPrinted = 1 and recip.FilerId = " &
                         id
                If statecode <> String.Empty Then
                    If Len(statecode) = 2 Then
                        strsql = strsql & " AND (StateCode1 = '" & Replace(statecode, "'", "''") & "' Or StateCode2 = '" & Replace(statecode, "'", "''") & "')"
                    End If
                End If
                If methodFiling = "Paper" Then
                    strsql = strsql & " AND IsEfile = 0"
                ElseIf methodFiling = "E-File" Then
                    strsql = strsql & " AND IsEfile = 1"
                End If
                strsql = strsql & " " & orderby

                DtPrintedRecipients = _currMdiHostVm.GetDetails(strsql)

                For i = 0 To DtPrintedRecipients.Rows.Count - 1
                    Dim TaxIdAndEntityName24 = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                    Dim TIN = DataEncryption.Decrypt(TaxIdAndEntityName24)

                    DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") =
                        DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(TaxIdAndEntityName24, TIN)
                Next
                myDataSet.Tables.Add(DtPrintedRecipients)

                Dim yourBindingSource2 As New BindingSource
                yourBindingSource2.DataSource =
                        myDataSet.Tables(1)
                lstbottom.ValueMember = "Id"
                lstbottom.DisplayMember = "TaxIdAndEntityName"
                lstbottom.DataSource = yourBindingSource2
                lstbottom.SelectedIndex = -1
                ' The search text filters only the printed list, and only when searchtop is False.
                ' The match is a substring match on the decrypted display text, so a TIN fragment
                ' or a name can be found. The top list is never filtered here.
                If searchtext <> "Search for Recipient" Then
                    If searchtop = False Then
                        yourBindingSource2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                    Else
                        yourBindingSource2.RemoveFilter()
                    End If
                Else
                    yourBindingSource2.RemoveFilter()
                End If
                ' The SQL ORDER BY sorts on the stored encrypted TaxId. Sorting the display
                ' text here orders both lists by the decrypted TIN that now leads each
                ' row.
                If sorting = "TIN" Then
                    yourBindingSource.Sort = "TaxIdAndEntityName ASC"
                    yourBindingSource2.Sort = "TaxIdAndEntityName ASC"
                End If

            End If
        Catch ex As Exception
            ' Errors are shown and not rethrown, and the function returns Nothing on every path,
            ' so callers can't use its result to tell success from failure.
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Convert finished W2 to unfinished
    ''' </summary>
    Public Sub RevertW2ToUnFinished()

        Try
            ' Without a WHERE clause this marks every W2 row of every filer as unfinished. Any
            ' exception is shown, and the caller gets no result.
            Dim qrystring As String = "Update IrsFormDataW2 SET IsFinished = 'False'"
            DBUtils.ExecuteLongQuery(DBConnString, qrystring)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Convert unfinished W2 to finished
    ''' </summary>
    Public Sub ConvertListOfFinishedW2(ByRef recipientId As String, ByRef transId As String)

        Try
            ' A non-numeric recipientId makes CLng throw. That exception is shown like any
            ' other, and no row changes.
            Dim qrystring As String = "Update IrsFormDataW2 SET IsFinished = 'True' " &
                                      "WHERE RecipientId = " & CLng(recipientId) & " AND ClientId = '" & Replace(transId, "'", "''") & "'"
            ' Only rows that match both the recipient and the W2 ClientId are marked finished.
            DBUtils.ExecuteLongQuery(DBConnString, qrystring)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Sub ConvertAllW2ToFinished()

        Try
            ' With no WHERE clause, every W2 row of every filer is marked finished.
            Dim qrystring As String = "Update IrsFormDataW2 SET IsFinished = 'True'"
            DBUtils.ExecuteLongQuery(DBConnString, qrystring)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Retrieve tax data based on filer
    ''' </summary>
    Public Sub PrepareW3ByFiler(ByRef payerId As String)

        Try
            ' The single @FilerId parameter is filled from the payerId string.
            Dim sqlParam = New SqlParameter(0) {}
            sqlParam(0) = New SqlClient.SqlParameter("@FilerId", payerId)
            Dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                        "GetW3TaxDataForPrinting", sqlParam).Tables(0)
            For i = 0 To Dt.Rows.Count - 1
                ' TaxId is decrypted in place, so the report gets readable TINs.
                Dim TIN = DataEncryption.Decrypt(Dt.Rows(i)("TaxId").ToString)
                Dt.Rows(i)("TaxId") = TIN
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Retrieve tax data based on filer and also state
    ''' </summary>
    Public Sub PrepareW3ByFilerByState(ByRef payerId As String, ByRef statecode As String, ByRef stateid As String)

        Try
            ' The same three parameters feed both the tax-data procedure and the per-state totals
            ' procedure below.
            Dim sqlParam = New SqlParameter(2) {}
            sqlParam(0) = New SqlClient.SqlParameter("@FilerId", payerId)
            sqlParam(1) = New SqlClient.SqlParameter("@StateCode", statecode)
            sqlParam(2) = New SqlClient.SqlParameter("@StateId", stateid)
            Dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                        "GetW3TaxDataByFilerByStateForPrinting", sqlParam).Tables(0)
            For i = 0 To Dt.Rows.Count - 1
                Dim TIN = DataEncryption.Decrypt(Dt.Rows(i)("TaxId").ToString)
                Dt.Rows(i)("TaxId") = TIN
            Next

            'now to gather totals by state so the W3 aggregated data can be updated
            Dim ds As DataSet =
                    DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3TaxStatesForPrinting",
                                           sqlParam)
            ' Each totals row overwrites the sums in the first row of Dt. When several rows come
            ' back, the last non-empty value for each column wins: wages totals of 1000 and then
            ' 2500 leave SumStateWages at "2500".
            DtWorking = ds.Tables(0)
            For Each row As DataRow In DtWorking.Rows
                Dim sumstatewages As String = row("StateWagesTotal").ToString
                ' A DBNull total turns into an empty string, so that sum keeps the value the first
                ' procedure gave.
                If Not String.IsNullOrEmpty(sumstatewages) Then
                    ' If the first procedure returned no rows, Rows(0) throws and the message box
                    ' shows the error.
                    Dt.Rows(0)("SumStateWages") = sumstatewages
                End If

                Dim sumstateincome As String = row("StateIncomeTotal").ToString
                If Not String.IsNullOrEmpty(sumstateincome) Then
                    Dt.Rows(0)("SumStateIncome") = sumstateincome
                End If
                Dim sumlocalwages As String = row("LocalWagesTotal").ToString
                If Not String.IsNullOrEmpty(sumlocalwages) Then
                    Dt.Rows(0)("SumLocalWages") = sumlocalwages
                End If

                Dim sumlocalincome As String = row("LocalIncomeTotal").ToString
                If Not String.IsNullOrEmpty(sumlocalincome) Then
                    Dt.Rows(0)("SumLocalIncome") = sumlocalincome
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Function RetrieveTaxData(ByRef FilerId As Int32, ByRef NotEfileFiling As Int32) As DataTable
        Try
            Dim sqlParam = New SqlParameter(1) {}
            sqlParam(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            sqlParam(1) = New SqlClient.SqlParameter("@IsNotEfile", NotEfileFiling)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3TaxDataByFiler",
                                           sqlParam).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Like RetrieveTaxData but also limited by state code and state id. The result is stored in
    ''' the same shared DtTax, so it replaces any earlier single-state data.
    ''' </summary>
    Public Function RetrieveTaxDataByState(ByRef filerId As Int32, ByRef statecode As String, ByRef stateid As String,
                                           ByRef notEfileFiling As Int32) As DataTable
        Try
            Dim sqlParam = New SqlParameter(3) {}
            sqlParam(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            sqlParam(1) = New SqlClient.SqlParameter("@StateCode", statecode)
            sqlParam(2) = New SqlClient.SqlParameter("@Stateid", stateid)
            sqlParam(3) = New SqlClient.SqlParameter("@IsNotEfile", notEfileFiling)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                           "GetW3TaxDataByFilerByState", sqlParam).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' With no return type declared, this returns Object: the shared multi-state table, or Nothing
    ''' after an error.
    ''' </summary>
    Public Function RetrieveTaxStates(ByRef filerId As Int32, ByRef notEfileFiling As Int32)
        Try
            Dim sqlParam = New SqlParameter(1) {}
            sqlParam(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            sqlParam(1) = New SqlClient.SqlParameter("@IsNotEfile", notEfileFiling)
            DtTaxStates =
                DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3TaxStatesByFiler",
                                       sqlParam).Tables(0)
            Return DtTaxStates
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    Public Sub PrintW3Preprinted(ByRef cr As Global.CrystalDecisions.CrystalReports.Engine.ReportDocument,
                                 ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        Try
            Dim marginset As PageMargins = cr.PrintOptions.PageMargins
            ' CType throws on non-numeric margin text, and the catch then clears Dt before showing
            ' the error.
            marginset.topMargin = CType(topmargin, Integer)
            marginset.bottomMargin = CType(bottommargin, Integer)
            ' leftright sets both the left and the right margin.
            marginset.leftMargin = CType(leftright, Integer)
            marginset.rightMargin = CType(leftright, Integer)
            ' The printer comes from PrintTaxForms, so this form prints on the same printer that
            ' class reports.
            cr.PrintOptions.PrinterName =
                PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(marginset)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' The report binds to a copy, so clearing Dt afterward doesn't empty the data the
            ' report was given.
            _dataset1.Tables.Add(Dt.Copy())
            cr.SetDataSource(_dataset1.Tables(0))
            ' One copy, not collated, pages 1 through 1, so only the first page is printed.
            cr.PrintToPrinter(1, False, 1, 1)
            ' Dt is emptied after each print, so printing again needs another Prepare call first.
            Dt.Clear()
            _dataset1.Tables.Clear()
        Catch ex As Exception
            ' Dt is cleared on failure too, so a failed print also needs another Prepare call
            ' before retrying.
            Dt.Clear()
            If _dataset1 IsNot Nothing Then
                _dataset1.Tables.Clear()
            End If
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
