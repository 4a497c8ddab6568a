' Builds IRS Form 5498-ESA output for the filers and recipients stored in the tax database. It
' fills recipient list boxes, flags form rows as printed or not printed, and then turns the chosen
' rows into PDF files or printer output. Prepare5498Esa appends recipient rows to the Shared table
' Dt. PrintTotal, PrintOnBlankForm and PrintLast4Ssn then add void, total or filler rows to Dt or
' mask its SSNs, while Combined5498Esa gathers the same rows into Dt2 for the totals. Print5498Esa
' copies Dt and clears it, maps each copied row to a form object through GetTaxData, and sends the
' list to the copy A, B or C printer class.
Imports System.Data.Entity
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities


Public Class PrintTax5498Esa
    Inherits BaseVm

    ''' <summary>
    ''' Set only by the MdiHostVm constructor. Every query and update here goes through it, so
    ''' instances built with the other constructors need it before any database call.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Entity context created with each instance. GetFilers, GetCountry and GetProvince use it for
    ''' reads, and the raw SQL goes through the host view model instead.
    ''' </summary>
    Private ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()

    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Leaves the host view model unset, so methods that run SQL cannot be used on an instance
    ''' built this way.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    Protected CurrFilerVm As FilerVm

    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' Holds a copy of Dt made by Print5498Esa. GetTaxData reads its first table, so Print5498Esa
    ''' has to build it first.
    ''' </summary>
    Dim _dataset1 As DataSet

    ''' <summary>
    ''' Shared across all instances. Recipient, void, total and filler rows pile up here until
    ''' Print5498Esa copies it and clears it.
    ''' </summary>
    Public Shared Dt As New DataTable

    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Gathers recipient rows through Combined5498Esa so that PrintTotal can count and sum them.
    ''' PrintTotal empties it once it has built the total row.
    ''' </summary>
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Holds the rows of the last Prepare5498Esa query after their TINs are decrypted, before they
    ''' are merged into Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Shared flag that Print5498Esa sets after a failed print. The next Print5498Esa call on any
    ''' instance reads it and clears it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    ''' <summary>
    ''' Set to True when a transaction id of "98" is seen. PrintTotal then adds one blank void row
    ''' to Dt.
    ''' </summary>
    Dim _bVoid As Boolean = False

    ''' <summary>
    ''' No validation rules apply, so it always returns an empty error dictionary.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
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

    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Rebuilds Filers from every filer Id in the database, with one FilerVm per Id tied to the
    ''' host view model. It returns an empty string when at least one filer exists, and a message
    ''' otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim query = From f In Context.Filers Select f.Id

        Filers.Clear()
        If query.Any Then
            For Each i In query
                Filers.Add(New FilerVm(_currMdiHostVm, i))
            Next
            Return String.Empty
        End If

        Return "There are no filers/payers"
    End Function

    ''' <summary>
    ''' The lookup result does not change the return value, and a failed lookup is caught, so the
    ''' caller always gets back the code it passed in.
    ''' </summary>
    Public Function GetCountry(ByVal countryCode As String) As String
        Try
            Dim qstate = Context.lkupCountries.Where(Function(form) form.Code = countryCode).Select(Function(form) form.Name).FirstOrDefault
            If qstate.ToString IsNot Nothing Then
                If Not countryCode = "UK" Then
                    Return countryCode
                Else
                    Return countryCode
                End If
            Else
                Return countryCode
            End If
        Catch ex As Exception
            Return countryCode
        End Try
    End Function

    ''' <summary>
    ''' Gets the name of a state or province from its code. When no row matches, ToString on the
    ''' missing name throws and the catch returns the code unchanged, so callers always get usable
    ''' text.
    ''' </summary>
    Public Function GetProvince(ByVal provindeCode As String) As String
        Try
            Dim qstate = Context.lkupStateOrProvinces.Where(Function(form) form.StateOrProvinceCode = provindeCode).Select(Function(form) form.Name).FirstOrDefault.ToString
            If qstate IsNot Nothing Then
                Return qstate
            Else
                Return provindeCode
            End If
        Catch ex As Exception
            Return provindeCode
        End Try
    End Function

    ''' <summary>
    ''' Fills lstTop with the recipients whose 5498-ESA rows are not yet printed and lstbottom with
    ''' the printed ones, for filer id. Both lists use the same IsCorrected, IsEfile and ordering
    ''' conditions. Any failure is shown in a message box, and the function still returns an empty
    ''' string.
    ''' </summary>
    Public Overloads Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Dim ReturnValue = String.Empty
        Try
            Dim table As String
            Dim sql As String
            Dim orderBy As String = String.Empty
            ' One hundred spaces go between the names and ClientId in the display text, so
            ' ClientId sits far to the right of the visible part of each list entry.
            Dim spaces As New String(" ", 100)
            ' A sorting value matching none of these leaves orderBy empty and the query unordered.
            If sorting = "Select Sort Option" Then
                orderBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                orderBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                orderBy = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                orderBy = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                orderBy = " ORDER BY bus.EntityName2"
            End If

            table = "IrsFormData5498Esa"
            ' Exit if not a supported form (table)
            If table = String.Empty Then
                Exit Try
            End If

            ' Populate unPrinted recipient listbox
            sql = "Select recip.Id as Id, bus.TaxId" &
                " || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '')" &
                " || '  ' || IFNULL(bus.EntityName2, '')" &
                " || '" & spaces & "' || " & table & ".ClientId as TaxIdAndEntityName " &
                " From BusinessEntity bus, Recipient recip, " + (table) +
                " where recip.RecipientEntityId = bus.Id And " + (table) +
                ".RecipientId = recip.Id  And " + (table) + ".IsPrinted = 0 and recip.FilerId = " & id
            ' The SQL joins names with || and wraps each name part in IFNULL, so a missing name
            ' part becomes empty text and does not turn the whole display string into NULL.
            If isCorrected Then
                sql &= " And " & table & ".IsCorrected = 1 "
            Else
                sql &= " And " & table & ".IsCorrected = 0 "
            End If
            ' An isEfiled of 2 drops the e-file condition; any other value is compared with
            ' IsEfile. The orderBy clause must stay last, so new conditions go before these
            ' lines.
            If isEfiled <> 2 Then
                sql &= " And " & table & ".IsEfile = " & isEfiled & " " & orderBy
            Else
                sql &= orderBy
            End If

            ' Each row carries Id, the recipient key used as the list value, and
            ' TaxIdAndEntityName, which starts with the stored TaxId.
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sql)

            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The Tax Id is not encrypted for non-encrypted databases. In this
                ' case, the Decrypt function simply returns the input string.
                Dim encryptedTin1 As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                ' The stored TaxId is taken to fill the first 24 characters of the display text.
                ' Replace swaps that prefix for its decrypted value. A display string shorter than
                ' 24 characters makes Substring throw, which ends the whole method in the message
                ' box.
                Dim decryptedTin1 As Object = DataEncryption.Decrypt(encryptedTin1)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") =
                    DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(encryptedTin1, decryptedTin1)

            Next
            ' Both result tables go into one DataSet. The unprinted table becomes Tables(0) and
            ' the printed table is added later as Tables(1).
            Dim ds1 As New DataSet
            ds1.Tables.Add(DtNotPrintRecipients)

            Dim bindingSource1 As New BindingSource
            bindingSource1.DataSource = ds1.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingSource1
            ' Clears the automatic selection, so no recipient is selected after binding.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search. Any other text filters
            ' only one list: the top list when searchtop is True, and the bottom list otherwise.
            If searchtext = "Search for Recipient" Then
                bindingSource1.RemoveFilter()
            Else
                If searchtop = True Then
                    ' Single quotes are doubled so the search text stays inside the quoted Like
                    ' pattern of the filter expression.
                    bindingSource1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bindingSource1.RemoveFilter()
                End If
            End If


            ' For "TIN" the SQL already orders by TaxId, but the binding source then sorts again
            ' by the decrypted display text, so the order shown follows the plain TIN.
            If sorting = "TIN" Then
                bindingSource1.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Populate Printed recipient listbox
            sql = "Select recip.Id as Id, bus.TaxId" &
                " || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '')" &
                " || '  ' || IFNULL(bus.EntityName2, '')" &
                " || '" & spaces & "' || " & table & ".ClientId as TaxIdAndEntityName " &
                " From BusinessEntity bus, Recipient recip, " + (table) +
                " where recip.RecipientEntityId = bus.Id And  " + (table) +
                ".RecipientId = recip.Id  And " + (table) + ".IsPrinted = 1 and recip.FilerId = " & id
            If isCorrected Then
                sql &= " And " & table & ".IsCorrected = 1 "
            Else
                sql &= " And " & table & ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                sql &= " And " & table & ".IsEfile = " & isEfiled & " " & orderBy
            Else
                sql &= orderBy
            End If

            ' Same query as the unprinted list except for IsPrinted = 1. These rows get the same
            ' 24-character decrypt step.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sql)
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                ' The Tax Id is not encrypted for non-encrypted databases. In this
                ' case, the Decrypt function simply returns the input string.
                Dim encryptedTin1 As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptedTin1 As Object = DataEncryption.Decrypt(encryptedTin1)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(encryptedTin1, decryptedTin1)

            Next
            ds1.Tables.Add(DtPrintedRecipients)

            Dim bindingSource2 As New BindingSource
            bindingSource2.DataSource = ds1.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bindingSource2
            lstbottom.SelectedIndex = -1

            If searchtext = "Search for Recipient" Then
                bindingSource2.RemoveFilter()
            Else
                If searchtop = True Then
                    bindingSource2.RemoveFilter()
                Else
                    ' This is the reverse of the top list: text typed while searchtop is False
                    ' filters the printed recipients.
                    bindingSource2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                End If
            End If

            If sorting = "TIN" Then
                bindingSource2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Always empty. Errors are reported only through the message box.
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Parses the value as a 64-bit integer and writes it back in invariant form, so only digits
    ''' and an optional minus sign reach the SQL text. For example, " 42" becomes "42", while "4a"
    ''' throws FormatException and values beyond the Long range throw OverflowException.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Return Long.Parse(value, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Marks the 5498-ESA rows of one recipient and one ClientId as printed. It returns an empty
    ''' string on success.
    ''' </summary>
    Public Function SetPrinted5498Esa(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sql As String = "UPDATE IrsFormData5498Esa SET IsPrinted = 1 "
            ' Those exceptions and any update failure return their message and no row
            ' changes. Every row with this RecipientId and ClientId is
            ' marked.
            sql = sql & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(sql)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reverses SetPrinted5498Esa by setting IsPrinted back to 0 for the same key pair.
    ''' </summary>
    Public Function SetNotPrinted5498Esa(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sql As String = "UPDATE IrsFormData5498Esa SET IsPrinted = 0 "
            ' As in SetPrinted5498Esa, failures return their message and every row with this
            ' RecipientId and ClientId is reset.
            sql = sql & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(sql)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty

    End Function

    Public Sub Prepare5498Esa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        ' Errors, including a failed decrypt or lookup, are shown in a message box, and a
        ' failing transaction adds no rows.
        Try

            ' Transaction ids "98" and "99" carry no recipient data, so they skip the query. Only
            ' "98" also sets the void flag below.
            If transId <> "98" AndAlso transId <> "99" Then      'get data for all except void
                Dim zip As String
                Dim stateCode As String
                Dim sql = "select * from viewForm5498EsaPerRecipientPerFiler "
                ' The filer and recipient keys pass through ToSqlInteger. The client id is quoted
                ' with its single quotes doubled, because the view compares it as text.
                sql = sql & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                ' DtListbox is replaced on each call, so it only ever holds the rows for the
                ' current payer, payee and transaction.
                DtListbox = _currMdiHostVm.GetDetails(sql)
                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    ' The Tax Id is not encrypted for non-encrypted databases. In this
                    ' case, the Decrypt function simply returns the input string.
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                    ' Both the recipient SSN and the filer federal id are decrypted in place, so
                    ' later steps and the printed form see plain values.
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)
                    'replace province code with province name
                    zip = DtListbox.Rows(i)("RecZip").ToString
                    ' RecZip begins with a two-letter country prefix. A "CA" prefix marks a
                    ' Canadian address, so the province code in RecState is replaced by its name
                    ' from GetProvince.
                    If Not String.IsNullOrEmpty(zip.Trim) Then
                        zip = StringUtil.GetLeft(zip, 2)
                        If zip = "CA" Then
                            stateCode = DtListbox.Rows(i)("RecState").ToString
                            DtListbox.Rows(i)("RecState") = GetProvince(stateCode)
                        End If
                    End If
                Next

                ' Dt has no primary key set here, so Merge appends these rows after any already
                ' gathered and calls keep adding recipients in order.
                Dt.Merge(DtListbox)
            End If

            ' Only this method sets the flag to True and never resets it. Combined5498Esa is the
            ' one that clears it for regular transactions.
            If transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Replaces each R_SSN in Dt with a masked value that keeps only the last four digits. Any
    ''' other shape, or a value starting with "000" or "00", becomes empty text. Errors are ignored.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim sSsn As String
        Dim sMssn As String = String.Empty

        Try
            For i As Integer = 0 To Dt.Rows.Count - 1
                sSsn = Dt.Rows(i)("R_SSN").ToString
                sMssn = String.Empty
                ' An 11-character value is taken as an SSN in 3-2-4 form. For example,
                ' "123-45-6789" becomes "***-**-6789".
                If Len(sSsn) = 11 AndAlso Not sSsn.Substring(0, 3) = "000" Then
                    sMssn = "***-**-" & StringUtil.GetRight(sSsn, 4)
                ElseIf Len(sSsn) = 10 AndAlso Not sSsn.Substring(0, 2) = "00" Then
                    ' A 10-character value is taken as an EIN in 2-7 form, so "12-3456789" becomes
                    ' "**-***6789", with no dash before the last four digits.
                    sMssn = "**-***" & StringUtil.GetRight(sSsn, 4)
                End If
                Dt.Rows(i)("R_SSN") = sMssn
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Gathers the same view rows as Prepare5498Esa, but into Dt2 and without decrypting them, so
    ''' PrintTotal can count and sum them.
    ''' </summary>
    Public Sub Combined5498Esa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            If transId <> "98" AndAlso transId <> "99" Then      'get data for all except void
                Dim sql = "select * from viewForm5498EsaPerRecipientPerFiler "
                sql = sql & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(sql)
                ' Dt2 keeps growing across calls until PrintTotal clears it.
                Dt2.Merge(DtWorking)
                ' A regular transaction clears the void flag, so a later "98" only has effect if
                ' it comes after the last regular one. A "99" leaves the flag as it is.
                _bVoid = False
            ElseIf transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a row with empty account, SSN, name and client fields and IsVoid set, so a form
    ''' marked VOID prints with no recipient data.
    ''' </summary>
    Private Sub CreateVoidRecord5498Esa()
        Try
            Dim dr As DataRow = Dt.NewRow

            dr.Item("ACCT_NO") = ""
            dr.Item("R_SSN") = ""
            dr.Item("R_FNAME") = ""
            dr.Item("R_LNAME") = ""
            dr.Item("R_NAME2") = ""
            dr.Item("ID_CLIENT") = ""
            dr.Item("IsVoid") = True
            dr.Item("IsCorrected") = False
            'Add void record
            Dt.Rows.Add(dr)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The void row is added first and does not depend on the checks that follow. The total row is
    ''' built only when Dt2 holds rows and transid is "99". Either early exit leaves Dt2 uncleared.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then
            CreateVoidRecord5498Esa()
        End If
        If Dt2.Rows.Count = 0 Then Exit Sub
        If transid <> "99" Then Exit Sub
        ' Works on a copy, so the sums and counts are taken from a fixed snapshot of the gathered
        ' rows.
        Dim Dt3 As DataTable = Dt2.Copy
        Try
            Dim pname As String
            Dim numofcount As String
            Dim sumAmtEsa As String
            Dim sumAmtRollover As String

            ' The payer name comes from the first gathered row, which assumes every row in Dt2
            ' belongs to the same payer.
            pname = Dt3.Rows(0)("P_NAME").ToString & " " & Dt3.Rows(0)("P_NAME2").ToString

            numofcount = Dt3.Rows.Count.ToString

            ' Compute returns DBNull when every value is null, and that becomes empty text, so the
            ' amount cells are then left unset. For example, AmtESA values of 100, 200 and 50 give
            ' "350", and the row count gives "3".
            sumAmtEsa = Dt3.Compute("SUM(AmtESA)", "").ToString
            sumAmtRollover = Dt3.Compute("SUM(Rollover)", "").ToString

            Dim dr As DataRow = Dt.NewRow()
            dr.Item("P_NAME") = pname.Trim
            dr.Item("P_NAME2") = String.Empty
            ' The recipient count is printed in the payer address line, after the label text from
            ' PrintTaxForms.NumberOfRecipients.
            dr.Item("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & numofcount
            If Not sumAmtEsa = "" Then
                dr.Item("AmtESA") = sumAmtEsa
            End If
            If Not sumAmtRollover = "" Then
                dr.Item("Rollover") = sumAmtRollover
            End If
            ' The total row is flagged as void as well, so it prints as a VOID form carrying the
            ' payer name, count and sums.
            dr.Item("IsVoid") = True
            dr.Item("IsCorrected") = False

            Dt.Rows.Add(dr)

        Catch exception As Exception
            MsgBox(exception.Message)
        Finally
            ' Both tables are cleared even when building the total failed, so the next batch
            ' starts with no leftover rows.
            Dt2.Clear()
            Dt3.Clear()

        End Try
    End Sub

    ''' <summary>
    ''' Inserts one or two filler rows at the top of Dt to shift where real records fall on three-up
    ''' pages. Filler rows are flagged void for the Void modes and not void for the Keep modes. Any
    ''' other mode changes nothing, and errors are ignored.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Dim dr As DataRow
        Try
            'Print on blank paper have record at the top and actual at bottom 
            'Print on Preprint 3up have 3 reocrd for each print
            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                ' The ThreeUpVoidPrint modes add one void filler row ahead of the real records.
                dr = Dt.NewRow
                dr.Item("IsVoid") = True
                dr.Item("IsCorrected") = False

                ' InsertAt index 0 puts the filler before every gathered record.
                Dt.Rows.InsertAt(dr, 0)
                '3 pages up print Copy A,B,C, copy A begin at top so will only need 2 blank , print on blank or pre-print
                '3 pages up will print Copy A,B,C and then move to next 3 records.
                '3 pages up print copy B will start at 2nd line, so will need add 2 blank at the top
                '3 pages up print copy C will start at this line, so will need add 1 blank at the top
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                ' The ThreeUpKeepPrint modes add one filler that is not marked void.
                dr = Dt.NewRow
                dr.Item("IsVoid") = False
                dr.Item("IsCorrected") = False

                Dt.Rows.InsertAt(dr, 0)
            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                ' ThreeUpVoidVoidPrint adds two void fillers, at indexes 0 and 1, so real data
                ' starts at the third slot.
                dr = Dt.NewRow
                dr.Item("IsVoid") = True
                'no need to insert corrected records at the top.
                dr.Item("IsCorrected") = False
                Dt.Rows.InsertAt(dr, 0)
                dr = Dt.NewRow
                dr.Item("IsVoid") = True
                dr.Item("IsCorrected") = False
                Dt.Rows.InsertAt(dr, 1)
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                dr = Dt.NewRow
                'no need to insert corrected records at the top.
                dr.Item("IsVoid") = False
                dr.Item("IsCorrected") = False
                Dt.Rows.InsertAt(dr, 0)
                dr = Dt.NewRow
                dr.Item("IsVoid") = False
                dr.Item("IsCorrected") = False
                Dt.Rows.InsertAt(dr, 1)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Turns every row in Dt into a 5498-ESA form and either writes a PDF for copy A, B or C and
    ''' opens it, or sends it straight to the printer. A copy value other than "A", "B" or "C"
    ''' produces nothing, but it still consumes the gathered rows.
    ''' </summary>
    Public Sub Print5498Esa(ByRef output As String, ByRef copy As String,
                                ByRef topmargin As String, ByRef leftright As String, ByRef bottomposition As String, ByRef printOption As String)

        Dim fileName As String
        ' Each copy has its own printer class. Only the one that matches copy is used.
        Dim P5126 = New FireFormPDF.Forms2022.Print_5126_L58ESAA_5498ESA_2022_OUTPUT()
        Dim P5127 = New FireFormPDF.Forms2022.Print_5127_L58ESAB_5498ESA_2022_OUTPUT()
        Dim P5128 = New FireFormPDF.Forms2022.Print_5128_L58ESAC_5498ESA_2022_OUTPUT()

        Try

            ' After a failed print the next call only resets the flag, clears the gathered rows
            ' and returns, so one request is skipped. The flag is Shared across instances.
            If BPrintError Then
                ' Skips one request after a failure, as the existing note says.
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Sub
            End If
            ' A fresh DataSet is made on each call. GetTaxData reads its first table, which is the
            ' copy of Dt.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            'use dt.copy to avoid the datatable being updated or cleared when other email window are trigger and data been cleared while OnEach function are running.
            'data been cleared by other process, that why no records were print after the first attempt
            _dataset1.Tables.Add(Dt.Copy())

            ' Both offsets must be integer text. Otherwise CType throws, the outer handler reports
            ' the error and sets BPrintError.
            Dim horizontalSpaces As Integer = CType(leftright, Integer)
            Dim verticalSpaces As Integer = CType(topmargin, Integer)

            ' The gathered rows are cleared once copied, so the next batch starts empty whether or
            ' not printing succeeds.
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            ' One form is built for each copied row, so void, total and filler rows become forms
            ' too.
            Dim formData As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count)

            ' Get printing parameters
            Dim parameters As New FireFormPDF.PrintParameters() With
                {
                    .PrintType = GetPrintType(printOption),
                    .FormKind = GetFormKind(),
                    .PrePrintedOffset = New Point(horizontalSpaces, verticalSpaces),
                    .PrePrintedSizeOffset = New Point(0, 0)
                }


            ' "View" writes a PDF and opens it. Any other value prints directly to the printer.
            If output = "View" Then
                If copy = "A" Then
                    Try
                        fileName = "5498Esa_Copy_A.PDF"

                        ' Gets a file name under the temporary folder that does not clash with an
                        ' existing file, so earlier views are not overwritten.
                        Dim filePath As String = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, fileName))

                        ' The PDF is produced in a stream. It is rewound before copying because
                        ' the writer may leave its position at the end.
                        Using stream As Stream = P5126.PrintToPDF(formData, parameters)
                            ' Read the memory stream and write it to the hard disk
                            Using file As FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, filePath))
                                ' Use this wait to avoid DocumentException from being thrown
                                Thread.Sleep(500)
                                stream.Seek(0, SeekOrigin.Begin)
                                stream.CopyTo(file)
                            End Using
                        End Using

                        'Show the pDF file
                        System.Diagnostics.Process.Start(filePath)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, Title:="Tax Form Viewing")
                    End Try
                End If
                If copy = "B" Then
                    Try
                        fileName = "5498Esa_Copy_B.PDF"
                        Dim filePath As String = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, fileName))

                        Using stream As Stream = P5127.PrintToPDF(formData, parameters)
                            ' Read the memory stream and write it to the hard disk
                            Using file As FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, filePath))
                                ' Use this wait to avoid DocumentException from being thrown
                                Thread.Sleep(500)
                                stream.Seek(0, SeekOrigin.Begin)
                                stream.CopyTo(file)
                            End Using
                        End Using

                        'Show the pDF file
                        System.Diagnostics.Process.Start(filePath)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, Title:="Tax Form Viewing")
                    End Try
                End If
                If copy = "C" Then
                    Try
                        fileName = "5498Esa_Copy_C.PDF"
                        Dim filePath As String = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using stream As Stream = P5128.PrintToPDF(formData, parameters)
                            ' Read the memory stream and write it to the hard disk
                            Using file As FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, filePath))
                                ' Use this wait to avoid DocumentException from being thrown
                                Thread.Sleep(500)
                                stream.Seek(0, SeekOrigin.Begin)
                                stream.CopyTo(file)
                            End Using
                        End Using

                        'Show the pDF file
                        System.Diagnostics.Process.Start(filePath)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, Title:="Tax Form Viewing")
                    End Try
                End If
            Else

                ' Direct printing uses the same form data and offsets as the PDF path, but writes
                ' no file.
                If copy = "A" Then
                    P5126.Print(formData, parameters)
                End If

                If copy = "B" Then
                    P5127.Print(formData, parameters)
                End If
                If copy = "C" Then
                    P5128.Print(formData, parameters)
                End If

            End If
            ' Runs only when nothing before it threw, because a failure jumps to the handler that
            ' sets BPrintError.
            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Title:="Tax Form Printing")
            ' Rows are cleared again so nothing from the failed batch carries into the next
            ' request.
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Only the exact text "Laser Generated" gives plain-paper output. Any other option, including
    ''' an empty one, is treated as preprinted forms.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.PlainPaper
        Else
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Preprinted
        End If
    End Function

    ''' <summary>
    ''' The form kind is fixed to the 2022 laser tax forms, which matches the Forms2022 printer and
    ''' data classes used here.
    ''' </summary>
    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.LaserTaxForm_TY2022
    End Function

    ''' <summary>
    ''' Maps the first numberOfForms rows of _dataset1's first table to 5498-ESA form objects, in
    ''' row order. It expects every view column it reads to exist in those rows, and a missing
    ''' column throws to the caller.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim data As New List(Of Object)
        Dim FILERTIN As String
        Dim FILERNAME As String
        Dim FilerAddress1 As String
        Dim FilerAddress2 As String
        Dim FilerCity As String
        Dim FilerState As String
        Dim FilerFullZip As String
        Dim FilerProvince As String
        Dim PayeeSSN As String
        Dim PayeeFirstName As String
        Dim PayeeMiddleName As String
        Dim PayeeLastName As String
        Dim PayeeSuffix As String
        Dim PayeeName As String
        Dim PayeeName2 As String
        Dim payeeAddr As String
        Dim City As String
        Dim state As String
        Dim fullzip As String
        Dim Country As String
        Dim bSourceY As Boolean
        Dim bCorrected As Boolean
        Dim accountnumber As String
        Dim contributions As String
        Dim rollovercontributions As String


        ' The count comes from the caller. Print5498Esa passes the table's own row count, so every
        ' row is read.
        For i = 0 To numberOfForms - 1
            Dim f5498Esa As New FireFormData.Forms2022._5498_ESA

            ' FEDERALID was decrypted in Prepare5498Esa, and filler or void rows leave it empty,
            ' so no TRUSTEE TIN is set for them.
            FILERTIN = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString

            FILERNAME = _dataset1.Tables(0).Rows(i)("P_NAME").ToString & " " & _dataset1.Tables(0).Rows(i)("P_NAME2").ToString                         'Payer Name
            FilerAddress1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString
            FilerAddress2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString
            FilerCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString
            FilerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString
            FilerFullZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString
            ' Derive country code from ZIP
            'payer zip no need for coutry name
            If Not String.IsNullOrEmpty(FilerFullZip) Then
                ' Filer ZIP text starts with a country prefix in its first four characters. For
                ' example, "US, 12345" gives "US, ", which becomes "US" once ", " is removed, then
                ' becomes empty because US addresses print no country code. Removing four
                ' characters leaves "12345".
                FilerProvince = StringUtil.GetLeft(FilerFullZip, 4)
                FilerProvince = Replace(FilerProvince, ", ", "")
                If FilerProvince.ToUpper = "US" Then
                    FilerProvince = ""
                End If
                ' A ZIP value that is not empty but is shorter than four characters makes Remove
                ' throw, and the error reaches Print5498Esa's handler.
                FilerFullZip = FilerFullZip.Remove(0, 4)
            Else
                FilerProvince = String.Empty
            End If

            PayeeSSN = _dataset1.Tables(0).Rows(i)("R_SSN").ToString
            PayeeFirstName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString
            PayeeMiddleName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString
            PayeeLastName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString
            PayeeSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString
            ' The name parts are joined with single spaces even when some are empty. For example,
            ' "Ann", "" and "Lee" with no suffix give "Ann  Lee ", which trims to "Ann  Lee".
            PayeeName = PayeeFirstName & " " & PayeeMiddleName & " " & PayeeLastName & " " & PayeeSuffix
            PayeeName2 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString
            Dim TRSTEE As String = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString
            Dim TRSTE2 As String = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString
            ' Both address lines are joined into the one beneficiary address field.
            payeeAddr = TRSTEE & " " & TRSTE2
            City = _dataset1.Tables(0).Rows(i)("RecCity").ToString
            state = _dataset1.Tables(0).Rows(i)("RecState").ToString

            fullzip = _dataset1.Tables(0).Rows(i)("RecZip").ToString
            ' Derive country from ZIP
            If Not String.IsNullOrEmpty(fullzip) Then
                ' The recipient ZIP is split the same way as the filer ZIP. For example, "CA,
                ' K1A0B1" gives the prefix "CA" and the postal code "K1A0B1".
                Country = StringUtil.GetLeft(fullzip, 4)
                Country = Replace(Country, ", ", "")
                If Country.ToUpper = "US" Then
                    Country = ""
                Else
                    ' A prefix other than US is passed through GetCountry before it goes into the
                    ' beneficiary country field.
                    Country = GetCountry(Country)
                End If
                fullzip = fullzip.Remove(0, 4)
            Else
                Country = ""
            End If

            ' IsVoid and IsCorrected are read as text and converted to Boolean, so they must hold
            ' "True" or "False". An empty or DBNull cell would fail the conversion.
            bSourceY = _dataset1.Tables(0).Rows(i)("IsVoid").ToString
            bCorrected = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString

            accountnumber = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString
            contributions = _dataset1.Tables(0).Rows(i)("AmtESA").ToString
            rollovercontributions = _dataset1.Tables(0).Rows(i)("Rollover").ToString

            'printing
            If Not String.IsNullOrEmpty(FILERTIN) Then f5498Esa.TRUSTEES_TIN_ = FILERTIN
            If Not String.IsNullOrEmpty(FILERNAME) Then f5498Esa.TRUSTEES_name1_ = FILERNAME.Trim
            If Not String.IsNullOrEmpty(FilerAddress1) Then f5498Esa.TRUSTEES_address1_ = FilerAddress1.Trim
            If Not String.IsNullOrEmpty(FilerAddress2) Then f5498Esa.TRUSTEES_address2_ = FilerAddress2.Trim
            If Not String.IsNullOrEmpty(FilerCity) Then f5498Esa.TRUSTEES_city_ = FilerCity.Trim
            If Not String.IsNullOrEmpty(FilerState) Then f5498Esa.TRUSTEES_state_ = FilerState.Trim
            If Not String.IsNullOrEmpty(FilerProvince) Then f5498Esa.TRUSTEES_country_code_ = FilerProvince.Trim
            If Not String.IsNullOrEmpty(FilerFullZip) Then f5498Esa.TRUSTEES_ZIP_code_ = FilerFullZip.Trim

            If Not String.IsNullOrEmpty(PayeeSSN) Then f5498Esa.BENEFICIARYS_TIN_ = PayeeSSN

            ' Name, address and amount fields are set only when they have text, so blank filler
            ' and void rows leave the form fields untouched.
            If Not String.IsNullOrEmpty(PayeeName.Trim) Then f5498Esa.BENEFICIARYS_Name1_ = PayeeName.Trim

            If Not String.IsNullOrEmpty(PayeeName2) Then f5498Esa.BENEFICIARYS_Name2_ = PayeeName2.Trim
            If Not String.IsNullOrEmpty(payeeAddr.Trim) Then f5498Esa.BENEFICIARYS_address_ = payeeAddr.Trim

            If Not String.IsNullOrEmpty(City) Then f5498Esa.BENEFICIARYS_city_ = City.Trim
            If Not String.IsNullOrEmpty(state) Then f5498Esa.BENEFICIARYS_state_ = state.Trim
            If Not String.IsNullOrEmpty(Country) Then f5498Esa.BENEFICIARYS_country_ = Country.Trim
            If Not String.IsNullOrEmpty(fullzip) Then f5498Esa.BENEFICIARYS_ZIP_ = fullzip.Trim

            ' VOID and CORRECTED are always set. A filler row that is not void prints as a blank
            ' form without the VOID mark.
            f5498Esa.VOID_ = bSourceY
            f5498Esa.CORRECTED_ = bCorrected
            If Not String.IsNullOrEmpty(accountnumber) Then
                f5498Esa.Account_number_ = accountnumber
            End If
            If Not String.IsNullOrEmpty(contributions) Then
                ' Amounts go through PrintTaxForms.GetNumber before they are stored in the form
                ' fields.
                f5498Esa.Coverdell_ESA_contributions_ = PrintTaxForms.GetNumber(contributions)
            End If
            If Not String.IsNullOrEmpty(rollovercontributions) Then
                f5498Esa.Rollover_contributions_ = PrintTaxForms.GetNumber(rollovercontributions)
            End If
            data.Add(f5498Esa)
            MyMsg.FlushMemory()
        Next

        Return data
    End Function

    ''' <summary>
    ''' Print 5498Esa Instructions (Backer, 5127-L58ESAB)
    ''' </summary>
    ''' <param name="output">Output type: View or Print</param>
    ''' <param name="copy">Copy type: only B has instructions.</param>
    Public Sub Print5498EsaInstructions(ByRef output As String, ByRef copy As String)
        'Instruction for all records (only have for EsaB)
        Dim filename As String = "5498Esa_Instruction.PDF"
        ' Builds a single instruction page and writes it as a PDF. Only copy B has a backer page,
        ' so any other copy value does nothing after the file name is picked.
        Dim strFilePath As String
        ' One form is enough because every instruction page is the same.
        Dim instructionsData As List(Of Object) = GetInstructions(1)

        ' Instructions always use the plain-paper layout, whatever print option is chosen for the
        ' forms.
        Dim paramters As New FireFormPDF.PrintParameters() With
        {
            .PrintType = GetPrintType("Laser Generated"),
            .FormKind = GetFormKind()
        }

        ' The file name is reserved before the copy check, so it is worked out even when no file
        ' is written.
        strFilePath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, filename))

        ' Read the memory stream and write it to the hard disk
        If copy = "B" Then
            Dim P5127 = New FireFormPDF.Forms2022.Print_5127_L58ESAB_5498ESA_2022_Backer()
            ' As in Print5498Esa, the stream is rewound before it is copied to the file. The PDF
            ' is opened after the file is closed.
            Using stream As Stream = P5127.PrintToPDF(instructionsData, paramters)
                Using file As FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, strFilePath))
                    stream.Seek(0, SeekOrigin.Begin)
                    stream.CopyTo(file)
                End Using
            End Using

            'Show or Print the pDF file
            System.Diagnostics.Process.Start(strFilePath)
        End If

    End Sub


    ''' <summary>
    ''' Returns numberOfForms empty 5498-ESA objects whose only set field is VOID, as input for the
    ''' backer printer.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
        Dim data As New List(Of Object)

        For i = 0 To numberOfForms - 1
            Dim f5498Esa As New FireFormData.Forms2022._5498_ESA

            ' The backer page carries no recipient data, so VOID is the only field set.
            f5498Esa.VOID_ = True
            data.Add(f5498Esa)
        Next

        Return data
    End Function
End Class
