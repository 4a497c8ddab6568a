' Lists a filer's W-2c correction records, marks them printed or unprinted, and prints chosen ones
' on a preprinted form through a Crystal report. PopulateRecipientsForPrinting queries
' IrsFormDataW2C through the MDI host view model and binds unprinted records to one list box and
' printed records to another, decrypting the TIN at the front of each display string.
' SetPrintedW2C and SetNotPrintedW2C flip IsPrinted, which moves a record to the other list the
' next time the lists are populated. PrepareW2C must be called once per record before
' PrintW2cPreprinted, because it queues decrypted view rows in the Shared PendingPrintTable that
' the print step consumes and then empties.
Imports System.Data.SqlClient
Imports LanraNix.Utilities.DBUtils
Imports LanraNix.Utilities.DataEncryption
Imports System.IO
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Model
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class PrintTaxW2C
    Inherits _BaseVM

    ''' <summary>
    ''' Set only by the MdiHostVM constructor; GetFilers, the populate, flag and prepare methods all
    ''' call through it, so an instance built another way raises NullReferenceException there.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared, so rows queued by any instance are printed and cleared by whichever instance prints
    ''' next.
    ''' </summary>
    Public Shared PendingPrintTable As New DataTable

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
    ''' Rebuilds Filers from scratch on each call, clearing first so repeated calls do not duplicate
    ''' entries; returns an empty string on success or a message when the context has no filers.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = (From f In _Context.Filers Select f.Id)
        Filers.Clear()
        If Not filerIds.Any Then Return "There are no filers/payers"
        For Each filerId As Integer In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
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
    Protected DtWorking As New DataTable
    Protected ExtraTable As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Errors are shown in a message box and not returned; the function has no Return, so callers
    ''' always receive Nothing.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As System.Windows.Forms.ListBox,
                                                  ByRef lstbottom As System.Windows.Forms.ListBox, ByRef taxform As String,
                                                  ByRef sorting As String, ByRef searchtext As String,
                                                  ByRef yearCorrected As String, ByRef methodFiling As String, ByRef searchtop As Boolean) As String
        Try
            Dim searchRec As String
            Dim space As String
            Dim formTable As String = String.Empty
            Dim sorted As String = String.Empty
            space = New String(" "c, 100)
            ' "Select Sort Option" falls back to the TIN order; any other unmatched text leaves
            ' sorted empty, so the query gets no ORDER BY.
            If sorting = "Select Sort Option" Then
                sorted = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                sorted = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                sorted = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                sorted = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                sorted = "ORDER BY bus.EntityName2"
            End If

            formTable = "IrsFormDataW2C"
            If formTable = String.Empty Then Exit Function
            ' In SQL, '||' with a NULL gives NULL, and only Corr_MI is wrapped in ifnull. A
            ' missing corrected SSN or name makes RecipientTaxIdAndEntityName NULL.
            searchRec = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  " &
                    "IFNULL(bus.PersNameMiddle, '') || '" & space & "' || " & formTable & ".ClientId as TaxIdAndEntityName , " &
                    formTable & ".Corr_SSN  || ' - ' || " & formTable & ".Corr_LastName  || ' ' ||" & formTable & ".Corr_FirstName  || ' ' || " &
                    "ifnull(" & formTable & ".Corr_MI,'') || '" & space & "' || " & formTable & ".ClientId as RecipientTaxIdAndEntityName  " &
                    " From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id " &
                    "And " & formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 0 and recip.FilerId = " & id

            ' Only a value exactly four characters long filters the year; "20" or "2021-22" is
            ' ignored and every year is listed.
            If yearCorrected <> String.Empty Then
                If Len(yearCorrected) = 4 Then searchRec = searchRec & " AND (yearCorrected = '" & Replace(yearCorrected, "'", "''") & "')"
            End If

            ' Any value other than "Paper" or "E-File" adds no IsEfile condition, so both filing
            ' methods are listed.
            If methodFiling = "Paper" Then
                searchRec = searchRec & " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                searchRec = searchRec & " AND IsEfile = 1"
            End If

            searchRec = searchRec & " " & sorted
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(searchRec)

            ' A NULL corrected text arrives as DBNull, whose ToString is empty, so the original
            ' entity text is kept. The first 24 characters are taken as the encrypted TIN, and
            ' Replace swaps every occurrence of them for the decrypted value. A display string
            ' shorter than 24 characters makes Substring throw, which ends the whole method in the
            ' Catch.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                If Not String.IsNullOrEmpty(DtNotPrintRecipients.Rows(i)("RecipientTaxIdAndEntityName").ToString) Then DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("RecipientTaxIdAndEntityName").ToString
                Dim SSN As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim getSSN = Decrypt(SSN)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(SSN, getSSN)
            Next
            ' Tables are indexed in the order they are added, so Tables(0) is the unprinted list
            ' and Tables(1) the printed list.
            Dim ds As New DataSet
            ds.Tables.Add(DtNotPrintRecipients)

            Dim BS1 = New BindingSource()
            BS1.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = BS1
            ' Clears the default first-row selection so nothing is preselected after binding.
            lstTop.SelectedIndex = -1

            ' Same query as above, except that it selects rows with IsPrinted = 1.
            searchRec = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  " &
                     "IFNULL(bus.PersNameMiddle, '') || '" & space & "' || " & formTable & ".ClientId as TaxIdAndEntityName , " &
                     formTable & ".Corr_SSN  || ' - ' || " & formTable & ".Corr_LastName  || ' ' ||" & formTable & ".Corr_FirstName  || ' ' || " &
                     "ifnull(" & formTable & ".Corr_MI,'') || '" & space & "' || " & formTable & ".ClientId as RecipientTaxIdAndEntityName  " &
                     " From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id " &
                     "And  " & formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & id

            If yearCorrected <> String.Empty Then
                If Len(yearCorrected) = 4 Then searchRec = searchRec & " AND (yearCorrected = '" & Replace(yearCorrected, "'", "''") & "')"
            End If

            If methodFiling = "Paper" Then
                searchRec = searchRec & " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                searchRec = searchRec & " AND IsEfile = 1"
            End If

            searchRec = searchRec & " " & sorted
            DtPrintedRecipients = _currMdiHostVm.GetDetails(searchRec)
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                If Not String.IsNullOrEmpty(DtPrintedRecipients.Rows(i)("RecipientTaxIdAndEntityName").ToString) Then DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("RecipientTaxIdAndEntityName").ToString
                Dim SSN As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim getSSN = Decrypt(SSN)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(SSN, getSSN)
            Next
            ds.Tables.Add(DtPrintedRecipients)

            Dim BS As New BindingSource()
            BS.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = BS
            lstbottom.SelectedIndex = -1

            ' Only the bottom (printed) list is filtered, and only when searchtop is False and the
            ' box holds more than its placeholder. Single quotes are doubled for the filter
            ' expression, and the % wildcards make "Smith" match anywhere in the string, including
            ' the ClientId after the padding.
            If searchtext <> "Search for Recipient" AndAlso Not searchtop Then
                BS.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                BS.RemoveFilter()
            End If

            ' Sorts by the display string, which starts with the decrypted TIN. The order
            ' therefore follows the clear value, not the stored TaxId, in both lists.
            If sorting = "TIN" Then
                BS1.Sort = "TaxIdAndEntityName ASC"
                BS.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Identifies one form row by RecipientId and ClientId, both forced through ToSqlInteger; a
    ''' non-numeric argument throws ArgumentException, which is caught and returned as text. On
    ''' success nothing is returned, so the caller sees Nothing.
    ''' </summary>
    Public Function SetPrintedW2C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSQLString As String
            strSQLString = "UPDATE IrsFormDataW2C SET IsPrinted = 1 "
            strSQLString = strSQLString & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(strSQLString)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reverse of SetPrintedW2C with the same key and error handling; the record returns to the top
    ''' list on the next populate.
    ''' </summary>
    Public Function SetNotPrintedW2C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSQLString As String
            strSQLString = "UPDATE IrsFormDataW2C SET IsPrinted = 0 "
            strSQLString = strSQLString & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(strSQLString)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' ClientID is compared here as quoted text with quotes doubled, while payerId and payeeId go
    ''' through ToSqlInteger and throw on non-numeric input.
    ''' </summary>
    Public Sub PrepareW2C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim selectcommand1 As String = "select * from vwTEMP_IrsFormW2CPerRecipientPerFiler "
            selectcommand1 = selectcommand1 & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ClientID = '" & Replace(transId, "'", "''") & "'"

            DtListbox = _currMdiHostVm.GetDetails(selectcommand1)

            For i As Integer = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(i)("R_SSN") = Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                DtListbox.Rows(i)("FEDERALID") = Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)

                ' A clear SSN written as 123-45-6789 is 11 characters, so it fails the length test
                ' and is left as is; only longer, encrypted values are decrypted.
                If Not String.IsNullOrEmpty(DtListbox.Rows(i)("ReportedSSN").ToString) And DtListbox.Rows(i)("ReportedSSN").ToString.Length > 11 Then DtListbox.Rows(i)("ReportedSSN") = Decrypt(DtListbox.Rows(i)("ReportedSSN").ToString)
            Next
            ' Merge appends the rows to the shared queue unless the tables carry a primary key, so
            ' preparing the same record twice can queue it twice.
            PendingPrintTable.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other queries, this one calls the stored procedure directly on DBConnString. The
    ''' result is kept in the Shared DtTaxYear and also returned; on error a message is shown and
    ''' Nothing is returned.
    ''' </summary>
    Public Function RetrieveTaxYear(ByRef filerId As Integer, ByRef notEfileFiling As Integer)
        Try
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@FilerId", filerId)
            params(1) = New SqlParameter("@IsEfile", notEfileFiling)

            DtTaxYear = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW2CTaxYearByFiler", params).Tables(0)
            Return DtTaxYear
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Shared DtTaxYear, TaxTable As DataTable

    ''' <summary>
    ''' Trims, then accepts only an optional leading sign and digits. " -42 " becomes "-42", while
    ''' "4.5", "1,000", "" and Nothing throw. The result holds only digits and an optional minus
    ''' sign, so it can be placed in the SQL text without quotes.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Dim number As Decimal
        If value Is Nothing OrElse Not Decimal.TryParse(value.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, number) Then
            Throw New ArgumentException("Value must be a whole number.")
        End If
        Return number.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The margin strings are converted implicitly to the numeric margin fields, so non-numeric
    ''' text throws and is reported by the Catch. leftright is used for both side margins.
    ''' </summary>
    Public Sub PrintW2cPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        Try
            Dim crMargin As PageMargins
            crMargin = cr.PrintOptions.PageMargins

            crMargin.topMargin = topmargin
            crMargin.bottomMargin = bottommargin
            crMargin.leftMargin = leftright
            crMargin.rightMargin = leftright

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            ' PageMargins is a structure, so the edits made to crMargin take effect only when
            ' ApplyPageMargins sends the copy back to the report.
            cr.PrintOptions.ApplyPageMargins(crMargin)

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A copy is handed to the report so that clearing PendingPrintTable afterwards does
            ' not empty the report's data.
            _dataset1.Tables.Add(PendingPrintTable.Copy)
            cr.SetDataSource(_dataset1.Tables(0))
            ' One copy, uncollated, all pages.
            cr.PrintToPrinter(1, False, 0, 0)

            'Clear
            DtListbox.Clear()
            ' Empties the queue so the next batch starts fresh.
            PendingPrintTable.Clear()
            _dataset1.Tables.Clear()
            ' The report is closed and disposed on both paths, so the caller cannot reuse cr after
            ' this call.
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            ' A failed print also discards the queued rows, so every record needs PrepareW2C again
            ' before it can be reprinted.
            DtListbox.Clear()
            PendingPrintTable.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Clear()
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
