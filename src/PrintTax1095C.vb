' Drives the printing of 1095-C statements. It fills two list boxes with a filer's unprinted and
' printed recipients, sets the IsPrinted flag for each recipient, and assembles the rows for a
' Crystal report. Prepare1095C reads each chosen recipient's rows from a view, decrypts them and
' merges them into the shared table Dt. PrintLast4Ssn then masks the SSN and TIN columns in place,
' and PrintOnSecondForm or PrintTotal can add void rows. A print method then binds Dt to the
' report, prints it and clears Dt, so the prepare and mask steps must run before each print.
' Combined1095C gathers rows in DtCombined across calls until PrintTotal turns them into one total
' row and clears them.
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

''' <summary>
''' Holds the list and report state for one print screen. _Context comes from _BaseVM and serves
''' only the filer list; every SQL read and update goes through _currMdiHostVm.
''' </summary>
Public Class PrintTax1095C
    Inherits _BaseVM
    ''' <summary>
    ''' Set only by the MdiHostVM constructor; the FilerVm and parameterless constructors leave it
    ''' Nothing. Each FilerVm built by GetFilers receives this same host.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt from scratch by each GetFilers call, with one FilerVm per filer Id in the order the
    ''' query returns them.
    ''' </summary>
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared, so every instance reads and writes the same report table. Prepare1095C merges rows
    ''' in, PrintLast4Ssn masks them, PrintTotal appends a void row and PrintOnSecondForm prepends
    ''' one, and the print methods clear the rows afterwards. Rows that are never printed stay for
    ''' the next instance.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Holds only the latest Combined1095C query result, before it is merged into DtCombined.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Accumulates rows over repeated Combined1095C calls; PrintTotal sums them into one row and
    ''' then clears it.
    ''' </summary>
    Protected DtCombined As New DataTable
    ''' <summary>
    ''' Latest Prepare1095C result; the print methods clear it together with Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Replaced on each populate call by the unprinted-recipient query and bound to the top list
    ''' box.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    ''' <summary>
    ''' Replaced on each populate call by the printed-recipient query and bound to the bottom list
    ''' box.
    ''' </summary>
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
    ''' Always returns an empty dictionary, so this view model never reports a validation error.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim reply As New Dictionary(Of String, String)
        Return reply
    End Function
    ''' <summary>
    ''' Returns an empty string once Filers holds one FilerVm per filer, or a message when there are
    ''' none. Filers is cleared first, so it is also empty when the message is returned.
    ''' </summary>
    Public Function GetFilers() As String
        ' The query runs when Any checks it and runs again when the loop enumerates it.
        Dim q = From f In _Context.Filers Select f.Id
        Filers.Clear()

        If Not q.Any Then
            Return "There are no filers/payers"
        Else
            For Each fid In q
                Filers.Add(New FilerVm(_currMdiHostVm, fid))
            Next
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Fills lstTop with the filer's recipients whose 1095-C row is not printed, and lstbottom with
    ''' those already printed. Each item carries recip.Id as its value and a decrypted display
    ''' string. id is the filer Id, isCorrected narrows the lists to corrected forms, isEfiled picks
    ''' the IsEfile value (2 means any), and searchtop decides which list gets the search filter.
    ''' Any exception is shown in a message box, and a list not yet bound keeps its old contents.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim sqlRead As String
            Dim spcName As String
            Dim strTaxForm As String = String.Empty
            Dim strSorting As String = String.Empty

            ' A run of 100 spaces placed in the display text between the name part and ClientId.
            ' ClientId therefore trails far after the visible name, while staying part of the
            ' string that the search filter matches.
            spcName = New String(" "c, 100)

            ' Maps the sort choice to an ORDER BY clause. "Select Sort Option" and "TIN" both sort
            ' by TaxId; any other text leaves strSorting empty, so the query is unsorted.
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

            ' The table name also serves as the column qualifier in the query below. The query
            ' joins BusinessEntity, Recipient and this table, and keeps the IsPrinted = 0 rows of
            ' filer id. It builds TaxIdAndEntityName from TaxId, ' - ', last, first and middle
            ' names, EntityName2, the 100 spaces and ClientId. IFNULL turns each missing name part
            ' into an empty string, so one null part does not make the whole text null.
            strTaxForm = "IrsFormData1095C"

            If strTaxForm = String.Empty Then
                Exit Function
            End If

            'Display all recipients for the filer who's not yet printed
            sqlRead = "Select recip.Id as Id," &
                      " bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '')" & " " & "||" & " " & "' '" & " " & "||" & " " & "IFNULL(bus.PersNameFirst, '')" & " " &
                      "||" & " " & "' '" & " " & "||" & "  " & "IFNULL(bus.PersNameMiddle, '')" &
                      " " & "||" & " " & "'  '" & " " & "||" & " " & "IFNULL(bus.EntityName2, '')" & " " & "||" & " " & "'" & spcName & "'" & " " & "||" & " " & strTaxForm & ".ClientId" &
                      " " & "as TaxIdAndEntityName " &
                      " From BusinessEntity bus, Recipient recip, " & strTaxForm & " where recip.RecipientEntityId = bus.Id" & " " & "And" & " " & strTaxForm & ".RecipientId = recip.Id  " &
                      "And" &
                      " " & strTaxForm & ".IsPrinted = 0" & " " & "and recip.FilerId = " & id

            'Add this one to display only the corrected Forms 
            If isCorrected = True Then
                ' When isCorrected is False no IsCorrected condition is added, so corrected and
                ' uncorrected forms both appear.
                sqlRead = sqlRead & " " & "And" & " " & strTaxForm & ".IsCorrected = 1 "
            End If

            'Add this one to display particular form
            If isEfiled <> 2 Then
                ' Any isEfiled other than 2 becomes an equality test, and the ORDER BY goes last
                ' in either branch. For isEfiled = 1 and sorting "Last Name", the tail reads "And
                ' IrsFormData1095C.IsEfile = 1 ORDER BY bus.PersNameLast".
                sqlRead = sqlRead & " " & "And" & " " & strTaxForm & ".IsEfile = " & isEfiled & " " & strSorting
            Else
                sqlRead = sqlRead & " " & strSorting
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlRead)

            'Decrypt Business Name List
            Dim intCtr As Integer
            ' The first 24 characters of the display text are taken as the encrypted TaxId. A text
            ' shorter than 24 characters makes Substring throw, which ends the method in the Catch
            ' before either list is bound.
            For intCtr = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim strTaxId As String
                strTaxId = DtNotPrintRecipients.Rows(intCtr)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptVal = DataEncryption.Decrypt(strTaxId)
                ' Replace swaps every occurrence of that 24-character text for the decrypted
                ' TaxId, so the list, the search and the sort all work on the plain value.
                DtNotPrintRecipients.Rows(intCtr)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(intCtr)("TaxIdAndEntityName").ToString.Replace(strTaxId, decryptVal)
            Next

            ' One DataSet holds both result tables. The unprinted table is added first and so is
            ' Tables(0).
            Dim ds As New DataSet
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As New BindingSource
            bs.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Binding selects the first item; -1 leaves the list with nothing selected.
            lstTop.SelectedIndex = -1

            ' The top list gets the search filter only when searchtop is True and the text is not
            ' one of the two placeholder prompts. Single quotes are doubled for the filter syntax,
            ' so "O'Neil" gives TaxIdAndEntityName Like '%O''Neil%', a substring match over the
            ' decrypted text.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop <> False Then
                bs.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                ' SQL ordered by the stored TaxId before decryption, so the TIN option and the
                ' default sort again here on the decrypted display text.
                bs.Sort = "TaxIdAndEntityName ASC"
            End If


            'Display all recipients for the filer who's already printed
            sqlRead = "Select recip.Id as Id," &
                     " bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '')" & " " & "||" & " " & "' '" & " " & "||" & " " & "IFNULL(bus.PersNameFirst, '')" & " " &
                     "||" & " " & "' '" & " " & "||" & "  " & "IFNULL(bus.PersNameMiddle, '')" &
                     " " & "||" & " " & "'  '" & " " & "||" & " " & "IFNULL(bus.EntityName2, '')" & " " & "||" & " " & "'" & spcName & "'" & " " & "||" & " " & strTaxForm & ".ClientId" & " " & "as TaxIdAndEntityName " &
                     " From BusinessEntity bus, Recipient recip, " & strTaxForm & " where recip.RecipientEntityId = bus.Id And " & " " & strTaxForm & ".RecipientId = recip.Id  " &
                     "And" &
                     " " & strTaxForm & ".IsPrinted = 1" & " " & "and recip.FilerId = " & id

            'Add this one to display only the corrected Forms 
            If isCorrected = True Then
                ' This second query differs from the first only in IsPrinted = 1. The corrected
                ' and IsEfile conditions and the ORDER BY are appended the same way.
                sqlRead = sqlRead & " " & "And" & " " & strTaxForm & ".IsCorrected = 1 "
            End If

            'Add this one to display particular form
            If isEfiled <> 2 Then
                sqlRead = sqlRead & " " & "And" & " " & strTaxForm & ".IsEfile = " & isEfiled & " " & strSorting
            Else
                sqlRead = sqlRead & " " & strSorting
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlRead)

            'Decrypt Business Name List
            Dim intCtr2 As Integer
            ' Same 24-character TaxId decryption as for the unprinted rows, with the same failure
            ' on shorter text.
            For intCtr2 = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim strTaxId As String
                strTaxId = DtPrintedRecipients.Rows(intCtr2)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptVal = DataEncryption.Decrypt(strTaxId)
                DtPrintedRecipients.Rows(intCtr2)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(intCtr2)("TaxIdAndEntityName").ToString.Replace(strTaxId, decryptVal)
            Next

            ds.Tables.Add(DtPrintedRecipients)
            Dim bs2 As New BindingSource
            ' Added second, so Tables(1) is the printed table.
            bs2.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs2
            lstbottom.SelectedIndex = -1

            ' The bottom list gets the filter only when searchtop is False, so one search never
            ' filters both lists at once.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop = False Then
                bs2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs2.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                ' Same re-sort on the decrypted text as for the top list.
                bs2.Sort = "TaxIdAndEntityName ASC"
            End If


        Catch exception As Exception
            ' Errors surface only through this message box.
            MsgBox(exception.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same two-list flow as PopulateRecipientsForPrinting, with different filters. IsPrinted is
    ''' compared with the strings 'False' and 'True', and IsCorrected must always equal isCorrected.
    ''' Only rows with a non-empty L23_LastName are listed.
    ''' </summary>
    Public Function PopulateRecipientsForContinuation(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim sqlRead As String
            Dim spcName As String
            Dim strTaxForm As String = String.Empty
            Dim strSorting As String = String.Empty

            spcName = New String(" "c, 100)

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

            ' The queries below join the names with + instead of || and use no IFNULL. isCorrected
            ' is written as its VB text, so the condition reads IsCorrected = 'True' or
            ' IsCorrected = 'False'. Each query ends with a space, which the later appends rely
            ' on.
            strTaxForm = "IrsFormData1095C"

            If strTaxForm = String.Empty Then
                Exit Function
            End If

            'Display all recipients for the filer who's not yet printed

            sqlRead = "Select recip.Id as Id," &
                      " bus.TaxId + ' - ' + bus.PersNameLast" & " " & "+" & " " & "' '" & " " & "+" & " " & "bus.PersNameFirst" & " " &
                      "+" & " " & "' '" & " " & "+" & "  " & "bus.PersNameMiddle" &
                      " " & "+" & " " & "'  '" & " " & "+" & " " & "bus.EntityName2" & " " & "+" & " " & "'" & spcName & "'" & " " & "+" & " " & strTaxForm & ".ClientId" &
                      " " & "as TaxIdAndEntityName " &
                      " From BusinessEntity bus, Recipient recip, " & strTaxForm & " where recip.RecipientEntityId = bus.Id" & " " & "And" & " " & strTaxForm & ".RecipientId = recip.Id  " &
                      "And" &
                      " " & strTaxForm & ".IsPrinted = 'False'" & " " & "and recip.FilerId = " & id & " " & "And" & " " & strTaxForm & ".IsCorrected = '" & isCorrected & "' " & " " & "And" & " " & strTaxForm & ".L23_LastName" & " " & "<> ''" & " "

            'Add this one to display particular form
            If isEfiled <> 2 Then
                ' With isEfiled = 0 and the default sort, the tail reads "And
                ' IrsFormData1095C.IsEfile = 0 ORDER BY bus.TaxId".
                sqlRead = sqlRead & " " & "And" & " " & strTaxForm & ".IsEfile = " & isEfiled & " " & strSorting
            Else
                ' No separator is added here because the base query already ends in a space.
                sqlRead = sqlRead & strSorting
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlRead)

            'Decrypt Business Name List
            Dim intCtr As Integer
            ' Decrypts the leading 24-character TaxId in the same way as the printing list.
            For intCtr = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim strTaxId As String
                strTaxId = DtNotPrintRecipients.Rows(intCtr)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptVal = DataEncryption.Decrypt(strTaxId)
                DtNotPrintRecipients.Rows(intCtr)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(intCtr)("TaxIdAndEntityName").ToString.Replace(strTaxId, decryptVal)
            Next

            Dim ds As New DataSet
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As New BindingSource
            bs.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            lstTop.SelectedIndex = -1

            ' The filter and sort rules match the printing list: the top list is filtered only
            ' when searchtop is True.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop <> False Then
                bs.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bs.Sort = "TaxIdAndEntityName ASC"
            End If


            'Display all recipients for the filer who's already printed

            sqlRead = "Select recip.Id as Id," &
                     " bus.TaxId + ' - ' + bus.PersNameLast" & " " & "+" & " " & "' '" & " " & "+" & " " & "bus.PersNameFirst" & " " &
                     "+" & " " & "' '" & " " & "+" & "  " & "bus.PersNameMiddle" &
                     " " & "+" & " " & "'  '" & " " & "+" & " " & "bus.EntityName2" & " " & "+" & " " & "'" & spcName & "'" & " " & "+" & " " & strTaxForm & ".ClientId" & " " & "as TaxIdAndEntityName " &
                     " From BusinessEntity bus, Recipient recip, " & strTaxForm & " where recip.RecipientEntityId = bus.Id And " & " " & strTaxForm & ".RecipientId = recip.Id  " &
                     "And" &
                     " " & strTaxForm & ".IsPrinted = 'True'" & " " & "and recip.FilerId = " & id & " " & "And" & " " & strTaxForm & ".IsCorrected = '" & isCorrected & "' " & " " & "And" & " " & strTaxForm & ".L23_LastName" & " " & "<> ''" & " "

            'Add this one to display particular form
            If isEfiled <> 2 Then
                sqlRead = sqlRead & " " & "And" & " " & strTaxForm & ".IsEfile = " & isEfiled & " " & strSorting
            Else
                ' The trailing space of the base query again separates the ORDER BY.
                sqlRead = sqlRead & strSorting
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlRead)

            'Decrypt Business Name List
            Dim intCtr2 As Integer
            For intCtr2 = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim strTaxId As String
                strTaxId = DtPrintedRecipients.Rows(intCtr2)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptVal = DataEncryption.Decrypt(strTaxId)
                DtPrintedRecipients.Rows(intCtr2)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(intCtr2)("TaxIdAndEntityName").ToString.Replace(strTaxId, decryptVal)
            Next

            ' Tables(1) again holds the printed rows.
            ds.Tables.Add(DtPrintedRecipients)
            Dim bs2 As New BindingSource
            bs2.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs2
            lstbottom.SelectedIndex = -1

            ' The bottom list is filtered only when searchtop is False.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop = False Then
                bs2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs2.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bs2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch exception As Exception
            MsgBox(exception.Message)
        End Try
    End Function
    ''' <summary>
    ''' Marks one statement printed, keyed by RecipientId and ClientId. Val reads the leading
    ''' number of each string, so non-numeric text becomes 0. An error returns its message.
    ''' </summary>
    Public Function SetPrinted1095C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim SqlUpdate As String
            SqlUpdate = "UPDATE IrsFormData1095C" & " " & "SET IsPrinted = 1 "
            ' For id "45" and trans "7", the statement is UPDATE IrsFormData1095C SET IsPrinted =
            ' 1 WHERE RecipientId = 45 And ClientId = 7. Every row matching both keys is updated.
            SqlUpdate = SqlUpdate & "WHERE RecipientId = " & Val(id) & " " & "And ClientId = " & Val(trans)

            ' On success the function ends without a Return, so callers receive Nothing; only the
            ' Catch yields a string.
            _currMdiHostVm.UpdateDetails(SqlUpdate)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reverses SetPrinted1095C for the same key; an error likewise returns its message.
    ''' </summary>
    Public Function SetNotPrinted1095C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim SqlUpdate As String
            SqlUpdate = "UPDATE IrsFormData1095C" & " " & "SET IsPrinted = 0 "
            ' Same WHERE clause as SetPrinted1095C, so the pair toggles exactly the same rows.
            SqlUpdate = SqlUpdate & "WHERE RecipientId = " & Val(id) & " " & "And ClientId = " & Val(trans)

            ' As in SetPrinted1095C, success returns Nothing.
            _currMdiHostVm.UpdateDetails(SqlUpdate)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Loads the view rows for one payer, recipient and CLIENTID into DtListbox, decrypts them and
    ''' appends them to the shared Dt. payerId and payeeId go through Val, so only their leading
    ''' number reaches the SQL; transId is quoted with its single quotes doubled. Errors are shown
    ''' in a message box, and an error before the merge leaves Dt unchanged.
    ''' </summary>
    Public Sub Prepare1095C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim sqlRead As String
            sqlRead = "select * from vwTEMP_IrsForm1095CPerRecipientPerFiler "
            sqlRead = sqlRead & "Where CompFedId = " & Val(payerId) & " AND PERSID = " & Val(payeeId) & " AND CLIENTID = '" & Replace(transId, "'", "''") & "'"

            DtListbox = _currMdiHostVm.GetDetails(sqlRead)
            Dim intCtr As Integer
            'Decrypt SSN and Federal EIN
            For intCtr = 0 To DtListbox.Rows.Count - 1

                ' R_SSN and FEDERALID are decrypted in DtListbox before the merge, so Dt receives
                ' plain values, which PrintLast4Ssn later masks.
                DtListbox.Rows(intCtr)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(intCtr)("R_SSN").ToString())
                DtListbox.Rows(intCtr)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(intCtr)("FEDERALID").ToString())
            Next

            ' On the first call Dt has no columns, and Merge adds them from the view's schema.
            ' Since Dt has no primary key, each later call appends its rows.
            Dt.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Masks R_SSN and every column from L17_TIN to L34_TIN in each row of Dt in place, so it must
    ''' run after the Prepare1095C calls and before printing. An 11-character value that does not
    ''' start with 000 keeps only its last four characters: "123-45-6789" becomes "***-**-6789".
    ''' Values starting with 000 and values of other lengths are left as they are. Any exception
    ''' stops the loop silently, so rows from the failing one onward may stay unmasked.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim Emp_Ssn As String
        Dim EMP_FIRSTNAME_LAST4 As String

        Try

            For i1 = 0 To Dt.Rows.Count - 1

                Emp_Ssn = Dt.Rows(i1)("R_SSN").ToString
                ' Starts as the unmasked SSN and is replaced only by the 11-character rule below.
                EMP_FIRSTNAME_LAST4 = Emp_Ssn

                If Len(Emp_Ssn) = 11 Then
                    If Emp_Ssn.Substring(0, 3) <> "000" Then
                        EMP_FIRSTNAME_LAST4 = "***-**-" + Utilities.StringUtil.GetRight(Emp_Ssn, 4)
                    End If
                ElseIf Len(Emp_Ssn) = 10 Then
                    If Emp_Ssn.Substring(0, 2) <> "00" Then
                        EMP_FIRSTNAME_LAST4 = Emp_Ssn
                    End If
                End If

                'L17
                Dim l17_tin As String
                ' Each column from L17_TIN to L34_TIN follows the same rule as R_SSN. A null cell
                ' reads as an empty string, which is not masked.
                Dim l17_tin_last4 As String
                l17_tin = Dt.Rows(i1)("L17_TIN").ToString

                If Len(l17_tin) = 11 Then
                    If l17_tin.Substring(0, 3) <> "000" Then
                        l17_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l17_tin, 4)
                    Else
                        l17_tin_last4 = l17_tin
                    End If
                Else
                    l17_tin_last4 = l17_tin
                End If

                'L18
                Dim l18_tin As String
                Dim l18_tin_last4 As String
                l18_tin = Dt.Rows(i1)("L18_TIN").ToString

                If Len(l18_tin) = 11 Then
                    If l18_tin.Substring(0, 3) <> "000" Then
                        l18_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l18_tin, 4)
                    Else
                        l18_tin_last4 = l18_tin
                    End If
                Else
                    l18_tin_last4 = l18_tin
                End If

                'L19
                Dim l19_tin As String
                Dim l19_tin_last4 As String
                l19_tin = Dt.Rows(i1)("L19_TIN").ToString

                If Len(l19_tin) = 11 Then
                    If l19_tin.Substring(0, 3) <> "000" Then
                        l19_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l19_tin, 4)
                    Else
                        l19_tin_last4 = l19_tin
                    End If
                Else
                    l19_tin_last4 = l19_tin
                End If

                'L20
                Dim l20_tin As String
                Dim l20_tin_last4 As String
                l20_tin = Dt.Rows(i1)("L20_TIN").ToString

                If Len(l20_tin) = 11 Then
                    If l20_tin.Substring(0, 3) <> "000" Then
                        l20_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l20_tin, 4)
                    Else
                        l20_tin_last4 = l20_tin
                    End If
                Else
                    l20_tin_last4 = l20_tin
                End If

                'L21
                Dim l21_tin As String
                Dim l21_tin_last4 As String
                l21_tin = Dt.Rows(i1)("L21_TIN").ToString

                If Len(l21_tin) = 11 Then
                    If l21_tin.Substring(0, 3) <> "000" Then
                        l21_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l21_tin, 4)
                    Else
                        l21_tin_last4 = l21_tin
                    End If
                Else
                    l21_tin_last4 = l21_tin
                End If

                'L22
                Dim l22_tin As String
                Dim l22_tin_last4 As String
                l22_tin = Dt.Rows(i1)("L22_TIN").ToString

                If Len(l22_tin) = 11 Then
                    If l22_tin.Substring(0, 3) <> "000" Then
                        l22_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l22_tin, 4)
                    Else
                        l22_tin_last4 = l22_tin
                    End If
                Else
                    l22_tin_last4 = l22_tin
                End If

                'L23
                Dim l23_tin As String
                Dim l23_tin_last4 As String
                l23_tin = Dt.Rows(i1)("L23_TIN").ToString

                If Len(l23_tin) = 11 Then
                    If l23_tin.Substring(0, 3) <> "000" Then
                        l23_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l23_tin, 4)
                    Else
                        l23_tin_last4 = l23_tin
                    End If
                Else
                    l23_tin_last4 = l23_tin
                End If

                'L24
                Dim l24_tin As String
                Dim l24_tin_last4 As String
                l24_tin = Dt.Rows(i1)("L24_TIN").ToString

                If Len(l24_tin) = 11 Then
                    If l24_tin.Substring(0, 3) <> "000" Then
                        l24_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l24_tin, 4)
                    Else
                        l24_tin_last4 = l24_tin
                    End If
                Else
                    l24_tin_last4 = l24_tin
                End If

                'L25
                Dim l25_tin As String
                Dim l25_tin_last4 As String
                l25_tin = Dt.Rows(i1)("L25_TIN").ToString

                If Len(l25_tin) = 11 Then
                    If l25_tin.Substring(0, 3) <> "000" Then
                        l25_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l25_tin, 4)
                    Else
                        l25_tin_last4 = l25_tin
                    End If
                Else
                    l25_tin_last4 = l25_tin
                End If

                'L26
                Dim l26_tin As String
                Dim l26_tin_last4 As String
                l26_tin = Dt.Rows(i1)("L26_TIN").ToString

                If Len(l26_tin) = 11 Then
                    If l26_tin.Substring(0, 3) <> "000" Then
                        l26_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l26_tin, 4)
                    Else
                        l26_tin_last4 = l26_tin
                    End If
                Else
                    l26_tin_last4 = l26_tin
                End If

                'L27
                Dim l27_tin As String
                Dim l27_tin_last4 As String
                l27_tin = Dt.Rows(i1)("L27_TIN").ToString

                If Len(l27_tin) = 11 Then
                    If l27_tin.Substring(0, 3) <> "000" Then
                        l27_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l27_tin, 4)
                    Else
                        l27_tin_last4 = l27_tin
                    End If
                Else
                    l27_tin_last4 = l27_tin
                End If

                'L28
                Dim l28_tin As String
                Dim l28_tin_last4 As String
                l28_tin = Dt.Rows(i1)("L28_TIN").ToString

                If Len(l28_tin) = 11 Then
                    If l28_tin.Substring(0, 3) <> "000" Then
                        l28_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l28_tin, 4)
                    Else
                        l28_tin_last4 = l28_tin
                    End If
                Else
                    l28_tin_last4 = l28_tin
                End If

                'L29
                Dim l29_tin As String
                Dim l29_tin_last4 As String
                l29_tin = Dt.Rows(i1)("L29_TIN").ToString

                If Len(l29_tin) = 11 Then
                    If l29_tin.Substring(0, 3) <> "000" Then
                        l29_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l29_tin, 4)
                    Else
                        l29_tin_last4 = l29_tin
                    End If
                Else
                    l29_tin_last4 = l29_tin
                End If

                'L30
                Dim l30_tin As String
                Dim l30_tin_last4 As String
                l30_tin = Dt.Rows(i1)("L30_TIN").ToString

                If Len(l30_tin) = 11 Then
                    If l30_tin.Substring(0, 3) <> "000" Then
                        l30_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l30_tin, 4)
                    Else
                        l30_tin_last4 = l30_tin
                    End If
                Else
                    l30_tin_last4 = l30_tin
                End If

                'L31
                Dim l31_tin As String
                Dim l31_tin_last4 As String
                l31_tin = Dt.Rows(i1)("L31_TIN").ToString

                If Len(l31_tin) = 11 Then
                    If l31_tin.Substring(0, 3) <> "000" Then
                        l31_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l31_tin, 4)
                    Else
                        l31_tin_last4 = l31_tin
                    End If
                Else
                    l31_tin_last4 = l31_tin
                End If

                'L32
                Dim l32_tin As String
                Dim l32_tin_last4 As String
                l32_tin = Dt.Rows(i1)("L32_TIN").ToString

                If Len(l32_tin) = 11 Then
                    If l32_tin.Substring(0, 3) <> "000" Then
                        l32_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l32_tin, 4)
                    Else
                        l32_tin_last4 = l32_tin
                    End If
                Else
                    l32_tin_last4 = l32_tin
                End If

                'L33
                Dim l33_tin As String
                Dim l33_tin_last4 As String
                l33_tin = Dt.Rows(i1)("L33_TIN").ToString

                If Len(l33_tin) = 11 Then
                    If l33_tin.Substring(0, 3) <> "000" Then
                        l33_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l33_tin, 4)
                    Else
                        l33_tin_last4 = l33_tin
                    End If
                Else
                    l33_tin_last4 = l33_tin
                End If

                'L34
                Dim l34_tin As String
                Dim l34_tin_last4 As String
                l34_tin = Dt.Rows(i1)("L34_TIN").ToString

                If Len(l34_tin) = 11 Then
                    If l34_tin.Substring(0, 3) <> "000" Then
                        l34_tin_last4 = "***-**-" + Utilities.StringUtil.GetRight(l34_tin, 4)
                    Else
                        l34_tin_last4 = l34_tin
                    End If
                Else
                    l34_tin_last4 = l34_tin
                End If

                ' The nineteen results are written only after all of them are computed, so a
                ' missing column found while reading leaves that row untouched.
                Dt.Rows(i1)("R_SSN") = EMP_FIRSTNAME_LAST4
                Dt.Rows(i1)("L17_TIN") = l17_tin_last4
                Dt.Rows(i1)("L18_TIN") = l18_tin_last4
                Dt.Rows(i1)("L19_TIN") = l19_tin_last4
                Dt.Rows(i1)("L20_TIN") = l20_tin_last4
                Dt.Rows(i1)("L21_TIN") = l21_tin_last4
                Dt.Rows(i1)("L22_TIN") = l22_tin_last4
                Dt.Rows(i1)("L23_TIN") = l23_tin_last4
                Dt.Rows(i1)("L24_TIN") = l24_tin_last4
                Dt.Rows(i1)("L25_TIN") = l25_tin_last4
                Dt.Rows(i1)("L26_TIN") = l26_tin_last4
                Dt.Rows(i1)("L27_TIN") = l27_tin_last4
                Dt.Rows(i1)("L28_TIN") = l28_tin_last4
                Dt.Rows(i1)("L29_TIN") = l29_tin_last4
                Dt.Rows(i1)("L30_TIN") = l30_tin_last4
                Dt.Rows(i1)("L31_TIN") = l31_tin_last4
                Dt.Rows(i1)("L32_TIN") = l32_tin_last4
                Dt.Rows(i1)("L33_TIN") = l33_tin_last4
                Dt.Rows(i1)("L34_TIN") = l34_tin_last4
            Next i1

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Unless transId is "99", reads the view rows for one payer, recipient and ID_CLIENT value and
    ''' merges them into DtCombined. DtCombined keeps growing across calls until PrintTotal clears
    ''' it. The value "99" adds nothing here and is the value that makes PrintTotal act. These rows
    ''' are not decrypted.
    ''' </summary>
    Public Sub Combined1095C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "99" Then
                Dim sqlRead As String
                sqlRead = "select * from vwTEMP_IrsForm1095CPerRecipientPerFiler "
                sqlRead = sqlRead & "Where CompFedId = " & Val(payerId) & " AND PERSID = " & Val(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(sqlRead)
                ' Merging into a DataTable with no primary key appends, so the same recipient
                ' passed twice is counted twice in the totals.
                DtCombined.Merge(DtWorking)
            End If

        Catch objException As Exception
            MsgBox(objException.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Acts only when DtCombined has rows and transid is "99". It appends one summary row to Dt and
    ''' then clears DtCombined.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If DtCombined.Rows.Count <> 0 Then
            If transid = "99" Then
                For intCtr = 0 To DtCombined.Rows.Count - 1
                    ' A null NumberMortgage is set to 1 in DtCombined itself, so each such row
                    ' counts once in the sum below.
                    If IsDBNull(DtCombined.Rows(intCtr)("NumberMortgage")) Then
                        DtCombined.Rows(intCtr)("NumberMortgage") = 1
                    End If
                Next
                Dim dt3 As DataTable
                ' The totals are computed on a copy. The Finally clears both the copy and
                ' DtCombined, whether or not the row was added.
                dt3 = DtCombined.Copy
                Try
                    Dim totReported As String
                    Dim totInt As String
                    Dim totOutstMortg As String
                    Dim totOverpaid As String
                    Dim totInsur As String
                    Dim totPointsPaid As String
                    Dim totNumberMortgage As String
                    Dim isVoid As Boolean

                    isVoid = True

                    totReported = "Total number of borrowers "
                    ' The filer name comes from the first combined row, and the row count is
                    ' stored as text in the Phone column.
                    Dim filername As String = dt3.Rows(0)("P_NAME").ToString
                    Dim Phone As String = dt3.Rows.Count.ToString
                    ' Compute SUM skips nulls: INTEREST values of 100, 200 and null give "300". A
                    ' column with no non-null values yields DBNull, whose text is empty, so the
                    ' checks below leave that column unset.
                    totInt = dt3.Compute("SUM(INTEREST)", "").ToString
                    totOutstMortg = dt3.Compute("SUM(OutstandingMortgage)", "").ToString
                    totOverpaid = dt3.Compute("SUM(OVERPAID)", "").ToString
                    totInsur = dt3.Compute("SUM(INSURANCE)", "").ToString
                    totPointsPaid = dt3.Compute("SUM(POINTPAID)", "").ToString
                    totNumberMortgage = dt3.Compute("SUM(NumberMortgage)", "").ToString

                    ' NewRow takes Dt's columns, so Prepare1095C must have given Dt its schema
                    ' first. Setting a name that Dt lacks throws, and the Catch reports it.
                    Dim row As DataRow = Dt.NewRow

                    row("P_NAME") = filername
                    row("P_NAME2") = String.Empty
                    row("FilerCity") = totReported
                    row("Phone") = Phone


                    If totInt <> "" Then
                        row("INTEREST") = totInt
                    End If
                    If totOutstMortg <> "" Then
                        row("OutstandingMortgage") = totOutstMortg
                    End If
                    If totOverpaid <> "" Then
                        row("OVERPAID") = totOverpaid
                    End If
                    If totInsur <> "" Then
                        row("INSURANCE") = totInsur
                    End If
                    If totPointsPaid <> "" Then
                        row("POINTPAID") = totPointsPaid
                    End If
                    If totNumberMortgage <> "" Then
                        row("NumberMortgage") = totNumberMortgage
                    End If

                    ' The summary row is flagged void, like the blank row from PrintOnSecondForm.
                    row("IsVoid") = isVoid


                    ' It goes after all rows already in Dt.
                    Dt.Rows.Add(row)
                Catch objException As Exception
                    MsgBox(objException.Message)
                Finally

                    DtCombined.Clear()
                    dt3.Clear()

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts a row at the top of Dt whose only set column is IsVoid = True; every other column
    ''' stays null. Errors, such as Dt having no IsVoid column yet, are swallowed.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim isVoid As Boolean
            isVoid = True
            Dim insertat As Integer = 0
            Dim row As DataRow = Dt.NewRow
            row("IsVoid") = isVoid
            Dt.Rows.InsertAt(row, insertat)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Prints Dt on the preprinted layout. The group header and footer heights come from topmargin
    ''' and bottommargin, and leftright becomes the left page margin. All three are converted from
    ''' strings on assignment, so non-numeric text throws into the Catch. Whether printing succeeds
    ''' or fails, Dt and DtListbox are emptied and cr is closed and disposed. Each call therefore
    ''' needs a fresh report document and a freshly prepared Dt.
    ''' </summary>
    Public Sub Print1095CPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)

        Try

            Dim PgMargins As CrystalDecisions.Shared.PageMargins

            PgMargins = cr.PrintOptions.PageMargins

            Dim sec1 As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim sec2 As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupFooterSection1")

            sec1.Height = topmargin
            sec2.Height = bottommargin
            ' The edited margins reach the report through ApplyPageMargins below.
            PgMargins.leftMargin = leftright

            ' The printer name comes from PrintTaxForms and is set before the job starts.
            Dim strprinter As String = PrintTaxForms.GetPrinterName()

            cr.PrintOptions.PrinterName = strprinter
            cr.PrintOptions.ApplyPageMargins(PgMargins)

            ' Dt is wrapped in a new DataSet as the report source. A DataTable can belong to only
            ' one DataSet, so Dt is removed again after printing; if it were left in, the next
            ' print call's Tables.Add would throw.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' The arguments are one copy, not collated, pages 0 to 0, so every page of the
            ' report prints.
            cr.PrintToPrinter(1, False, 0, 0)
            cr.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.DefaultPaperOrientation
            ' Clear drops the rows but keeps the columns, so the next Prepare1095C merges into the
            ' same schema.
            DtListbox.Clear()
            Dt.Clear()

            _dataset1.Tables.Remove(Dt)

            ' After Close and Dispose, the caller's reference to cr can no longer be used for
            ' printing.
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' The failure may have come before Dt was added, so it is removed only when the
            ' DataSet exists and holds a table.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If

            cr.Close()
            cr.Dispose()
            ' The message appears only after cleanup, so the tables are already empty when the
            ' user sees it.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same print-and-clean-up sequence as Print1095CPreprinted, but the report keeps its own
    ''' section heights and margins; only the printer name and the data source are set.
    ''' </summary>
    Public Sub Print1095CLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try

            Dim strprinter As String = PrintTaxForms.GetPrinterName()

            cr.PrintOptions.PrinterName = strprinter


            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' Same single-DataSet rule: Dt is removed after printing so that the next call can add
            ' it again.
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' One copy, not collated, pages 0 to 0, as in the preprinted print.
            cr.PrintToPrinter(1, False, 0, 0)
            cr.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.DefaultPaperOrientation
            DtListbox.Clear()
            Dt.Clear()

            _dataset1.Tables.Remove(Dt)

            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' Same guard as in the preprinted method's error path.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If

            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
