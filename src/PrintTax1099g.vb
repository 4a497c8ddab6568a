' Builds and prints 1099-G forms for one filer. PopulateRecipientsForPrinting fills two listboxes
' with the filer's unprinted and printed recipients, and SetPrinted1099G and SetNotPrinted1099G
' change a recipient's IsPrinted value in the database. For a print job, Prepare1099G appends each
' recipient's form rows to the shared PrintTable, with SSN and EIN decrypted, and Combined1099G
' gathers the same rows into CombinedRecipients. PrintTotal then adds a void row, a totals row or
' both, and PrintLast4Ssn masks recipient numbers in PrintTable. One of the two print methods
' binds PrintTable to a Crystal Reports document, prints it and empties the table; because
' PrintTable is Shared, its rows and columns carry across all instances until then.
Imports System.Windows.Forms
Imports LanraNix.Utilities

Public Class PrintTax1099g
    Inherits _BaseVM

    ''' <summary>
    ''' Hold Recipients to print 1099G
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared PrintTable As New DataTable

    ''' <summary>
    ''' Validates this instance.
    ''' </summary>
    ''' <returns>Dictionary(Of System.String, System.String).</returns>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        ' No checks are made here; each call returns a new, empty dictionary.
        Return New Dictionary(Of String, String)
    End Function
    ''' <summary>
    ''' The MDI host view model
    ''' </summary>  
    Private ReadOnly _currMdiHostVm As MdiHostVM

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PrintTax1099g"/> class.
    ''' </summary>
    ''' <param name="currentMdiHostVm">The current MDI host vm.</param>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        ' Only this constructor sets _currMdiHostVm. Every query and update below goes through it,
        ' so on instances built with the other constructors those methods raise an exception,
        ' which their Catch blocks show in a message box.
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' The curr filer VM
    ''' </summary>
    Protected CurrFilerVm As FilerVm

    ''' <summary>
    ''' The filers
    ''' </summary>
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' The dataset
    ''' </summary>
    Private _dataset1 As DataSet

    ''' <summary>
    ''' The dt working
    ''' </summary>
    Protected DtWorking As New DataTable

    ''' <summary>
    ''' The combined recipients
    ''' </summary>
    Protected CombinedRecipients As New DataTable

    ''' <summary>
    ''' The dt listbox will hold the 1099g printable recipients
    ''' 
    ''' </summary>
    Protected DtListbox As New DataTable

    ''' <summary>
    ''' Both tables are replaced with fresh query results on each PopulateRecipientsForPrinting call
    ''' and become the data behind the top and bottom listboxes.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable

    Public StrWhere As String = "0"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="PrintTax1099g" /> class.
    ''' Default constructor needeed for the call from filer view (Duplicate filer function) 
    ''' </summary>
    ''' <param name="currentFilerVm">The current filer vm.</param>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        ' Only CurrFilerVm is set here, and _currMdiHostVm stays Nothing.
        CurrFilerVm = currentFilerVm
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PrintTax1099g" /> class.
    ''' Default constructor needeed for the call from filer view (Duplicate filer function) 
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gets the filers.
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Function GetFilers() As String

        ' This query runs when it is enumerated, so both the Any check and the For Each below read
        ' _Context.
        Dim filerIds = From p In _Context.Filers Select p.Id
        ' The list is cleared before the empty check, so when there are no filers the list ends
        ' empty and only the message comes back.
        Me.Filers.Clear()
        If Not filerIds.Any Then
            Return "There are no filers/payers"
        End If

        For Each filerId In filerIds
            Me.Filers.Add(New FilerVm(Me._currMdiHostVm, filerId))
        Next
        ' An empty string tells the caller the load succeeded; any other text is a message to
        ' show.
        Return String.Empty

    End Function
    ''' <summary>
    ''' Cancels the edit.
    ''' </summary>
    ''' <returns>System.String.</returns>
    ''' <exception cref="System.NotImplementedException"></exception>
    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Adds this instance.
    ''' </summary>
    ''' <returns>System.String.</returns>
    ''' <exception cref="System.NotImplementedException"></exception>
    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Deletes this instance.
    ''' </summary>
    ''' <returns>System.String.</returns>
    ''' <exception cref="System.NotImplementedException"></exception>
    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Gets the data.
    ''' </summary>
    ''' <returns>System.String.</returns>
    ''' <exception cref="System.NotImplementedException"></exception>
    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Gets the data.
    ''' </summary>
    ''' <param name="id">The id.</param>
    ''' <returns>System.String.</returns>
    ''' <exception cref="System.NotImplementedException"></exception>
    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Updates this instance.
    ''' </summary>
    ''' <returns>Dictionary(Of System.String, System.String).</returns>
    ''' <exception cref="System.NotImplementedException"></exception>
    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function
    ''' <summary>
    ''' Get recipientes for printing
    ''' </summary>
    ''' <param name="id">id of a selected filer</param>
    ''' <param name="lstTop">list of the recipients not printed yet</param>
    ''' <param name="lstbottom">list of the recipients already printed</param>
    ''' <param name="taxform">1099G</param>
    ''' <param name="sorting"></param>
    ''' <param name="searchtext"></param>
    ''' <param name="isCorrected">check if pertaining recipient is corrected</param>
    ''' <param name="isEfiled">check if pertaining recipient is Efiled</param>
    ''' <param name="searchtop">bool which listbox contains searchtext</param>
    ''' <returns>if return with errmsg</returns>
    ''' <remarks></remarks>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer,
                                                  ByRef lstTop As ListBox,
                                                  ByRef lstbottom As ListBox,
                                                  ByRef taxform As String,
                                                  ByRef sorting As String,
                                                  ByVal searchtext As String,
                                                  ByRef isCorrected As Boolean,
                                                  ByRef isEfiled As Integer,
                                                  ByRef searchtop As Boolean) As String
        ' Any exception is shown in a message box. The function has no Return, so callers always
        ' get Nothing.
        Try
            Dim strSearch, Result As String
            Dim strGlue As String = String.Empty
            Dim strSort As String = String.Empty
            ' The 100 spaces sit between the name parts and ClientId in the display text, which
            ' pushes ClientId well to the right of the visible name.
            Result = New String(" ", 100)
            ' Any sorting value not matched here leaves strSort empty, so the query has no ORDER
            ' BY. "Select Sort Option" and "TIN" both order by TaxId.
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

            ' strGlue names the form table used in the FROM list and as the prefix of every form
            ' column in both queries.
            strGlue = "IrsFormData1099g"

            If strGlue = String.Empty Then Exit Try

            '===================================================================
            'search criteria taxform
            '===================================================================

            strSearch = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + Result + "' + " + strGlue + ".ClientId as TaxIdAndEntityName  " +
                        "From BusinessEntity bus, Recipient recip, " + strGlue + " where recip.RecipientEntityId = bus.Id And " + strGlue + ".RecipientId = recip.Id  And " + strGlue + ".IsPrinted = 'False' and recip.FilerId = " & id
            ' When isCorrected is True, only corrected forms are listed; when it is False,
            ' corrected and uncorrected forms are both listed.
            If isCorrected = True Then
                strSearch = strSearch + " And " + strGlue + ".IsCorrected = 'True' "
            End If
            ' An isEfiled of 2 skips the IsEfile condition, and any other value is compared with
            ' IsEfile. strSort is appended in both branches, so ORDER BY always comes after the
            ' last condition.
            If isEfiled <> 2 Then
                strSearch = strSearch + " And " + strGlue + ".IsEfile = " & isEfiled & " " & strSort
            Else
                strSearch = strSearch + strSort
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSearch)

            ' The first 24 characters of each display string are taken as the encrypted TaxId and
            ' replaced with the decrypted text. Replace swaps every occurrence of those
            ' characters, not only the leading one. A display string shorter than 24 characters
            ' makes Substring throw, which ends the method in the Catch.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim strItem As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim strDec = DataEncryption.Decrypt(strItem)
                DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Replace(strItem, strDec)
            Next

            ' Both result tables go into one DataSet, so Tables(0) holds the unprinted recipients
            ' and Tables(1) the printed ones.
            Dim ds As New DataSet
            Dim bind As BindingSource
            ds.Tables.Add(DtNotPrintRecipients)
            bind = New BindingSource

            bind.DataSource = ds.Tables(0)
            ' Setting DataSource selects the first item, so SelectedIndex is reset to -1
            ' afterwards to leave nothing selected.
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bind
            lstTop.SelectedIndex = -1

            ' The text "Search for Recipient" counts as no search. Otherwise searchtop picks which
            ' list is filtered (True for the top list), and the other list's filter is removed.
            ' Doubling single quotes keeps the filter expression valid; for example, O'Neil
            ' becomes '%O''Neil%'.
            If searchtext <> "Search for Recipient" Then
                If searchtop = True Then
                    bind.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bind.RemoveFilter()
                End If
            Else
                bind.RemoveFilter()
            End If

            ' The ORDER BY sorted the stored TaxId before decryption, so for "TIN" the view is
            ' sorted again on the display text, which now starts with the decrypted TaxId.
            If sorting = "TIN" Then
                bind.Sort = "TaxIdAndEntityName ASC"
            End If


            '===================
            strSearch = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + Result + "' + " + strGlue + ".ClientId as TaxIdAndEntityName  " +
                        "From BusinessEntity bus, Recipient recip, " + strGlue + " where recip.RecipientEntityId = bus.Id And  " + strGlue + ".RecipientId = recip.Id  And " + strGlue + ".IsPrinted = 'True' and recip.FilerId = " & id

            ' These are the same filters as for the top list, applied to forms whose IsPrinted is
            ' 'True'.
            If isCorrected = True Then
                strSearch = strSearch + " And " + strGlue + ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                strSearch = strSearch + " And " + strGlue + ".IsEfile = " & isEfiled & " " & strSort
            Else
                strSearch = strSearch + strSort
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSearch)

            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim strItem As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim strDec = DataEncryption.Decrypt(strItem)
                DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString().Replace(strItem, strDec)
            Next
            ds.Tables.Add(DtPrintedRecipients)
            ' A separate BindingSource lets the bottom list keep its own filter and sort, apart
            ' from the top list.
            bind = New BindingSource
            bind.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bind
            lstbottom.SelectedIndex = -1

            ' This is the mirror of the top-list check: the bottom list is filtered only when
            ' searchtop is False.
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    bind.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bind.RemoveFilter()
                End If
            Else
                bind.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bind.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Set recipients IsPrinted field to True
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="trans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetPrinted1099G(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strUpdPrinted As String
            strUpdPrinted = "UPDATE IrsFormData1099g SET IsPrinted = 'True' "
            ' CLng turns non-numeric text into an error before it reaches the SQL. Any
            ' conversion or update failure is caught and its message shown, and the caller gets Nothing
            ' either way.
            strUpdPrinted = strUpdPrinted + "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)
            ' The listboxes are bound to tables loaded earlier, so they show this change only
            ' after PopulateRecipientsForPrinting runs again.
            _currMdiHostVm.UpdateDetails(strUpdPrinted)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Set recipients IsPrinted field to False
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="trans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetNotPrinted1099G(ByRef id As String, ByRef trans As String) As String
        Dim strUpdPrinted As String

        Try
            ' This is the same update as SetPrinted1099G but writes 'False', which moves the
            ' recipient back to the top list on the next reload.
            strUpdPrinted = "UPDATE IrsFormData1099g SET IsPrinted = 'False' "
            strUpdPrinted = strUpdPrinted + "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)
            _currMdiHostVm.UpdateDetails(strUpdPrinted)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Prepare the 1099G
    ''' </summary>
    ''' <param name="payerId">The payer Id</param>
    ''' <param name="payeeId">The payee Id</param>
    ''' <param name="transId">The trans Id</param>
    ''' <remarks></remarks>
    Public Sub Prepare1099G(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim strStatement As String

            ' For the marker values "98" and "99" no rows are read. "98" only sets the void flag
            ' below, and "99" is the value PrintTotal needs before it adds the totals row.
            If transId = "98" Or transId = "99" Then
            Else
                strStatement = "select * from vwTEMP_IrsForm1099gPerRecipientPerFiler "

                ' The payer and payee IDs pass through CLng, while transId stays text with its
                ' single quotes doubled.
                strStatement = strStatement + "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) _
                & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListbox = _currMdiHostVm.GetDetails(strStatement)

                'Decrypt SSN and EIN
                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    ' SSN and EIN are decrypted in place before the merge, so PrintTable holds
                    ' readable values for the report and for PrintLast4Ssn.
                    DtListbox.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("R_SSN").ToString)
                    DtListbox.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("FEDERALID").ToString)

                Next
                ' Merge appends to the shared PrintTable. The first merge also gives PrintTable
                ' its columns, which CreateVoidRecord1099G and PrintTotal need before they can
                ' fill new rows.
                PrintTable.Merge(DtListbox)
            End If

            ' Prepare1099G only ever sets the flag; Combined1099G is what clears it for ordinary
            ' transIds.
            If transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Print last 4 characters of SSN for recipient
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim strssn As String, i As Integer
        Dim maskedSsn As String
        ' Any exception ends the loop in the empty Catch, so rows after the failing one keep their
        ' values.
        Try
            maskedSsn = String.Empty
            ' An 11-character value such as "123-45-6789" becomes "***-**-6789" unless it starts
            ' with "000". A 10-character value is kept unless it starts with "00". Every other
            ' value becomes empty, including the 3-character "XTF" on void and total rows.
            For i = 0 To PrintTable.Rows.Count - 1
                maskedSsn = String.Empty
                strssn = PrintTable.Rows(i).Item("R_SSN").ToString
                If Len(strssn) = 11 Then
                    If strssn.Substring(0, 3) <> "000" Then
                        maskedSsn = "***-**-" + LanraNix.Utilities.StringUtil.GetRight(strssn, 4)
                    End If
                ElseIf Len(strssn) = 10 Then
                    If strssn.Substring(0, 2) <> "00" Then
                        maskedSsn = strssn
                    End If
                End If

                PrintTable.Rows(i).Item("R_SSN") = maskedSsn
            Next i
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs the same view query as Prepare1099G but without decryption, and collects the rows only
    ''' so that PrintTotal can sum them.
    ''' </summary>
    Public Sub Combined1099G(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim strStatement As String

        Try
            If transId = "98" Or transId = "99" Then
            Else
                strStatement = "select * from vwTEMP_IrsForm1099gPerRecipientPerFiler "
                strStatement = strStatement + "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) _
                   & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(strStatement)
                ' Rows keep accumulating across calls until PrintTotal clears the table in its
                ' Finally.
                CombinedRecipients.Merge(DtWorking)
                ' The flag follows the latest call: an ordinary transId clears it, "98" sets it,
                ' and "99" leaves it unchanged.
                _bVoid = False
            End If
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set by Prepare1099G and Combined1099G and read by PrintTotal, which adds one
    ''' void row while it is True. PrintTotal does not reset it.
    ''' </summary>
    Private _bVoid As Boolean = False

    ''' <summary>
    ''' Create void record for 1099G
    ''' </summary>
    ''' <param name="payerid"></param>
    Private Sub CreateVoidRecord1099G(ByRef payerid As String)
        Try
            ' NewRow uses PrintTable's current columns, so an earlier merge must have created
            ' them; otherwise the assignments throw, and the error is shown in a message box.
            Dim dRowNew = PrintTable.NewRow()
            dRowNew("ACCT_NO") = "ZZZZZZZ"
            dRowNew("R_SSN") = "XTF"
            dRowNew("R_FNAME") = "ZZZ"
            dRowNew("R_LNAME") = "ZZZ"
            dRowNew("R_NAME2") = "ZZZ"
            dRowNew("ID_CLIENT") = "98"
            dRowNew("IsVoid") = True

            PrintTable.Rows.Add(dRowNew)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Print total for combined 1099G
    ''' </summary>
    ''' <param name="payerId">The payer identifier.</param>
    ''' <param name="transid"></param>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        Dim dtCopy As DataTable
        Dim p_nameTmp As String
        Dim strnormalUnemployment, strnormalStateRefunds As String
        Dim strnormalFederalTax, strnormalRTAA As String
        Dim strnormalGrants, strnormalAgriculture As String
        Dim strnormalMarketGain As String
        Dim strnormalStateTaxWithheld1, strnormalStateTaxWithheld2 As String
        Dim sCount As String

        ' The void row is added before the early exits, so it appears even when there are no
        ' combined rows or transid is not "99".
        If _bVoid Then
            CreateVoidRecord1099G(payerId)
        End If

        ' Totals are built only when CombinedRecipients has rows and transid is "99".
        If CombinedRecipients.Rows.Count = 0 Then Exit Sub
        If transid <> "99" Then Exit Sub
        ' Compute sums every row because the filter is empty. A column that is null in every row
        ' sums to DBNull, whose text is "", so that field is left unset below.
        dtCopy = CombinedRecipients.Copy()

        Try

            p_nameTmp = dtCopy.Rows(0).Item("P_NAME").ToString

            ' With three combined rows, for example, Phone receives "3", and the label goes in
            ' FilerCity.
            sCount = dtCopy.Rows.Count.ToString
            strnormalUnemployment = dtCopy.Compute("SUM(Unemployment)", "").ToString()
            strnormalStateRefunds = dtCopy.Compute("SUM(StateRefunds)", "").ToString()
            strnormalFederalTax = dtCopy.Compute("SUM(FederalTax)", "").ToString()
            strnormalRTAA = dtCopy.Compute("SUM(RTAA)", "").ToString()
            strnormalGrants = dtCopy.Compute("SUM(Grants)", "").ToString()
            strnormalAgriculture = dtCopy.Compute("SUM(Agriculture)", "").ToString()
            strnormalMarketGain = dtCopy.Compute("SUM(MarketGain)", "").ToString()
            strnormalStateTaxWithheld1 = dtCopy.Compute("SUM(StateTaxWithheld1)", "").ToString()
            strnormalStateTaxWithheld2 = dtCopy.Compute("SUM(StateTaxWithheld2)", "").ToString()

            Dim drowNew = PrintTable.NewRow()
            drowNew("P_NAME") = p_nameTmp
            drowNew("P_NAME2") = String.Empty
            drowNew("FilerCity") = "Total number of recipients "
            drowNew("Phone") = sCount

            If strnormalUnemployment <> "" Then
                drowNew("Unemployment") = strnormalUnemployment
            End If
            If strnormalStateRefunds <> "" Then
                drowNew("StateRefunds") = strnormalStateRefunds
            End If
            If strnormalFederalTax <> "" Then
                drowNew("FederalTax") = strnormalFederalTax
            End If
            If strnormalRTAA <> "" Then
                drowNew("RTAA") = strnormalRTAA
            End If
            If strnormalGrants <> "" Then
                drowNew("Grants") = strnormalGrants
            End If
            If strnormalAgriculture <> "" Then
                drowNew("Agriculture") = strnormalAgriculture
            End If
            If strnormalMarketGain <> "" Then
                drowNew("MarketGain") = strnormalMarketGain
            End If
            If strnormalStateTaxWithheld1 <> "" Then
                drowNew("StateTaxWithheld1") = strnormalStateTaxWithheld1
            End If
            If strnormalStateTaxWithheld2 <> "" Then
                drowNew("StateTaxWithheld2") = strnormalStateTaxWithheld2
            End If
            'fields that I added for Void check and SSN,transid and persId
            drowNew("IsVoid") = True
            ' The 3-character "XTF" makes PrintLast4Ssn blank this field if it runs after this row
            ' is added.
            drowNew("R_SSN") = "XTF"
            drowNew("PERSID") = "99999"
            drowNew("ID_CLIENT") = "99"
            PrintTable.Rows.Add(drowNew)

        Catch ex As Exception

            MsgBox(ex.Message)
        Finally
            ' The Finally empties CombinedRecipients for the next batch. The early Exit Sub lines
            ' above skip this block, so rows stay until a "99" call gets this far.
            CombinedRecipients.Clear()
            dtCopy.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Print1099s the G preprinted.
    ''' </summary>
    ''' <param name="cr">The cr.</param>
    ''' <param name="topmargin">The topmargin.</param>
    ''' <param name="bottommargin">The bottommargin.</param>
    ''' <param name="leftright">The leftright.</param>
    ''' <param name="formatTwo"></param>
    Public Sub Print1099GPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
        Dim pageMargins As CrystalDecisions.Shared.PageMargins
        Dim s As CrystalDecisions.CrystalReports.Engine.Section
        Dim s2 As CrystalDecisions.CrystalReports.Engine.Section

        Try
            pageMargins = cr.PrintOptions.PageMargins
            s = cr.ReportDefinition.Sections("GroupHeaderSection1")
            s2 = cr.ReportDefinition.Sections("GroupFooterSection1")
            ' The top and bottom values set the heights of the group header and footer sections.
            ' CInt throws on text that isn't a number, and the Catch then cleans up.
            s.Height = CInt(topmargin)
            s2.Height = CInt(bottommargin)

            ' Only the left margin comes from the caller; the other margins keep the report's
            ' values when ApplyPageMargins applies them.
            pageMargins.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(pageMargins)
            ' A DataTable can belong to only one DataSet, so PrintTable is added to a new set here
            ' and removed after printing. That lets the next print add it again.
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintTable)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one uncollated copy of all pages, as the laser method does.
            cr.PrintToPrinter(1, False, 0, 0)

            ' Clear removes rows but keeps columns, so the next batch merges into the same
            ' structure.
            DtListbox.Clear()
            PrintTable.Clear()
            _dataset1.Tables.Remove(PrintTable)
            ' The ReportDocument is closed and disposed on both paths, so the caller cannot reuse
            ' it after this call.
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            PrintTable.Clear()
            ' The table count check keeps Remove from running when the failure came before
            ' PrintTable was added.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintTable)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Print1099s the G laser generated.
    ''' </summary>
    ''' <param name="cr">The cr.</param>
    Public Sub Print1099GLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        ' Follows the same data flow as the preprinted method but leaves section heights and
        ' margins as the report defines them.
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintTable)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            PrintTable.Clear()
            _dataset1.Tables.Remove(PrintTable)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintTable.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintTable)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
