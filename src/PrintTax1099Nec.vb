' Gathers 1099-NEC recipient rows from the database, turns them into form objects and sends them
' to a PDF viewer or a printer. PopulateRecipientsForPrinting binds a filer's unprinted and
' printed recipients to two list boxes, and SetPrinted99Nec or SetNotPrinted99Nec flip a
' recipient's printed flag. For a print run, Prepare1099Nec decrypts each chosen recipient's rows
' and appends them to the Shared table Dt. Combined1099Nec and PrintTotal collect raw rows in Dt2
' and add a void summary row, and PrintOnSecondForm and PrintLast4Ssn then adjust Dt. Print1099Nec
' comes last: it takes a copy of Dt, clears Dt, and builds one form per row through GetTaxData. Dt
' and BPrintError are Shared, so every instance works on the same run.
#Region "Imports"

Imports LanraNix.TaxSoftware.Enums
Imports FireFormData.Forms2026
Imports FireFormPDF
Imports FireFormPDF.Forms2026
Imports System.IO
Imports LanraNix.Utilities

#End Region

''' <summary>
''' Inherits BaseVm but keeps no editable record of its own. Its work goes through the
''' class-specific methods, which query through the MDI host view model and pass rows to the form
''' printers.
''' </summary>
Public Class PrintTax1099Nec

#Region "Variable Declarations"
    Inherits BaseVm

    ''' <summary>
    ''' MDI Host View Model - Show Child Forms
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _currMdiHostVm As MdiHostVm

    ''' <summary>
    ''' current filer
    ''' </summary>
    ''' <remarks></remarks>
    Protected CurrFilerVm As FilerVm

    ''' <summary>
    ''' list of filers
    ''' </summary>
    ''' <remarks></remarks>
    Public Filers As Collections.Generic.List(Of FilerVm) = New Collections.Generic.List(Of FilerVm)

    ''' <summary>
    ''' Holds the copy of Dt that Print1099Nec takes before clearing Dt. GetTaxData reads only
    ''' Tables(0) of this set, so it must be filled before GetTaxData runs.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Raw result of the last Combined1099Nec query, kept only until it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Accumulates undecrypted view rows from Combined1099Nec for the totals in PrintTotal.
    ''' PrintTotal's Finally block empties it.
    ''' </summary>
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Shared across all instances: the decrypted rows of the whole print run, plus any void, total
    ''' or filler rows. Print1099Nec copies it and then clears it, and the column schema survives
    ''' Clear for later NewRow calls.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Rows of the recipient most recently handled by Prepare1099Nec. It is cleared together with
    ''' Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Shared flag set by Print1099Nec's outer handler. The next Print1099Nec call on any instance
    ''' checks it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    ''' <summary>
    ''' Bound to the top list box: recipients whose IsPrinted is 0.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    ''' <summary>
    ''' Bound to the bottom list box: recipients whose IsPrinted is 1.
    ''' </summary>
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Create the Void Form for Printing
    ''' </summary>
    ''' <remarks></remarks>
    Private _bVoid As Boolean = False

#End Region

#Region "Constructor"
    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="currentMdiHostVm"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        ' Only this constructor sets _currMdiHostVm. Every method that queries or updates the
        ' database needs it; with the other constructors those calls fail and end in their Catch
        ' blocks.
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="currentFilerVm"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        ' Stores the filer for derived classes; nothing in this class reads CurrFilerVm.
        CurrFilerVm = currentFilerVm
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

#End Region

#Region " Public Methods - Interface Impelementation"

    ''' <summary>
    ''' this class holds no data, so there is no validation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
        Return New System.Collections.Generic.Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' This class holds no data, so do not cancel changes
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function CancelEdit() As String
        ' CancelEdit, Add, Delete, GetData, GetPayerData and Update all throw
        ' NotImplementedException. A caller reaching this class through BaseVm gets an exception
        ' for them, not a no-op.
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' This class holds no data, there is no data to add
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' This class holds no data, so there is no data to delete
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' This class has no data, so data cannot be retrieved
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' get data by id
    ''' </summary>
    ''' <param name="id"></param>
    ''' <remarks></remarks>
    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Throws like the other data overrides; this class never loads payer data by id.
    ''' </summary>
    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' This class has no data to update
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Update() As Collections.Generic.Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

#End Region

#Region "Public Methods - Class Specific"

    ''' <summary>
    ''' PopulateRecipientsForPrinting
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="lstTop"></param>
    ''' <param name="lstbottom"></param>
    ''' <remarks></remarks>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        ' Always returns an empty string, and errors surface only as a message box. isCorrected
        ' selects corrected or original forms, and isEfiled filters on the IsEfile flag unless it
        ' is 2. searchtop decides whether searchtext filters the top list or the bottom list.
        Dim retval As String = String.Empty
        Try
            Dim sqlText As String
            Dim strOrderBy As String = String.Empty
            ' Added for Wrapping
            Dim extraSpaces As String = PrintTaxForms.ExtraSpaces
            ' Any sorting text not listed here leaves strOrderBy empty, so rows arrive in database
            ' order. "Select Sort Option" and "TIN" order by the stored TaxId, which the loop
            ' below decrypts afterwards. For "TIN" the binding source therefore re-sorts on the
            ' decrypted text.
            If sorting = "Select Sort Option" Then

                strOrderBy = " ORDER BY bus.TaxId"

            End If
            If sorting = "TIN" Then

                strOrderBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then

                strOrderBy = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then

                strOrderBy = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strOrderBy = " ORDER BY bus.EntityName2"
            End If
            Dim formTable As String = "IrsFormData1099Nec"
            ' The table name is spliced into the SQL text, so formTable must remain a fixed table
            ' name.
            If formTable <> String.Empty Then
                ' Builds display text of the form TaxId, " - ", last, first and middle name,
                ' entity name, extraSpaces and ClientId, with NULL names turned into empty text.
                ' Only rows not yet printed for this filer id are selected. id is an Integer, so
                ' only digits and a sign reach the SQL.
                sqlText = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" + extraSpaces + "' || " + formTable + ".ClientId as TaxIdAndEntityName " _
                 & " From BusinessEntity bus, Recipient recip, " + formTable + " where recip.RecipientEntityId = bus.Id And " _
                 & formTable + ".RecipientId = recip.Id  And " + formTable + ".IsPrinted = 0 and recip.FilerId = " & id

                ' Corrected and original forms are listed separately, never together.
                If isCorrected = True Then
                    sqlText += " And " + formTable + ".IsCorrected = 1 "
                Else
                    sqlText += " And " + formTable + ".IsCorrected = 0 "
                End If
                ' An isEfiled of 2 drops the e-file condition. In both branches strOrderBy is
                ' appended last, so ORDER BY stays at the end of the statement.
                If isEfiled <> 2 Then
                    sqlText += " And " + formTable + ".IsEfile = " & isEfiled & " " + strOrderBy
                Else
                    sqlText += strOrderBy
                End If

                DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlText)

                ' The first 24 characters of each display string are taken as the encrypted TaxId
                ' and replaced with the decrypted value. A shorter string makes Substring throw,
                ' and the outer Catch then skips everything after it, including the bottom list.
                ' The final Replace halves each run of spaces: a run of n spaces becomes ceil(n/2)
                ' spaces, extraSpaces included.
                For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                    Dim encryptedTaxId As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                    Dim decryptedTaxId As Object = DataEncryption.Decrypt(encryptedTaxId)
                    DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId).Replace("  ", " ")
                Next

                ' The not-printed table is added first, so it is Tables(0) and the printed table
                ' added later is Tables(1). The second binding source relies on that order.
                Dim ds As New DataSet
                ds.Tables.Add(DtNotPrintRecipients)
                Dim bindingSource1 As New BindingSource
                bindingSource1.DataSource = ds.Tables(0)

                ' ValueMember and DisplayMember are set before DataSource, and SelectedIndex -1
                ' leaves nothing selected after binding.
                lstTop.ValueMember = "Id"
                lstTop.DisplayMember = "TaxIdAndEntityName"
                lstTop.DataSource = bindingSource1
                lstTop.SelectedIndex = -1

                ' The filter runs on the already decrypted text, so a search can match a plain
                ' TIN. Single quotes are doubled so that O'Neil becomes O''Neil inside the filter
                ' literal. The placeholder text "Search for Recipient" counts as no search.
                If searchtext <> "Search for Recipient" And searchtop <> False Then
                    bindingSource1.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
                Else
                    bindingSource1.RemoveFilter()
                End If

                ' Sorting the bound view on the decrypted text orders by the visible TIN rather
                ' than by the stored value.
                If sorting = "TIN" Then
                    bindingSource1.Sort = "TaxIdAndEntityName ASC"
                End If

                ' Same query as above except IsPrinted = 1, so each recipient row appears in only
                ' one of the two lists.
                sqlText = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" + extraSpaces + "' || " + formTable + ".ClientId as TaxIdAndEntityName " _
                 & " From BusinessEntity bus, Recipient recip, " + formTable + " where recip.RecipientEntityId = bus.Id And  " _
                 & formTable + ".RecipientId = recip.Id  And " + formTable + ".IsPrinted = 1 and recip.FilerId = " & id
                If isCorrected = True Then
                    sqlText += " And " + formTable + ".IsCorrected = 1 "
                Else
                    sqlText += " And " + formTable + ".IsCorrected = 0 "
                End If
                If isEfiled <> 2 Then
                    sqlText += " And " + formTable + ".IsEfile = " & isEfiled & " " + strOrderBy
                Else
                    sqlText += strOrderBy
                End If
                DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlText)

                ' Decrypts the printed list the same way, with the same 24-character rule.
                For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                    Dim encryptedTaxId As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                    Dim decryptedTaxId As Object = DataEncryption.Decrypt(encryptedTaxId)
                    DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId).Replace("  ", " ")
                Next
                ds.Tables.Add(DtPrintedRecipients)

                Dim bindingSource2 As New BindingSource
                bindingSource2.DataSource = ds.Tables(1)

                lstbottom.ValueMember = "Id"
                lstbottom.DisplayMember = "TaxIdAndEntityName"
                lstbottom.DataSource = bindingSource2
                lstbottom.SelectedIndex = -1

                ' The bottom list is filtered only when searchtop is False, so a search never
                ' filters both lists at once.
                If searchtext <> "Search for Recipient" And searchtop = False Then
                    bindingSource2.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
                Else
                    bindingSource2.RemoveFilter()
                End If

                If sorting = "TIN" Then
                    bindingSource2.Sort = "TaxIdAndEntityName ASC"
                End If
            End If

        Catch ex As Exception
            ' A failure here can leave the top list bound and the bottom list unchanged.
            MsgBox(ex.Message)
        End Try
Outahere:
        Return retval
    End Function

    ''' <summary>
    ''' This function called to set the printed flag to new values passed in function
    ''' parameters id and trans
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="trans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetPrinted99Nec(ByRef id As String, ByRef trans As String) As String

        Try
            ' SqlInteger turns a non-numeric id or trans into NULL, and "= NULL" matches no row,
            ' so such input updates nothing. An error returns its message; success returns an
            ' empty string.
            Dim sqlstring2 As String = "UPDATE IrsFormData1099Nec SET IsPrinted = 1 WHERE RecipientId = " + SqlInteger(id) + " And ClientId = " + SqlInteger(trans)
            _currMdiHostVm.UpdateDetails(sqlstring2)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty

    End Function
    ''' <summary>
    ''' This function called to set the printed flag to new values passed in function
    ''' parameters id and trans
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="trans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetNotPrinted99Nec(ByRef id As String, ByRef trans As String) As String

        Try
            ' Clears IsPrinted for the matching row. It follows the same input rules as
            ' SetPrinted99Nec: non-numeric ids match nothing, an error returns its message, and
            ' success returns an empty string.
            Dim sqlstring2 As String = "UPDATE IrsFormData1099Nec SET IsPrinted = 0 WHERE RecipientId = " + SqlInteger(id) + " And ClientId = " + SqlInteger(trans)
            _currMdiHostVm.UpdateDetails(sqlstring2)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Loads the view rows for one payer, recipient and transaction and decrypts them into
    ''' DtListbox before appending them to Dt. payerId and payeeId pass through SqlInteger, while
    ''' transId is quoted as text with its single quotes doubled.
    ''' </summary>
    Public Sub Prepare1099Nec(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Dim state As String
        Dim prov As String
        Try
            Dim qryString As String = "select * from viewForm1099NecPerRecipientPerFiler "
            qryString += "Where CompFedId = " + SqlInteger(payerId) + " AND PERSID = " + SqlInteger(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

            DtListbox = _currMdiHostVm.GetDetails(qryString)

            For j As Integer = 0 To DtListbox.Rows.Count - 1
                Dim ssnencrypt As String
                Dim encryptedFederalId As String

                ' R_SSN and FEDERALID are stored encrypted and are decrypted in place. From here
                ' on Dt holds plain values, which PrintLast4Ssn and GetTaxData work on.
                ssnencrypt = (DtListbox.Rows(j)("R_SSN")).ToString()
                DtListbox.Rows(j)("R_SSN") = DataEncryption.Decrypt(ssnencrypt)
                encryptedFederalId = (DtListbox.Rows(j)("FEDERALID")).ToString
                DtListbox.Rows(j)("FEDERALID") = DataEncryption.Decrypt(encryptedFederalId)

                ' This code is to change the Canada Province Codes to PDF Drop Down Field Values
                ' do not process blanks
                state = DtListbox.Rows(j)("RecZip").ToString
                ' RecZip begins with a two-letter country code, which GetTaxData also strips. Only
                ' rows whose code is "CA" have RecState converted.
                If Not String.IsNullOrEmpty(state.Trim) Then
                    state = StringUtil.GetLeft(state, 2)
                    If state = "CA" Then
                        ' convert state to province value
                        prov = DtListbox.Rows(j)("RecState").ToString
                        DtListbox.Rows(j)("RecState") = BaseIrsFormVm.ValidCanadaProvince(prov)
                    End If
                End If
            Next
            ' Merge appends this recipient's decrypted rows to the Shared Dt, which gathers the
            ' whole print run until Print1099Nec clears it. Any failure above is shown in a message
            ' box, and Dt then lacks this recipient.
            Dt.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Masks R_SSN in the Shared Dt in place. It must run after the Prepare1099Nec calls and before
    ''' Print1099Nec copies Dt. For example "123-45-6789" (11 characters) becomes "***-**-6789", and
    ''' "12-3456789" (10 characters) becomes "**-***6789". A value starting with "000" or "00"
    ''' respectively, or of any other length, becomes empty. Errors are ignored.
    ''' </summary>
    Public Sub PrintLast4Ssn()

        Try
            'This code is to display the last 4 Digits of the SSN
            Dim s As String
            Dim last4SSN As String = String.Empty

            For i As Integer = 0 To Dt.Rows.Count - 1
                last4SSN = String.Empty
                s = Dt.Rows(i)("R_SSN").ToString
                If Len(s) = 11 Then
                    'This is the last 4 of the SSN
                    If (s.Substring(0, 3) <> "000") Then
                        last4SSN = "***-**-" + StringUtil.GetRight(s, 4)
                    End If
                ElseIf Len(s) = 10 Then
                    If (s.Substring(0, 2) <> "00") Then
                        last4SSN = "**-***" + StringUtil.GetRight(s, 4)
                    End If
                End If

                ' Every row is overwritten, so void, total and filler rows end up with an empty
                ' R_SSN as well.
                Dt.Rows(i)("R_SSN") = last4SSN
            Next

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Create Void Output
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateVoidRecord1099Nec()
        ' Appends a blank void row to Dt using Dt's current schema; if Dt has no columns yet, the
        ' first assignment throws. _bVoid is set True here and in PrintTotal and nothing in this
        ' class resets it, so each later PrintTotal call on this instance appends a void row
        ' first.
        Try
            _bVoid = True
            Dim dr As DataRow = Dt.NewRow()
            dr("ACCT_NO") = ""
            dr("R_SSN") = ""
            dr("R_FNAME") = ""
            dr("R_LNAME") = ""
            dr("R_NAME2") = ""
            dr("ID_CLIENT") = ""
            dr("IsVoid") = _bVoid
            dr("IsCorrected") = Not _bVoid
            dr("TIN_2") = Not _bVoid
            dr("DIR_SALES") = Not _bVoid
            Dt.Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A transId of "99" adds nothing to Dt2. Any other transaction's rows are merged into Dt2
    ''' still encrypted, because PrintTotal reads only payer names and amounts from them.
    ''' </summary>
    Public Sub Combined1099Nec(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId = "99" Then
                Exit Sub
            End If

            Dim qryString As String = "select * from viewForm1099NecPerRecipientPerFiler "
            qryString += "Where CompFedId = " + SqlInteger(payerId) + " AND PERSID = " + SqlInteger(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"
            DtWorking = _currMdiHostVm.GetDetails(qryString)

            Dt2.Merge(DtWorking)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs in a fixed order: it appends the pending void row if _bVoid is already set, then does
    ''' nothing more unless Dt2 has rows and transid is "99". Only in that case does it add one void
    ''' summary row to Dt.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If _bVoid Then
            CreateVoidRecord1099Nec()
        End If

        If Dt2.Rows.Count = 0 Then
            Exit Sub
        End If
        If transid <> "99" Then
            Exit Sub
        End If

        ' Sums run on a copy of Dt2. The Finally block empties Dt2 even when a step fails, so the
        ' next payer starts with no rows.
        Dim dtTotal As DataTable = Dt2.Copy()
        Try
            _bVoid = True
            Dim payerName As String
            Dim recipientCount As String
            Dim sumFedTax As String, sumNonEmpComp As String, sumStateTax1 As String, sumStateTax2 As String, sumStateIncome1 As String, sumStateIncome2 As String
            ' The payer name comes from the first collected row only.
            payerName = dtTotal.Rows(0).Item("P_NAME").ToString + " " + dtTotal.Rows(0).Item("P_NAME2").ToString
            ' For example, three collected rows give recipientCount "3", which goes into P_ADDRLN1
            ' after the NumberOfRecipients text.
            recipientCount = dtTotal.Rows.Count.ToString

            ' Compute returns DBNull when a column has no non-null values, and its text is then
            ' empty. The checks below leave such fields unset on the total row.
            sumFedTax = dtTotal.Compute("SUM(FEDTX_WH)", "").ToString  ' SUM Federal Tax Withheld
            sumNonEmpComp = dtTotal.Compute("SUM(Non_Emp)", "").ToString  '  SUM Totl Non_Employee Comp.
            sumStateTax1 = dtTotal.Compute("SUM(STATETX1)", "").ToString ' SUM State Tax Withheld for Box A
            sumStateTax2 = dtTotal.Compute("SUM(STATETX2)", "").ToString ' SUM State Tax Withheld for Box B
            sumStateIncome1 = dtTotal.Compute("SUM(STATEINC1)", "").ToString ' SUM State Income for Box A
            sumStateIncome2 = dtTotal.Compute("SUM(STATEINC2)", "").ToString ' SUM State Income for Box B
            Dim tdr As DataRow = Dt.NewRow()
            tdr("P_NAME") = payerName.Trim
            tdr("P_NAME2") = String.Empty
            tdr("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients + " " + recipientCount
            If sumFedTax <> "" Then
                tdr("FEDTX_WH") = sumFedTax
            End If
            If sumNonEmpComp <> "" Then
                tdr("Non_Emp") = sumNonEmpComp
            End If
            If sumStateTax1 <> "" Then
                tdr("STATETX1") = sumStateTax1
            End If
            If sumStateTax2 <> "" Then
                tdr("STATETX2") = sumStateTax2
            End If
            If sumStateIncome1 <> "" Then
                tdr("STATEINC1") = sumStateIncome1
            End If
            If sumStateIncome2 <> "" Then
                tdr("STATEINC2") = sumStateIncome2
            End If


            ' The summary row prints as void, with the corrected, second-TIN and direct-sales
            ' boxes off.
            tdr("IsVoid") = _bVoid
            tdr("IsCorrected") = Not _bVoid
            tdr("TIN_2") = Not _bVoid
            tdr("DIR_SALES") = Not _bVoid

            Dt.Rows.Add(tdr)


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Dt2.Clear()
            dtTotal.Clear()
        End Try


    End Sub

    ''' <summary>
    ''' Inserts a filler row at index 0 of Dt, so the first form slot holds either a kept form or a
    ''' void form. Setting PrintIndex to 1 makes Print1099Nec fill only the Calendar_year_#2 field.
    ''' Errors are ignored.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef addPrint As String)

        Try
            Dim insertIndex As Integer = 0
            Dim addDr As DataRow = Dt.NewRow()
            If addPrint = PrintTaxForms.TwoUpKeepPrint Then
                addDr("IsVoid") = False
            ElseIf addPrint = PrintTaxForms.TwoUpVoidPrint Then
                addDr("IsVoid") = True
            End If

            addDr("FATCA") = False
            addDr("TIN_2") = False
            addDr("DIR_SALES") = False
            addDr("IsCorrected") = False
            Dt.Rows.InsertAt(addDr, insertIndex)
            PrintTaxForms.PrintIndex = 1

        Catch ex As Exception

        End Try

    End Sub

    Public Sub Print1099Nec(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String)
        ' After a failed print, the next call only clears the flag and its gathered rows and
        ' returns, so one call is skipped. The flag is Shared, so this holds across instances.
        If BPrintError Then
            BPrintError = False
            DtListbox.Clear()
            Dt.Clear()
            Return
        End If
        Try
            ' Passed to GetYearFormat for the calendar-year fields.
            Dim yearDigits As Integer = 4 '2026 New
            Dim print_5110_1099NEC_2026_CopyA_Output As New Print_5110_1099NEC_2026_CopyA_Output
            Dim print_5111_1099NEC_2026_CopyB_Output As New Print_5111_1099NEC_2026_CopyB_Output
            Dim print_5112_1099NEC_2026_Copy2_Copy1_Output As New Print_5112_1099NEC_2026_Copy2_Copy1_Output
            Dim print_1099_NEC_CopyB_Copy2_WthInstrctns_2026 As New Print_1099_NEC_CopyB_Copy2_WthInstrctns_2026
            ' Print1099Nec works from this copy so that Dt can be cleared before printing and the
            ' next run starts empty.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            Dim copydt As DataTable = Dt.Copy
            _dataset1.Tables.Add(copydt)
            ' CInt throws on non-numeric margins before Dt is cleared. The outer handler then sets
            ' BPrintError and clears Dt itself.
            Dim leftMargin As Integer = CInt(leftright)
            Dim verticalMargin As Integer = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            ' One form object is built for every row of the copy, including void, total and filler
            ' rows.
            Dim taxData As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)

            Dim options = New PrintParameters() With {
                    .PrintType = GetPrintType(printOption),
                    .FormKind = GetFormKind(copy),
                    .PrePrintedOffset = New System.Drawing.Point(leftMargin, verticalMargin),
                    .PrePrintedSizeOffset = New System.Drawing.Point(0, 0)
                }
            ' Copy "B2" gets no default year. Otherwise, with PrintIndex 0 both year fields are
            ' filled; after PrintOnSecondForm only Calendar_year_#2 is filled.
            If copy <> "B2" Then
                If (PrintTaxForms.PrintIndex = 0) Then
                    options.DefaultData.Add(New FieldDataInt With {.Name = "Calendar_year_#1", .Value = PrintTaxForms.GetYearFormat(yearDigits)})
                    options.DefaultData.Add(New FieldDataInt With {.Name = "Calendar_year_#2", .Value = PrintTaxForms.GetYearFormat(yearDigits)})
                Else
                    options.DefaultData.Add(New FieldDataInt With {.Name = "Calendar_year_#2", .Value = PrintTaxForms.GetYearFormat(yearDigits)})
                End If
            End If


            ' "View" writes a PDF to the temp folder and opens it, and any other output value
            ' prints directly. A copy value other than "A", "B", "1", "2" or "B2" produces no
            ' output.
            If output = "View" Then
                If copy = "A" Then
                    Try
                        Dim sourceName1 As String = "1099Nec_Copy_A.PDF"
                        ' FileExistIncrementer supplies the target name used for this PDF. A
                        ' failure inside any View block shows its own message and does not set
                        ' BPrintError.
                        Dim targetName1 As String = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, sourceName1))
                        Dim docStream1 = print_5110_1099NEC_2026_CopyA_Output.PrintToPDF(taxData, options)
                        Dim pdfFileStream1 As IO.FileStream = IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, targetName1))
                        System.Threading.Thread.Sleep(500)
                        ' The stream is rewound because CopyTo copies from the current position
                        ' onward.
                        docStream1.Seek(0, SeekOrigin.Begin)
                        docStream1.CopyTo(pdfFileStream1)
                        pdfFileStream1.Close()
                        WebApiCall.OpenSite(targetName1)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "B" Then
                    Try
                        Dim sourceName1 As String = "1099Nec_Copy_B.PDF"
                        Dim targetName1 As String = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, sourceName1))
                        Dim docStream1 = print_5111_1099NEC_2026_CopyB_Output.PrintToPDF(taxData, options)
                        Dim pdfFileStream1 As IO.FileStream = IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, targetName1))
                        System.Threading.Thread.Sleep(500)
                        docStream1.Seek(0, SeekOrigin.Begin)
                        docStream1.CopyTo(pdfFileStream1)
                        pdfFileStream1.Close()
                        WebApiCall.OpenSite(targetName1)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                ' Copies 1 and 2 use the same generator and differ only in the file name.
                If copy = "1" OrElse copy = "2" Then
                    Try
                        Dim sourceName1 As String = "1099Nec_Copy_1.PDF"
                        If copy = "2" Then
                            sourceName1 = "1099Nec_Copy_2.PDF"
                        End If
                        Dim targetName1 As String = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, sourceName1))
                        Dim docStream1 = print_5112_1099NEC_2026_Copy2_Copy1_Output.PrintToPDF(taxData, options)
                        Dim pdfFileStream1 As IO.FileStream = IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, targetName1))
                        System.Threading.Thread.Sleep(500)
                        docStream1.Seek(0, SeekOrigin.Begin)
                        docStream1.CopyTo(pdfFileStream1)
                        pdfFileStream1.Close()
                        WebApiCall.OpenSite(targetName1)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "B2" Then
                    Try
                        Dim sourceName1 As String = "1099Nec_Copy_B2.PDF"
                        Dim targetName1 As String = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, sourceName1))
                        Dim docStream1 = print_1099_NEC_CopyB_Copy2_WthInstrctns_2026.PrintToPDF(taxData, options)
                        Dim pdfFileStream1 As IO.FileStream = IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, targetName1))
                        System.Threading.Thread.Sleep(500)
                        docStream1.Seek(0, SeekOrigin.Begin)
                        docStream1.CopyTo(pdfFileStream1)
                        pdfFileStream1.Close()
                        WebApiCall.OpenSite(targetName1)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
            Else
                ' Errors while printing reach the outer handler, which sets BPrintError.
                If copy = "A" Then
                    print_5110_1099NEC_2026_CopyA_Output.Print(taxData, options)
                End If
                If copy = "B" Then
                    print_5111_1099NEC_2026_CopyB_Output.Print(taxData, options)
                End If
                If copy = "1" OrElse copy = "2" Then
                    print_5112_1099NEC_2026_Copy2_Copy1_Output.Print(taxData, options)
                End If
                If copy = "B2" Then
                    print_1099_NEC_CopyB_Copy2_WthInstrctns_2026.Print(taxData, options)
                End If
            End If

            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' "Laser Generated" always gives laser output. Any other option gives laser only when
    ''' IsQAPrint is True, since bQAPrint is fixed at True; otherwise it gives preprinted output.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        Dim bQAPrint As Boolean = True
        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.PrintLaser
        Else
            Dim rc As Boolean = PrintTaxForms.IsQAPrint
            If rc = bQAPrint Then
                Return FireFormPDF.PrintParameters.PrintTypeEnum.PrintLaser
            Else
                Return FireFormPDF.PrintParameters.PrintTypeEnum.PrintPreprinted
            End If
        End If
    End Function

    ''' <summary>
    ''' Only "B2" selects CorrectedPDF; every other copy value selects StandardPDF.
    ''' </summary>
    Private Shared Function GetFormKind(ByRef copy As String) As FireFormPDF.PrintParameters.FormKindEnum
        If copy = "B2" Then
            Return FireFormPDF.PrintParameters.FormKindEnum.CorrectedPDF
        Else
            Return FireFormPDF.PrintParameters.FormKindEnum.StandardPDF
        End If
    End Function

    ''' <summary>
    ''' Reads rows 0 to numberOfForms - 1 of _dataset1.Tables(0), so numberOfForms must not exceed
    ''' its row count. A missing column name throws. copy changes where payer names, addresses and
    ''' countries are placed.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)
        Dim output As New List(Of Object)
        For row As Integer = 0 To numberOfForms - 1  ' number of forms with data
            Dim f As New FireFormData.Forms2026._1099_NEC   '2026 New
            Dim ein As String = _dataset1.Tables(0).Rows(row)("FEDERALID").ToString()
            Dim pname As String = _dataset1.Tables(0).Rows(row)("P_NAME").ToString()
            Dim pname2 As String = _dataset1.Tables(0).Rows(row)("P_NAME2").ToString()
            Dim paddr As String = _dataset1.Tables(0).Rows(row)("P_ADDRLN1").ToString()
            Dim paddr2 As String = _dataset1.Tables(0).Rows(row)("P_ADDRLN2").ToString()
            Dim pcity As String = _dataset1.Tables(0).Rows(row)("FilerCity").ToString()
            Dim pstate As String = _dataset1.Tables(0).Rows(row)("FilerState").ToString()
            Dim pzip As String = _dataset1.Tables(0).Rows(row)("FilerZip").ToString()
            Dim pcntry As String
            'Checking the Pzip length for country code
            If Not String.IsNullOrEmpty(pzip.Trim) Then
                pcntry = StringUtil.GetLeft(pzip, 4)
                pcntry = Replace(pcntry, ", ", "")
                pzip = pzip.Remove(0, 4)
            Else
                pcntry = String.Empty
            End If
            Dim ptelephone As String = _dataset1.Tables(0).Rows(row)("Phone").ToString()
            Dim rssn As String = _dataset1.Tables(0).Rows(row)("R_SSN").ToString()
            Dim rfirst As String = _dataset1.Tables(0).Rows(row)("R_FNAME").ToString()
            Dim rmiddle As String = _dataset1.Tables(0).Rows(row)("R_MNAME").ToString()
            Dim rlast As String = _dataset1.Tables(0).Rows(row)("R_LNAME").ToString()
            Dim rsuffix As String = _dataset1.Tables(0).Rows(row)("R_SUFFIX").ToString()
            Dim raname As String = rfirst + " " + rmiddle + " " + rlast + " " + rsuffix
            Dim rname2 As String = _dataset1.Tables(0).Rows(row)("R_NAME2").ToString()
            Dim raddr As String = _dataset1.Tables(0).Rows(row)("RecAddress1").ToString()
            Dim raddr2 As String = _dataset1.Tables(0).Rows(row)("RecAddress2").ToString()
            Dim rcity As String = _dataset1.Tables(0).Rows(row)("RecCity").ToString()
            Dim rstate As String = _dataset1.Tables(0).Rows(row)("RecState").ToString()
            Dim rzip As String = _dataset1.Tables(0).Rows(row)("RecZip").ToString()
            Dim rcntry As String
            ' The recipient prefix is handled the same way, and its code is then passed through
            ' ValidCountryCode.
            If Not String.IsNullOrEmpty(rzip) Then
                rcntry = StringUtil.GetLeft(rzip, 4)
                rcntry = Replace(rcntry, ", ", "")
                rcntry = BaseIrsFormVm.ValidCountryCode(rcntry)
                rzip = rzip.Remove(0, 4)
            Else
                rcntry = String.Empty
            End If
            ' These flags are converted from their text form. Each row therefore needs IsVoid,
            ' IsCorrected, TIN_2 and DIR_SALES set: the void and total rows set all four, and the
            ' filler row sets IsVoid only for the keep or void option.
            Dim bVoid As Boolean = _dataset1.Tables(0).Rows(row)("IsVoid").ToString()
            Dim bCorrected As Boolean = _dataset1.Tables(0).Rows(row)("IsCorrected").ToString()
            Dim bSecondTin As Boolean = _dataset1.Tables(0).Rows(row)("TIN_2").ToString()
            Dim accountNumber As String = _dataset1.Tables(0).Rows(row)("ACCT_NO").ToString()
            Dim fedTXWH As String = _dataset1.Tables(0).Rows(row)("FEDTX_WH").ToString()
            Dim nonEmp As String = _dataset1.Tables(0).Rows(row)("Non_Emp").ToString()
            Dim cashTips As String = _dataset1.Tables(0).Rows(row)("CashTips").ToString()
            Dim ttoc1 As String = _dataset1.Tables(0).Rows(row)("TTOC1").ToString()
            Dim ttoc2 As String = _dataset1.Tables(0).Rows(row)("TTOC2").ToString()
            Dim ot As String = _dataset1.Tables(0).Rows(row)("OverTime").ToString()
            Dim parachute As String = _dataset1.Tables(0).Rows(row)("PARACHUTE").ToString()
            Dim bdirsales As Boolean = _dataset1.Tables(0).Rows(row)("DIR_SALES").ToString()
            Dim pstate1 As String = _dataset1.Tables(0).Rows(row)("P_STATE1").ToString()
            Dim pstateID1 As String = _dataset1.Tables(0).Rows(row)("P_STATEID1").ToString()
            Dim statexinc1 As String = _dataset1.Tables(0).Rows(row)("STATEINC1").ToString()
            Dim statetx1 As String = _dataset1.Tables(0).Rows(row)("STATETX1").ToString()
            Dim pstate2 As String = _dataset1.Tables(0).Rows(row)("P_STATE2").ToString()
            Dim pstateID2 As String = _dataset1.Tables(0).Rows(row)("P_STATEID2").ToString()
            Dim statexinc2 As String = _dataset1.Tables(0).Rows(row)("STATEINC2").ToString()
            Dim statetx2 As String = _dataset1.Tables(0).Rows(row)("STATETX2").ToString()

            If Not String.IsNullOrEmpty(ein) Then
                f.PAYERS_TIN_ = ein
            End If

            ' To remove mailing name and add Payers name
            If copy = "B" Then
                ' Copy B puts P_NAME in the first-name field and P_NAME2 in the name line.
                f.PAYERS_firstname_ = pname.Trim
                f.PAYERS_name_1_ = pname2.Trim
            Else
                If ein.Length = 10 Then ' If the number is FEIN Show line 2 with 10 digits
                    f.PAYERS_name_1_ = pname2.Trim
                Else
                    f.PAYERS_name_1_ = pname.Trim
                End If
            End If


            ' Copy A keeps both street lines as they are. Other copies put a lone first line into
            ' the second field and leave the first field unset.
            If copy = "A" Then
                f.PAYERS_street_address_1_ = paddr.Trim
                f.PAYERS_street_address_2_ = paddr2.Trim
            Else
                If String.IsNullOrEmpty(paddr2.Trim) Then
                    f.PAYERS_street_address_2_ = paddr.Trim
                Else
                    f.PAYERS_street_address_1_ = paddr.Trim
                    f.PAYERS_street_address_2_ = paddr2.Trim
                End If
            End If

            If Not String.IsNullOrEmpty(pcity) Then
                f.PAYERS_city_ = pcity.Trim
            End If
            If Not String.IsNullOrEmpty(pstate) Then
                f.PAYERS_state_ = pstate.Trim
            End If
            ' Copy A prints the raw country code. Other copies print a country name from
            ' GetCountryName and leave the field unset for "US".
            If copy = "A" Then
                f.PAYERS_country_ = pcntry.Trim
            Else
                If pcntry <> "US" Then
                    pcntry = BaseIrsFormVm.GetCountryName(pcntry)
                    f.PAYERS_country_ = pcntry.Trim
                End If
            End If

            If Not String.IsNullOrEmpty(pzip) Then
                f.PAYERS_ZIP_code_ = pzip.Trim
            End If
            If Not String.IsNullOrEmpty(ptelephone) Then
                f.PAYERS_telephone_no_ = ptelephone
            End If

            If Not String.IsNullOrEmpty(rssn) Then
                f.RECIPIENTS_TIN_ = rssn
            End If
            ' The joined name keeps inner gaps: a first name "John", an empty middle name and a
            ' last name "Smith" give "John  Smith" after Trim. When all four name parts are blank,
            ' R_NAME2 goes into the first-name field and the business-name field stays unset.
            If String.IsNullOrEmpty(raname.Trim) Then
                f.RECIPIENTS_first_name_ = rname2.Trim
            Else
                f.RECIPIENTS_first_name_ = raname.Trim
                f.RECIPIENTS_businessname_ = rname2.Trim
            End If

            If copy = "A" Then
                f.RECIPIENTS_street_address_1_ = raddr.Trim
                f.RECIPIENTS_street_address_2_ = raddr2.Trim
            Else
                If String.IsNullOrEmpty(raddr2.Trim) Then
                    f.RECIPIENTS_street_address_2_ = raddr.Trim
                Else
                    f.RECIPIENTS_street_address_1_ = raddr.Trim
                    f.RECIPIENTS_street_address_2_ = raddr2.Trim
                End If
            End If

            If Not String.IsNullOrEmpty(rcity.Trim) Then
                f.RECIPIENTS_city_ = rcity.Trim
            End If
            If Not String.IsNullOrEmpty(rstate.Trim) Then
                f.RECIPIENTS_state_ = rstate.Trim
            End If
            ' Same country rule as for the payer.
            If copy = "A" Then
                f.RECIPIENTS_country_ = rcntry.Trim
            Else
                If rcntry <> "US" Then
                    rcntry = BaseIrsFormVm.GetCountryName(rcntry)
                    f.RECIPIENTS_country_ = rcntry.Trim
                End If
            End If

            If Not String.IsNullOrEmpty(rzip.Trim) Then
                f.RECIPIENTS_ZIP_ = rzip.Trim
            End If

            ' The void, corrected and second-TIN boxes are set on every form, whether True or
            ' False.
            f.VOID_ = bVoid
            ' to create the Void record for Forms
            f.CORRECTED_ = bCorrected
            f._2nd_TIN_not_ = bSecondTin

            If Not String.IsNullOrEmpty(accountNumber) Then
                f.Account_number_ = accountNumber.Trim
            End If
            ' Is there an ammount?
            If Not String.IsNullOrEmpty(nonEmp) Then
                f.Nonemployee_compensation_ = PrintTaxForms.GetNumber(nonEmp)
            End If

            If Not String.IsNullOrEmpty(cashTips) Then
                f.Tip_amount_ = PrintTaxForms.GetNumber(cashTips)
            End If

            If Not String.IsNullOrEmpty(ttoc1) Then
                f.TTOC_1_ = ttoc1.Trim
            End If

            If Not String.IsNullOrEmpty(ttoc2) Then
                f.TTOC_2_ = ttoc2.Trim
            End If

            If Not String.IsNullOrEmpty(ot) Then
                f.Overtime_amount_ = PrintTaxForms.GetNumber(ot)
            End If

            ' Direct sales is also set on every form, unlike the amount fields, which stay unset
            ' when empty.
            f.Payer_sales_5000_more = bdirsales

            If Not String.IsNullOrEmpty(parachute) Then
                f.Excess_goldenparachute_payments_ = PrintTaxForms.GetNumber(parachute)
            End If

            If Not String.IsNullOrEmpty(fedTXWH) Then
                f.Federal_tax_withheld_ = PrintTaxForms.GetNumber(fedTXWH)
            End If

            ' State names and IDs are copied even when blank; only the amounts are skipped when
            ' empty.
            f.StatePayers_state_a1_ = pstate1.Trim
            f.StatePayers_state_no_A_ = pstateID1.Trim

            If Not String.IsNullOrEmpty(statexinc1) Then
                f.State_income_A_ = PrintTaxForms.GetNumber(statexinc1)
            End If

            If Not String.IsNullOrEmpty(statetx1) Then
                f.State_tax_withheld_A_ = PrintTaxForms.GetNumber(statetx1)
            End If
            f.StatePayers_state_b1_ = pstate2.Trim
            f.StatePayers_state_no_B_ = pstateID2.Trim

            If Not String.IsNullOrEmpty(statexinc2) Then
                f.State_income_B_ = PrintTaxForms.GetNumber(statexinc2)
            End If
            If Not String.IsNullOrEmpty(statetx2) Then
                f.State_tax_withheld_B_ = PrintTaxForms.GetNumber(statetx2)
            End If

            output.Add(f)
            MyMsg.FlushMemory()
        Next
        Return output
    End Function

    ''' <summary>
    ''' Only copy "B" produces output: one void form is rendered on the backer template, written to
    ''' the temp folder and opened. The print type is always laser here.
    ''' </summary>
    Public Sub Print1099NecInstructions(ByRef output As String, ByRef copy As String)
        Dim sourceName As String = "NecInstruction.PDF"
        Dim instructions As List(Of Object) = GetInstructions(1)
        Dim options = New PrintParameters() With {
            .PrintType = GetPrintType("Laser Generated"),
            .FormKind = GetFormKind(copy)
        }
        Dim targetName As String = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, sourceName))
        If copy = "B" Then
            Dim printControl5110Instruction As New Print_5111_1099NEC_2026_Backer
            Dim docStream = printControl5110Instruction.PrintToPDF(instructions, options)   '2026 New form
            Dim pdfFileStream As IO.FileStream = IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, targetName))
            docStream.Seek(0, SeekOrigin.Begin)
            docStream.CopyTo(pdfFileStream)
            pdfFileStream.Close()
            WebApiCall.OpenSite(targetName)
        End If
    End Sub

    ''' <summary>
    ''' Produces numberOfForms blank forms with only the void box set.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim output As New List(Of Object)
        For i As Integer = 0 To numberOfForms - 1
            Dim f As New FireFormData.Forms2026._1099_NEC   '2026 New
            f.VOID_ = True
            output.Add(f)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Returns a whole number as SQL text, or NULL when the value is not a whole number
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SqlInteger(ByVal value As String) As String
        ' Long.TryParse accepts surrounding spaces and a sign, so " -7 " gives "-7". "12.5", an
        ' empty string, or a number beyond the Long range gives NULL. The invariant culture keeps
        ' the digits free of separators.
        Dim number As Long
        If Long.TryParse(value, number) Then
            Return number.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

#End Region

End Class
