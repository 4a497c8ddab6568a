' Prepares and prints 1096 summary data for the filers reached through the inherited _Context and
' database connection. PopulateRecipientsForPrinting fills two list boxes with a filer's
' recipients from one form table, split into not-yet-printed and printed rows, and decrypts the
' TaxId at the start of each display line. The Convert and Revert methods set IsVoid on a form
' table. Prepare1096ByFiler or Prepare1096ByMethod load the shared Dt table with decrypted TaxIds,
' and Print1096Preprinted must run after one of them, because it prints a copy of Dt and then
' clears it. Most methods catch exceptions and show them in a message box instead of rethrowing.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Math
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Public Class PrintTax1096
    Inherits _BaseVM


    ''' <summary>
    ''' Only the MdiHostVM constructor sets this. GetFilers and PopulateRecipientsForPrinting both
    ''' use it, so on an instance built with another constructor each FilerVm receives Nothing, and
    ''' the GetDetails call throws and is reported.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared across all instances. Either Prepare method fills it, and Print1096Preprinted
    ''' consumes and clears it, so a Prepare call on one instance changes what another instance
    ''' prints.
    ''' </summary>
    Public Shared Dt As New DataTable
    Public Shared DtTaxStates As DataTable
    Public Shared DtTax As DataTable
    Dim _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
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
    ''' <summary>
    ''' No validation rules apply here, and the empty dictionary means no errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Rebuilds Filers from every filer Id in the context. It returns an error text when there are
    ''' none, with Filers left empty, and an empty string on success, so callers test for an empty
    ''' result.
    ''' </summary>
    Public Overloads Function GetFilers() As String
        Dim q = (From f In _Context.Filers Select f.Id)
        Filers.Clear()


        If Not q.Any Then
            Return "There are no filers/payers"

        End If

        For Each r In q
            Filers.Add(New FilerVm(_currMdiHostVm, r))
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds two near-identical queries over the form table named by taxform, joined to Recipient
    ''' and BusinessEntity and limited to filer id. Rows with IsPrinted = 0 go to lstTop and rows
    ''' with IsPrinted = 1 go to lstbottom. Any failure, including a display text shorter than 24
    ''' characters, is shown in a message box, and the lists keep whatever state they had reached.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByRef searchtext As String,
                                              ByRef statecode As String, ByRef methodFiling As String) As String
        Try
            Dim strSql1 As String
            Dim strTaxform As String = String.Empty
            Dim strSorting As String = String.Empty
            Dim spaces As String
            ' 100 spaces separate the name part of each display line from the ClientId, which is
            ' appended last.
            spaces = New String(" ", 100)
            ' For example, 'Last Name' gives ORDER BY bus.PersNameLast. 'Select Sort Option'
            ' behaves like 'TIN'. Any value not listed leaves strSorting empty, so the query has
            ' no ORDER BY.
            If sorting = "Select Sort Option" Then
                strSorting = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strSorting = "ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                strSorting = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strSorting = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strSorting = "ORDER BY bus.EntityName2"
            End If

            strTaxform = taxform


            ' Without a form table name the query cannot be built, so Exit Try skips both lists
            ' and leaves them unchanged.
            If strTaxform = String.Empty Then Exit Try
            strSql1 = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" + spaces + "' ||" +
                   " " & strTaxform & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strTaxform & " where recip.RecipientEntityId = bus.Id And " & strTaxform & ".RecipientId = " +
                   "recip.Id " & " And " & strTaxform & ".IsPrinted = 0 and recip.FilerId = " & id


            ' A state filter is added only for a real code; an empty value, the 'State'
            ' placeholder and 'X' all mean every state. Quotes are doubled so a code stays one SQL
            ' literal, and a match on either StateCode1 or StateCode2 counts.
            If statecode <> String.Empty Then
                If statecode <> "State" Then
                    If statecode <> "X" Then
                        strSql1 = strSql1 & " AND (StateCode1 = '" & Replace(statecode, "'", "''") & "'" & " Or " & "StateCode2 = '" & Replace(statecode, "'", "''") & "')"

                    End If

                End If

            End If
            ' 'Paper' keeps IsEfile = 0 rows and 'E-File' keeps IsEfile = 1 rows. Any other value
            ' adds no filter, so both kinds are listed.
            If methodFiling = "Paper" Then
                strSql1 = strSql1 + " AND IsEfile = 0"
            Else
                If methodFiling = "E-File" Then
                    strSql1 = strSql1 + " AND IsEfile = 1"
                End If
            End If
            strSql1 = strSql1 & " " & strSorting
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql1)
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The first 24 characters of the display text are taken as the encrypted TaxId.
                ' Replace then swaps every occurrence of that text for the decrypted value and
                ' leaves the names and ClientId as they are.
                Dim encryptedSsn As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim ssnOut = DataEncryption.Decrypt(encryptedSsn)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(encryptedSsn, ssnOut)

            Next

            Dim dataSet As New DataSet
            dataSet.Tables.Add(DtNotPrintRecipients)
            Dim bindingSource1 As New BindingSource()
            bindingSource1.DataSource = dataSet.Tables(0)
            ' The SQL sorts the encrypted TaxId, so TIN order is applied on the decrypted text.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then bindingSource1.Sort = "TaxIdAndEntityName ASC"
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingSource1
            ' Clearing the selection after binding means no recipient starts out selected.
            lstTop.SelectedIndex = -1

            Dim strSqlx As String
            ' This is the same query as strSql1 but with IsPrinted = 1. The state and method
            ' filters below repeat the ones above and must stay in step with them.
            strSqlx = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" + spaces + "' ||" +
                      " " & strTaxform & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strTaxform & " where recip.RecipientEntityId = bus.Id And  " & strTaxform & ".RecipientId = " +
                      "recip.Id " & " And " & strTaxform & ".IsPrinted = 1 and recip.FilerId = " & id


            If statecode <> String.Empty Then
                If statecode <> "State" Then
                    If statecode <> "X" Then
                        strSqlx = strSqlx & " AND (StateCode1 = '" & Replace(statecode, "'", "''") & "'" & " Or " & "StateCode2 = '" & Replace(statecode, "'", "''") & "')"
                    End If
                End If
            End If
            If methodFiling = "Paper" Then
                strSqlx = strSqlx + " AND IsEfile = 0"
            Else
                If methodFiling = "E-File" Then
                    strSqlx = strSqlx + " AND IsEfile = 1"
                End If
            End If
            strSqlx = strSqlx & " " & strSorting

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSqlx)


            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encryptedSsn As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim ssnOut = DataEncryption.Decrypt(encryptedSsn)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(encryptedSsn, ssnOut)

            Next

            ' The list box binds to a DataTable through its DefaultView, so this sort gives
            ' lstbottom the same decrypted-text order that bindingSource1 gives lstTop.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then DtPrintedRecipients.DefaultView.Sort = "TaxIdAndEntityName ASC"
            ' The bottom list is rebound on every call, so an empty result clears its earlier
            ' contents.
            If DtPrintedRecipients.Rows.Count > 0 Then
                lstbottom.DisplayMember = "TaxIdAndEntityName"
                lstbottom.ValueMember = "Id"
                lstbottom.DataSource = DtPrintedRecipients
                lstbottom.SelectedIndex = -1
            Else
                lstbottom.DataSource = DtPrintedRecipients
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets IsVoid to 'True' on every row of the named form table, with no filer or recipient
    ''' condition.
    ''' </summary>
    Public Sub RevertTaxFormToUnFinished(ByRef taxform As String)
        Dim strSql As String
        Try

            strSql = "Update " & taxform & " SET IsVoid = 'True'"
            DBUtils.ExecuteLongQuery(DBConnString, strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Marks one recipient's form finished (IsVoid = 'False') for the given ClientId. A
    ''' non-numeric recipientId throws in CLng and is reported, so nothing is updated.
    ''' </summary>
    Public Sub ConvertListOfFinishedTaxForm(ByRef taxform As String, ByRef recipientId As String, ByRef transId As String)
        Dim strSql As String
        Try
            strSql = "Update " & taxform & " SET IsVoid = 'False' WHERE RecipientId = " & CLng(recipientId) & " AND ClientId = '" & Replace(transId, "'", "''") & "'"
            DBUtils.ExecuteLongQuery(DBConnString, strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same whole-table update as RevertTaxFormToUnFinished but with IsVoid = 'False'.
    ''' ConvertListOfFinishedTaxForm is the per-recipient form of this update.
    ''' </summary>
    Public Sub ConvertAllToFinished(ByRef taxform As String)
        Dim strSql As String
        Try
            strSql = "Update " & taxform & " SET IsVoid = 'False'"
            DBUtils.ExecuteLongQuery(DBConnString, strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub Prepare1096ByFiler(ByRef payerId As String, ByRef taxform As String, ByRef isCorrected As Integer)
        Try
            Dim storedProcedure As String = "Get1096DataForPrinting"
            Dim sqlParameters As SqlParameter() = New SqlParameter(2) {}
            sqlParameters(0) = New SqlParameter("@FilerId", payerId)
            sqlParameters(1) = New SqlParameter("@FormType", taxform)
            sqlParameters(2) = New SqlParameter("@Corrected", isCorrected)
            Dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, storedProcedure, sqlParameters).Tables(0)

            For i As Integer = 0 To Dt.Rows.Count - 1
                ' TaxId comes back encrypted and is decrypted in place so the report gets readable
                ' values. A failure part way through leaves the earlier rows decrypted and the
                ' later rows not.
                Dt.Rows(i)("TaxId") = DataEncryption.Decrypt(Dt.Rows(i)("TaxId").ToString)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Sub Prepare1096ByMethod(ByRef payerId As String, ByRef taxform As String, ByRef isEfiled As Integer, ByRef isCorrected As Integer)
        Try

            Dim storedProcedure As String = "Get1096DataByMethodForPrinting"

            Dim sqlParameters As SqlParameter() = New SqlParameter(3) {}
            sqlParameters(0) = New SqlParameter("@FilerId", payerId)
            sqlParameters(1) = New SqlParameter("@FormType", taxform)
            sqlParameters(2) = New SqlParameter("@GetFormType", isEfiled)
            sqlParameters(3) = New SqlParameter("@Corrected", isCorrected)
            Dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, storedProcedure, sqlParameters).Tables(0)

            For i As Integer = 0 To Dt.Rows.Count - 1
                Dt.Rows(i)("TaxId") = DataEncryption.Decrypt(Dt.Rows(i)("TaxId").ToString)
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Public Function RetrieveTaxData(ByRef taxform As String, ByRef filerId As Integer, ByRef isCorrect As Boolean, ByRef notEfileFiling As Integer) As DataTable
        Try

            Dim sqlParameterAll As SqlParameter() = New SqlParameter(3) {}
            Dim sqlParameterFiedBy As SqlParameter() = New SqlParameter(4) {}
            Dim isEfiled As Integer
            Dim isCorrected As Integer

            ' isCorrect maps to @Corrected as 0 for False and 1 for True.
            If isCorrect = False Then
                isCorrected = 0

            Else
                isCorrected = 1
            End If

            ' The values 0, 1 and 2 pass through unchanged. Any other value leaves isEfiled at its
            ' default of 0, so 5, for example, queries Get1096DataByMethod with @GetFormType = 0.
            If notEfileFiling = 1 Then
                isEfiled = 1
            End If
            If notEfileFiling = 0 Then
                isEfiled = 0
            End If
            If notEfileFiling = 2 Then
                isEfiled = 2
            End If
            sqlParameterAll(0) = New SqlParameter("@FilerId", filerId)
            sqlParameterAll(1) = New SqlParameter("@FormType", taxform)
            sqlParameterAll(2) = New SqlParameter("@Corrected", isCorrected)

            sqlParameterFiedBy(0) = New SqlParameter("@FilerId", filerId)
            sqlParameterFiedBy(1) = New SqlParameter("@FormType", taxform)
            sqlParameterFiedBy(2) = New SqlParameter("@GetFormType", isEfiled)
            sqlParameterFiedBy(3) = New SqlParameter("@Corrected", isCorrected)

            Dim ds As DataSet
            If notEfileFiling <> 2 Then
                ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "Get1096DataByMethod", sqlParameterFiedBy)

            Else
                ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "Get1096DataForAll", sqlParameterAll)
            End If

            DtTax = ds.Tables(0)

            Return DtTax


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Prints Dt on a preprinted form with the given margins, using the printer from
    ''' PrintTaxForms.GetPrinterName. Prepare1096ByFiler or Prepare1096ByMethod must run first. Dt
    ''' is cleared afterwards whether or not printing succeeds, so a second print needs a new
    ''' Prepare call.
    ''' </summary>
    Public Sub Print1096Preprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        Dim Pm As PageMargins
        Try
            Pm = cr.PrintOptions.PageMargins
            ' The margin strings convert implicitly to the integer margin fields, so a non-numeric
            ' value throws and is reported.
            Pm.topMargin = topmargin
            Pm.bottomMargin = bottommargin
            Pm.leftMargin = leftright
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            ' PageMargins is a structure, so the edited copy Pm takes effect only when it is
            ' passed back through ApplyPageMargins.
            cr.PrintOptions.ApplyPageMargins(Pm)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' Dt is a shared table and a DataTable can belong to only one DataSet, so a copy is
            ' added, and Dt can be cleared below without touching the bound data.
            _dataset1.Tables.Add(Dt.Copy)
            cr.SetDataSource(_dataset1.Tables(0))
            ' The arguments ask for one copy, uncollated, from page 1 to page 1, so only the first
            ' page of the report is printed.
            cr.PrintToPrinter(1, False, 1, 1)
            Dt.Clear()
            _dataset1.Tables.Clear()

        Catch ex As Exception
            ' Clearing here as well means a failed print also discards the prepared data.
            ' _dataset1 may still be Nothing if the failure came before it was created.
            Dt.Clear()
            If _dataset1 IsNot Nothing Then
                _dataset1.Tables.Clear()
            End If
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
