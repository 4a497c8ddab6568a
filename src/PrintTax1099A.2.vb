' Gathers Form 1099-A rows from the database into shared tables and turns them into form objects,
' which a PDF library prints or saves for viewing. PopulateRecipientsForPrinting fills two list
' boxes with a filer's recipients, split by their printed flag. SetPrinted1099A and
' SetNotPrinted1099A move a recipient between those lists by flipping that flag. Prepare1099A adds
' decrypted recipient rows to the shared table Dt, Combined1099A collects raw rows in Dt2,
' PrintTotal turns Dt2 into one totals row, and PrintOnBlankForm puts placeholder rows at the
' front of Dt. Print1099A then copies Dt, clears it, maps each row to a form through GetTaxData,
' and prints the forms or writes a PDF.
Imports LanraNix.Utilities

Public Class PrintTax1099A
    Inherits BaseVm

#Region "Class Wide Declaration"

    ''' <summary>
    ''' Host used for every query and update here; only the constructor taking an MdiHostVm assigns
    ''' it, so instances built with the other two constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)

    Private _dataset1 As DataSet
    ''' <summary>
    ''' DtWorking receives each Combined1099A query, Dt2 accumulates those rows for PrintTotal, and
    ''' DtListbox holds the latest decrypted Prepare1099A result.
    ''' </summary>
    Protected DtWorking As DataTable = New DataTable, Dt2 As DataTable = New DataTable, DtListbox As DataTable = New DataTable
    ''' <summary>
    ''' Tables behind the top list (not yet printed) and the bottom list (printed), replaced on each
    ''' PopulateRecipientsForPrinting call.
    ''' </summary>
    Protected DtNotPrintRecipients As DataTable = New DataTable, DtPrintedRecipients As DataTable = New DataTable

    ''' <summary>
    ''' Shared across all instances, so rows added through one instance stay until Print1099A clears
    ''' them. It starts with no columns and gets its schema from the first Merge in Prepare1099A,
    ''' which CreateVoidRecord1099A, PrintTotal and PrintOnBlankForm need before they can set named
    ''' columns.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set when Prepare1099A or Combined1099A sees transaction id "98", and cleared by a later
    ''' Combined1099A call with a normal id; PrintTotal checks it to add a blank void row.
    ''' </summary>
    Private _bVoid As Boolean = False
    ''' <summary>
    ''' Shared flag. After a failed print, the next call to Print1099A resets it, clears the
    ''' gathered rows and returns, so that one call prints nothing.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
#End Region

#Region "Class Constructors"

    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        MyBase.New()
        _currMdiHostVm = currentMdiHostVm

    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New()
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

    ''' <summary>
    ''' Returns an empty dictionary, meaning no validation errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
        ' Not used yet for Print1099A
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
    ''' Builds two queries on IrsFormData1099A for one filer: one for rows with IsPrinted = 0 and
    ''' one for IsPrinted = 1, each limited by the corrected flag and optionally by the e-file flag.
    ''' Each row's display text starts with the stored TaxId, which is decrypted in place before the
    ''' rows are bound to lstTop and lstbottom with Id as the value. Any error is shown in a message
    ''' box, and the function still returns an empty string.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox,
                                                     ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String,
                                                  ByRef isCorrected As Boolean, ByRef isEfiled As integer, ByRef searchtop As Boolean) As String
        Dim sReturn As String = String.Empty

        Try

            Dim sql As String
            ' Padding placed between the name part and ClientId in the display text.
            Dim ExtraSpaces As String = PrintTaxForms.ExtraSpaces
            Dim sOrderBy As String = string.Empty

            ' A sort option not matched below leaves sOrderBy empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then
                sOrderBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                sOrderBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                sOrderBy = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                sOrderBy = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                sOrderBy = " ORDER BY bus.EntityName2"
            End If

            Dim strTable As String = "IrsFormData1099A"

            If strTable = string.Empty Then
                Return sReturn
            End If

            ' The concatenation begins with bus.TaxId, and the loop below treats the first 24
            ' characters of TaxIdAndEntityName as that value.
            sql = "Select recip.Id as Id, " &
                "bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " _
                  & " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & ExtraSpaces & "' || " & strTable & ".ClientId as TaxIdAndEntityName  From " _
                  & "BusinessEntity bus, Recipient recip, " & strTable _
                  & " where recip.RecipientEntityId = bus.Id " _
                  & "And " & strTable & ".RecipientId = recip.Id " _
                  & " And " & strTable & ".IsPrinted = 0 and recip.FilerId = " & id
            ' isCorrected picks either corrected or original records; one call never lists both.
            If isCorrected then
                sql = sql & " And " & strTable & ".IsCorrected = 1 "
            Else
                sql = sql & " And " & strTable & ".IsCorrected = 0 "
            End If

            ' An isEfiled of 2 drops the e-file condition, so e-filed and non-e-filed rows are
            ' both listed; any other value must equal IsEfile exactly.
            If isEfiled <> 2 Then
                sql = sql & " And " & strTable & ".IsEfile = " & isEfiled & " " & sOrderBy
            Else
                sql = sql & sOrderBy
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sql)
            Dim tin As String 
            Dim TinDecrypted As object

            ' A display string shorter than 24 characters makes Substring throw, which sends the
            ' whole method to the catch before either list box is bound.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                tin = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0,24)
                TinDecrypted = DataEncryption.Decrypt(tin)
                ' Every occurrence of the stored TaxId text is swapped for the decrypted value,
                ' then each pair of spaces becomes one; four spaces in a row become two, so longer
                ' runs shrink rather than vanish.
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(tin, TinDecrypted).Replace("  "," ")
            Next

            Dim dsTopListbox As New DataSet()
            ' Both decrypted tables go into one DataSet: index 0 is the unprinted list, and index
            ' 1, added below, is the printed list.
            dsTopListbox.Tables.Add(DtNotPrintRecipients)

            Dim bindingSource1 As New BindingSource()
            bindingSource1.DataSource = dsTopListbox.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingSource1
            ' Clears the selection the binding would otherwise place on the first row.
            lstTop.SelectedIndex = -1


            ' The text "Search for Recipient" counts as an empty search box. Otherwise searchtop
            ' chooses whether the top or bottom list gets the filter, and the other list is left
            ' unfiltered. Quotes are doubled so the text fits inside the filter's string literal.
            If searchtext <> "Search for Recipient" Then
                If searchtop Then
                    bindingSource1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bindingSource1.RemoveFilter()
                End If
            Else
                bindingSource1.RemoveFilter()
            End If

            ' The SQL order was applied to the stored TaxId, so for "TIN" and the default the rows
            ' are sorted again on the decrypted display text, which begins with the TIN.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bindingSource1.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Same query as above but for IsPrinted = 1, feeding the bottom list.
            sql = "Select recip.Id as Id, " &
                  "bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " _
                  & " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & ExtraSpaces & "' || " & strTable & ".ClientId as TaxIdAndEntityName  From " _
                  & "BusinessEntity bus, Recipient recip, " & strTable _
                  & " where recip.RecipientEntityId = bus.Id " _
                  & "And  " & strTable & ".RecipientId = recip.Id " _
                  & " And " & strTable & ".IsPrinted = 1 and recip.FilerId = " & id

            If isCorrected then
                sql = sql & " And " & strTable & ".IsCorrected = 1 "
            Else
                sql = sql & " And " & strTable & ".IsCorrected = 0 "
            End If

            If isEfiled <> 2 Then
                sql = sql & " And " & strTable & ".IsEfile = " & isEfiled & " " & sOrderBy
            Else
                sql = sql & sOrderBy
            End If


            DtPrintedRecipients = _currMdiHostVm.GetDetails(sql)
            
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                tin = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0,24)
                TinDecrypted = DataEncryption.Decrypt(tin)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(tin, TinDecrypted).Replace("  "," ")
            Next

            dsTopListbox.Tables.Add(DtPrintedRecipients)
            Dim bindingSource2 As New BindingSource()
            bindingSource2.DataSource = dsTopListbox.Tables(1)


            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bindingSource2
            lstbottom.SelectedIndex = -1


            ' Mirror of the top-list filter: the bottom list is filtered only when searchtop is
            ' False.
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    bindingSource2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"

                Else
                    bindingSource2.RemoveFilter()

                End If

            Else
                bindingSource2.removefilter
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bindingSource2.Sort = "TaxIdAndEntityName ASC"
            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

        Return sReturn

    End Function

    '  This is the Business Logic For Writing to the Database Table
    Public Function SetPrinted1099A(ByRef id As String, ByRef trans As String) As String

        ' Returns an empty string on success or the exception message on failure, so callers test
        ' for an empty result.
        Try

            Dim sql As String = "UPDATE IrsFormData1099A SET IsPrinted = 1 "
            ' The row is matched on RecipientId and ClientId together, both quoted as text with
            ' quotes doubled; every row with that pair is marked printed.
            sql = sql & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"

            _currMdiHostVm.UpdateDetails(sql)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty

    End Function

    '  This is for reversing the Is_Printed status of a certain recipient
    Public Function SetNotPrinted1099A(ByRef id As String, ByRef trans As String) As String
        ' Undoes SetPrinted1099A for the same RecipientId and ClientId pair, with the same
        ' empty-string-or-message result.
        Try

            Dim sql As String = "UPDATE IrsFormData1099A SET IsPrinted = 0 "
            sql = sql & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"

            _currMdiHostVm.UpdateDetails(sql)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty

    End Function
    
    ''' <summary>
    ''' Adds one recipient's form rows to the shared Dt. Transaction ids "98" and "99" are markers
    ''' rather than records: "98" asks for a void form and "99" adds nothing here. payerId and
    ''' payeeId go into the SQL unquoted, so they must be numeric text.
    ''' </summary>
    Public Sub Prepare1099A(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            Dim encryptedData As string

            If transId <> "98" AndAlso transId <> "99" Then

                Dim sql As String = "select * from viewForm1099aPerRecipientPerFiler "
                sql = sql & "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtListbox = _currMdiHostVm.GetDetails(sql)
                Dim tin As String
                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    ' Both TINs come back encrypted from the view and are decrypted in the row
                    ' before the row is merged.
                    encryptedData = DtListbox.Rows(i)("R_SSN").ToString
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(encryptedData)
                    encryptedData = DtListbox.Rows(i)("FEDERALID").ToString
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(encryptedData)
                    ' tin here holds the recipient zip text, whose first two characters are a
                    ' country code; when it starts with "CA", the state is passed through
                    ' ValidCanadaProvince.
                    tin = DtListbox.Rows(i)("RecZip").ToString()
                    If String.IsNullOrEmpty(tin.Trim) = False Then
                        tin = StringUtil.GetLeft(tin, 2)
                        If tin = "CA" Then
                            Dim R_State As String = DtListbox.Rows(i)("RecState").ToString()
                            DtListbox.Rows(i)("RecState") = BaseIrsFormVm.ValidCanadaProvince(R_State)
                        End If
                    End If
                Next
                ' Merge appends these rows to Dt and, on the first call, gives Dt its columns.
                Dt.Merge(DtListbox)

            End If

            ' Checked after the query block, so a void request only sets the flag and adds no
            ' rows.
            If transId = "98" Then
                _bVoid = True
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
          
        End Try

    End Sub

    ''' <summary>
    ''' Masks the recipient TIN in every row of Dt, keeping the last four characters. An
    ''' 11-character value not starting with "000", such as "123-45-6789", becomes "***-**-6789". A
    ''' 10-character value not starting with "00", such as "12-3456789", becomes "**-***6789".
    ''' Anything else, including empty TINs on void and totals rows, is left unchanged, and errors
    ''' are swallowed. It must run before Print1099A, which empties Dt.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim sSsn As String = String.Empty, tinCol As String = "R_SSN"
            Dim sLast4 As String = String.Empty
            For i As Integer = 0 To Dt.Rows.Count - 1
                sSsn = Dt.Rows(i)(tinCol).ToString()
                If Len(sSsn) = 11 AndAlso sSsn.Substring(0, 3) <> "000" Then
                    sLast4 = "***-**-" & StringUtil.GetRight(sSsn, 4)
                ElseIf Len(sSsn) = 10 AndAlso sSsn.Substring(0, 2) <> "00" Then
                    sLast4 = "**-***" & StringUtil.GetRight(sSsn, 4)
                Else
                    sLast4 = sSsn
                End If
                Dt.Rows(i)(tinCol) = sLast4
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects undecrypted rows for the same recipient into Dt2, the table PrintTotal sums; "98"
    ''' marks the batch for a void form and "99" adds nothing.
    ''' </summary>
    Public Sub Combined1099A(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            If transId <> "98" AndAlso transId <> "99" Then

                Dim sql As String = "select * from viewForm1099aPerRecipientPerFiler "
                sql = sql & "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"


                DtWorking = _currMdiHostVm.GetDetails(sql)


                ' Dt2 keeps growing across calls until PrintTotal clears it.
                Dt2.Merge(DtWorking)
                ' A normal record clears the void flag, so a "98" only counts if no normal record
                ' follows it before PrintTotal.
                _bVoid = False
            Else

                If transId = "98" Then
                    _bVoid = True
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Appends a blank row flagged void to Dt, with its text fields emptied and the corrected and
    ''' liability flags set False.
    ''' </summary>
    Private Sub CreateVoidRecord1099A()

        Try

            Dim myRow As DataRow = Dt.NewRow

            myRow.Item("ACCT_NO") = ""
            myRow.Item("R_SSN") = ""
            myRow.Item("R_FNAME") = ""
            myRow.Item("R_LNAME") = ""
            myRow.Item("R_NAME2") = ""
            myRow.Item("ID_CLIENT") = ""
            myRow.Item("IsVoid") = True
            myRow.Item("IsCorrected") = False
            myRow.Item("Liabilities") = False

            Dt.Rows.Add(myRow)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A pending void flag appends a blank void row. Then, only when transid is "99" and Dt2 holds
    ''' rows, one summary row is appended with the payer name from the first Dt2 row, the recipient
    ''' count, and the sums of Balance and FairMarket. _bVoid is not reset here.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String) 

        Dim myDataView As DataTable

        If _bVoid = True Then

            CreateVoidRecord1099A()

        End If

        If Dt2.Rows.Count <> 0 AndAlso transid = "99" Then

            myDataView = Dt2.Copy()
            Dim sPayer As String, sNumRecip As String, FairMarketTotal As String, sBalTotal As String
            Dim myRow As DataRow

            Try
                sPayer = myDataView.Rows(0)("P_NAME").ToString
                sPayer = sPayer & " " & myDataView.Rows(0)("P_NAME2").ToString
                ' The count is the number of Dt2 rows, so three merged records give "3".
                sNumRecip = myDataView.Rows.Count.ToString
                ' Compute returns DBNull when no row has a value, and its text is then empty, so
                ' the checks below leave that column unset.
                sBalTotal = myDataView.Compute("SUM(Balance)", "").ToString
                FairMarketTotal = myDataView.Compute("SUM(FairMarket)", "").ToString

                myRow = Dt.NewRow()
                myRow.Item("P_NAME") = sPayer.Trim

                myRow.Item("P_NAME2") = String.Empty
                ' The count is written into the first address line, after the
                ' PrintTaxForms.NumberOfRecipients label.
                myRow.Item("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & sNumRecip
                If sBalTotal <> "" Then
                    myRow.Item("Balance") = sBalTotal
                End If
                If FairMarketTotal <> "" Then
                    myRow.Item("FairMarket") = FairMarketTotal
                End If
                ' The summary row is flagged void, so its form prints with the void box set.
                myRow.Item("IsVoid") = True
                myRow.Item("IsCorrected") = False
                myRow.Item("Liabilities") = False
                Dt.Rows.Add(myRow)

            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                ' Dt2 is cleared even if building the row failed, so a second PrintTotal without
                ' new Combined1099A calls adds no summary row.
                Dt2.Clear()
                myDataView.Clear()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Puts one or two placeholder rows at the front of Dt for the chosen three-up layout. It sets
    ''' PrintTaxForms.PrintIndex to 12 after one row or 2 after two rows, and Print1099A reads that
    ''' index to choose which lower year fields get defaults. An option matching none of the
    ''' constants changes nothing, and errors are swallowed.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try

            ' Both void options insert one void placeholder, and both keep options below insert
            ' one non-void placeholder; all four use index 12.
            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim rows As DataRow = Dt.NewRow()
                rows.Item("IsVoid") = True 
                rows.Item("IsCorrected") = False 
                rows.Item("Liabilities") = False

                ' Inserting at index 0 makes the placeholder the first form printed.
                Dt.Rows.InsertAt(rows, 0)
                PrintTaxForms.PrintIndex = 12
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim rows As DataRow = Dt.NewRow()
                rows.Item("IsVoid") = False
                rows.Item("IsCorrected") = False 
                rows.Item("Liabilities") = False
                Dt.Rows.InsertAt(rows, 0)
                PrintTaxForms.PrintIndex = 12
            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim rows As DataRow = Dt.NewRow()
                rows.Item("IsVoid") = True
                rows.Item("IsCorrected") = False
                rows.Item("Liabilities") = False
                Dt.Rows.InsertAt(rows, 0)

                rows = Dt.NewRow()
                rows.Item("IsVoid") = True
                rows.Item("IsCorrected") = False
                rows.Item("Liabilities") = False
                ' The second placeholder goes at index 1, so the two blanks take the first two
                ' positions ahead of the real rows.
                Dt.Rows.InsertAt(rows, 1)
                PrintTaxForms.PrintIndex = 2
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim rows As DataRow = Dt.NewRow()
                rows.Item("IsVoid") = False
                rows.Item("IsCorrected") = False 
                rows.Item("Liabilities") = False

                Dt.Rows.InsertAt(rows, 0)
                rows = Dt.NewRow()
                rows.Item("IsVoid") = False
                rows.Item("IsCorrected") = False 
                rows.Item("Liabilities") = False

                Dt.Rows.InsertAt(rows, 1)
                PrintTaxForms.PrintIndex = 2
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A flag left by a failed earlier call makes this call only clear Dt and DtListbox and return.
    ''' Otherwise Dt is copied into _dataset1 and then emptied, so the next batch starts fresh
    ''' whether or not printing succeeds. An output of "View" writes a PDF for copy A or B into the
    ''' temp folder and opens it; any other output sends the forms to the printer.
    ''' </summary>
    Public Sub Print1099A(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String, ByRef year As Integer)
         If BPrintError Then
            BPrintError = False
            DtListbox.Clear()
            Dt.Clear()
            Exit Sub
        End If
        Try

            ' The year argument is replaced before use, and because it is ByRef the caller's
            ' variable changes too.
            year = 4

            Dim UniqueFileName As String, File1 As String
            Dim instForm1Data As FireFormPDF.Forms2026.Print_5146_1099A_2026_OUTPUT = New FireFormPDF.Forms2026.Print_5146_1099A_2026_OUTPUT
            Dim instBack1Data As FireFormPDF.Forms2026.Print_5147_1099A_2026_OUTPUT = New FireFormPDF.Forms2026.Print_5147_1099A_2026_OUTPUT

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            ' Works on a copy so Dt can be cleared below while the forms are still built from the
            ' copy.
            Dim myDataView2 As DataTable = Dt.Copy()
            _dataset1.Tables.Add(myDataView2)

            ' The offset point gets leftright as X and
            ' topmargin as Y. A non-numeric margin throws and ends in the catch below.
            Dim intLeftMargin As Integer = CInt(leftright)
            Dim intTopMargin As Integer = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            Dim data1 As List(Of Object)
            
            ' One form object per row of the copy; copy decides how the lender name is filled.
            data1 = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)
            Dim printParams = new FireFormPDF.PrintParameters()
            printParams.PrintType = GetPrintType(printOption)
            printParams.FormKind = GetFormKind()
            printParams.PrePrintedOffset = new Point(intLeftMargin, intTopMargin)
            printParams.PrePrintedSizeOffset = new Point(0, 0)

            ' PrintIndex 0 gives year defaults to lower fields 0, 1 and 2; 12 to fields 1 and 2;
            ' and 2 to field 2 only. Other values add none. PrintIndex is not reset here, so a
            ' value set by PrintOnBlankForm stays for later calls.
            If PrintTaxForms.PrintIndex = 0 Then
                printParams.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndexLower0(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParams.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndexLower1(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParams.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})
            ElseIf PrintTaxForms.PrintIndex = 12 Then
                printParams.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndexLower1(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParams.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})
            ElseIf PrintTaxForms.PrintIndex = 2 Then
                printParams.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})
            End If


            If output = "View" Then
                If copy = "A" Then
                    Try
                        File1 = "1099A_Copy_A.PDF"
                        ' The returned name is used both to create the file in the temp folder and
                        ' to open it.
                        UniqueFileName = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, File1))

                        Using stream As System.IO.Stream = instForm1Data.PrintToPDF(data1, printParams)
                            Using fs As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, UniqueFileName))
                                System.Threading.Thread.Sleep(500)
                                ' Rewinds the PDF stream before copying so the whole document is
                                ' written, wherever PrintToPDF left the position.
                                stream.Seek(0, System.IO.SeekOrigin.Begin)
                                stream.CopyTo(fs)
                                fs.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(UniqueFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, vbCritical, "Tax Form Viewing")
                    End Try

                End If
                If copy = "B" Then
                    Try
                        File1 = "1099A_Copy_B.PDF"
                        UniqueFileName = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, File1))

                        Using stream As System.IO.Stream = instBack1Data.PrintToPDF(data1, printParams)
                            Using fs As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, UniqueFileName))
                                System.Threading.Thread.Sleep(500)
                                stream.Seek(0, System.IO.SeekOrigin.Begin)
                                stream.CopyTo(fs)
                                fs.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(UniqueFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, vbCritical, "Tax Form Viewing")
                    End Try

                End If
            Else
                ' Only "A" and "B" produce output; any other copy value builds the forms but
                ' prints nothing.
                If copy = "A" Then 
                    instForm1Data.Print(data1, printParams)
                End If
                If copy = "B" Then
                    instBack1Data.Print(data1, printParams)
                End If
            End If
            MyMsg.FlushMemory()

        Catch ex As Exception
            
            ' Sets the flag so the next call does nothing but reset, and empties both tables so
            ' the failed batch is dropped.
            MsgBox(ex.Message, vbCritical, "Tax Form Printing")
             BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' "Laser Generated" always gives the Data print type. Otherwise the type is Data when
    ''' PrintTaxForms.IsQAPrint is True, and PrePrinted when it is False.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        Const isQa as Boolean = True
        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Data
        End If

        Dim qaPrint As Boolean = PrintTaxForms.IsQAPrint()
        If qaPrint = isQa Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Data
        Else
            Return FireFormPDF.PrintParameters.PrintTypeEnum.PrePrinted
        End If
    End Function

    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.Form
    End Function

    ''' <summary>
    ''' Builds one form object per row for rows 0 to numberOfForms - 1 of _dataset1's first table,
    ''' so numberOfForms must not exceed that row count. A missing column makes the indexer throw,
    ''' which Print1099A's catch reports.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)

        Dim listOfData As New List(Of Object)

        Dim FedIdd As String
        Dim Namee As String
        Dim NameControl2 As String
        Dim Addr1 As String
        Dim Addr2 As String
        Dim City As String
        Dim State As String
        Dim Zip As String
        Dim Country As String
 

        For i As Integer = 0 To numberOfForms - 1

            Dim form1 = New FireFormData.Forms2026._1099_A

            FedIdd = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
            Namee = _dataset1.Tables(0).Rows(i)("P_NAME").ToString() 
            NameControl2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString() 
            Addr1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
            Addr2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
            City = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
            State = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
            Zip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()

            ' FilerZip is read as a four-character country prefix followed by the postal code. For
            ' example, "US, 12345" gives country "US" once ", " is removed, and zip "12345". Text
            ' shorter than four characters makes Remove throw.
            If (String.IsNullOrEmpty(Zip.Trim) = False) Then
                Country = StringUtil.GetLeft(Zip, 4)

                Country = Replace(Country, ", ", "")
                Zip = Zip.Remove(0, 4)
            Else
                Country = String.Empty
            End If

            Dim Phone As String = _dataset1.Tables(0).Rows(i)("Phone").ToString() 
                
            Dim R_SSN As String = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
            Dim R_FNAME As String = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
            Dim R_MNAME As String = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
            Dim R_LNAME As String = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
            Dim R_SUFFIX As String = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString()

            Dim RName As String = R_FNAME & " " & R_MNAME & " " & R_LNAME & " " & R_SUFFIX
            Dim RName2 As String = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString() 
            Dim RecAddress1 As String = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
            Dim RecAddress2 As String = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
            Dim RFullAddress = RecAddress1 & " " & RecAddress2
            Dim RCity As String = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
            Dim RState As String = _dataset1.Tables(0).Rows(i)("RecState").ToString()

            Dim RZip As String = _dataset1.Tables(0).Rows(i)("RecZip").ToString()   
            Dim RCountry As String
            ' Same prefix split for the recipient. "US" is blanked so domestic forms show no
            ' country, and other codes go through ValidCountryCode. Unlike the filer zip, a value
            ' of only spaces is still split.
            If (Not String.IsNullOrEmpty(RZip)) Then
                RCountry = StringUtil.GetLeft(RZip, 4)
                RCountry = Replace(RCountry, ", ", "")

                If RCountry.ToUpper = "US" Then
                    RCountry = ""
                Else
                    RCountry = BaseIrsFormVm.ValidCountryCode(RCountry)
                End If
                RZip = RZip.Remove(0, 4)
            Else
                RCountry = String.Empty
            End If

            ' The flags are read as text and converted to Boolean, so each row must hold True or
            ' False in IsVoid, IsCorrected and Liabilities; the placeholder, void and summary rows
            ' set all three.
            Dim isVoid As Boolean = _dataset1.Tables(0).Rows(i)("IsVoid").ToString()
            Dim isCorrected As Boolean = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString()

            Dim AccountNumber As String = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString()
            Dim Liabilities As Boolean = _dataset1.Tables(0).Rows(i)("Liabilities").ToString()
            Dim AcquisitionDate As String = _dataset1.Tables(0).Rows(i)("AcquisitionDate").ToString()
            Dim Balance As String = _dataset1.Tables(0).Rows(i)("Balance").ToString()
            Dim FairMarket As String = _dataset1.Tables(0).Rows(i)("FairMarket").ToString()
            Dim desc1 As String = _dataset1.Tables(0).Rows(i)("Desc1").ToString()
            Dim desc2 As String = _dataset1.Tables(0).Rows(i)("Desc2").ToString()
            Dim desc3 As String = _dataset1.Tables(0).Rows(i)("Desc3").ToString()
            Dim Description As String = desc1 & vbCrLf & desc2 & vbCrLf & desc3

            If String.IsNullOrEmpty(FedIdd) = False Then
                form1.LENDERS_TIN_ = FedIdd
            End If
            If (String.IsNullOrEmpty(Namee) = False) Then
                ' On copy A, a 10-character lender TIN prints only P_NAME2, otherwise only P_NAME;
                ' other copies join both names.
                If copy = "A" Then
                    If FedIdd.Length = 10 Then
                        form1.LENDERS_Name1_ = NameControl2.Trim
                    Else
                        form1.LENDERS_Name1_ = Namee.Trim
                    End If
                Else
                    form1.LENDERS_Name1_ = (Namee & " " & NameControl2).Trim
                End If
                
            End If
            ' With no second line, the first line goes into address2 and address1 stays unset.
            If String.IsNullOrEmpty(Addr2) Then
                form1.LENDERS_address2_ = Addr1.Trim
            Else
                form1.LENDERS_address1_ = Addr1.Trim
                form1.LENDERS_address2_ = Addr2.Trim
            End If

            If String.IsNullOrEmpty(City) = False Then
                form1.LENDERS_city_ = City.Trim
            End If
            If String.IsNullOrEmpty(State) = False Then
                form1.LENDERS_state_ = State.Trim
            End If
            If String.IsNullOrEmpty(Country) = False Then
                form1.LENDERS_country_ = Country.Trim
            End If
            If String.IsNullOrEmpty(Zip) = False Then
                form1.LENDERS_postal_code_ = Zip.Trim
            End If
            If String.IsNullOrEmpty(Phone) = False Then
               
                form1.LENDERS_telephone_number_ = Phone
            End If

            If (String.IsNullOrEmpty(R_SSN) = False) Then
                form1.BORROWERS_TIN_ = R_SSN
            End If

            If (String.IsNullOrEmpty(RName.Trim) = False) Then
                form1.BORROWERS_Name1_ = RName.Trim
            End If
            If (String.IsNullOrEmpty(RName2) = False) Then
                form1.BORROWERS_Name2_ = RName2.Trim
            End If
            If (String.IsNullOrEmpty(RFullAddress.Trim) = False) Then
                form1.BORROWERS_Address_ = RFullAddress.Trim
            End If
            If (String.IsNullOrEmpty(RCity) = False) Then
                form1.BORROWERS_city_ = RCity.Trim
            End If
            If (String.IsNullOrEmpty(RState) = False) Then
                form1.BORROWERS_state_ = RState.Trim
            End If
            If (String.IsNullOrEmpty(RCountry) = False) Then
                form1.BORROWERS_country_ = RCountry.Trim
            End If
            If (String.IsNullOrEmpty(RZip) = False) Then
                form1.BORROWERS_ZIP_ = RZip.Trim
            End If

            form1.VOID_ = isVoid 
            form1.CORRECTED_ = isCorrected  

            form1.Account_number_ = AccountNumber.Trim
            form1.borrower_liable_ = Liabilities
            ' CDate throws on text it cannot read as a date, which ends the whole print in
            ' Print1099A's catch.
            If (String.IsNullOrEmpty(AcquisitionDate) = False) Then
                form1.Date_closing_ = CDate(AcquisitionDate)
            End If
            If (String.IsNullOrEmpty(Balance) = False) Then
                form1.Balance_principal_ = PrintTaxForms.GetNumber(Balance)
            End If
            If (String.IsNullOrEmpty(FairMarket) = False) Then
                form1.Gross_proceeds_ = PrintTaxForms.GetNumber(FairMarket)
            End If

            ' Desc1 to Desc3 are joined by line breaks; Trim removes blank lines at both ends, so
            ' three empty parts leave the field unset.
            If (String.IsNullOrEmpty(Description.Trim) = False) Then
                form1.Description_property_ = Description.Trim
            End If
          
            listOfData.Add(form1)

            MyMsg.FlushMemory()
        Next
        Return listOfData
    End Function

    ''' <summary>
    ''' For copy B only, writes a PDF of the backer page built from one void form and opens it; any
    ''' other copy does nothing. Passing "Laser Generated" fixes the print type to Data whatever
    ''' IsQAPrint returns.
    ''' </summary>
    Public Sub Print1099AInstructions(ByRef output As String, ByRef copy As String)
        Dim File1 As String = "f1099aInstruction.PDF"
        Dim instFormData2 As List(Of Object)
        instFormData2 = GetInstructions(1)
        Dim backData1 = New FireFormPDF.PrintParameters()
        Dim printParams = backData1
        Dim UniqueFileName As String
        backData1.PrintType = GetPrintType("Laser Generated")
        backData1.FormKind = GetFormKind()
        UniqueFileName = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, File1))
        If copy = "B" Then
            Dim backInst = new FireFormPDF.Forms2026.Print_5147_1099A_2026_Backer()

            Using stream As System.IO.Stream = backInst.PrintToPDF(instFormData2, printParams)
                Using fs As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, UniqueFileName))
                    stream.Seek(0, System.IO.SeekOrigin.Begin)
                    stream.CopyTo(fs)
                    fs.Close()
                End Using
            End Using
            WebApiCall.OpenSite(UniqueFileName)


        End If
    End Sub

    ''' <summary>
    ''' Returns numberOfForms blank form objects with only the void box set.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)

        Dim listOfData As New List(Of Object)

        For i As Integer = 0 To numberOfForms - 1
            Dim form1 = New FireFormData.Forms2026._1099_A
            form1.VOID_= true
            listOfData.Add(form1)
        Next

        Return listOfData
    End Function

End Class
