' Gathers 1099-C debt cancellation data and prints or previews it through the FireFormPDF form
' classes. PopulateRecipientsForPrinting fills two list boxes with a filer's unprinted and printed
' recipients, and SetPrinted1099C and SetNotPrinted1099C switch a row between those states. A
' print run builds up rows in the shared table Dt: Prepare1099C appends one recipient's view rows,
' Combined1099C collects the same rows into Dt2 for totals, PrintTotal and PrintOnBlankForm append
' or insert extra rows, and PrintLast4Ssn masks recipient SSNs. Print1099C then takes a copy of
' Dt, clears it, turns each copied row into a form item in GetTaxData, and writes a PDF or sends
' the items to the printer.
Imports LanraNix.Utilities
Imports System.Globalization
Imports System.IO

Public Class PrintTax1099C
    Inherits BaseVm
    ''' <summary>
    ''' Every SQL query and update here runs through _currMdiHostVm. Only the MdiHostVm constructor
    ''' sets it, so an instance built with another constructor leaves it Nothing, and the database
    ''' methods end in their exception handlers.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' Dt is Shared, so rows added by any instance form one print batch. Prepare1099C, PrintTotal,
    ''' CreateVoidRecord1099c and PrintOnBlankForm add to it, and Print1099C empties it after
    ''' copying it. Its columns come from the first Merge of view rows, so row-building methods that
    ''' run before any Merge find none of the named columns.
    ''' </summary>
    Public Shared Dt As New DataTable   'Used to store data to be printed

    ''' <summary>
    ''' Shared flag. After a failed print, the next Print1099C call only resets it, clears the
    ''' gathered rows and prints nothing.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    ''' <summary>
    ''' Holds the copy of Dt taken at the start of Print1099C. GetTaxData reads rows from its first
    ''' table after Dt itself has been cleared.
    ''' </summary>
    Private _dataset1 As DataSet

    ''' <summary>
    ''' Combined1099C puts one recipient's view rows into DtWorking and merges them into Dt2 across
    ''' calls, so PrintTotal can sum them. PrintTotal clears Dt2 when it finishes.
    ''' </summary>
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Holds the rows Prepare1099C fetched and decrypted most recently. Print1099C clears it
    ''' together with Dt.
    ''' </summary>
    Protected DtListBox As New DataTable
    ''' <summary>
    ''' Each PopulateRecipientsForPrinting call replaces both tables with new query results, and
    ''' they become the data behind the top and bottom list boxes.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Prepare1099C or Combined1099C sets this flag when transId is "98", and Combined1099C clears
    ''' it for an ordinary transId. PrintTotal reads it to decide whether to append a blank void
    ''' row. Prepare1099C never resets it, so it stays True until Combined1099C runs with another
    ''' id.
    ''' </summary>
    Private _bVoid As Boolean = False

    Public Property PrintA As Object

    Public Property PrintB As Object

    Public Property PrintC As Object

    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New System.NotImplementedException()
    End Function

    ''' <summary>
    ''' Fills lstTop with the filer's recipients whose 1099-C row has IsPrinted = 0, and lstbottom
    ''' with those whose row has IsPrinted = 1. Both lists are also filtered by isCorrected and,
    ''' unless isEfiled is 2, by IsEfile equal to isEfiled. Errors are shown in a message box, and
    ''' the return value is always an empty string.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox,
                                                    ByRef taxform As String, ByRef sorting As String,
                                                    searchtext As String, ByRef isCorrected As Boolean,
                                                    ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Dim retStr As String = String.Empty

        Try
            Dim sqlState As String
            Dim formTable As String
            Dim orderby As String = String.Empty
            Dim extraSpaces As String
            Dim ds As DataSet
            Dim bsTop As BindingSource
            Dim bsBottom As BindingSource

            extraSpaces = PrintTaxForms.ExtraSpaces

            ' An unrecognised sorting value leaves orderby empty, so the query has no ORDER BY.
            ' The default caption and "TIN" both order by TaxId.
            If sorting = "Select Sort Option" Then
                orderby = " ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                orderby = " ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                orderby = " ORDER BY bus.PersNameFirst"
            End If

            If sorting = "Last Name" Then
                orderby = " ORDER BY bus.PersNameLast"
            End If

            If sorting = "Company Name" Then
                orderby = " ORDER BY bus.EntityName2"
            End If

            formTable = "IrsFormData1099c"

            If formTable = String.Empty Then
                Return retStr
            End If

            ' Each display string starts with the stored TaxId, followed by the last, first and
            ' middle names, the entity name, PrintTaxForms.ExtraSpaces and ClientId. The id
            ' argument is an Integer, so it can only add digits and a sign to the SQL.
            sqlState = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " _
                        & " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extraSpaces & "' || " & formTable & ".ClientId as TaxIdAndEntityName " _
                        & " From BusinessEntity bus, Recipient recip, " _
                        & formTable _
                        & " where recip.RecipientEntityId = bus.Id And " _
                        & formTable & ".RecipientId = recip.Id " _
                        & " And " & formTable & ".IsPrinted = 0" _
                        & " and recip.FilerId = " & id

            If isCorrected Then
                sqlState = sqlState + " And " & formTable & ".IsCorrected = 1 "
            Else
                sqlState = sqlState + " And " & formTable & ".IsCorrected = 0 "
            End If

            ' An isEfiled of 2 drops the IsEfile condition, so both e-filed and other rows are
            ' listed; any other value must match the column exactly. The ORDER BY is appended last
            ' in both branches because it must follow every WHERE condition.
            If isEfiled <> 2 Then
                sqlState = sqlState & " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sqlState = sqlState & orderby
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlState)

            ' The first 24 characters of each display string are taken as the encrypted TaxId and
            ' replaced with the decrypted value. A string shorter than 24 characters makes
            ' Substring throw, which ends the method in the message box. The Replace then turns
            ' each non-overlapping pair of spaces into one, so blank name parts leave smaller
            ' gaps.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim encryptedTaxId = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(encryptedTaxId, decryptedTaxId).Replace("  ", " ")
            Next

            ds = New DataSet
            ' Both tables go into one DataSet, the unprinted one at index 0 and the printed one at
            ' index 1, and each BindingSource binds to one of them.
            ds.Tables.Add(DtNotPrintRecipients)

            bsTop = New BindingSource
            bsTop.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsTop

            ' Setting -1 leaves no recipient selected after rebinding.
            lstTop.SelectedIndex = -1


            '--if text are typed in on the search field, put it to the top box
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                ' The search text filters only one list: the top one when searchtop is True,
                ' otherwise the bottom one. The placeholder "Search for Recipient" means no
                ' search. Single quotes are doubled so the text stays a single literal inside the
                ' RowFilter LIKE expression; for example, O'Neil becomes O''Neil.
                bsTop.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
            Else
                bsTop.RemoveFilter()
            End If

            ' For TIN or default sorting, the list is sorted again on the display string. Its
            ' leading part is now the decrypted TaxId, so the visible order follows the decrypted
            ' numbers rather than the stored values the SQL ORDER BY used.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsTop.Sort = "TaxIdAndEntityName ASC"
            End If


            'selected form is already printed
            sqlState = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " _
                     & " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extraSpaces & "' || " & formTable & ".ClientId as TaxIdAndEntityName " _
                     & " From BusinessEntity bus, Recipient recip, " _
                     & formTable _
                     & " where recip.RecipientEntityId = bus.Id And  " _
                     & formTable & ".RecipientId = recip.Id " _
                     & " And " & formTable & ".IsPrinted = 1" _
                     & " and recip.FilerId = " & id

            ' The second query repeats the first with IsPrinted = 1 and the same isCorrected and
            ' isEfiled filters, so the bottom list shows recipients already printed for the same
            ' form selection.
            If isCorrected Then
                sqlState = sqlState + " And " & formTable & ".IsCorrected = 1 "
            Else
                sqlState = sqlState + " And " & formTable & ".IsCorrected = 0 "
            End If

            If isEfiled <> 2 Then
                sqlState = sqlState & " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sqlState = sqlState & orderby
            End If


            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlState)

            ' Same in-place TaxId decryption as for the top list, with the same 24-character
            ' requirement.
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encryptedTaxId = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(encryptedTaxId, decryptedTaxId).Replace("  ", " ")
            Next

            ' Added as table 1, so bsBottom binds to it while the top list keeps table 0.
            ds.Tables.Add(DtPrintedRecipients)

            bsBottom = New BindingSource
            bsBottom.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsBottom
            lstbottom.SelectedIndex = -1


            ' The reverse of the top-list condition: with searchtop False, the search text filters
            ' this list and the top list stays unfiltered.
            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bsBottom.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
            Else
                bsBottom.RemoveFilter()
            End If


            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsBottom.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message,,)
        End Try

        Return retStr
    End Function

    ''' <summary>
    ''' A non-integer id or trans throws inside the Try and is caught. The row keeps its old flag
    ''' and the caller gets the exception message.
    ''' </summary>
    Public Function SetPrinted1099C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim uSql As String

            uSql = "UPDATE IrsFormData1099c SET IsPrinted = 1 "
            ' ToSqlInteger parses both arguments as whole numbers before they are joined into the
            ' SQL, so only digits and an optional minus sign reach the statement. Only the row
            ' that matches both RecipientId and ClientId is changed.
            uSql = uSql & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)

            _currMdiHostVm.UpdateDetails(uSql)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Sets IsPrinted back to 0 for the row that matches RecipientId and ClientId, which moves the
    ''' recipient from the bottom list to the top one the next time PopulateRecipientsForPrinting
    ''' runs. It returns an empty string on success and the exception message on failure, including
    ''' when id or trans is not an integer.
    ''' </summary>
    Public Function SetNotPrinted1099C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim uSql As String

            uSql = "UPDATE IrsFormData1099c SET IsPrinted = 0 "
            uSql = uSql & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)

            _currMdiHostVm.UpdateDetails(uSql)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Appends one recipient's 1099-C rows to the shared Dt for printing. A transId of "98" or "99"
    ''' skips the query, and "98" also sets _bVoid so that PrintTotal later adds a void row. Other
    ''' transId values are matched as text against ID_CLIENT with single quotes doubled, while
    ''' payerId and payeeId must parse as integers.
    ''' </summary>
    Public Sub Prepare1099C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim sqlString2 As String
                Dim sRecZip As String
                Dim sRecState As String

                sqlString2 = "select * from viewForm1099cPerRecipientPerFiler "
                sqlString2 = sqlString2 & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListBox = _currMdiHostVm.GetDetails(sqlString2)

                For i As Integer = 0 To DtListBox.Rows.Count - 1
                    ' R_SSN and FEDERALID arrive encrypted from the view and are decrypted in
                    ' place, so later steps, including PrintLast4Ssn and GetTaxData, see plain
                    ' values.
                    DtListBox.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(DtListBox.Rows(i).Item("R_SSN").ToString)
                    DtListBox.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(DtListBox.Rows(i).Item("FEDERALID").ToString)

                    sRecZip = DtListBox.Rows(i).Item("RecZip").ToString
                    If Not String.IsNullOrEmpty(sRecZip.Trim) Then
                        ' Only the first two characters of RecZip are compared. When they are
                        ' "CA", the state is replaced by the result of
                        ' BaseIrsFormVm.ValidCanadaProvince. A blank RecZip skips the check.
                        sRecZip = StringUtil.GetLeft(sRecZip, 2)
                        If sRecZip = "CA" Then
                            'validate recipient state if valid canada province abbreviation
                            sRecState = DtListBox.Rows(i).Item("RecState").ToString
                            DtListBox.Rows(i).Item("RecState") = BaseIrsFormVm.ValidCanadaProvince(sRecState)
                        End If
                    End If

                Next

                ' Merge appends the rows. On the first call into an empty Dt it also copies the
                ' view's columns, which the later row-building methods rely on.
                Dt.Merge(DtListBox)
            End If

            If transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message,,)
        End Try
    End Sub


    ''' <summary>
    ''' Masks every R_SSN in Dt down to its last four characters. An 11-character value not starting
    ''' with "000" becomes "***-**-" plus the last four, so 123-45-6789 gives ***-**-6789. A
    ''' 10-character value not starting with "00" becomes "**-***" plus the last four, so 12-3456789
    ''' gives **-***6789. Any other value, including blanks from void or total rows, becomes an
    ''' empty string. It must run after Prepare1099C has decrypted the rows and before Print1099C
    ''' copies Dt.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim rSsn As String
            Dim maskedSsn As String = String.Empty

            For i As Integer = 0 To Dt.Rows.Count - 1
                rSsn = Dt.Rows(i).Item("R_SSN").ToString()
                maskedSsn = String.Empty

                If (Len(rSsn) = 11) AndAlso (rSsn.Substring(0, 3) <> "000") Then
                    maskedSsn = "***-**-" & StringUtil.GetRight(rSsn, 4)
                ElseIf (Len(rSsn) = 10) AndAlso (rSsn.Substring(0, 2) <> "00") Then
                    maskedSsn = "**-***" & StringUtil.GetRight(rSsn, 4)
                End If

                Dt.Rows(i).Item("R_SSN") = maskedSsn
            Next


        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Collects the same view rows as Prepare1099C, but into Dt2 for the sums in PrintTotal, and
    ''' without decryption. An ordinary transId clears _bVoid and "98" sets it; "99" leaves both
    ''' _bVoid and Dt2 unchanged.
    ''' </summary>
    Public Sub Combined1099C(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim sqlString As String

                sqlString = "select * from viewForm1099cPerRecipientPerFiler "
                sqlString = sqlString & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(sqlString)
                Dt2.Merge(DtWorking)

                _bVoid = False
            Else
                If transId = "98" Then
                    _bVoid = True
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message,,)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a blank row flagged IsVoid, with empty identifying fields and all other columns left
    ''' at their defaults. Dt must already have these columns from a Merge; otherwise the first
    ''' assignment throws and the message box is shown.
    ''' </summary>
    Private Sub CreateVoidRecord1099c()
        Try
            Dim dr As DataRow = Dt.NewRow()
            dr("ACCT_NO") = ""
            dr("R_SSN") = ""
            dr("R_FNAME") = ""
            dr("R_LNAME") = ""
            dr("R_NAME2") = ""
            dr("ID_CLIENT") = ""

            dr("IsVoid") = True
            dr("IsCorrected") = False
            dr("IsLiable") = False
            Dt.Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.Message,,)
        End Try
    End Sub


    ''' <summary>
    ''' Called with transid "99" to append a summary row to Dt after the recipient rows. A pending
    ''' _bVoid first adds a void row, even when no totals follow. If Dt2 has no rows or transid is
    ''' anything else, the method stops there and Dt2 is kept for later calls.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then
            CreateVoidRecord1099c()
        End If

        If Dt2.Rows.Count = 0 OrElse transid <> "99" Then Exit Sub
        ' The sums are taken from a copy, so they are not affected by Dt2 being cleared in the
        ' Finally block.
        Dim table As DataTable = Dt2.Copy()

        Try
            Dim payerName As String
            Dim recipientsTotal As String
            Dim total As String

            ' The payer name comes from the first collected row, which assumes all rows in Dt2
            ' belong to the same payer.
            payerName = table.Rows(0).Item("P_NAME").ToString() & " " & table.Rows(0).Item("P_NAME2").ToString()

            'Rows count
            recipientsTotal = table.Rows.Count.ToString()
            ' Compute returns DBNull when a column has no values, and DBNull's ToString is empty.
            ' For example, AmtDebt values of 100, 200 and 50 give "350", while an all-null
            ' Interest gives "" and that field is left unset. The recipient count is the number of
            ' rows in Dt2, one per fetched view row.
            total = table.Compute("SUM(AmtDebt)", "").ToString()

            Dim Interest As String = table.Compute("SUM(Interest)", "").ToString()
            Dim market As String = table.Compute("SUM(Market)", "").ToString()

            Dim dRowTotal As DataRow = Dt.NewRow()
            dRowTotal("P_NAME") = payerName.Trim()
            dRowTotal("P_NAME2") = String.Empty
            ' The recipient count is written into the first payer address column with the
            ' PrintTaxForms.NumberOfRecipients label, so GetTaxData prints it where that address
            ' line goes.
            dRowTotal("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & recipientsTotal

            'Only fill in the totals that have dollar amounts
            If total <> "" Then dRowTotal("AmtDebt") = total
            If Interest <> "" Then dRowTotal("Interest") = Interest
            If market <> "" Then dRowTotal("Market") = market

            ' The total row is flagged as void.
            dRowTotal("IsVoid") = True
            dRowTotal("IsCorrected") = False
            dRowTotal("IsLiable") = False
            Dt.Rows.Add(dRowTotal)

        Catch ex As Exception
            MsgBox(ex.Message,,)
        Finally
            ' Dt2 is emptied whether or not the row was added, so the next batch starts its sums
            ' from zero.
            Dt2.Clear()
            table.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one or two blank rows at the front of Dt, flagged void or not depending on addPrint.
    ''' It sets PrintTaxForms.PrintIndex to 12 when it inserts one row and to 2 when it inserts two,
    ''' and Print1099C reads that value to choose which year fields get default data. An addPrint
    ''' that matches none of the listed constants changes nothing, and errors are ignored.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try
            '//Print on Blank Form
            If (addPrint = PrintTaxForms.ThreeUpVoidPrintBlank) OrElse (addPrint = PrintTaxForms.ThreeUpVoidPrintPrint) Then

                Dim dr0 As DataRow = Dt.NewRow()

                dr0("IsVoid") = True
                dr0("IsCorrected") = False
                dr0("IsLiable") = False
                ' InsertAt 0 puts the blank row before every recipient row, so it becomes the
                ' first form item.
                Dt.Rows.InsertAt(dr0, 0)

                PrintTaxForms.PrintIndex = 12

            ElseIf (addPrint = PrintTaxForms.ThreeUpKeepPrintBlank) OrElse (addPrint = PrintTaxForms.ThreeUpKeepPrintPrint) Then
                Dim dr0 As DataRow = Dt.NewRow()

                dr0("IsVoid") = False
                dr0("IsCorrected") = False
                dr0("IsLiable") = False
                Dt.Rows.InsertAt(dr0, 0)

                PrintTaxForms.PrintIndex = 12

            ElseIf (addPrint = PrintTaxForms.ThreeUpVoidVoidPrint) Then
                Dim dr0 As DataRow = Dt.NewRow()
                Dim dr1 As DataRow = Dt.NewRow()

                dr0("IsVoid") = True
                dr0("IsCorrected") = False
                dr0("IsLiable") = False
                Dt.Rows.InsertAt(dr0, 0)

                dr1("IsVoid") = True
                dr1("IsCorrected") = False
                dr1("IsLiable") = False
                ' dr1 goes to index 1, after dr0, so both blank rows come before the recipient
                ' rows.
                Dt.Rows.InsertAt(dr1, 1)

                PrintTaxForms.PrintIndex = 2

            ElseIf (addPrint = PrintTaxForms.ThreeUpKeepKeepPrint) Then
                Dim dr0 As DataRow = Dt.NewRow()
                Dim dr1 As DataRow = Dt.NewRow()

                dr0("IsVoid") = False
                dr0("IsCorrected") = False
                dr0("IsLiable") = False
                Dt.Rows.InsertAt(dr0, 0)

                dr1("IsVoid") = False
                dr1("IsCorrected") = False
                dr1("IsLiable") = False
                Dt.Rows.InsertAt(dr1, 1)

                PrintTaxForms.PrintIndex = 2
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renders the batch in Dt as copy A or copy B, to a PDF in the temp folder when output is
    ''' "View" and to the printer otherwise. Any failure caught by the outer handler sets
    ''' BPrintError and clears the batch.
    ''' </summary>
    Public Sub Print1099C(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String, ByRef year As Integer)
        If (BPrintError) Then
            BPrintError = False
            DtListBox.Clear()
            Dt.Clear()
            Return
        End If

        Try
            ' year is replaced by 4 before use, and because it is ByRef the caller's variable also
            ' becomes 4. That value feeds every default year field below.
            year = 4

            PrintA = New FireFormPDF.Forms2026.Print_5137_1099C_2026_OUTPUT()
            PrintB = New FireFormPDF.Forms2026.Print_5138_1099C_2026_OUTPUT()

            Dim strPdf As String
            Dim strPdfCombid As String
            Dim iLeft2 As Integer
            Dim iTop2 As Integer

            ' Dt is copied into _dataset1 and then cleared, so GetTaxData works from the copy and
            ' the shared table is already empty for the next batch.
            Dim table As DataTable = Dt.Copy()

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(table)

            ' CInt throws on non-numeric margins, and the outer handler then shows the message,
            ' sets BPrintError and clears Dt. The two values become the offset for pre-printed
            ' forms.
            iLeft2 = CInt(leftright)
            iTop2 = CInt(topmargin)

            DtListBox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            ' One form item is built for each copied row, so blank, void and total rows each
            ' become a form.
            Dim data As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)

            Dim parameters As New FireFormPDF.PrintParameters() With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Point(iLeft2, iTop2),
                .PrePrintedSizeOffset = New Point(0, 0)
            }

            ' A PrintIndex of 0 adds default year data for three field names, 12 adds it for the
            ' last two, and 2 for the last one. Any other value adds none.
            If (PrintTaxForms.PrintIndex = 0) Then
                parameters.DefaultData.Add(New FireFormPDF.FieldDataInt() With {
                        .Name = PrintTaxForms.GetPrintIndex0(),
                        .Value = PrintTaxForms.GetYearFormat(year)
                    })
                parameters.DefaultData.Add(New FireFormPDF.FieldDataInt() With {
                        .Name = PrintTaxForms.GetPrintIndex1(),
                        .Value = PrintTaxForms.GetYearFormat(year)
                    })
                parameters.DefaultData.Add(New FireFormPDF.FieldDataInt() With {
                        .Name = PrintTaxForms.GetPrintIndex2(),
                        .Value = PrintTaxForms.GetYearFormat(year)
                    })

            ElseIf (PrintTaxForms.PrintIndex = 12) Then
                parameters.DefaultData.Add(New FireFormPDF.FieldDataInt() With {
                    .Name = PrintTaxForms.GetPrintIndex1(),
                    .Value = PrintTaxForms.GetYearFormat(year)
                })
                parameters.DefaultData.Add(New FireFormPDF.FieldDataInt() With {
                    .Name = PrintTaxForms.GetPrintIndex2(),
                    .Value = PrintTaxForms.GetYearFormat(year)
                })

            ElseIf (PrintTaxForms.PrintIndex = 2) Then
                parameters.DefaultData.Add(New FireFormPDF.FieldDataInt() With {
                    .Name = PrintTaxForms.GetPrintIndex2(),
                    .Value = PrintTaxForms.GetYearFormat(year)
                })
            End If

            ' Copy A and copy B use different form classes, held in PrintA and PrintB. A copy
            ' value other than "A" or "B" produces no output in either branch.
            If (output = "View") Then ' // we print to PDF file ONLY 
                If (copy = "A") Then
                    Try
                        strPdf = "1099C_Copy_A.PDF"
                        ' The name returned by FileExistIncrementer is combined with
                        ' TempFolderPath again for File.Create, and is passed as is to
                        ' WebApiCall.OpenSite. Seek(0) makes the copy start at the beginning of
                        ' the stream, whatever position PrintToPDF leaves it at.
                        strPdfCombid = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdf))

                        Using streamA As Stream = PrintA.PrintToPDF(data, parameters)

                            Using fs As FileStream = File.Create(Path.Combine(TempFolderPath, strPdfCombid))
                                System.Threading.Thread.Sleep(500)
                                streamA.Seek(0, SeekOrigin.Begin)
                                streamA.CopyTo(fs)
                                fs.Close()
                            End Using
                        End Using

                        WebApiCall.OpenSite(strPdfCombid)
                    Catch exx As Exception
                        ' Errors while writing or opening the PDF are reported here and do not set
                        ' BPrintError, unlike failures caught by the outer handler.
                        MsgBox(exx.Message, vbCritical, "Tax Form Viewing")
                    End Try
                End If

                If (copy = "B") Then
                    Try
                        strPdf = "1099C_Copy_B.PDF"
                        strPdfCombid = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdf))

                        Using streamB As Stream = PrintB.PrintToPDF(data, parameters)

                            Using fs As FileStream = File.Create(Path.Combine(TempFolderPath, strPdfCombid))
                                System.Threading.Thread.Sleep(500)
                                streamB.Seek(0, SeekOrigin.Begin)
                                streamB.CopyTo(fs)
                                fs.Close()
                            End Using
                        End Using

                        WebApiCall.OpenSite(strPdfCombid)
                    Catch exx As Exception
                        MsgBox(exx.Message, vbCritical, "Tax Form Viewing")
                    End Try
                End If

            Else '//We print on paper
                ' Paper output sends the same items and parameters straight to the chosen form
                ' class's Print method.
                If (copy = "A") Then
                    PrintA.Print(data, parameters)
                End If

                If (copy = "B") Then
                    PrintB.Print(data, parameters)
                End If
            End If

            MyMsg.FlushMemory()
        Catch ex As Exception
            ' Setting BPrintError makes the next Print1099C call reset the flag and clear the
            ' batch without printing.
            MsgBox(ex.Message, vbCritical, "Tax Form Printing")
            BPrintError = True

            DtListBox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' The "Laser Generated" option always gives QAPrint. For any other option, the result is
    ''' QAPrint when PrintTaxForms.IsQAPrint() returns True and Normal otherwise, since blnIsPrint
    ''' is fixed at True.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        Dim blnIsPrint As Boolean = True

        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.QAPrint
        End If

        Dim bQAPrint As Boolean = PrintTaxForms.IsQAPrint()
        If (bQAPrint = blnIsPrint) Then '//we print on pre-printed box
            Return FireFormPDF.PrintParameters.PrintTypeEnum.QAPrint
        Else
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Normal
        End If
    End Function

    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.IRS
    End Function

    ''' <summary>
    ''' Parses value as a signed 64-bit integer with the invariant culture and writes it back, so "
    ''' 42" gives "42" and "007" gives "7". Text such as "12a", Nothing, or a number beyond the Long
    ''' range throws instead of producing SQL text.
    ''' </summary>
    Private Shared Function ToSqlInteger(value As String) As String
        Return Long.Parse(value, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Turns the first numberOfForms rows of _dataset1's table into 1099-C form items, one per row
    ''' and in row order. The copy value decides how the payer name and debtor address are laid out.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer, Optional copy As String = "") As List(Of Object)
        Dim data As New List(Of Object)

        For iForm As Integer = 0 To (numberOfForms - 1)
            Dim printItem As New FireFormData.Forms2026._1099_C()

            'Payer information:
            Dim sPayerFederalId As String = _dataset1.Tables(0).Rows(iForm).Item("FEDERALID").ToString
            Dim sPayerName As String = _dataset1.Tables(0).Rows(iForm).Item("P_NAME").ToString
            Dim sPayerName2 As String = _dataset1.Tables(0).Rows(iForm).Item("P_NAME2").ToString
            Dim sPayeeAddr1 As String = _dataset1.Tables(0).Rows(iForm).Item("P_ADDRLN1").ToString
            Dim sPayeeAddr2 As String = _dataset1.Tables(0).Rows(iForm).Item("P_ADDRLN2").ToString
            Dim sPayerCity As String = _dataset1.Tables(0).Rows(iForm).Item("FilerCity").ToString
            Dim sPayerState As String = _dataset1.Tables(0).Rows(iForm).Item("FilerState").ToString
            Dim sPayerZip As String = _dataset1.Tables(0).Rows(iForm).Item("FilerZip").ToString
            Dim sPayerCountry As String

            ' A nonblank FilerZip is expected to start with a four-character country prefix. In
            ' "US, 12345", the prefix "US, " loses ", " to give "US", which is blanked, and
            ' Remove(0, 4) leaves "12345". A nonblank zip shorter than four characters makes
            ' Remove throw.
            If Not String.IsNullOrEmpty(sPayerZip.Trim()) Then
                sPayerCountry = StringUtil.GetLeft(sPayerZip, 4)
                sPayerCountry = Replace$(sPayerCountry, ", ", "")

                If sPayerCountry.ToUpper() = "US" Then
                    sPayerCountry = ""
                End If

                sPayerZip = sPayerZip.Remove(0, 4)
            Else
                sPayerCountry = String.Empty
            End If

            Dim sPayerPhone As String = _dataset1.Tables(0).Rows(iForm).Item("Phone").ToString

            'Recipient information:
            Dim sRecipientId As String = _dataset1.Tables(0).Rows(iForm).Item("R_SSN").ToString
            Dim sRecFname As String = _dataset1.Tables(0).Rows(iForm).Item("R_FNAME").ToString
            Dim sRecMname As String = _dataset1.Tables(0).Rows(iForm).Item("R_MNAME").ToString
            Dim sRecLname As String = _dataset1.Tables(0).Rows(iForm).Item("R_LNAME").ToString
            Dim sRecSuffix As String = _dataset1.Tables(0).Rows(iForm).Item("R_SUFFIX").ToString
            Dim sRecBusinessName As String = _dataset1.Tables(0).Rows(iForm).Item("R_NAME2").ToString
            Dim sRecAddress1 As String = _dataset1.Tables(0).Rows(iForm).Item("RecAddress1").ToString
            Dim sRecAddress2 As String = _dataset1.Tables(0).Rows(iForm).Item("RecAddress2").ToString
            Dim sRecAddress As String = sRecAddress1 & " " & sRecAddress2
            Dim sRecCity As String = _dataset1.Tables(0).Rows(iForm).Item("RecCity").ToString
            Dim sRecState As String = _dataset1.Tables(0).Rows(iForm).Item("RecState").ToString
            Dim sRecZip As String = _dataset1.Tables(0).Rows(iForm).Item("RecZip").ToString
            Dim sRecCountry As String

            ' The recipient zip is split the same way, but a non-US prefix is passed through
            ' BaseIrsFormVm.ValidCountryCode. Unlike the payer zip, this value is not trimmed
            ' before the empty check, so a whitespace-only RecZip is not treated as empty.
            If Not String.IsNullOrEmpty(sRecZip) Then
                sRecCountry = StringUtil.GetLeft(sRecZip, 4)
                sRecCountry = Replace$(sRecCountry, ", ", "")

                If sRecCountry.ToUpper() = "US" Then
                    sRecCountry = String.Empty
                Else
                    'validate recipient country for pre printed forms
                    sRecCountry = BaseIrsFormVm.ValidCountryCode(sRecCountry)
                End If

                sRecZip = sRecZip.Remove(0, 4)
            Else
                sRecCountry = String.Empty
            End If

            'F1099C variables
            Dim bIsVoid As Boolean = _dataset1.Tables(0).Rows(iForm).Item("IsVoid").ToString
            Dim bIsCorrected As Boolean = _dataset1.Tables(0).Rows(iForm).Item("IsCorrected").ToString
            Dim sAcctNumber As String = _dataset1.Tables(0).Rows(iForm).Item("ACCT_NO").ToString
            Dim bIsLiable As Boolean = _dataset1.Tables(0).Rows(iForm).Item("IsLiable").ToString

            Dim sAmtEventDate As String = _dataset1.Tables(0).Rows(iForm).Item("EventDate").ToString
            Dim sAmtDebt As String = _dataset1.Tables(0).Rows(iForm).Item("AmtDebt").ToString
            Dim sAmtInterest As String = _dataset1.Tables(0).Rows(iForm).Item("Interest").ToString
            Dim sDescr1 As String = _dataset1.Tables(0).Rows(iForm).Item("Description1").ToString
            Dim sDescr2 As String = _dataset1.Tables(0).Rows(iForm).Item("Description2").ToString
            Dim sDescription As String = sDescr1 & " " & sDescr2
            Dim sEventCode As String = _dataset1.Tables(0).Rows(iForm).Item("EventCode").ToString
            Dim sAmtOther As String = _dataset1.Tables(0).Rows(iForm).Item("Market").ToString

            printItem.CREDITORS_federal_ID_no_ = sPayerFederalId '//1

            ' On copy A, a 10-character payer federal id prints only P_NAME2, and any other length
            ' prints only P_NAME. Other copies print both names joined by a space.
            If copy = "A" Then
                If sPayerFederalId.Length = 10 Then
                    printItem.CREDITORS_Name1_ = sPayerName2.Trim()
                Else
                    printItem.CREDITORS_Name1_ = sPayerName.Trim()
                End If
            Else
                printItem.CREDITORS_Name1_ = sPayerName.Trim() & " " & sPayerName2.Trim()
            End If

            ' When there is no second address line, the single line goes into the address2 field
            ' and address1 is left unset.
            If String.IsNullOrEmpty(sPayeeAddr2) Then
                printItem.CREDITORS_address2_ = sPayeeAddr1.Trim() '//5 
            Else
                printItem.CREDITORS_address1_ = sPayeeAddr1.Trim() 'Address Line1
                printItem.CREDITORS_address2_ = sPayeeAddr2.Trim() 'Address Line2
            End If

            printItem.CREDITORS_city_ = sPayerCity.Trim() '//7
            printItem.CREDITORS_state_ = sPayerState.Trim() '//8
            printItem.CREDITORS_country_ = sPayerCountry.Trim() '//9
            printItem.CREDITORS_ZIP_code_ = sPayerZip.Trim() '//11
            printItem.CREDITORS_telephone_number_ = sPayerPhone '//15

            printItem.DEBTORS_TIN_ = sRecipientId '//16

            ' Personal name fields are filled only when a first name exists, while the business
            ' name is always set.
            If Not String.IsNullOrEmpty(sRecFname.Trim()) Then
                printItem.DEBTORS_Name1_ = sRecFname.Trim() '//17
                printItem.DEBTORS_middle_ = sRecMname.Trim()
                printItem.DEBTORS_Name2_ = sRecLname.Trim() '//18
                printItem.DEBTORS_suffix_ = sRecSuffix.Trim() '//19
            End If

            printItem.DEBTORS_businessname_ = sRecBusinessName.Trim() '//20

            If copy = "A" Then
                If Not String.IsNullOrEmpty(sRecAddress1.Trim()) Then
                    printItem.DEBTORS_Address1_ = sRecAddress.Trim() '//21
                End If
            Else
                If String.IsNullOrEmpty(sRecAddress2.Trim()) Then
                    printItem.DEBTORS_Address2_ = sRecAddress1.Trim() '//22
                Else
                    printItem.DEBTORS_Address1_ = sRecAddress1.Trim() '//22
                    printItem.DEBTORS_Address2_ = sRecAddress2.Trim() '//22
                End If
            End If

            printItem.DEBTORS_city_ = sRecCity.Trim() '//23
            printItem.DEBTORS_state_ = sRecState.Trim() '//24

            ' For US addresses, sRecCountry is already empty at this point, so they also take this
            ' branch, and GetCountryName receives the empty string.
            If sRecCountry <> "US" Then
                sRecCountry = BaseIrsFormVm.GetCountryName(sRecCountry)
                printItem.DEBTORS_country_ = sRecCountry.Trim() '//24
            Else
                printItem.DEBTORS_country_ = sRecCountry.Trim() '//24
            End If

            printItem.DEBTORS_ZIP_ = sRecZip.Trim() '//26

            printItem.VOID_ = bIsVoid '//40
            printItem.CORRECTED_ = bIsCorrected '//41

            printItem.Account_number_ = sAcctNumber.Trim()  '//42
            printItem.Debtor_liable_ = bIsLiable

            ' Empty dates and amounts leave their fields unset. A nonempty EventDate is converted
            ' with CDate, which uses the current culture and throws on text it cannot read.
            If (Not String.IsNullOrEmpty(sAmtEventDate)) Then
                printItem.Date_identifiable_ = CDate(sAmtEventDate) '//45
            End If
            If (Not String.IsNullOrEmpty(sAmtDebt)) Then
                printItem.Amount_debt_discharged_ = PrintTaxForms.GetNumber(sAmtDebt) '//46
            End If
            If (Not String.IsNullOrEmpty(sAmtInterest)) Then
                printItem.Interest_included_ = PrintTaxForms.GetNumber(sAmtInterest) '//47
            End If
            If (Not String.IsNullOrEmpty(sDescription.Trim())) Then
                printItem.Debt_description1_ = Trim$(sDescription) '//48
            End If
            printItem.Identifiable_event_code_ = sEventCode.Trim()
            If (Not String.IsNullOrEmpty(sAmtOther)) Then
                printItem.Fair_market_value_ = PrintTaxForms.GetNumber(sAmtOther) '//49
            End If

            data.Add(printItem)
            MyMsg.FlushMemory()
        Next

        Return data
    End Function

    ''' <summary>
    ''' Writes the copy B instructions backer to a PDF in the temp folder and opens it. The data is
    ''' a single void item from GetInstructions, and the print type is always QAPrint via "Laser
    ''' Generated". For any copy other than "B", only the file name is worked out and nothing is
    ''' written.
    ''' </summary>
    Public Sub Print1099CInstructions(ByRef output As String, ByRef copy As String)
        Dim strPdfInstr As String = "f1099CInstruction.PDF"
        Dim data As List(Of Object) = GetInstructions(1)
        Dim parameters As New FireFormPDF.PrintParameters() With {
                    .PrintType = GetPrintType("Laser Generated"),
                    .FormKind = GetFormKind()
                }
        Dim streamIns As System.IO.Stream
        Dim strPdfInstrCombid As String

        strPdfInstrCombid = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, strPdfInstr))

        If (copy = "B") Then
            streamIns = (New FireFormPDF.Forms2026.Print_5138_1099C_2026_Backer()).PrintToPDF(data, parameters)

            Using streamIns
                Using fs As FileStream = File.Create(Path.Combine(TempFolderPath, strPdfInstrCombid))
                    streamIns.Seek(0, SeekOrigin.Begin)
                    streamIns.CopyTo(fs)
                    fs.Close()
                End Using
            End Using

            WebApiCall.OpenSite(strPdfInstrCombid)
        End If
    End Sub

    ''' <summary>
    ''' Builds numberOfForms empty 1099-C items with only VOID_ set to True.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim data As New List(Of Object)

        For iForm As Integer = 0 To (numberOfForms - 1)
            Dim printItem As New FireFormData.Forms2026._1099_C()

            printItem.VOID_ = True

            data.Add(printItem)
        Next

        Return data
    End Function

End Class
