' Lists a filer's Form 1095-B recipients in two WinForms list boxes, loads chosen recipients into
' a shared table, optionally masks their SSN and TIN columns, and prints that table through a
' Crystal Reports document. The top list shows recipients not yet printed and the bottom list
' those already printed; SetPrinted1095B and SetNotPrinted1095B flip the IsPrinted flag that
' decides which list a recipient is in. Database work goes through the MdiHostVM given to the
' first constructor, so with the other constructors every method that queries throws
' NullReferenceException. A print job runs Prepare1095B once per recipient, then PrintLast4Ssn,
' PrintOnSecondForm or Combined1095B with PrintTotal as needed, then one of the two print methods,
' which clear the shared DtPrintable table at the end.
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Windows.Forms

Public Class PrintTax1095B
    Inherits _BaseVM

    ''' <summary>
    ''' Supplies GetDetails and UpdateDetails for every query in this class, and is passed to each
    ''' FilerVm built by GetFilers; only the MdiHostVM constructor sets it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Rebuilt by GetFilers with one FilerVm per filer id found in the context.
    ''' </summary>
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)()
    ''' <summary>
    ''' Holds DtPrintable only while a report is bound. A DataTable can belong to just one DataSet,
    ''' so each print method creates a fresh DataSet and removes the table again afterwards, leaving
    ''' it free for the next job.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by all instances, so rows merged by one instance are printed by another. Prepare1095B
    ''' merges into it, PrintLast4Ssn, PrintOnSecondForm and PrintTotal edit it, and the print
    ''' methods bind and clear it. The first Merge into this column-less table copies the view's
    ''' schema, which is where columns such as R_SSN, L23_TIN and IsVoid come from.
    ''' </summary>
    Public Shared DtPrintable As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects rows from Combined1095B until PrintTotal sums them and clears the table.
    ''' </summary>
    Protected DtCombined As New DataTable
    ''' <summary>
    ''' Latest Prepare1095B query result, decrypted before it is merged into DtPrintable; the print
    ''' methods clear it.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Bound to the top list box; each populate call replaces it with a new query result.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    ''' <summary>
    ''' Bound to the bottom list box; each populate call replaces it with a new query result.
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
    ''' Always returns an empty dictionary, so this view model reports no validation errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)()
    End Function
    ''' <summary>
    ''' Returns an empty string when at least one filer exists, otherwise a message. The LINQ query
    ''' is deferred, so Any and the For Each each run it against _Context.Filers; Filers is cleared
    ''' first, so on the no-filers path it is left empty.
    ''' </summary>
    Public Function GetFilers() As String
        Dim FilerIds = From f In _Context.Filers Select f.Id
        Filers.Clear()
        If Not FilerIds.Any Then
            Return "There are no filers/payers"
        End If
        For Each i In FilerIds
            Filers.Add(New FilerVm(_currMdiHostVm, i))
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the value as a numeric SQL literal, or NULL when it is not a whole number.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ToSqlNumber(value As String) As String
        Dim number As Long
        ' Long.TryParse allows surrounding whitespace and a sign, so " 42 " gives "42" and "-5"
        ' gives "-5", while "12a", an empty string or a value beyond the Long range gives NULL. A
        ' comparison with NULL matches no rows, so a query built with it selects or updates
        ' nothing instead of failing.
        If Long.TryParse(value, number) Then
            Return number.ToString()
        End If
        Return "NULL"
    End Function


    ''' <summary>
    '''  Function that gets the recipients for the Form 1095B
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="lstTop"></param>
    ''' <param name="lstbottom"></param>
    ''' <param name="taxform"></param>
    ''' <param name="sorting"></param>
    ''' <param name="searchtext"></param>
    ''' <param name="searchtop"></param>
    ''' <remarks></remarks>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean,
                                     ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim strSql As String
            Dim strIrsFormData As String = String.Empty
            Dim strSort As String = String.Empty
            Dim spaces As String

            ' The hundred spaces separate the name part from ClientId, so ClientId stays in the
            ' display text (and in what the search filter matches) but sits far to the right of
            ' the name.
            spaces = New String(" "c, 100)

            ' Maps the sort option text to an ORDER BY clause; text matching none of these leaves
            ' strSort empty and the query unordered.
            If sorting = "Select Sort Option" Then
                strSort = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strSort = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strSort = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strSort = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strSort = "ORDER BY bus.EntityName2"
            End If

            strIrsFormData = "IrsFormData1095B"
            If strIrsFormData = String.Empty Then
                Exit Function
            End If


            ' Each row yields recip.Id and one display string: encrypted TaxId, " - ", last, first
            ' and middle names, entity name (each NULL replaced by an empty string), the spaces,
            ' then ClientId. Only 1095-B rows with IsPrinted = 0 for filer id reach the top list.
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & spaces & "' || " & strIrsFormData & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strIrsFormData & " where recip.RecipientEntityId = bus.Id And " & strIrsFormData & ".RecipientId = recip.Id  And " & strIrsFormData & ".IsPrinted = 0" & " and recip.FilerId = " & id

            ' isCorrected narrows the query only when True; False leaves corrected and uncorrected
            ' rows in.
            If isCorrected = True Then strSql = strSql & " And " & strIrsFormData & ".IsCorrected = 1 "
            ' An isEfiled of 2 drops the IsEfile test, any other value is compared directly, so 0
            ' or 1 picks one kind of row.
            If isEfiled <> 2 Then
                strSql = strSql & " And " & strIrsFormData & ".IsEfile = " & isEfiled & " " & strSort
            Else
                strSql = strSql & " " & strSort
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)

            For iRow = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim decryptedTaxId As String
                Dim returnArray() As String
                ' Part 0 of the split is the encrypted TaxId plus the space from the " - "
                ' separator. Example: "ABC - Doe Jane" gives part 0 "ABC ", which is decrypted and
                ' replaced, so the plain id is followed directly by "- Doe Jane".
                returnArray = DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Split("-"c)
                ' With no TaxId the text starts " - ", part 0 is " ", and Substring(2) drops " -",
                ' leaving " Doe Jane..." with no id in front.
                If String.IsNullOrEmpty(returnArray(0).ToString) Or returnArray(0).ToString = " " Then
                    decryptedTaxId = String.Empty
                    DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Substring(returnArray(0).Length + 1)
                Else
                    decryptedTaxId = DataEncryption.Decrypt(returnArray(0))
                    DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Replace(returnArray(0), decryptedTaxId)
                End If
            Next

            Dim getRecipName2 As DataSet = New DataSet
            ' The table is put into a DataSet and bound through a BindingSource so Filter and Sort
            ' below can change what the list shows without another query.
            getRecipName2.Tables.Add(DtNotPrintRecipients)

            Dim bsrecipName2 = New BindingSource
            bsrecipName2.DataSource = getRecipName2.Tables(0)
            ' ValueMember is Id, so SelectedValue gives recip.Id; SelectedIndex -1 leaves nothing
            ' selected after rebinding.
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsrecipName2
            lstTop.SelectedIndex = -1
            ' searchtop decides which list the search narrows: True filters the top list here and
            ' clears the bottom filter below, False the reverse. The two prompt texts count as no
            ' search. Quotes are doubled so a name like O'Neil keeps the Like literal valid; a
            ' typed * or % still acts as a wildcard.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop <> False Then
                bsrecipName2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsrecipName2.RemoveFilter()
            End If

            ' For TIN and the default the SQL ordering runs on the stored, encrypted TaxId, so
            ' the list is sorted again here on the decrypted display text.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsrecipName2.Sort = "TaxIdAndEntityName ASC"
            End If

            '======================== Printed Records =========================================================

            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & spaces & "' || " & strIrsFormData & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strIrsFormData & " where recip.RecipientEntityId = bus.Id And  " & strIrsFormData & ".RecipientId = recip.Id  And " & strIrsFormData & ".IsPrinted = 1" & " and recip.FilerId = " & id

            ' The bottom list uses the same query with IsPrinted = 1, so the same correction and
            ' e-file filters and sort apply to both lists.
            If isCorrected = True Then strSql = strSql & " And " & strIrsFormData & ".IsCorrected = 1 "
            If isEfiled <> 2 Then
                strSql = strSql & " And " & strIrsFormData & ".IsEfile = " & isEfiled & " " & strSort
            Else
                strSql = strSql & " " & strSort
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)

            For iRow As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim decryptedTaxId As String
                Dim returnArray() As String

                ' Same TaxId decryption as for the top list, applied to the printed rows.
                returnArray = DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Split("-"c)
                If String.IsNullOrEmpty(returnArray(0).ToString) Or returnArray(0).ToString = " " Then
                    decryptedTaxId = String.Empty
                    DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Substring(returnArray(0).Length + 1)
                Else
                    decryptedTaxId = DataEncryption.Decrypt(returnArray(0))
                    DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Replace(returnArray(0), decryptedTaxId)
                End If
            Next


            ' Added as table 1 of the same DataSet, which the bottom list binds to through its own
            ' BindingSource.
            getRecipName2.Tables.Add(DtPrintedRecipients)

            Dim bsrecipName3 = New BindingSource
            bsrecipName3.DataSource = getRecipName2.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsrecipName3
            lstbottom.SelectedIndex = -1
            ' Here the filter applies when searchtop is False, so one search narrows exactly one
            ' of the two lists.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop <> True Then
                bsrecipName3.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsrecipName3.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsrecipName3.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            ' Errors are shown in a message box; no Return is reached on either path, so the
            ' function yields Nothing.
            MsgBox(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Fills the same two lists as PopulateRecipientsForPrinting, but keeps only rows whose
    ''' L29_LastName is not empty and always compares IsCorrected with the passed value, so False
    ''' selects only uncorrected rows here.
    ''' </summary>
    Public Function PopulateRecipientsForContinuation(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean,
                                     ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim strSql As String
            Dim strIrsFormData As String = String.Empty
            Dim strSort As String = String.Empty
            Dim spaces As String

            spaces = New String(" "c, 100)

            If sorting = "Select Sort Option" Then
                strSort = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strSort = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strSort = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strSort = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strSort = "ORDER BY bus.EntityName2"
            End If

            strIrsFormData = "IrsFormData1095B"
            If strIrsFormData = String.Empty Then
                Exit Function
            End If


            ' IsPrinted and IsCorrected are compared with the text 'False' or 'True'; VB turns
            ' isCorrected into "True" or "False" when concatenated. Names are joined with + and no
            ' NULL replacement, unlike the printing query.
            strSql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & spaces & "' + " & strIrsFormData & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strIrsFormData & " where recip.RecipientEntityId = bus.Id And " & strIrsFormData & ".RecipientId = recip.Id  And " & strIrsFormData & ".IsPrinted = 'False'" & " and recip.FilerId = " & id & " And " & strIrsFormData & ".IsCorrected = '" & isCorrected & "' " & " And " & strIrsFormData & ".L29_LastName <> '' "

            If isEfiled <> 2 Then
                strSql = strSql & " And " & strIrsFormData & ".IsEfile = " & isEfiled & " " & strSort
            Else
                ' The condition text ends in a space, so strSort can follow without one.
                strSql = strSql & strSort
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)
            ' Same TaxId decryption and empty-TaxId handling as in PopulateRecipientsForPrinting.
            For iRow = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim returnArray() As String
                returnArray = DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Split("-"c)
                Dim decryptedTaxId As String = String.Empty
                If String.IsNullOrEmpty(returnArray(0).ToString) Or returnArray(0).ToString = " " Then
                    decryptedTaxId = String.Empty
                    DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Substring(returnArray(0).Length + 1)
                Else
                    decryptedTaxId = DataEncryption.Decrypt(returnArray(0))
                    DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Replace(returnArray(0), decryptedTaxId)
                End If
            Next

            Dim getRecipName2 As DataSet = New DataSet
            getRecipName2.Tables.Add(DtNotPrintRecipients)

            Dim bsrecipName2 = New BindingSource
            bsrecipName2.DataSource = getRecipName2.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsrecipName2
            lstTop.SelectedIndex = -1
            ' Same search rule as the printing lists: searchtop True filters this top list, False
            ' the bottom one.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop <> False Then
                bsrecipName2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsrecipName2.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsrecipName2.Sort = "TaxIdAndEntityName ASC"
            End If

            '======================== Printed Records =========================================================

            strSql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & spaces & "' + " & strIrsFormData & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & strIrsFormData & " where recip.RecipientEntityId = bus.Id And  " & strIrsFormData & ".RecipientId = recip.Id  And " & strIrsFormData & ".IsPrinted = 'True'" & " and recip.FilerId = " & id & " And " & strIrsFormData & ".IsCorrected = '" & isCorrected & "' " & " And " & strIrsFormData & ".L29_LastName <> '' "

            ' The printed-rows query matches IsPrinted = 'True' with the same correction,
            ' L29_LastName and e-file conditions.
            If isEfiled <> 2 Then
                strSql = strSql & " And " & strIrsFormData & ".IsEfile = " & isEfiled & " " & strSort
            Else
                strSql = strSql & strSort
            End If



            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)
            For iRow As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim returnArray() As String
                returnArray = DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Split("-"c)
                Dim decryptedTaxId As String = String.Empty
                If String.IsNullOrEmpty(returnArray(0).ToString) Or returnArray(0).ToString = " " Then
                    decryptedTaxId = String.Empty
                    DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Substring(returnArray(0).Length + 1)
                Else
                    decryptedTaxId = DataEncryption.Decrypt(returnArray(0))
                    DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(iRow).Item("TaxIdAndEntityName").ToString.Replace(returnArray(0), decryptedTaxId)
                End If
            Next

            getRecipName2.Tables.Add(DtPrintedRecipients)

            Dim bsrecipName3 = New BindingSource
            bsrecipName3.DataSource = getRecipName2.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsrecipName3
            lstbottom.SelectedIndex = -1
            ' searchtop False filters the bottom list, mirroring the top list's rule.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop <> True Then
                bsrecipName3.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsrecipName3.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsrecipName3.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Use to set "IsPrinted" field to "True". This will indicate that the record has been printed.
    ''' </summary>
    ''' <param name="id">Recipient ID</param>
    ''' <param name="trans">Transmitter ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetPrinted1095B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String

            ' Marks this recipient's 1095-B row for the given ClientId as printed, so the next
            ' populate call shows it in the bottom list.
            strSql = "UPDATE IrsFormData1095B SET IsPrinted = 1 "
            ' Both values go through ToSqlNumber, so ClientId is matched as a number here, while
            ' Prepare1095B and Combined1095B quote it as text.
            strSql = strSql & "WHERE RecipientId = " & ToSqlNumber(id) & " And ClientId = " & ToSqlNumber(trans)

            ' On success no Return is reached, so the function yields Nothing whether or not
            ' a row changed, and an error returns its message.
            _currMdiHostVm.UpdateDetails(strSql)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Use to set "IsPrinted" field to "False". This will indicate that the record has not been printed yet.
    ''' </summary>
    ''' <param name="id">Recipient ID</param>
    ''' <param name="trans">Transmitter ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetNotPrinted1095B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String

            ' Reverses SetPrinted1095B, putting the recipient back in the top list on the next
            ' populate call.
            strSql = "UPDATE IrsFormData1095B SET IsPrinted = 0 "

            strSql = strSql & "WHERE RecipientId = " & ToSqlNumber(id) & " And ClientId = " & ToSqlNumber(trans)

            ' As in SetPrinted1095B, a non-numeric id updates nothing, an error returns its
            ' message and otherwise the result is Nothing.
            _currMdiHostVm.UpdateDetails(strSql)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Use to prepare the data to be printed for 1095B
    ''' </summary>
    ''' <param name="payerId"></param>
    ''' <param name="payeeId"></param>
    ''' <param name="transId"></param>
    ''' <remarks></remarks>
    Public Sub Prepare1095B(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            Dim strSql As String = "select * from vwTEMP_IrsForm1095BPerRecipientPerFiler "
            ' payerId and payeeId go through ToSqlNumber; transId is quoted as text with single
            ' quotes doubled, so a value like O'X stays one literal.
            strSql = strSql & "Where CompFedId = " & ToSqlNumber(payerId) & " AND PERSID = " & ToSqlNumber(payeeId) & " AND ClientId = " & "'" & Replace(transId, "'", "''") & "'"

            DtListbox = _currMdiHostVm.GetDetails(strSql)

            ' R_SSN and FEDERALID are stored encrypted and are decrypted in place, so DtPrintable
            ' holds plain values until PrintLast4Ssn masks them.
            For intCtr As Integer = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(intCtr).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(intCtr).Item("R_SSN").ToString)
                DtListbox.Rows(intCtr).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(intCtr).Item("FEDERALID").ToString)
            Next

            ' Merge appends to the shared table, so one call per selected recipient builds a
            ' multi-recipient print job. Errors show a message box and merge nothing for that
            ' recipient.
            DtPrintable.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Use to print last 4 digits of SSN. Called when Print Last4 SSN controll is enabled.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrintLast4Ssn()
        Try

            Dim strSsn As String
            Dim strMaskedSsn As String

            ' Works on every row already in DtPrintable, so it must run after the last
            ' Prepare1095B and before printing; rows merged later stay unmasked.
            For i As Integer = 0 To DtPrintable.Rows.Count - 1

                strSsn = DtPrintable.Rows(i).Item("R_SSN").ToString
                ' Any 11-character value not starting with "000" becomes "***-**-" plus its last
                ' four characters: "123-45-6789" prints as "***-**-6789", while "000-12-3456"
                ' prints unchanged.
                If Len(strSsn) = 11 AndAlso strSsn.Substring(0, 3) <> "000" Then
                    strMaskedSsn = "***-**-" & StringUtil.GetRight(strSsn, 4)
                ElseIf Len(strSsn) = 10 AndAlso strSsn.Substring(0, 2) <> "00" Then
                    strMaskedSsn = strSsn
                Else
                    strMaskedSsn = strSsn
                End If

                ' The same 11-character rule is applied in turn to the eighteen columns L23_TIN
                ' through L40_TIN; the 10-character case is not tested for them.
                Dim strTIN1 As String = DtPrintable.Rows(i).Item("L23_TIN").ToString
                Dim strT1 As String
                If Len(strTIN1) = 11 AndAlso strTIN1.Substring(0, 3) <> "000" Then
                    strT1 = "***-**-" & StringUtil.GetRight(strTIN1, 4)
                Else
                    strT1 = strTIN1
                End If


                Dim strTIN2 As String = DtPrintable.Rows(i).Item("L24_TIN").ToString
                Dim strT2 As String
                If Len(strTIN2) = 11 AndAlso strTIN2.Substring(0, 3) <> "000" Then
                    strT2 = "***-**-" & StringUtil.GetRight(strTIN2, 4)
                Else
                    strT2 = strTIN2
                End If

                Dim strTIN3 As String = DtPrintable.Rows(i).Item("L25_TIN").ToString
                Dim strT3 As String
                If Len(strTIN3) = 11 AndAlso strTIN3.Substring(0, 3) <> "000" Then
                    strT3 = "***-**-" & StringUtil.GetRight(strTIN3, 4)
                Else
                    strT3 = strTIN3
                End If

                Dim strTIN4 As String = DtPrintable.Rows(i).Item("L26_TIN").ToString
                Dim strT4 As String
                If Len(strTIN4) = 11 AndAlso strTIN4.Substring(0, 3) <> "000" Then
                    strT4 = "***-**-" & StringUtil.GetRight(strTIN4, 4)
                Else
                    strT4 = strTIN4
                End If


                Dim strTIN5 As String = DtPrintable.Rows(i).Item("L27_TIN").ToString
                Dim strT5 As String
                If Len(strTIN5) = 11 AndAlso strTIN5.Substring(0, 3) <> "000" Then
                    strT5 = "***-**-" & StringUtil.GetRight(strTIN5, 4)
                Else
                    strT5 = strTIN5
                End If

                Dim strTIN6 As String = DtPrintable.Rows(i).Item("L28_TIN").ToString
                Dim strT6 As String
                If Len(strTIN6) = 11 AndAlso strTIN6.Substring(0, 3) <> "000" Then
                    strT6 = "***-**-" & StringUtil.GetRight(strTIN6, 4)
                Else
                    strT6 = strTIN6
                End If


                Dim strTIN7 As String = DtPrintable.Rows(i).Item("L29_TIN").ToString
                Dim strT7 As String
                If Len(strTIN7) = 11 AndAlso strTIN7.Substring(0, 3) <> "000" Then
                    strT7 = "***-**-" & StringUtil.GetRight(strTIN7, 4)
                Else
                    strT7 = strTIN7
                End If

                Dim strTIN8 As String = DtPrintable.Rows(i).Item("L30_TIN").ToString
                Dim strT8 As String
                If Len(strTIN8) = 11 AndAlso strTIN8.Substring(0, 3) <> "000" Then
                    strT8 = "***-**-" & StringUtil.GetRight(strTIN8, 4)
                Else
                    strT8 = strTIN8
                End If


                Dim strTIN9 As String = DtPrintable.Rows(i).Item("L31_TIN").ToString
                Dim strT9 As String
                If Len(strTIN9) = 11 AndAlso strTIN9.Substring(0, 3) <> "000" Then
                    strT9 = "***-**-" & StringUtil.GetRight(strTIN9, 4)
                Else
                    strT9 = strTIN9
                End If

                Dim strTIN10 As String = DtPrintable.Rows(i).Item("L32_TIN").ToString
                Dim strT10 As String
                If Len(strTIN10) = 11 AndAlso strTIN10.Substring(0, 3) <> "000" Then
                    strT10 = "***-**-" & StringUtil.GetRight(strTIN10, 4)
                Else
                    strT10 = strTIN10
                End If


                Dim strTIN11 As String = DtPrintable.Rows(i).Item("L33_TIN").ToString
                Dim strT11 As String
                If Len(strTIN11) = 11 AndAlso strTIN11.Substring(0, 3) <> "000" Then
                    strT11 = "***-**-" & StringUtil.GetRight(strTIN11, 4)
                Else
                    strT11 = strTIN11
                End If


                Dim strTIN12 As String = DtPrintable.Rows(i).Item("L34_TIN").ToString
                Dim strT12 As String
                If Len(strTIN12) = 11 AndAlso strTIN12.Substring(0, 3) <> "000" Then
                    strT12 = "***-**-" & StringUtil.GetRight(strTIN12, 4)
                Else
                    strT12 = strTIN12
                End If

                Dim strTIN13 As String = DtPrintable.Rows(i).Item("L35_TIN").ToString
                Dim strT13 As String
                If Len(strTIN13) = 11 AndAlso strTIN13.Substring(0, 3) <> "000" Then
                    strT13 = "***-**-" & StringUtil.GetRight(strTIN13, 4)
                Else
                    strT13 = strTIN13
                End If


                Dim strTIN14 As String = DtPrintable.Rows(i).Item("L36_TIN").ToString
                Dim strT14 As String
                If Len(strTIN14) = 11 AndAlso strTIN14.Substring(0, 3) <> "000" Then
                    strT14 = "***-**-" & StringUtil.GetRight(strTIN14, 4)
                Else
                    strT14 = strTIN14
                End If

                Dim strTIN15 As String = DtPrintable.Rows(i).Item("L37_TIN").ToString
                Dim strT15 As String
                If Len(strTIN15) = 11 AndAlso strTIN15.Substring(0, 3) <> "000" Then
                    strT15 = "***-**-" & StringUtil.GetRight(strTIN15, 4)
                Else
                    strT15 = strTIN15
                End If


                Dim strTIN16 As String = DtPrintable.Rows(i).Item("L38_TIN").ToString
                Dim strT16 As String
                If Len(strTIN16) = 11 AndAlso strTIN16.Substring(0, 3) <> "000" Then
                    strT16 = "***-**-" & StringUtil.GetRight(strTIN16, 4)
                Else
                    strT16 = strTIN16
                End If

                Dim strTIN17 As String = DtPrintable.Rows(i).Item("L39_TIN").ToString
                Dim strT17 As String
                If Len(strTIN17) = 11 AndAlso strTIN17.Substring(0, 3) <> "000" Then
                    strT17 = "***-**-" & StringUtil.GetRight(strTIN17, 4)
                Else
                    strT17 = strTIN17
                End If

                Dim strTIN18 As String = DtPrintable.Rows(i).Item("L40_TIN").ToString
                Dim strT18 As String
                If Len(strTIN18) = 11 AndAlso strTIN18.Substring(0, 3) <> "000" Then
                    strT18 = "***-**-" & StringUtil.GetRight(strTIN18, 4)
                Else
                    strT18 = strTIN18
                End If

                ' Values are written back only after all nineteen are computed, so an exception
                ' such as a missing column leaves the current row unchanged; the Catch then ends
                ' the loop and later rows stay unmasked.
                DtPrintable.Rows(i).Item("R_SSN") = strMaskedSsn


                DtPrintable.Rows(i).Item("L23_TIN") = strT1
                DtPrintable.Rows(i).Item("L24_TIN") = strT2
                DtPrintable.Rows(i).Item("L25_TIN") = strT3
                DtPrintable.Rows(i).Item("L26_TIN") = strT4

                DtPrintable.Rows(i).Item("L27_TIN") = strT5
                DtPrintable.Rows(i).Item("L28_TIN") = strT6
                DtPrintable.Rows(i).Item("L29_TIN") = strT7
                DtPrintable.Rows(i).Item("L30_TIN") = strT8

                DtPrintable.Rows(i).Item("L31_TIN") = strT9
                DtPrintable.Rows(i).Item("L32_TIN") = strT10
                DtPrintable.Rows(i).Item("L33_TIN") = strT11
                DtPrintable.Rows(i).Item("L34_TIN") = strT12

                DtPrintable.Rows(i).Item("L35_TIN") = strT13
                DtPrintable.Rows(i).Item("L36_TIN") = strT14
                DtPrintable.Rows(i).Item("L37_TIN") = strT15
                DtPrintable.Rows(i).Item("L38_TIN") = strT16

                DtPrintable.Rows(i).Item("L39_TIN") = strT17
                DtPrintable.Rows(i).Item("L40_TIN") = strT18

            Next

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Collects one recipient's view rows into DtCombined for PrintTotal to sum; a transId of "99"
    ''' adds nothing. Unlike Prepare1095B, the tax ids are not decrypted here.
    ''' </summary>
    Public Sub Combined1095B(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            If transId <> "99" Then

                Dim strSql As String = "select * from vwTEMP_IrsForm1095BPerRecipientPerFiler "
                ' Same selection as Prepare1095B: numeric payer and payee ids, ClientId quoted as
                ' text.
                strSql = strSql & "Where CompFedId = " & ToSqlNumber(payerId) & " AND PERSID = " & ToSqlNumber(payeeId) & " AND ClientId = " & "'" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(strSql)

                DtCombined.Merge(DtWorking)

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Adds one summary row to DtPrintable only when transid is "99" and DtCombined has rows; in
    ''' every other case it does nothing and DtCombined keeps its rows for a later call.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If DtCombined.Rows.Count > 0 Then
            If transid = "99" Then
                Dim dtsumX As DataTable
                For i As Integer = 0 To DtCombined.Rows.Count - 1
                    ' A null NumberMortgage counts as 1, so rows holding 2, null and 1 sum to 4
                    ' rather than 3.
                    If (IsDBNull(DtCombined.Rows(i).Item("NumberMortgage"))) Then
                        DtCombined.Rows(i).Item("NumberMortgage") = 1
                    End If
                Next
                dtsumX = DtCombined.Copy()
                Try

                    Dim item As Boolean = True
                    Dim newText As String = "Total number of borrowers "
                    Dim phoneText As String
                    'Declare strings to store total interest, points and count
                    Dim name As String = dtsumX.Rows(0)("P_NAME").ToString

                    ' The summary row reuses existing columns: the row count goes into Phone and
                    ' the label into FilerCity, and P_NAME comes from the first collected row.
                    phoneText = dtsumX.Rows.Count.ToString

                    ' Compute returns DBNull when a column holds only nulls, whose ToString is
                    ' empty, so the checks below leave that column unset in the summary row.
                    Dim sumInterest As String = dtsumX.Compute("SUM(INTEREST)", "").ToString
                    Dim sumOutstandingMortgage As String = dtsumX.Compute("SUM(OutstandingMortgage)", "").ToString
                    Dim sumOverPaid As String = dtsumX.Compute("SUM(OVERPAID)", "").ToString
                    Dim sumInsurance As String = dtsumX.Compute("SUM(INSURANCE)", "").ToString
                    Dim sumNoPoints As String = dtsumX.Compute("SUM(POINTPAID)", "").ToString
                    Dim sumNumOfBorrowers As String = dtsumX.Compute("SUM(NumberMortgage)", "").ToString

                    'populate the data for the Summation
                    Dim newRow As DataRow = DtPrintable.NewRow
                    newRow("P_NAME") = name
                    newRow("P_NAME2") = String.Empty
                    newRow("FilerCity") = newText
                    newRow("Phone") = phoneText

                    If sumInterest <> "" Then
                        newRow("INTEREST") = sumInterest
                    End If
                    If sumOutstandingMortgage <> "" Then
                        newRow("OutstandingMortgage") = sumOutstandingMortgage
                    End If

                    If sumOverPaid <> "" Then
                        newRow("OVERPAID") = sumOverPaid
                    End If

                    If sumInsurance <> "" Then
                        newRow("INSURANCE") = sumInsurance
                    End If

                    If sumNoPoints <> "" Then
                        newRow("POINTPAID") = sumNoPoints
                    End If

                    If sumNumOfBorrowers <> "" Then
                        newRow("NumberMortgage") = sumNumOfBorrowers

                    End If

                    ' IsVoid is set True, the same flag PrintOnSecondForm sets on its blank row.
                    newRow("IsVoid") = item

                    DtPrintable.Rows.Add(newRow)

                Catch ex As Exception

                    MsgBox(ex.Message)
                Finally
                    ' DtCombined is emptied whether or not the row was added, so the next batch
                    ' sums from zero; a missing column makes Compute throw and shows a message
                    ' instead.
                    DtCombined.Clear()
                    dtsumX.Clear()
                End Try
            End If
        End If
    End Sub


    ''' <summary>
    ''' Inserts a row whose only value is IsVoid = True at the front of DtPrintable.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)

        Try

            Dim item As Boolean = True

            Dim rowIndex As Integer = 0

            Dim newRow2 As DataRow = DtPrintable.NewRow
            newRow2("IsVoid") = item

            ' Index 0 puts it ahead of every row present, and later merges append after it, so it
            ' stays first. If DtPrintable has no IsVoid column yet, setting it throws and the
            ' Catch ignores it, so nothing is inserted.
            DtPrintable.Rows.InsertAt(newRow2, rowIndex)


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setup Margins to prepare to print Form 1095B
    ''' </summary>
    ''' <param name="cr"></param>
    ''' <param name="topmargin"></param>
    ''' <param name="bottommargin"></param>
    ''' <param name="leftright"></param>
    ''' <remarks>TopMargin sets the height of the group header, while "BottomMargin" sets the group footer.</remarks>
    Public Sub Print1095BPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        ' Resizes the report's group header and footer, sets the left margin, prints DtPrintable
        ' once, then clears the shared tables and closes the report. The string arguments are
        ' converted to numbers implicitly; Crystal Reports measures these in twips, so "1440" is
        ' one inch.
        Try
            Dim margins As PageMargins
            Dim sec1 As CrystalDecisions.CrystalReports.Engine.Section
            Dim sec4 As CrystalDecisions.CrystalReports.Engine.Section

            'Set PRINT Formatting
            margins = cr.PrintOptions.PageMargins
            sec1 = cr.ReportDefinition.Sections("GroupHeaderSection1")
            sec4 = cr.ReportDefinition.Sections("GroupFooterSection1")

            'PREPARE crystal report
            '==============================================
            sec1.Height = topmargin
            ' The remarks above describe topmargin and bottommargin as group header and footer
            ' heights rather than page margins; only leftright changes a real page margin.
            sec4.Height = bottommargin

            margins.leftMargin = leftright

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            ' PageMargins is a structure, so setting leftMargin changes only the local copy until
            ' ApplyPageMargins writes it back.
            cr.PrintOptions.ApplyPageMargins(margins)

            ' A new DataSet is made for each job, since DtPrintable was removed from the previous
            ' one after printing.
            _dataset1 = New DataSet()

            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(DtPrintable)
            ' The report reads the table itself, so rows added by PrintOnSecondForm and PrintTotal
            ' print in their table order.
            cr.SetDataSource(_dataset1.Tables(0))

            ' This prints one copy, uncollated; a start and end page of 0 print every page.
            cr.PrintToPrinter(1, False, 0, 0)

            'Clear the table after print
            DtListbox.Clear()
            ' Clearing DtPrintable empties the shared table for the next job in any instance.
            DtPrintable.Clear()
            ' Removing the table frees it to join the next job's DataSet.
            _dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            DtPrintable.Clear()
            ' Removal is conditional because the error may occur before the table was added to
            ' _dataset1.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(DtPrintable)
            End If
            ' The report is closed and disposed on both paths, so the caller's ReportDocument
            ' can't be printed again after this call.
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prints like Print1095BPreprinted but leaves section heights and margins as the report
    ''' defines them, with the same clearing and disposal on success and on error.
    ''' </summary>
    Public Sub Print1095BLaserGenerated(ByRef cr As ReportDocument)
        'formatting printing for laser generated
        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet()

            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(DtPrintable)
            cr.SetDataSource(_dataset1.Tables(0))

            cr.PrintToPrinter(1, False, 0, 0)

            'Clear the table after print
            DtListbox.Clear()
            DtPrintable.Clear()
            _dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()


        Catch ex As Exception
            DtListbox.Clear()
            DtPrintable.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(DtPrintable)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
