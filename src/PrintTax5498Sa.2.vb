' Collects Form 5498-SA rows for a filer's recipients and turns them into printed forms or PDFs
' through the FireFormPDF form printers. PopulateRecipientsForPrinting fills two list boxes, one
' with not-yet-printed recipients and one with printed recipients, and SetPrinted5498Sa and
' SetNotPrinted5498Sa flip the IsPrinted flag. For each chosen recipient, Prepare5498Sa appends
' decrypted view rows to the shared table Dt, and Combined5498Sa gathers raw rows in Dt2 for
' totals. PrintTotal and PrintOnBlankForm then add void, summary or filler rows to Dt. Print5498Sa
' snapshots Dt, clears it, and GetTaxData maps each row to one form object. Dt and BPrintError are
' Shared, so this whole sequence is shared across every instance.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports FireFormPDF.Forms2022

''' <summary>
''' Implements the base view-model contract for printing 5498-SA forms. The edit-related overrides
''' are not used by the printing path.
''' </summary>
Public Class PrintTax5498Sa
    Inherits BaseVm

    ''' <summary>
    ''' The host view-model through which every SQL read (GetDetails) and write (UpdateDetails) in
    ''' this class runs. Only the first constructor sets it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' A ReadOnly auto-property with a New initializer, so each instance gets its own entity
    ''' context. GetFilers, GetCountry and GetProvince query through it.
    ''' </summary>
    Private ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt from scratch on each GetFilers call.
    ''' </summary>
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet

    ''' <summary>
    ''' Holds the per-recipient query result in Combined5498Sa before it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Accumulates rows across Combined5498Sa calls until PrintTotal sums them and clears the
    ''' table.
    ''' </summary>
    Protected Dt2 As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set to True by Prepare5498Sa or Combined5498Sa when transId is "98". PrintTotal then appends
    ''' a void row. Only Combined5498Sa resets it to False, and only when it gets an ordinary
    ''' transId.
    ''' </summary>
    Private _bVoid As Boolean = False
    ''' <summary>
    ''' Holds the last Prepare5498Sa result after decryption. Print5498Sa clears it along with Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    ''' <summary>
    ''' The shared queue of rows to print. It starts with no columns; the first Merge in
    ''' Prepare5498Sa brings in the view's columns, which the row-building methods then address by
    ''' name.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    ''' <summary>
    ''' Set when a print fails. The next Print5498Sa call only resets the flag and empties the
    ''' queue.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    ''' <summary>
    ''' The only constructor that supplies the host used for database access.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Reports no validation entries for this print-only view-model.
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
    ''' Parses the value as a Long under the invariant culture and renders it again, so the SQL text
    ''' gets only an optional sign and digits. For example, " 42 " becomes "42", "-7" stays "-7",
    ''' and "4a" or Nothing throws ArgumentException. Callers catch that exception like any other
    ''' failure.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Dim parsed As Long
        If value Is Nothing OrElse Not Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Throw New ArgumentException("Value is not a whole number.")
        End If
        Return parsed.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each row's Id becomes one FilerVm tied to the host. With no filers the method returns a
    ''' message and leaves Filers empty; otherwise it returns an empty string. The deferred query
    ''' runs once for Any and again for the loop.
    ''' </summary>
    Public Function GetFilers() As String
        Dim qFilers = From f In Context.Filers Select f.Id
        Filers.Clear()
        If (Not qFilers.Any) Then Return "There are no filers/payers"
        For Each iFiler In qFilers
            Filers.Add(New FilerVm(_currMdiHostVm, iFiler))
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks up the country name, but every path returns countryCode unchanged, including the
    ''' exception path. When no row matches, FirstOrDefault gives Nothing and ToString throws, which
    ''' lands in the Catch. So GetTaxData receives the code it passed in.
    ''' </summary>
    Public Function GetCountry(ByVal countryCode As String) As String
        Try
            Dim countryList = From form In Context.lkupCountries Where form.Code = countryCode Select form.Name
            If (countryList.FirstOrDefault.ToString IsNot Nothing) Then
                If countryCode = "UK" Then
                End If
                Return countryCode
            End If
            Return countryCode
        Catch ex As Exception
            Return countryCode
        End Try
    End Function

    ''' <summary>
    ''' Returns the province name when a row matches. When none matches, FirstOrDefault gives
    ''' Nothing, the ToString call throws, and the Catch returns the code unchanged. For example, a
    ''' code absent from lkupStateOrProvinces comes back as itself.
    ''' </summary>
    Public Function GetProvince(ByVal provindeCode As String) As String
        Try
            Dim provinceList = From form In Context.lkupStateOrProvinces Where form.StateOrProvinceCode = provindeCode Select form.Name
            Dim provinceName As String = provinceList.FirstOrDefault.ToString
            If (provinceName IsNot Nothing) Then
                Return provinceName
            End If
            Return provindeCode
        Catch ex As Exception
            Return provindeCode
        End Try

    End Function

    '**********************************************************************
    '* Print Recipients on Screen
    '**********************************************************************
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox,
                                                  ByRef taxform As String, ByRef sorting As String,
                                                  ByVal searchtext As String,
                                                  ByRef isCorrected As Boolean,
                                                  ByRef isEfiled As Integer,
                                                  ByRef searchtop As Boolean) As String
        ' Fills lstTop with this filer's recipients whose 5498-SA row is not printed and lstbottom
        ' with those already printed. Both lists apply the same corrected and e-file filters. The
        ' returned status is always empty; any error is shown in a message box instead, leaving
        ' the lists in whatever state they had reached.
        Dim status As String = String.Empty
        Try
            Dim strSelect As String
            Dim strTableIRS As String
            Dim strSQLOrder As String = String.Empty
            Dim strLen100 As String = New String(" "c, 100)

            ' Maps the sort option text to an ORDER BY clause. Text that matches none of these
            ' options leaves strSQLOrder empty, so no ordering is applied.
            If sorting = "Select Sort Option" Then
                strSQLOrder = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strSQLOrder = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strSQLOrder = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strSQLOrder = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strSQLOrder = " ORDER BY bus.EntityName2"
            End If

            strTableIRS = "IrsFormData5498Sa"

            ' check for empty table(s)
            If strTableIRS = String.Empty Then Exit Try

            'set up for the not printed recipients
            strSelect = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || " _
                        & "IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') " _
                        & "|| '" & strLen100 & "' || " & strTableIRS & ".ClientId as TaxIdAndEntityName  " _
                        & "From BusinessEntity bus, Recipient recip, " & strTableIRS &
                        " where recip.RecipientEntityId = bus.Id " _
                        & "And " & strTableIRS & ".RecipientId = recip.Id  " _
                        & "And " & strTableIRS & ".IsPrinted = 0 " _
                        & "and recip.FilerId = " & id


            ' isCorrected chooses corrected rows (IsCorrected = 1) or original rows (IsCorrected =
            ' 0); the two never appear together in one list.
            If isCorrected = True Then
                strSelect = strSelect & " And " & strTableIRS & ".IsCorrected = 1 "
            Else
                strSelect = strSelect & " And " & strTableIRS & ".IsCorrected = 0 "
            End If

            ' An isEfiled value of 2 means "no e-file filter". Any other value is compared
            ' directly, so 1 adds "IsEfile = 1". The ORDER BY goes last in both branches.
            If Not (isEfiled = 2) Then
                strSelect = strSelect & " And " & strTableIRS & ".IsEfile = " & isEfiled & " " & strSQLOrder
            Else
                strSelect = strSelect & strSQLOrder
            End If
            ' Each TaxIdAndEntityName is built from TaxId, " - ", the name parts, the entity name,
            ' 100 spaces and then ClientId. IFNULL stops one missing name part from making the
            ' whole || chain null. The padding keeps ClientId in the text but pushes it out of
            ' view in the list.
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSelect)

            'Loop through the records and replace encrypted Tax ID 
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The encrypted TaxId is taken to be exactly the first 24 characters of the
                ' display text. A shorter value throws, and the outer Catch then stops the whole
                ' fill.
                Dim tin As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptTin As Object = DataEncryption.Decrypt(tin)
                ' Decrypt returns Object, which Replace takes as text. Every occurrence of the
                ' cipher text in the row is swapped for the plain TIN.
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(tin, decryptTin)
            Next

            'clear table adds and update listbox
            Dim ds As New DataSet
            ' Both result tables share one DataSet, so Tables(0) is this list and Tables(1) is the
            ' printed list added later.
            ds.Tables.Add(DtNotPrintRecipients)

            Dim bs1 As New BindingSource()
            bs1.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs1
            ' Binding selects the first item automatically; -1 starts the list with nothing
            ' selected.
            lstTop.SelectedIndex = -1


            'for searching
            If (searchtext <> "Search for Recipient" AndAlso searchtop <> False) Then
                bs1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs1.RemoveFilter()
            End If

            'for sorting via TIN
            If sorting = "TIN" Then
                bs1.Sort = "TaxIdAndEntityName ASC"
            End If

            'set up for the printed recipients
            strSelect = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || " _
                               & "IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') " _
                               & "|| '" & strLen100 & "' || " & strTableIRS & ".ClientId as TaxIdAndEntityName  " _
                               & "From BusinessEntity bus, Recipient recip, " & strTableIRS &
                               " where recip.RecipientEntityId = bus.Id " _
                               & "And  " & strTableIRS & ".RecipientId = recip.Id  " _
                               & "And " & strTableIRS & ".IsPrinted = 1 " _
                               & "and recip.FilerId = " & id


            ' Same corrected filter as the top list; only IsPrinted = 1 above differs.
            If isCorrected = True Then
                strSelect = strSelect & " And " & strTableIRS & ".IsCorrected = 1 "
            Else
                strSelect = strSelect & " And " & strTableIRS & ".IsCorrected = 0 "
            End If

            ' Same e-file rule as the top list: an isEfiled value of 2 skips the filter.
            If Not (isEfiled = 2) Then
                strSelect = strSelect & " And " & strTableIRS & ".IsEfile = " & isEfiled & " " & strSQLOrder
            Else
                strSelect = strSelect & strSQLOrder
            End If

            ' The printed recipients go through the same 24-character decryption step as the top
            ' list.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSelect)

            'Loop through the records and replace encrypted Tax ID 
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                ' The same 24-character precondition applies here.
                Dim tin As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptTin As Object = DataEncryption.Decrypt(tin)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(tin, decryptTin)
            Next

            'clear table adds and update listbox
            ds.Tables.Add(DtPrintedRecipients)

            Dim bs2 As New BindingSource()
            bs2.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs2
            ' Clears the automatic first selection, as for the top list.
            lstbottom.SelectedIndex = -1


            'for searching
            If (searchtext <> "Search for Recipient" AndAlso searchtop <> True) Then
                bs2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs2.RemoveFilter()
            End If

            'for sorting via TIN
            If sorting = "TIN" Then
                ' Orders the printed list by decrypted TIN, as for the top list.
                bs2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            ' Errors only raise a message box; the caller still receives the empty status.
            MsgBox(ex.Message)
        End Try

        Return status
    End Function

    '**********************************************************************
    '* Set printed = 1 5498-SA IrsFormData table
    '**********************************************************************
    Public Function SetPrinted5498Sa(ByRef id As String, ByRef trans As String) As String
        ' Marks one recipient's row as printed, keyed by recipient Id and ClientId. For example,
        ' id "12" and trans "3" give "WHERE RecipientId = 12 And ClientId = 3". Only rows matching
        ' both values change.
        Try
            Dim strUpdate As String

            strUpdate = "UPDATE IrsFormData5498Sa" _
                        & " SET IsPrinted = 1 "

            'add the where clause
            strUpdate = strUpdate _
                        & "WHERE RecipientId = " & ToSqlInteger(id) _
                        & " And ClientId = " & ToSqlInteger(trans)

            ' Any failure, including an id or trans rejected by ToSqlInteger, returns its
            ' message. The caller gets an empty string only when the update ran.
            _currMdiHostVm.UpdateDetails(strUpdate)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    '**********************************************************************
    '* Set printed = 0 5498-SA IrsFormData table
    '**********************************************************************
    Public Function SetNotPrinted5498Sa(ByRef id As String, ByRef trans As String) As String
        ' Mirror of SetPrinted5498Sa that sets IsPrinted back to 0. It returns the failure
        ' message, or an empty string once the update has run.
        Try
            Dim strUpdate As String

            strUpdate = "UPDATE IrsFormData5498Sa" _
                        & " SET IsPrinted = 0 "

            'add the where clause
            strUpdate = strUpdate _
                        & "WHERE RecipientId = " & ToSqlInteger(id) _
                        & " And ClientId = " & ToSqlInteger(trans)

            _currMdiHostVm.UpdateDetails(strUpdate)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function


    '**********************************************************************
    '* Prepare for tax form printing
    '**********************************************************************
    Public Sub Prepare5498Sa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        ' A transId of "98" or "99" is a marker, not a ClientId. "98" only flags a void row, and
        ' "99" does nothing here because PrintTotal handles it. Any other transId loads this payer
        ' and recipient's view rows, decrypts them and appends them to Dt.
        Try
            If (transId <> "98") AndAlso
                    (transId <> "99") Then
                ' Print copy for records.
                Dim strSQLSelect As String

                strSQLSelect = "select * from viewForm5498SaPerRecipientPerFiler "
                ' The payer and recipient ids pass through ToSqlInteger. transId is quoted text
                ' with its quotes doubled, so "A'1" becomes 'A''1'.
                strSQLSelect = strSQLSelect _
                               & "Where CompFedId = " & ToSqlInteger(payerId) _
                               & " AND PERSID = " & ToSqlInteger(payeeId) _
                               & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                'Go Get the data
                DtListbox = _currMdiHostVm.GetDetails(strSQLSelect)

                For i As Integer = 0 To DtListbox.Rows.Count - 1

                    ' Decrypting in place means Dt ends up holding plain TINs, which PrintLast4Ssn
                    ' may mask afterwards.
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)

                    Dim strCanadaCheck As String = DtListbox.Rows(i)("RecZip").ToString

                    ' A RecZip beginning with "CA" marks a Canadian address, so RecState is
                    ' replaced by the province name from GetProvince. A blank zip skips the check.
                    If Not String.IsNullOrEmpty(strCanadaCheck.Trim) Then
                        strCanadaCheck = StringUtil.GetLeft(strCanadaCheck, 2)
                        Dim stNewState As String
                        If strCanadaCheck = "CA" Then
                            stNewState = DtListbox.Rows(i)("RecState").ToString
                            DtListbox.Rows(i)("RecState") = GetProvince(stNewState)
                        End If

                    End If
                Next

                ' Dt has no primary key, so Merge appends every row. On the first call it also
                ' adds the view's columns to the empty table.
                Dt.Merge(DtListbox)
            End If

            ' Nothing here resets _bVoid to False, so a void flag stays set until Combined5498Sa
            ' clears it.
            If (transId = "98") Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Masks R_SSN in each queued row. An 11-character value not starting "000" becomes "***-**-"
    ''' plus its last 4, so "123-45-6789" becomes "***-**-6789". A 10-character value not starting
    ''' "00" becomes "**-***" plus its last 4, so "12-3456789" becomes "**-***6789". Other lengths,
    ''' including blank filler rows, are left as they are. It must run before Print5498Sa copies Dt,
    ''' and errors are ignored.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim originalssn As String
            Dim newssn As String = String.Empty
            For i As Integer = 0 To Dt.Rows.Count - 1

                originalssn = Dt.Rows(i)("R_SSN").ToString
                newssn = originalssn

                If (Len(originalssn) = 11 AndAlso originalssn.Substring(0, 3) <> "000") Then
                    newssn = "***-**-" & StringUtil.GetRight(originalssn, 4)
                ElseIf (Len(originalssn) = 10 AndAlso originalssn.Substring(0, 2) <> "00") Then
                    newssn = "**-***" & StringUtil.GetRight(originalssn, 4)

                End If
                Dt.Rows(i)("R_SSN") = newssn
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same view query as Prepare5498Sa but without decryption, and collects the rows in
    ''' Dt2 only for PrintTotal's sums. An ordinary transId resets _bVoid, "98" sets it, and "99"
    ''' leaves it unchanged.
    ''' </summary>
    Public Sub Combined5498Sa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If (transId <> "98") AndAlso
                    (transId <> "99") Then
                ' Print copy for records.
                Dim strSQLSelect As String

                strSQLSelect = "select * from viewForm5498SaPerRecipientPerFiler "
                strSQLSelect = strSQLSelect _
                               & "Where CompFedId = " & ToSqlInteger(payerId) _
                               & " AND PERSID = " & ToSqlInteger(payeeId) _
                               & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                'Go get the data
                DtWorking = _currMdiHostVm.GetDetails(strSQLSelect)

                ' Dt2 keeps growing across calls until PrintTotal clears it.
                Dt2.Merge(DtWorking)

                _bVoid = False
            ElseIf (transId = "98") Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Appends a blank void form to the end of Dt. Columns not set here stay DBNull, which
    ''' GetTaxData's ToString turns into empty text, so those form fields stay unset. All five flags
    ''' are filled because GetTaxData applies CBool to them.
    ''' </summary>
    Private Sub CreateVoidRecord5498Sa()
        Try
            Dim newRow As DataRow = Dt.NewRow

            newRow.Item("ACCT_NO") = ""
            newRow.Item("R_SSN") = ""
            newRow.Item("R_FNAME") = ""
            newRow.Item("R_LNAME") = ""
            newRow.Item("R_NAME2") = ""
            newRow.Item("ID_CLIENT") = ""
            newRow.Item("IsVoid") = True
            newRow.Item("IsCorrected") = False
            newRow.Item("IsHSA") = False
            newRow.Item("IsArcherMSA") = False
            newRow.Item("IsMaMSA") = False

            Dt.Rows.Add(newRow)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a pending void row first. Then, for transId "99" with gathered rows, appends one
    ''' summary row built from Dt2. Dt2 is cleared only in that branch, whether the summary
    ''' succeeded or failed. _bVoid is left as it was.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If (_bVoid) Then
            CreateVoidRecord5498Sa()
        End If

        If (Dt2.Rows.Count <> 0) AndAlso (transid = "99") Then
            ' Totals are computed on a copy so that Dt2 can be cleared in Finally without touching
            ' the rows being read.
            Dim TotalRows As DataTable = Dt2.Copy
            Try
                Dim newRow As DataRow = Dt.NewRow()

                ' The payer name comes from the first gathered row only.
                Dim strFilerName As String = TotalRows.Rows(0)("P_NAME").ToString & " " & TotalRows.Rows(0)("P_NAME2").ToString

                'Count the number of forms
                Dim strNumberOfRecipients As String
                ' The form count is the row count. For example, 3 gathered rows put the label
                ' followed by " 3" into P_ADDRLN1.
                strNumberOfRecipients = TotalRows.Rows.Count.ToString

                ' Compute returns DBNull when every value in a column is null. Its ToString is
                ' empty, so the checks below leave such amounts unset on the summary row.
                Dim strTotalContributions As String = TotalRows.Compute("SUM(TotalContributions)", "").ToString
                Dim strContributionCurrentYear As String = TotalRows.Compute("SUM(ContributionCurrentYear)", "").ToString
                Dim strContributionNextYear As String = TotalRows.Compute("SUM(ContributionNextYear)", "").ToString
                Dim strrollover As String = TotalRows.Compute("SUM(Rollover)", "").ToString
                Dim stFairMarket As String = TotalRows.Compute("SUM(FairMarket)", "").ToString

                newRow.Item("P_NAME") = strFilerName.Trim
                newRow.Item("P_NAME2") = String.Empty
                newRow.Item("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & strNumberOfRecipients
                If "" <> strTotalContributions Then
                    newRow.Item("TotalContributions") = strTotalContributions
                End If

                If "" <> strContributionCurrentYear Then
                    newRow.Item("ContributionCurrentYear") = strContributionCurrentYear
                End If

                If "" <> strContributionNextYear Then
                    newRow.Item("ContributionNextYear") = strContributionNextYear
                End If

                If "" <> strrollover Then
                    newRow.Item("Rollover") = strrollover
                End If
                If "" <> stFairMarket Then
                    newRow.Item("FairMarket") = stFairMarket
                End If

                ' The summary row is flagged void and carries all five flags, as GetTaxData
                ' requires.
                newRow.Item("IsVoid") = True
                newRow.Item("IsCorrected") = False
                newRow.Item("IsHSA") = False
                newRow.Item("IsArcherMSA") = False
                newRow.Item("IsMaMSA") = False

                Dt.Rows.Add(newRow)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                Dt2.Clear()
                TotalRows.Clear()
            End Try
        End If
    End Sub

    '**********************************************************************
    '* Print the 3-up on blank form
    '**********************************************************************
    Public Sub PrintOnBlankForm(ByRef addPrint As String)

        ' Inserts one or two filler rows at the top of Dt, so the forms list starts with them
        ' before the gathered rows. "Void" options insert void rows and "Keep" options insert
        ' non-void blank rows. A value matching none of the options adds nothing, and errors are
        ' ignored.
        Try
            If (addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint) Then
                Dim newRow As DataRow = Dt.NewRow
                newRow.Item("IsVoid") = True
                newRow.Item("IsCorrected") = False
                newRow.Item("IsHSA") = False
                newRow.Item("IsArcherMSA") = False
                newRow.Item("IsMaMSA") = False
                ' InsertAt 0 puts the filler ahead of every queued row.
                Dt.Rows.InsertAt(newRow, 0)
            ElseIf (addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint) Then
                Dim newRow As DataRow = Dt.NewRow
                newRow.Item("IsVoid") = False
                newRow.Item("IsCorrected") = False
                newRow.Item("IsHSA") = False
                newRow.Item("IsArcherMSA") = False
                newRow.Item("IsMaMSA") = False
                Dt.Rows.InsertAt(newRow, 0)
            ElseIf (addPrint = PrintTaxForms.ThreeUpVoidVoidPrint) Then
                Dim newRow As DataRow = Dt.NewRow
                newRow.Item("IsVoid") = True
                newRow.Item("IsCorrected") = False
                newRow.Item("IsHSA") = False
                newRow.Item("IsArcherMSA") = False
                newRow.Item("IsMaMSA") = False
                Dt.Rows.InsertAt(newRow, 0)

                Dim newRow2 As DataRow = Dt.NewRow
                newRow2.Item("IsVoid") = True
                newRow2.Item("IsCorrected") = False
                newRow2.Item("IsHSA") = False
                newRow2.Item("IsArcherMSA") = False
                newRow2.Item("IsMaMSA") = False
                ' The second filler goes at index 1, directly after the first and before the real
                ' rows.
                Dt.Rows.InsertAt(newRow2, 1)
            ElseIf (addPrint = PrintTaxForms.ThreeUpKeepKeepPrint) Then
                Dim newRow As DataRow = Dt.NewRow
                newRow.Item("IsVoid") = False
                newRow.Item("IsCorrected") = False
                newRow.Item("IsHSA") = False
                newRow.Item("IsArcherMSA") = False
                newRow.Item("IsMaMSA") = False
                Dt.Rows.InsertAt(newRow, 0)

                Dim newRow2 As DataRow = Dt.NewRow
                newRow2.Item("IsVoid") = False
                newRow2.Item("IsCorrected") = False
                newRow2.Item("IsHSA") = False
                newRow2.Item("IsArcherMSA") = False
                newRow2.Item("IsMaMSA") = False
                Dt.Rows.InsertAt(newRow2, 1)
            End If

        Catch ex As Exception
        End Try

    End Sub

    '**********************************************************************
    '* Print 5498Sa Tax Form
    '**********************************************************************

    Public Sub Print5498Sa(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef bottomposition As String, ByRef printOption As String)
        ' Turns the queued rows into copy A, B or C forms. With output "View" it writes a PDF and
        ' opens it; otherwise it sends the forms straight to the printer. A copy letter other than
        ' A, B or C produces nothing, but the queue is still cleared.
        Dim strPdfFileName As String
        Dim copyAForm As New Print_5133_L58SAA_5498SA_2022_OUTPUT
        Dim copyBForm As New Print_5134_L58SAB_5498SA_2022_OUTPUT
        Dim copyCForm As New Print_5135_L58SAC_5498SA_2022_OUTPUT

        Try
            ' After a failed print this call is used up by resetting the flag and clearing the
            ' gathered rows, and nothing is printed.
            If (BPrintError = True) Then
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Sub
            End If

            ' The queue is snapshotted into _dataset1 and then Dt is cleared, so GetTaxData reads
            ' the snapshot and the next batch starts empty.
            _dataset1 = New DataSet
            'Clear the DataSets, Previous data is cleared
            _dataset1.Tables.Clear()
            Dim dtCurrent As DataTable = Dt.Copy
            _dataset1.Tables.Add(dtCurrent)

            'Add forms data 
            Dim leftOffset As Integer = CInt(leftright)
            Dim topOffset As Integer = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            Dim forms As List(Of Object)
            ' Builds one form object per snapshot row, including any void, summary or filler rows.
            forms = GetTaxData(_dataset1.Tables(0).Rows.Count)

            'Print the form
            Dim prtParam As New FireFormPDF.PrintParameters
            ' The left/right and top values shift placement on pre-printed stock; the size offset
            ' is left at zero.
            With prtParam
                .PrintType = GetPrintType(printOption)
                .FormKind = GetFormKind()
                .PrePrintedOffset = New Point(leftOffset, topOffset)
                .PrePrintedSizeOffset = New Point(0, 0)
            End With
            If (output = "View") Then
                If copy = "A" Then
                    'View
                    Try
                        strPdfFileName = "5498Sa_Copy_A.PDF"
                        ' The incrementer is given the intended temp path, so an existing file is
                        ' not overwritten. Process.Start then opens the new file.
                        Dim NewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdfFileName))
                        Using AStream As Stream = copyAForm.PrintToPDF(forms, prtParam)

                            Using fileStream As FileStream = System.IO.File.Create(Path.Combine(TempFolderPath, NewFileName))
                                Threading.Thread.Sleep(500)
                                ' CopyTo copies from the stream's current position, so the stream
                                ' is rewound to the start of the rendered PDF first.
                                AStream.Seek(0, SeekOrigin.Begin)
                                AStream.CopyTo(fileStream)
                            End Using
                        End Using

                        Process.Start(NewFileName)
                    Catch ex As Exception
                        ' A viewing error is caught here, so it neither sets BPrintError nor
                        ' reaches the outer Catch.
                        MsgBox(ex.Message, 0 + vbCritical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "B" Then
                    'View
                    Try
                        strPdfFileName = "5498Sa_Copy_B.PDF"
                        Dim NewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdfFileName))
                        Using AStream As Stream = copyBForm.PrintToPDF(forms, prtParam)

                            Using fileStream As FileStream = System.IO.File.Create(Path.Combine(TempFolderPath, NewFileName))

                                Threading.Thread.Sleep(500)

                                AStream.Seek(0, SeekOrigin.Begin)
                                AStream.CopyTo(fileStream)
                            End Using
                        End Using

                        Process.Start(NewFileName)
                    Catch ex As Exception
                        ' A copy B viewing error likewise stays inside this block.
                        MsgBox(ex.Message, 0 + vbCritical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "C" Then
                    'View
                    Try
                        strPdfFileName = "5498Sa_Copy_C.PDF"
                        Dim NewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdfFileName))
                        Using AStream As Stream = copyCForm.PrintToPDF(forms, prtParam)

                            Using fileStream As FileStream = System.IO.File.Create(Path.Combine(TempFolderPath, NewFileName))

                                Threading.Thread.Sleep(500)

                                AStream.Seek(0, SeekOrigin.Begin)
                                AStream.CopyTo(fileStream)
                            End Using
                        End Using

                        Process.Start(NewFileName)
                    Catch ex As Exception
                        ' A copy C viewing error likewise stays inside this block.
                        MsgBox(ex.Message, 0 + vbCritical, "Tax Form Viewing")
                    End Try
                End If
            Else
                If copy = "A" Then
                    ' Prints directly with the same parameters. Errors here fall to the outer
                    ' Catch.
                    copyAForm.Print(forms, prtParam)
                End If
                If copy = "B" Then
                    copyBForm.Print(forms, prtParam)
                End If
                If copy = "C" Then
                    copyCForm.Print(forms, prtParam)
                End If
            End If
            MyMsg.FlushMemory()

        Catch ex As Exception
            ' Any failure outside the per-copy viewing blocks lands here. It flags the error so
            ' the next call only resets, and it drops every queued row.
            MsgBox(ex.Message, 0 + vbCritical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact text "Laser Generated" selects Laser; any other value, including Nothing,
    ''' gives Pre_Printed.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        If (printOption = "Laser Generated") Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Laser
        Else
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Pre_Printed
        End If
    End Function

    ''' <summary>
    ''' Returns Corrected on every call, so both tax forms and instructions use that form kind.
    ''' </summary>
    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.Corrected
    End Function

    ''' <summary>
    ''' Reads rows 0 to numberOfForms-1 from _dataset1's first table, so Print5498Sa must fill
    ''' _dataset1 first. Each row becomes one 5498-SA form object with only its non-empty values
    ''' set.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim forms5498_5A As New List(Of Object)

        For i As Integer = 0 To numberOfForms - 1

            Dim f As New FireFormData.Forms2022._5498_SA

            Dim iFederalId As String = _dataset1.Tables(0).Rows(i).Item("FEDERALID").ToString
            Dim iPName As String = _dataset1.Tables(0).Rows(i).Item("P_NAME").ToString & " " & _dataset1.Tables(0).Rows(i).Item("P_NAME2").ToString
            Dim iPAddress1 As String = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN1").ToString
            Dim iPAddress2 As String = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN2").ToString
            Dim iFilerCity As String = _dataset1.Tables(0).Rows(i).Item("FilerCity").ToString
            Dim iFilerState As String = _dataset1.Tables(0).Rows(i).Item("FilerState").ToString
            Dim sFilerZip As String = _dataset1.Tables(0).Rows(i).Item("FilerZip").ToString
            Dim sFilerCountryCode As String
            ' A non-empty zip is taken to start with a 4-character country prefix. "US, 02110"
            ' gives the prefix "US, ", which becomes "US" after removing ", " and then blank, and
            ' the zip becomes "02110". A non-empty zip shorter than 4 characters throws at Remove.
            If Not String.IsNullOrEmpty(sFilerZip) Then
                'Check the country code
                sFilerCountryCode = StringUtil.GetLeft(sFilerZip, 4)
                sFilerCountryCode = Replace(sFilerCountryCode, ", ", "")
                If (sFilerCountryCode.ToUpper = "US") Then
                    sFilerCountryCode = ""
                End If
                sFilerZip = sFilerZip.Remove(0, 4)
            Else
                sFilerCountryCode = String.Empty
            End If
            Dim sPhone As String = _dataset1.Tables(0).Rows(i).Item("Phone").ToString


            Dim iRecSSN As String = _dataset1.Tables(0).Rows(i).Item("R_SSN").ToString
            Dim iRecFName As String = _dataset1.Tables(0).Rows(i).Item("R_FNAME").ToString
            Dim iRecMName As String = _dataset1.Tables(0).Rows(i).Item("R_MNAME").ToString
            Dim iRecLName As String = _dataset1.Tables(0).Rows(i).Item("R_LNAME").ToString
            Dim iRecSuffix As String = _dataset1.Tables(0).Rows(i).Item("R_SUFFIX").ToString
            ' The name parts are joined with single spaces. A blank middle name leaves a double
            ' space inside, and Trim later removes only the outer spaces.
            Dim iRecName As String = iRecFName & " " & iRecMName & " " & iRecLName & " " & iRecSuffix

            Dim iRecName2 As String = _dataset1.Tables(0).Rows(i).Item("R_NAME2").ToString

            Dim iRecAddress1 As String = _dataset1.Tables(0).Rows(i).Item("RecAddress1").ToString
            Dim iRecAddress2 As String = _dataset1.Tables(0).Rows(i).Item("RecAddress2").ToString
            Dim iRecAddress As String = iRecAddress1 & " " & iRecAddress2
            Dim iRecCity As String = _dataset1.Tables(0).Rows(i).Item("RecCity").ToString
            Dim iRecState As String = _dataset1.Tables(0).Rows(i).Item("RecState").ToString
            Dim sRecZip As String = _dataset1.Tables(0).Rows(i).Item("RecZip").ToString
            Dim sRecCountryCode As String
            ' Same 4-character prefix rule as the filer zip. A non-US prefix goes through
            ' GetCountry, which hands the code back.
            If Not String.IsNullOrEmpty(sRecZip) Then
                'Check the country code
                sRecCountryCode = StringUtil.GetLeft(sRecZip, 4)
                sRecCountryCode = Replace(sRecCountryCode, ", ", "")
                If (sRecCountryCode.ToUpper = "US") Then
                    sRecCountryCode = ""
                Else
                    sRecCountryCode = GetCountry(sRecCountryCode)
                End If
                sRecZip = sRecZip.Remove(0, 4)
            Else
                sRecCountryCode = ""
            End If

            ' CBool on the text "True"/"False" parses it, but an empty value from DBNull throws.
            ' That is why every added row sets all five flags.
            Dim bIsVoid As Boolean = CBool(_dataset1.Tables(0).Rows(i).Item("IsVoid").ToString)
            Dim bIsCorrected As Boolean = CBool(_dataset1.Tables(0).Rows(i).Item("IsCorrected").ToString)

            Dim iAccountNumber As String = _dataset1.Tables(0).Rows(i).Item("ACCT_NO").ToString
            Dim iTotalContributions As String = _dataset1.Tables(0).Rows(i).Item("TotalContributions").ToString
            Dim iContributionCurrentYear As String = _dataset1.Tables(0).Rows(i).Item("ContributionCurrentYear").ToString
            Dim iContributionNextYear As String = _dataset1.Tables(0).Rows(i).Item("ContributionNextYear").ToString
            Dim iRollover As String = _dataset1.Tables(0).Rows(i).Item("Rollover").ToString
            Dim iFairMarket As String = _dataset1.Tables(0).Rows(i).Item("FairMarket").ToString

            Dim bIsHSA As Boolean = CBool(_dataset1.Tables(0).Rows(i).Item("IsHSA").ToString)
            Dim bIsArcherMSA As Boolean = CBool(_dataset1.Tables(0).Rows(i).Item("IsArcherMSA").ToString)
            Dim bIsMaMSA As Boolean = CBool(_dataset1.Tables(0).Rows(i).Item("IsMaMSA").ToString)

            ' Fields are set only when the value is non-empty, so blank data leaves the form field
            ' at its default.
            If Not String.IsNullOrEmpty(iFederalId) Then
                f.TRUSTEES_TIN_ = iFederalId
            End If

            If Not String.IsNullOrEmpty(iPName) Then
                f.TRUSTEES_Name1_ = iPName.Trim
            End If
            If Not String.IsNullOrEmpty(iPAddress1) Then
                f.TRUSTEES_address_1_ = iPAddress1.Trim
            End If
            If Not String.IsNullOrEmpty(iPAddress2) Then
                f.TRUSTEES_address_2_ = iPAddress2.Trim
            End If
            If Not String.IsNullOrEmpty(iFilerCity) Then
                f.TRUSTEES_city_ = iFilerCity.Trim
            End If
            If Not String.IsNullOrEmpty(iFilerState) Then
                f.TRUSTEES_state_ = iFilerState.Trim
            End If

            If Not String.IsNullOrEmpty(sFilerCountryCode) Then
                f.TRUSTEES_country_code_ = sFilerCountryCode.Trim
            End If
            If Not String.IsNullOrEmpty(sFilerZip) Then
                f.TRUSTEES_ZIP_code_ = sFilerZip.Trim
            End If

            If Not String.IsNullOrEmpty(sPhone) Then
                f.TRUSTEES_telephone_number_ = sPhone
            End If

            If Not String.IsNullOrEmpty(iRecSSN) Then
                f.PARTICIPANTS_TIN_ = iRecSSN
            End If

            ' Testing the trimmed name stops a name made only of the joining spaces from being
            ' set.
            If Not String.IsNullOrEmpty(iRecName.Trim) Then
                f.PARTICIPANTS_Name1_ = iRecName.Trim
            End If
            If Not String.IsNullOrEmpty(iRecName2) Then
                f.PARTICIPANTS_Name2_ = iRecName2.Trim
            End If
            If Not String.IsNullOrEmpty(iRecAddress.Trim) Then
                f.PARTICIPANTS_address_1_ = iRecAddress.Trim
            End If
            If Not String.IsNullOrEmpty(iRecCity) Then
                f.PARTICIPANTS_city_ = iRecCity.Trim
            End If

            If Not String.IsNullOrEmpty(iRecState) Then
                f.PARTICIPANTS_state_ = iRecState.Trim
            End If
            If Not String.IsNullOrEmpty(sRecCountryCode) Then
                f.PARTICIPANTS_country_ = sRecCountryCode.Trim
            End If
            If Not String.IsNullOrEmpty(sRecZip) Then
                f.PARTICIPANTS_ZIP_ = sRecZip.Trim
            End If

            ' The void and corrected flags are always copied, unlike the text fields.
            f.VOID_ = bIsVoid
            f.CORRECTED_ = bIsCorrected

            If Not String.IsNullOrEmpty(iAccountNumber) Then
                f.Account_number_ = iAccountNumber
            End If

            ' Maps TotalContributions to Archer_MSA_made_2018_, ContributionCurrentYear to
            ' Total_contributions_made_2018_, and ContributionNextYear to Total_contrib_2019_.
            ' Each text amount goes through PrintTaxForms.GetNumber.
            If Not String.IsNullOrEmpty(iTotalContributions) Then
                f.Archer_MSA_made_2018_ = PrintTaxForms.GetNumber(iTotalContributions)
            End If
            If Not String.IsNullOrEmpty(iContributionCurrentYear) Then
                f.Total_contributions_made_2018_ = PrintTaxForms.GetNumber(iContributionCurrentYear)
            End If
            If Not String.IsNullOrEmpty(iContributionNextYear) Then
                f.Total_contrib_2019_ = PrintTaxForms.GetNumber(iContributionNextYear)
            End If
            If Not String.IsNullOrEmpty(iRollover) Then
                f.Rollover_contributions_ = PrintTaxForms.GetNumber(iRollover)
            End If
            If Not String.IsNullOrEmpty(iFairMarket) Then
                f.FMV_ = PrintTaxForms.GetNumber(iFairMarket)
            End If


            ' The three flags are checked in order, so when more than one is true the last match
            ' wins. IsMaMSA overrides IsArcherMSA, which overrides IsHSA.
            If bIsHSA Then
                f.Type_of_account_ = FireFormInterfaces.Forms2022.e_5498_SAType_of_account_.HSA
            End If
            If bIsArcherMSA Then
                f.Type_of_account_ = FireFormInterfaces.Forms2022.e_5498_SAType_of_account_.MSA
            End If
            If bIsMaMSA Then
                f.Type_of_account_ = FireFormInterfaces.Forms2022.e_5498_SAType_of_account_.Ma_MSA
            End If

            forms5498_5A.Add(f)
            MyMsg.FlushMemory()
        Next
        Return forms5498_5A
    End Function


    '**********************************************************************
    '* Print 5498Sa Instruction 
    '**********************************************************************
    Public Sub Print5498SaInstructions(ByRef output As String, ByRef copy As String)
        ' Builds a single void form and, only for copy B, renders the copy B backer as a PDF in
        ' the temp folder and opens it. Any other copy letter produces nothing.
        Dim strPdfFileName As String
        Dim form5498_5BForms As New List(Of Object)
        form5498_5BForms = GetInstructions(1)

        'Print the form 
        Dim prtParam As New FireFormPDF.PrintParameters
        With prtParam
            .PrintType = GetPrintType("Laser Generated")
            .FormKind = GetFormKind()
        End With

        strPdfFileName = "5498SaInstruction.PDF"
        Dim NewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdfFileName))

        'Print the instructions on the copy B backer
        If copy = "B" Then
            Using AStream As Stream = New FireFormPDF.Forms2022.Print_5134_L58SAB_5498SA_2022_Backer().PrintToPDF(form5498_5BForms, prtParam)
                Using fileStream As FileStream = System.IO.File.Create(Path.Combine(TempFolderPath, NewFileName))
                    ' Rewinds before copying, since CopyTo starts from the current position.
                    AStream.Seek(0, SeekOrigin.Begin)
                    AStream.CopyTo(fileStream)
                End Using
            End Using
            Process.Start(NewFileName)
        End If

    End Sub

    ''' <summary>
    ''' Creates numberOfForms empty 5498-SA objects with only VOID_ set, for printing the backer.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
        'Fill in the model form
        Dim forms5498_5B As New List(Of Object)


        For i As Integer = 0 To numberOfForms - 1
            Dim f As New FireFormData.Forms2022._5498_SA

            f.VOID_ = True

            forms5498_5B.Add(f)
        Next
        Return forms5498_5B
    End Function
End Class
