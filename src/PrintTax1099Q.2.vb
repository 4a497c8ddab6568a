' Gathers Form 1099-Q recipient data from the database, marks records printed or unprinted, and
' renders the forms to PDF files or a printer. PopulateRecipientsForPrinting fills two list boxes
' with a filer's unprinted and printed recipients. Prepare1099Q and Combined1099Q each append view
' rows for one payer, recipient and ClientId, to the shared table Dt and to Dt2. PrintTotal,
' PrintOnBlankForm and PrintLast4Ssn then add or rewrite rows in Dt. Print1099Q copies Dt, empties
' it, maps each row to a form data object in GetTaxData and hands the list to one of three copy
' renderers. Because Dt and BPrintError are Shared, every instance reads and changes the same
' batch and error flag.
Imports LanraNix.TaxSoftware.DocumentGeneration
Imports LanraNix.Utilities
Imports Forms2022_1099_Q
Imports PdfConversion
Imports System.IO
Imports System.Windows.Forms
Imports TaxSoftware.Library

''' <summary>
''' Derives from BaseVm but gives real behaviour only to IsValid; the other BaseVm overrides throw
''' NotImplementedException.
''' </summary>
Public Class PrintTax1099Q
    Inherits BaseVm

    ''' <summary>
    ''' Host view model through which every SQL query and update in this class runs, and which
    ''' GetFilers passes to each FilerVm; only the MdiHostVm constructor sets it, so those methods
    ''' need an instance built that way.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Entity context created once per instance and used only for the filer, country and province
    ''' lookups.
    ''' </summary>
    Private ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt by GetFilers, which clears it first so repeated calls do not stack duplicate filers.
    ''' </summary>
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Holds the single table snapshot taken from Dt at print time; GetTaxData reads its rows by
    ''' index, so Print1099Q must set it before GetTaxData runs.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Accumulates the view rows from Combined1099Q with their stored values; PrintTotal sums it
    ''' into a totals row and then clears it.
    ''' </summary>
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Last Prepare1099Q query result after decryption; its rows are merged into Dt, and Print1099Q
    ''' clears it.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Data behind the top and bottom list boxes; PopulateRecipientsForPrinting replaces both on
    ''' each call.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable

    ''' <summary>
    ''' Shared batch of form rows that every instance appends to and Print1099Q consumes. A new
    ''' DataTable has no columns until Merge adds them, so the methods that call Dt.NewRow and set
    ''' named columns such as IsVoid need at least one Prepare1099Q merge first.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Set when Print1099Q fails; because it is Shared, the next Print1099Q call on any instance
    ''' sees it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Public StrWhere As String = "0"

    ''' <summary>
    ''' True after a ClientId of "98" is seen, and PrintTotal then appends one void record.
    ''' Combined1099Q resets it for ordinary ClientIds; Prepare1099Q never does.
    ''' </summary>
    Private _bVoid As Boolean = False
    ''' <summary>
    ''' Only this constructor supplies the host view model; instances made with the other two leave
    ''' _currMdiHostVm as Nothing.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        ' ReSharper disable once JoinDeclarationAndInitializer
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Stores the filer but leaves _currMdiHostVm unset, so the query methods cannot run on such an
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        ' ReSharper disable once JoinDeclarationAndInitializer
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns an empty dictionary, so validation always reports no errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)

    End Function

    ''' <summary>
    ''' Builds a FilerVm for each filer Id in the database. It returns a message when there are none
    ''' and an empty string otherwise, so callers can test the result for success.
    ''' </summary>
    Public Function GetFilers() As String
        Dim errorMessage As String
        Dim filerList = From f In Context.Filers Select f.Id
        Filers.Clear()

        If Not filerList.Any Then
            errorMessage = "There are no filers/payers"
        Else
            For Each calc As Integer In filerList
                Filers.Add(New FilerVm(_currMdiHostVm, calc))
            Next
            errorMessage = String.Empty
        End If

        Return errorMessage

    End Function

    ''' <summary>
    ''' Every path returns countryCode as it was passed, including a lookup that finds no row or
    ''' throws. The query result only decides which Return is reached.
    ''' </summary>
    Public Function GetCountry(ByVal countryCode As String) As String
        Try
            Dim countryName = (From form In context.lkupCountries
                                Where (form.Code = countryCode)
                                Select form.Name).FirstOrDefault
            If countryName.ToString() IsNot Nothing Then
                If countryCode = "UK" Then
                    countryCode = countryCode
                    Return countryCode

                End If
                Return countryCode
            End If
        Catch ex As Exception
        End Try
        Return countryCode

    End Function

    ''' <summary>
    ''' Maps a province code to its name from lkupStateOrProvinces. When no row matches,
    ''' FirstOrDefault gives Nothing and the ToString call throws; the empty Catch then falls
    ''' through and returns the code unchanged, so a miss costs an exception but never reaches the
    ''' caller.
    ''' </summary>
    Public Function GetProvince(ByVal provindeCode As String) As String
        Try
            Dim provinceText = (From form In context.lkupStateOrProvinces
                                Where (form.StateOrProvinceCode = provindeCode)
                                Select form.Name).FirstOrDefault.ToString
            If provinceText IsNot Nothing Then
                Return provinceText
            Else
                Return provindeCode
            End If

        Catch ex As Exception
        End Try
        Return provindeCode

    End Function

    ''' <summary>
    ''' These BaseVm members are not supported by this class and throw if called.
    ''' </summary>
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
    ''' Runs two queries for filer id: one for IsPrinted = 0 rows feeding lstTop, and one for
    ''' IsPrinted = 1 rows feeding lstbottom. Both are limited by the corrected flag and, unless
    ''' isEfiled is 2, by the e-file flag. Each row's display text is rebuilt with its decrypted TIN
    ''' and bound through a BindingSource, so filter and sort are applied in memory. Errors are
    ''' shown in a message box, and the returned string stays empty.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As Windows.Forms.ListBox, ByRef lstbottom As Windows.Forms.ListBox, ByRef taxform As String, ByRef sorting As String,
                                                  ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Dim errorMessage As String = String.Empty
        Dim whereClause As String
        Dim sqlprocesstable As String
        Try
            Dim Order As String = String.Empty
            ' Puts 100 spaces before ClientId in the display text, so each item still ends with
            ' its ClientId, set apart from the name part.
            Dim Paddin As String = New String(CType(" ", Char), 100)
            ' Maps the sort choice to an ORDER BY clause. The placeholder "Select Sort Option" and
            ' "TIN" both order by TaxId, and any other text leaves Order empty, so the query has
            ' no ORDER BY.
            If sorting = "Select Sort Option" Then
                Order = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                Order = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                Order = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                Order = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                Order = " ORDER BY bus.EntityName2"
            End If
            ' The table name is fixed, so the check on the next line always passes.
            Dim formTable As String = "IrsFormData1099Q"

            If formTable <> String.Empty Then
                ' Display text is TaxId, " - ", last, first and middle names, entity name,
                ' padding, then ClientId. Any NULL operand makes || yield NULL, so IFNULL turns
                ' missing name parts into empty strings to keep one null column from blanking the
                ' whole item.
                whereClause = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " & _
                " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" + Paddin + "' || " + formTable + ".ClientId as TaxIdAndEntityName " + _
                    " From BusinessEntity bus, Recipient recip, " + formTable + " where recip.RecipientEntityId = bus.Id " + _
                    "And " + formTable + ".RecipientId = recip.Id  And " + formTable + ".IsPrinted = 0 and recip.FilerId = " & id

                ' Corrected and original forms are never mixed in one list: the flag picks exactly
                ' one IsCorrected value.
                If isCorrected Then
                    whereClause = whereClause + " And " + formTable + ".IsCorrected = 1 "
                Else
                    whereClause = whereClause + " And " + formTable + ".IsCorrected = 0 "
                End If

                ' An isEfiled of 2 takes both e-filed and not e-filed rows; any other value is
                ' compared with IsEfile directly. Order is appended last in both branches, so
                ' ORDER BY always ends the statement.
                If Not isEfiled = 2 Then
                    whereClause = whereClause + " And " + formTable + ".IsEfile = " & isEfiled & " " & Order
                Else
                    whereClause = whereClause + Order
                End If
                DtNotPrintRecipients = _currMdiHostVm.GetDetails(whereClause)
                ' The first 24 characters of the display text are taken as the stored, encrypted
                ' TaxId. They are decrypted and swapped back in with Replace, so an item reading
                ' "<24-char value> - Smith Ann" becomes "123-45-6789 - Smith Ann". A row shorter
                ' than 24 characters makes Substring throw, and the Catch below then ends the
                ' whole fill.
                For index = 0 To DtNotPrintRecipients.Rows.Count - 1
                    Dim TempId As String = DtNotPrintRecipients.Rows(index).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                    Dim deTempID = DataEncryption.Decrypt(TempId)
                    DtNotPrintRecipients.Rows(index).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(index).Item("TaxIdAndEntityName").ToString.Replace(TempId, deTempID)

                Next

                ' Tables(0) is the unprinted list; Tables(1), added further down, is the printed
                ' list.
                Dim CombinedDataSet As New DataSet
                Dim DataSource As BindingSource
                CombinedDataSet.Tables.Add(DtNotPrintRecipients)
                DataSource = New BindingSource
                DataSource.DataSource = CombinedDataSet.Tables(0)

                lstTop.ValueMember = "Id"
                lstTop.DisplayMember = "TaxIdAndEntityName"
                lstTop.DataSource = DataSource
                ' Clears the selection that binding places on the first item.
                lstTop.SelectedIndex = -1

                ' The search box placeholder text means no search. Otherwise searchtop picks which
                ' list gets the LIKE filter, and the other list has its filter removed. Single
                ' quotes are doubled so the text stays inside the filter's string literal.
                If searchtext = "Search for Recipient" Then
                    DataSource.RemoveFilter()
                Else
                    If searchtop = True Then
                        DataSource.Filter = "TaxIdAndEntityName Like " + "'%" + Replace(searchtext, "'", "''") + "%'"
                    Else
                        DataSource.RemoveFilter()
                    End If
                End If

                ' The display text now starts with the decrypted TIN, so an ascending sort on it
                ' orders items by readable TIN rather than by the stored TaxId that the SQL ORDER
                ' BY used.
                If sorting = "TIN" Then
                    DataSource.Sort = "TaxIdAndEntityName ASC"
                End If

                ' Same query as the top list except IsPrinted = 1, so a recipient shows in exactly
                ' one of the two lists.
                sqlprocesstable = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " & _
             " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" + Paddin + "' || " + formTable + ".ClientId as TaxIdAndEntityName " + _
                 " From BusinessEntity bus, Recipient recip, " + formTable + " where recip.RecipientEntityId = bus.Id " + _
                 "And  " + formTable + ".RecipientId = recip.Id  And " + formTable + ".IsPrinted = 1 and recip.FilerId = " & id

                If isCorrected Then
                    sqlprocesstable = sqlprocesstable + " And " + formTable + ".IsCorrected = 1 "
                Else
                    sqlprocesstable = sqlprocesstable + " And " + formTable + ".IsCorrected = 0 "
                End If

                If Not isEfiled = 2 Then
                    sqlprocesstable = sqlprocesstable + " And " + formTable + ".IsEfile = " & isEfiled & " " & Order
                Else
                    sqlprocesstable = sqlprocesstable + Order
                End If
                DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlprocesstable)

                ' Same 24-character decryption as for the top list.
                For index = 0 To DtPrintedRecipients.Rows.Count - 1
                    Dim TempId As String = DtPrintedRecipients.Rows(index).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                    Dim deTempID = DataEncryption.Decrypt(TempId)
                    DtPrintedRecipients.Rows(index).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(index).Item("TaxIdAndEntityName").ToString.Replace(TempId, deTempID)
                Next
                CombinedDataSet.Tables.Add(DtPrintedRecipients)

                Dim bindingsourceafter As BindingSource
                bindingsourceafter = New BindingSource
                bindingsourceafter.DataSource = CombinedDataSet.Tables(1)

                lstbottom.ValueMember = "Id"
                lstbottom.DisplayMember = "TaxIdAndEntityName"
                lstbottom.DataSource = bindingsourceafter
                lstbottom.SelectedIndex = -1

                ' Mirror of the top-list filter: the search applies here only when searchtop is
                ' False.
                If searchtext = "Search for Recipient" Then
                    bindingsourceafter.RemoveFilter()
                Else
                    If Not searchtop = True Then
                        bindingsourceafter.Filter = "TaxIdAndEntityName Like " + "'%" + Replace(searchtext, "'", "''") + "%'"
                    Else
                        bindingsourceafter.RemoveFilter()
                    End If
                End If

                If sorting = "TIN" Then
                    bindingsourceafter.Sort = "TaxIdAndEntityName ASC"
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return errorMessage

    End Function

    ''' <summary>
    ''' Marks one 1099-Q row printed, matched by both RecipientId and ClientId, which moves it from
    ''' the top list to the bottom list on the next PopulateRecipientsForPrinting call.
    ''' </summary>
    Public Function SetPrinted1099Q(ByRef id As String, ByRef trans As String) As String
        Try
            Dim CommandUp As String = "UPDATE IrsFormData1099Q SET IsPrinted = 1 "
            ' Single quotes in ClientId are doubled so the value stays inside the SQL string
            ' literal. Errors, including a non-numeric id, are returned as the message text;
            ' an empty string means success.
            CommandUp = CommandUp + "WHERE RecipientId = " + ToSqlInteger(id) + " And ClientId = '" + Replace(trans, "'", "''") + "'"
            _currMdiHostVm.UpdateDetails(CommandUp)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Reverses SetPrinted1099Q for the same RecipientId and ClientId pair, returning the row to
    ''' the unprinted list; errors come back as message text and an empty string means success.
    ''' </summary>
    Public Function SetNotPrinted1099Q(ByRef id As String, ByRef trans As String) As String
        Try
            Dim CommandUp As String = "UPDATE IrsFormData1099Q SET IsPrinted = 0 "
            CommandUp = CommandUp + "WHERE RecipientId = " + ToSqlInteger(id) + " And ClientId = '" + Replace(trans, "'", "''") + "'"
            _currMdiHostVm.UpdateDetails(CommandUp)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Trims the text, parses it as a Long under the invariant culture and returns the canonical
    ''' digits: " 0042 " becomes "42" and "-7" stays "-7". Non-integer text throws FormatException
    ''' and values beyond Long throw OverflowException, so only digits and an optional minus sign
    ''' reach the SQL text.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Return Long.Parse(value.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Fetches the view rows for one payer, recipient and ClientId, decrypts both TINs and merges
    ''' the rows into the shared Dt. ClientIds "98" and "99" skip the query, and "98" also sets the
    ''' void flag for PrintTotal.
    ''' </summary>
    Public Sub Prepare1099Q(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If Not transId = "98" AndAlso Not transId = "99" Then
                Dim CommandT As String = "select * from viewForm1099qPerRecipientPerFiler "
                CommandT = CommandT + "Where CompFedId = " + ToSqlInteger(payerId) + " AND PERSID = " + ToSqlInteger(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"
                DtListbox = _currMdiHostVm.GetDetails(CommandT)
                For index = 0 To DtListbox.Rows.Count - 1
                    ' Decryption happens in place before the merge, so Dt holds readable TINs;
                    ' PrintLast4Ssn relies on this when it masks R_SSN.
                    DtListbox.Rows(index).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(index).Item("R_SSN").ToString)
                    DtListbox.Rows(index).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(index).Item("FEDERALID").ToString)

                    Dim zip = DtListbox.Rows(index).Item("RecZip").ToString()
                    ' When a ZIP's first two characters are "CA", RecState is replaced with the
                    ' looked-up province name; for example, RecZip "CA, A1B 2C3" with RecState
                    ' "ON" gets the name found for "ON". Blank or whitespace-only ZIPs skip the
                    ' check.
                    If Not String.IsNullOrEmpty(zip.Trim()) Then
                        zip = StringUtil.GetLeft(zip, 2)
                        If zip = "CA" Then
                            Dim prov = DtListbox.Rows(index).Item("RecState").ToString()
                            DtListbox.Rows(index).Item("RecState") = GetProvince(prov)
                        End If
                    End If

                Next
                ' Merge adds the view's columns to Dt on first use and appends the rows; later
                ' NewRow calls on Dt depend on that schema.
                Dt.Merge(DtListbox)
            End If
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks R_SSN in Dt down to its last four characters. An 11-character value such as
    ''' "123-45-6789" becomes "***-**-6789", and a 10-character value such as "12-3456789" becomes
    ''' "**-***6789". Any other value is blanked, including 11-character values starting "000",
    ''' 10-character values starting "00", and empty values. Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim formattedEin As String
            Dim ein As String
            Dim newein As String = String.Empty

            Dim lenein As Integer
            For index = 0 To Dt.Rows.Count - 1
                newein = String.Empty
                ein = Dt.Rows(index).Item("R_SSN").ToString
                lenein = Len(ein)
                If lenein = 11 AndAlso Not ein.Substring(0, 3) = "000" Then
                    formattedEin = "***-**-" + StringUtil.GetRight(ein, 4)
                    newein = formattedEin
                ElseIf lenein = 10 AndAlso Not ein.Substring(0, 2) = "00" Then
                    formattedEin = "**-***" + StringUtil.GetRight(ein, 4)
                    newein = formattedEin
                End If
                Dt.Rows(index).Item("R_SSN") = newein
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the same view query as Prepare1099Q but keeps the rows undecrypted in Dt2. An ordinary
    ''' ClientId clears the void flag, "98" sets it, and "99" leaves it unchanged.
    ''' </summary>
    Public Sub Combined1099Q(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If Not transId = "98" AndAlso Not transId = "99" Then
                Dim CommandT As String = "select * from viewForm1099qPerRecipientPerFiler "
                CommandT = CommandT + "Where CompFedId = " + ToSqlInteger(payerId) + " AND PERSID = " + ToSqlInteger(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"
                DtWorking = _currMdiHostVm.GetDetails(CommandT)
                ' Dt2 keeps stored values, so its TINs stay encrypted; PrintTotal reads only payer
                ' names, the row count and amounts from it.
                Dt2.Merge(DtWorking)
                _bVoid = False
            ElseIf transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one blank void form to Dt. Columns not set stay DBNull, which GetTaxData reads as
    ''' empty text, so the form prints with no names, amounts or year.
    ''' </summary>
    Private Sub CreateVoidRecord1099Q()
        Try
            Dim newdRow As DataRow
            newdRow = Dt.NewRow

            newdRow.Item("ACCT_NO") = ""
            newdRow.Item("R_SSN") = ""
            newdRow.Item("R_FNAME") = ""
            newdRow.Item("R_LNAME") = ""
            newdRow.Item("R_NAME2") = ""
            newdRow.Item("ID_CLIENT") = ""
            newdRow.Item("IsVoid") = True
            newdRow.Item("IsCorrected") = False
            newdRow.Item("IsTrustee") = False
            newdRow.Item("IsPrivate") = False
            newdRow.Item("IsState") = False
            newdRow.Item("IsCoverdell") = False
            newdRow.Item("IsBeneficiary") = False
            Dt.Rows.Add(newdRow)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The void record is added first, even when Dt2 is empty. With ClientId "99" it copies Dt2 and
    ''' appends one void-marked summary row to Dt, holding the payer name, a recipient count and
    ''' sums of the four amount columns. For example, three Dt2 rows with GrossDistribution 100, 250
    ''' and 50 give a row with count 3 and GrossDistribution 400.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then
            CreateVoidRecord1099Q()
        End If

        If Dt2.Rows.Count = 0 Then
            Exit Sub
        End If

        If transid = "99" Then
            Dim DtTotal As DataTable = Dt2.Copy()
            Try
                Dim name As String = DtTotal.Rows(0).Item("P_NAME").ToString + " " + DtTotal.Rows(0).Item("P_NAME2").ToString
                Dim numrecipientsstring As String = DtTotal.Rows.Count.ToString()
                ' SUM over a column whose values are all null returns DBNull, whose text is empty,
                ' so the checks below leave such amounts unset.
                Dim GrossDistribution As String = DtTotal.Compute("SUM(GrossDistribution)", "").ToString
                Dim Earnings As String = DtTotal.Compute("SUM(Earnings)", "").ToString
                Dim Basis As String = DtTotal.Compute("SUM(Basis)", "").ToString
                Dim FairMarket As String = DtTotal.Compute("SUM(FairMarket)", "").ToString

                Dim newdRow As DataRow
                newdRow = Dt.NewRow

                newdRow.Item("P_NAME") = name.Trim
                newdRow.Item("P_NAME2") = String.Empty
                ' The count goes into the first payer address line, after the NumberOfRecipients
                ' label text.
                newdRow.Item("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients + " " + numrecipientsstring
                If GrossDistribution <> "" Then
                    newdRow.Item("GrossDistribution") = GrossDistribution
                End If
                If Earnings <> "" Then
                    newdRow.Item("Earnings") = Earnings
                End If
                If Basis <> "" Then
                    newdRow.Item("Basis") = Basis
                End If
                If FairMarket <> "" Then
                    newdRow.Item("FairMarket") = FairMarket
                End If
                newdRow.Item("IsVoid") = True
                newdRow.Item("IsCorrected") = False
                newdRow.Item("IsTrustee") = False
                newdRow.Item("IsPrivate") = False
                newdRow.Item("IsState") = False
                newdRow.Item("IsCoverdell") = False
                newdRow.Item("IsBeneficiary") = False
                Dt.Rows.Add(newdRow)

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Dt2 is cleared only on the "99" path, so for other ClientIds it keeps
                ' accumulating until a totals run.
                Dt2.Clear()
                DtTotal.Clear()
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Inserts placeholder rows at the top of Dt, so the first one or two forms of the batch come
    ''' before the real data. The VoidPrintBlank and VoidPrintPrint options add one void row, the
    ''' KeepPrint options one non-void blank row, VoidVoidPrint two void rows and KeepKeepPrint two
    ''' blank rows. Any other option adds nothing, and errors, such as Dt still having no columns,
    ''' are swallowed.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try
            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim newdRow1 As DataRow
                newdRow1 = Dt.NewRow
                newdRow1.Item("IsVoid") = True
                newdRow1.Item("IsCorrected") = False
                newdRow1.Item("IsTrustee") = False
                newdRow1.Item("IsPrivate") = False
                newdRow1.Item("IsState") = False
                newdRow1.Item("IsCoverdell") = False
                newdRow1.Item("IsBeneficiary") = False
                ' dataDt refers to the same table as Dt, not a copy, so InsertAt changes Dt
                ' itself.
                Dim dataDt As DataTable = Dt
                dataDt.Rows.InsertAt(newdRow1, 0)
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim newdRow1 As DataRow
                newdRow1 = Dt.NewRow
                newdRow1.Item("IsVoid") = False
                newdRow1.Item("IsCorrected") = False
                newdRow1.Item("IsTrustee") = False
                newdRow1.Item("IsPrivate") = False
                newdRow1.Item("IsState") = False
                newdRow1.Item("IsCoverdell") = False
                newdRow1.Item("IsBeneficiary") = False
                Dim dataDt As DataTable = Dt
                dataDt.Rows.InsertAt(newdRow1, 0)
            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim newdRow1 As DataRow
                newdRow1 = Dt.NewRow
                newdRow1.Item("IsVoid") = True
                newdRow1.Item("IsCorrected") = False
                newdRow1.Item("IsTrustee") = False
                newdRow1.Item("IsPrivate") = False
                newdRow1.Item("IsState") = False
                newdRow1.Item("IsCoverdell") = False
                newdRow1.Item("IsBeneficiary") = False
                Dim dataDt As DataTable = Dt
                dataDt.Rows.InsertAt(newdRow1, 0)

                Dim newdRow2 As DataRow
                newdRow2 = Dt.NewRow
                newdRow2.Item("IsVoid") = True
                newdRow2.Item("IsCorrected") = False
                newdRow2.Item("IsTrustee") = False
                newdRow2.Item("IsPrivate") = False
                newdRow2.Item("IsState") = False
                newdRow2.Item("IsCoverdell") = False
                newdRow2.Item("IsBeneficiary") = False
                Dim dataDt2 As DataTable = Dt
                ' Index 1 places the second row after the first, giving two placeholders ahead of
                ' the real data.
                dataDt2.Rows.InsertAt(newdRow2, 1)
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim newdRow1 As DataRow
                newdRow1 = Dt.NewRow
                newdRow1.Item("IsVoid") = False
                newdRow1.Item("IsCorrected") = False
                newdRow1.Item("IsTrustee") = False
                newdRow1.Item("IsPrivate") = False
                newdRow1.Item("IsState") = False
                newdRow1.Item("IsCoverdell") = False
                newdRow1.Item("IsBeneficiary") = False
                Dim dataDt As DataTable = Dt
                dataDt.Rows.InsertAt(newdRow1, 0)

                Dim newdRow2 As DataRow
                newdRow2 = Dt.NewRow
                newdRow2.Item("IsVoid") = False
                newdRow2.Item("IsCorrected") = False
                newdRow2.Item("IsTrustee") = False
                newdRow2.Item("IsPrivate") = False
                newdRow2.Item("IsState") = False
                newdRow2.Item("IsCoverdell") = False
                newdRow2.Item("IsBeneficiary") = False
                Dim dataDt2 As DataTable = Dt
                dataDt2.Rows.InsertAt(newdRow2, 1)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Snapshots Dt, empties Dt and DtListbox for the next batch, and maps the snapshot to form
    ''' data. With output "View", the chosen copy (A, B or C) is rendered to a PDF in the temp
    ''' folder and opened; any other output value sends it straight to the printer. Margins are
    ''' converted from text with CInt, so non-numeric input throws and reaches the outer Catch.
    ''' </summary>
    Public Sub Print1099Q(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef bottomposition As String, ByRef printOption As String)
        Dim outputFileName As String
        Dim print5194Lqa As New FireFormPDF.Forms2022.Print_5194_LQA_1099Q_2022_OUTPUT()
        Dim print5195Lqb As New FireFormPDF.Forms2022.Print_5195_LQB_1099Q_2022_OUTPUT
        Dim print5196Lqc As New FireFormPDF.Forms2022.Print_5196_LQC_1099Q_2022_OUTPUT()

        Try
            ' After a failed print, the next call only resets the flag, clears the gathered
            ' rows and returns, so exactly one later print is skipped.
            If BPrintError = True Then
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Sub
            End If
            ' A fresh DataSet on each call; GetTaxData reads its first table.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            ' A copy rather than the table itself, so clearing Dt on the next lines leaves the
            ' snapshot intact.
            Dim dataDt As DataTable = Dt.Copy()
            _dataset1.Tables.Add(dataDt)
            Dim leftMgn As Integer = CInt(leftright)
            Dim topMgn As Integer = CInt(topmargin)
            DtListbox.Clear()
            Dt.Clear()

            Utilities.MyMsg.FlushMemory()

            ' The copy letter is passed along because it decides the recipient address layout in
            ' GetTaxData.
            Dim data As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)
            Dim param As New FireFormPDF.PrintParameters()
            param.PrintType = GetPrintType(printOption)
            param.FormKind = GetFormKind()
            ' Shifts preprinted output by leftright horizontally and topmargin vertically; the
            ' size offset stays zero.
            param.PrePrintedOffset = New System.Drawing.Point(leftMgn, topMgn)
            param.PrePrintedSizeOffset = New System.Drawing.Point(0, 0)

            If output = "View" Then

                If copy = "A" Then
                    Try
                        outputFileName = "1099Q_Copy_A.PDF"
                        Dim vfileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, outputFileName))
                        Using vfs As Stream = print5194Lqa.PrintToPDF(data, param)
                            Using vFile = File.Create(Path.Combine(TempFolderPath, vfileName))
                                System.Threading.Thread.Sleep(500)
                                ' Rewinds the rendered stream before copying, since CopyTo starts
                                ' from the current position.
                                vfs.Seek(0, SeekOrigin.Begin)
                                vfs.CopyTo(vFile)
                                vFile.Close()
                            End Using
                        End Using
                        ' Starting a process on a document path opens it with the program the
                        ' shell associates with that file type.
                        System.Diagnostics.Process.Start(vfileName)
                    Catch ex As Exception
                        ' A failure while viewing is reported here and does not set BPrintError,
                        ' unlike failures caught by the outer handler.
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

                If copy = "B" Then
                    Try
                        outputFileName = "1099Q_Copy_B.PDF"

                        Dim vfileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, outputFileName))
                        Using vfs As Stream = print5195Lqb.PrintToPDF(data, param)
                            Using vFile = File.Create(Path.Combine(TempFolderPath, vfileName))
                                System.Threading.Thread.Sleep(500)
                                vfs.Seek(0, SeekOrigin.Begin)
                                vfs.CopyTo(vFile)
                                vFile.Close()
                            End Using
                        End Using
                        System.Diagnostics.Process.Start(vfileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

                If copy = "C" Then
                    Try
                        outputFileName = "1099Q_Copy_C.PDF"

                        Dim vfileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, outputFileName))
                        Using vfs As Stream = print5196Lqc.PrintToPDF(data, param)
                            Using vFile = File.Create(Path.Combine(TempFolderPath, vfileName))
                                System.Threading.Thread.Sleep(500)
                                vfs.Seek(0, SeekOrigin.Begin)
                                vfs.CopyTo(vFile)
                                vFile.Close()
                            End Using
                        End Using
                        System.Diagnostics.Process.Start(vfileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
            Else
                ' Copy letters other than A, B and C produce nothing in either branch.
                If copy = "A" Then
                    print5194Lqa.Print(data, param)
                End If
                If copy = "B" Then
                    print5195Lqb.Print(data, param)
                End If
                If copy = "C" Then
                    print5196Lqc.Print(data, param)
                End If
            End If
            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            ' The gathered rows are dropped here too, so a failed batch is never retried from Dt.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact text "Laser Generated" selects laser output; anything else, including an
    ''' empty string, means preprinted forms.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.LaserPrint
        Else
            Return FireFormPDF.PrintParameters.PrintTypeEnum.PreprintedForm
        End If

    End Function

    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.Tax
    End Function

    ''' <summary>
    ''' Builds one _1099_Q object per snapshot row, in row order, so placeholder rows inserted at
    ''' the top become the first forms. Each field is assigned only when its text is non-empty; the
    ''' rest keep their defaults.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)
        Dim dataForms As New List(Of Object)
        For indx As Integer = 0 To numberOfForms - 1
            Dim data As New FireFormData.Forms2022._1099_Q
            Dim payerTin As String = _dataset1.Tables(0).Rows(indx).Item("FEDERALID").ToString
            Dim payerName1 As String = _dataset1.Tables(0).Rows(indx).Item("P_NAME").ToString
            Dim payerName2 As String = _dataset1.Tables(0).Rows(indx).Item("P_NAME2").ToString
            Dim payerAddr1 As String = _dataset1.Tables(0).Rows(indx).Item("P_ADDRLN1").ToString
            Dim payerAddr2 As String = _dataset1.Tables(0).Rows(indx).Item("P_ADDRLN2").ToString
            Dim payerCity As String = _dataset1.Tables(0).Rows(indx).Item("FilerCity").ToString
            Dim payerSate As String = _dataset1.Tables(0).Rows(indx).Item("FilerState").ToString
            Dim payerZip As String = _dataset1.Tables(0).Rows(indx).Item("FilerZip").ToString
            Dim FilerCountryCode As String
            ' The ZIP text carries a four-character country prefix. "US, 12345" gives "US, ", then
            ' "US" once ", " is removed, which is blanked for US payers; Remove(0, 4) then leaves
            ' "12345".
            If Not String.IsNullOrEmpty(payerZip) Then
                FilerCountryCode = StringUtil.GetLeft(payerZip, 4)
                FilerCountryCode = Replace(FilerCountryCode, ", ", "")
                If (FilerCountryCode.ToUpper() = "US") Then
                    FilerCountryCode = ""
                End If

                payerZip = payerZip.Remove(0, 4)
            Else
                FilerCountryCode = String.Empty
            End If
            Dim payerPhone As String = _dataset1.Tables(0).Rows(indx).Item("Phone").ToString
            Dim recpTin As String = _dataset1.Tables(0).Rows(indx).Item("R_SSN").ToString
            Dim recpFname As String = _dataset1.Tables(0).Rows(indx).Item("R_FNAME").ToString
            Dim recpMname As String = _dataset1.Tables(0).Rows(indx).Item("R_MNAME").ToString
            Dim recpLname As String = _dataset1.Tables(0).Rows(indx).Item("R_LNAME").ToString
            Dim recpSuffix As String = _dataset1.Tables(0).Rows(indx).Item("R_SUFFIX").ToString
            Dim recpName1 As String = recpFname + " " + recpMname + " " + recpLname + " " + recpSuffix
            Dim recpName2 As String = _dataset1.Tables(0).Rows(indx).Item("R_NAME2").ToString
            Dim recpAddr1 As String = _dataset1.Tables(0).Rows(indx).Item("RecAddress1").ToString
            Dim recpAddr2 As String = _dataset1.Tables(0).Rows(indx).Item("RecAddress2").ToString
            Dim recpAddress1 As String = recpAddr1 + " " + recpAddr2

            Dim recpCity As String = _dataset1.Tables(0).Rows(indx).Item("RecCity").ToString
            Dim recpState As String = _dataset1.Tables(0).Rows(indx).Item("RecState").ToString
            Dim recpZip As String = _dataset1.Tables(0).Rows(indx).Item("RecZip").ToString
            Dim CountryCode As String
            ' Same parsing for the recipient, except that a non-US code goes through GetCountry:
            ' "CA, A1B 2C3" gives country "CA" and ZIP "A1B 2C3".
            If Not String.IsNullOrEmpty(recpZip) Then
                CountryCode = StringUtil.GetLeft(recpZip, 4)
                CountryCode = Replace(CountryCode, ", ", "")
                If (CountryCode.ToUpper() = "US") Then
                    CountryCode = ""
                Else
                    CountryCode = GetCountry(CountryCode)
                End If

                recpZip = recpZip.Remove(0, 4)
            Else
                CountryCode = ""
            End If
            ' Flags are read as text and converted to Boolean, so the "True" and "False" text of
            ' the view values, or of the rows added by other methods, converts directly.
            Dim bVoid As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsVoid").ToString
            Dim bCorrected As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsCorrected").ToString
            Dim bTrustee As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsTrustee").ToString
            Dim bPrivate As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsPrivate").ToString
            Dim bState As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsState").ToString
            Dim bCoverdell As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsCoverdell").ToString
            Dim bBeneficiary As Boolean = _dataset1.Tables(0).Rows(indx).Item("IsBeneficiary").ToString
            Dim acctNum As String = _dataset1.Tables(0).Rows(indx).Item("ACCT_NO").ToString
            Dim grossDistribution As String = _dataset1.Tables(0).Rows(indx).Item("GrossDistribution").ToString
            Dim earnings As String = _dataset1.Tables(0).Rows(indx).Item("Earnings").ToString
            Dim basis As String = _dataset1.Tables(0).Rows(indx).Item("Basis").ToString
            Dim fairmarket As String = _dataset1.Tables(0).Rows(indx).Item("FairMarket").ToString
            Dim distribCode As String = _dataset1.Tables(0).Rows(indx).Item("DistribCode").ToString
            ' Underscores are stripped from the distribution code before it is prefixed with
            ' "Distr. code ".
            distribCode = Replace(distribCode, "_", "")

            If Not String.IsNullOrEmpty(payerTin) Then
                data.PAYERS_TRUSTEES_TIN_ = payerTin
            End If

            If Not String.IsNullOrEmpty(payerName1) Then
                data.PAYERS_Name1_ = (payerName1 + " " + payerName2).Trim()
            End If

            If Not String.IsNullOrEmpty(payerAddr1) Then
                data.PAYERS_address1_ = payerAddr1.Trim()
            End If

            If Not String.IsNullOrEmpty(payerAddr2) Then
                data.PAYERS_address2_ = payerAddr2.Trim()
            End If

            If Not String.IsNullOrEmpty(payerCity) Then
                data.PAYERS_city_ = payerCity.Trim()
            End If

            If Not String.IsNullOrEmpty(payerSate) Then
                data.PAYERS_state_ = payerSate.Trim()
            End If

            If Not String.IsNullOrEmpty(FilerCountryCode) Then
                data.PAYERS_country_code_ = FilerCountryCode.Trim()
            End If

            If Not String.IsNullOrEmpty(payerZip) Then
                data.PAYERS_ZIP_code_ = payerZip.Trim()
            End If

            If Not String.IsNullOrEmpty(payerPhone) Then
                data.PAYERS_telephone_number_ = payerPhone
            End If

            If Not String.IsNullOrEmpty(recpTin) Then
                data.RECIPIENTS_TIN_ = recpTin
            End If

            If Not String.IsNullOrEmpty(recpName1.Trim()) Then
                data.RECIPIENTS_Name1_ = recpName1.Trim()
            End If

            If Not String.IsNullOrEmpty(recpName2) Then
                data.RECIPIENTS_Name2_ = recpName2.Trim()
            End If

            If copy = "A" Then
                If Not String.IsNullOrEmpty(recpAddr1.Trim()) Then
                    data.RECIPIENTS_address1_ = recpAddress1.Trim()
                End If
            Else
                If Not String.IsNullOrEmpty(recpAddr1.Trim()) Then
                    data.RECIPIENTS_address1_ = recpAddr1.Trim()
                End If
                If Not String.IsNullOrEmpty(recpAddr2.Trim()) Then
                    data.RECIPIENTS_address2_ = recpAddr2.Trim()
                End If
            End If


            If Not String.IsNullOrEmpty(recpCity) Then
                data.RECIPIENTS_city_ = recpCity.Trim()
            End If

            If Not String.IsNullOrEmpty(recpState) Then
                data.RECIPIENTS_state_ = recpState.Trim()
            End If

            If Not String.IsNullOrEmpty(CountryCode) Then
                data.RECIPIENTS_country_ = CountryCode.Trim()
            End If


            If Not String.IsNullOrEmpty(recpZip) Then
                data.RECIPIENTS_ZIP_ = recpZip.Trim()
            End If

            ' The tax year prints as its last two digits (2022 gives "22"). It is left blank when
            ' the payer name is blank, as on void and placeholder rows.
            If Not String.IsNullOrEmpty(payerName1.Trim()) Then
                data.calendar_year_ = BaseVm.SoftwareTaxYear.ToString().Substring(2, 2)
            Else
                data.calendar_year_ = String.Empty
            End If


            data.VOID_ = bVoid
            data.CORRECTED_ = bCorrected
            data.Trustee_trustee_ = bTrustee
            data.Designated_beneficiary_ = bBeneficiary

            ' Later checks override earlier ones, so when several flags are set the form shows
            ' Coverdell over State over Private; with none set, Distribution_from_ keeps its
            ' default.
            If bPrivate = "True" Then
                data.Distribution_from_ = FireFormInterfaces.Forms2022.e_1099_QDistribution_from_.Private
            End If
            If bState = "True" Then
                data.Distribution_from_ = FireFormInterfaces.Forms2022.e_1099_QDistribution_from_.State
            End If
            If bCoverdell = "True" Then
                data.Distribution_from_ = FireFormInterfaces.Forms2022.e_1099_QDistribution_from_.Coverdell_ESA
            End If

            If Not String.IsNullOrEmpty(acctNum) Then
                data.Account_number_ = acctNum
            End If

            If Not String.IsNullOrEmpty(grossDistribution) Then
                ' Amount text passes through PrintTaxForms.GetNumber before it is assigned to the
                ' numeric form fields.
                data.Gross_distribution_ = PrintTaxForms.GetNumber(grossDistribution)
            End If

            If Not String.IsNullOrEmpty(earnings) Then
                data.Earnings_ = PrintTaxForms.GetNumber(earnings)
            End If

            If Not String.IsNullOrEmpty(basis) Then
                data.Basis_ = PrintTaxForms.GetNumber(basis)
            End If

            If Not String.IsNullOrEmpty(distribCode) Then
                data.Distribution_code_ = "Distr. code " + distribCode
            End If

            If Not String.IsNullOrEmpty(fairmarket) Then
                data.Fair_market_value_ = PrintTaxForms.GetNumber(fairmarket)
            End If

            dataForms.Add(data)
            Utilities.MyMsg.FlushMemory()
        Next

        Return dataForms

    End Function

    ''' <summary>
    ''' Only copy "B" produces output: an instructions backer rendered from a single void data
    ''' object, written to the temp folder and opened. Other copies do nothing, and output is not
    ''' read. Laser print type is always used, whatever option the user chose for the forms.
    ''' </summary>
    Public Sub Print1099QInstructions(ByRef output As String, ByRef copy As String)
        Dim outputFileName = "f1099qInstruction.PDF"
        Dim data As List(Of Object) = GetInstructions(1)
        Dim param As New FireFormPDF.PrintParameters With {.PrintType = GetPrintType("Laser Generated"), .FormKind = GetFormKind()}
        Dim instFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, outputFileName))
        If copy = "B" Then
            Dim print5195LqB As New FireFormPDF.Forms2022.Print_5195_LQB_1099Q_2022_Backer
            Using vfs As Stream = print5195LqB.PrintToPDF(data, param)
                Using vFile = File.Create(Path.Combine(TempFolderPath, instFileName))
                    vfs.Seek(0, SeekOrigin.Begin)
                    vfs.CopyTo(vFile)
                    vFile.Close()
                End Using
            End Using
            System.Diagnostics.Process.Start(instFileName)
        End If
    End Sub

    ''' <summary>
    ''' Produces numberOfForms data objects with only VOID_ set, so the backer renders without any
    ''' payer or recipient data.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
        Dim dataForms As New List(Of Object)
        For indx As Integer = 0 To numberOfForms - 1
            Dim data As New FireFormData.Forms2022._1099_Q
            data.VOID_ = True
            dataForms.Add(data)
        Next
        Return dataForms
    End Function

End Class
