' Lists a filer's 1099-INT recipients, gathers their form rows, and prints them or writes them to
' PDF. PopulateRecipientsForPrinting fills two list boxes, one with unprinted and one with printed
' recipients, and SetPrinted99Int and SetNotPrinted99Int move a recipient between them by flipping
' IsPrinted. Prepare1099Int merges decrypted rows into the shared table Dt. Combined1099Int
' gathers undecrypted rows into Dt2, and PrintTotal turns them into one totals row in Dt when it
' is called with transId "99". PrintOnSecondForm and PrintLast4Ssn adjust Dt, and Print1099Int
' then snapshots Dt, empties it, maps each row through GetTaxData and prints or views the result.
' Because Dt and BPrintError are Shared, every instance adds to and drains the same batch, so rows
' must be gathered before each Print1099Int call.
Imports FireFormData
Imports LanraNix.Utilities
Imports System.Drawing
Imports System.Windows.Forms

Public Class PrintTax1099Int
    Inherits BaseVm

    ''' <summary>
    ''' Every query and update in this class goes through this host. Only the MdiHostVm constructor
    ''' sets it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm 'MDIHostVm

    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)()

    ''' <summary>
    ''' Print1099Int rebuilds this on each call to hold a copy of Dt. GetTaxData reads its first
    ''' table, so GetTaxData only works after Print1099Int has filled it.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Holds the result of the last Combined1099Int query before it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects rows across Combined1099Int calls until PrintTotal sums them. PrintTotal's Finally
    ''' empties it.
    ''' </summary>
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Holds the last Prepare1099Int query result while its TINs are decrypted in place, before the
    ''' merge into Dt. Print1099Int clears it on every path.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' PopulateRecipientsForPrinting replaces both of these tables. This one gets the unprinted
    ''' rows and the next one the printed rows.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' The batch of rows for the next print run, shared by all instances. Prepare1099Int merges
    ''' rows in, PrintTotal appends a totals row, PrintOnSecondForm inserts a blank row at the
    ''' front, and Print1099Int consumes the batch and clears it.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Set by any exception in Print1099Int's outer Try. The next call to Print1099Int only resets
    ''' the flag, clears the gathered rows and returns, so it prints nothing. Errors caught inside the View branches do not
    ''' set it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm 'MDIHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Always returns an empty dictionary, so callers see no validation messages.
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

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Binds lstTop to filer id's 1099-INT recipients whose rows are not yet printed and lstbottom
    ''' to those already printed. Both lists are limited by the corrected flag and, unless isEfiled
    ''' is 2, by the e-file flag. The return value is always an empty string, and any exception is
    ''' shown in a MsgBox, leaving the lists as far as they got. taxform is ByRef and is overwritten
    ''' below, so the caller's variable also ends up holding the table name.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Dim returnVal As String = String.Empty
        Dim sql As String
        Try
            Dim orderBy As String = String.Empty
            Dim extralSpaces As String = PrintTaxForms.ExtraSpaces

            ' Maps the sort choice to an ORDER BY clause. Any other text leaves orderBy empty, so
            ' the SQL has no ORDER BY.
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

            taxform = "IrsFormData1099Int"

            If taxform = String.Empty Then
                Return returnVal
            End If


            ' Builds one display column per recipient: TaxId, last, first and middle name,
            ' EntityName2, the ExtraSpaces text and ClientId, joined with ||. IfNull turns missing
            ' names into '' so a null part does not make the whole column null. IsPrinted = 0
            ' selects the rows not yet printed.
            sql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extralSpaces & "' || " & taxform & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & taxform & " where recip.RecipientEntityId = bus.Id And " & taxform & ".RecipientId = recip.Id  And " & taxform & ".IsPrinted = 0 and recip.FilerId = " & id
            If isCorrected Then
                sql = sql + " And " + taxform + ".IsCorrected = 1 "
            Else
                sql = sql + " And " + taxform + ".IsCorrected = 0 "
            End If
            ' isEfiled 2 means no e-file filter, and any other value must equal IsEfile. orderBy
            ' is appended in both branches so it stays the last clause. For example, isEfiled = 1
            ' with sorting "Last Name" ends the SQL with "IsEfile = 1  ORDER BY bus.PersNameLast".
            If isEfiled <> 2 Then
                sql = sql + " And " + taxform + ".IsEfile = " + isEfiled.ToString() + " " + orderBy
            Else
                sql = sql + orderBy
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sql)

            ' The first 24 characters of each display text are taken as the stored TaxId. They are
            ' decrypted and substituted back into the text. A single Replace pass then turns each
            ' pair of spaces into one, so the double gaps left by empty name parts shrink.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim tin As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptTin As Object = DataEncryption.Decrypt(tin)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(tin, CStr(decryptTin)).Replace("  ", " ")
            Next

            ' Both result tables go into one DataSet. The unprinted rows become Tables(0), and the
            ' printed rows are added later as Tables(1).
            Dim ds As New DataSet
            ds.Tables.Add(DtNotPrintRecipients)

            ' In spite of its name, this source carries the unprinted rows into lstTop.
            Dim bsListPrinted As New BindingSource()
            bsListPrinted.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsListPrinted
            ' Clears the automatic first-row selection so no recipient starts out selected.
            lstTop.SelectedIndex = -1

            ' "Search for Recipient" is treated as no search. Otherwise the filter applies only to
            ' the list chosen by searchtop (True means the top list), and the other list is
            ' unfiltered. Quotes are doubled so that a search such as O'Neil becomes O''Neil
            ' inside the filter expression. The % wildcards on both sides match the text anywhere
            ' in the display column.
            If searchtext <> "Search for Recipient" Then
                If searchtop Then
                    bsListPrinted.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bsListPrinted.RemoveFilter()
                End If
            Else
                bsListPrinted.RemoveFilter()
            End If

            ' The SQL ORDER BY sorts the stored encrypted TaxId. For TIN and "Select Sort Option"
            ' this re-sorts on the decrypted display text.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsListPrinted.Sort = "TaxIdAndEntityName ASC"
            End If


            ' Same query as above, but IsPrinted = 1 selects the recipients already printed, for
            ' the bottom list.
            sql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extralSpaces & "' || " & taxform & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & taxform & " where recip.RecipientEntityId = bus.Id And  " & taxform & ".RecipientId = recip.Id  And " & taxform & ".IsPrinted = 1 and recip.FilerId = " & id

            If isCorrected Then
                sql = sql + " And " + taxform + ".IsCorrected = 1 "
            Else
                sql = sql + " And " + taxform + ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                sql = sql + " And " + taxform + ".IsEfile = " + isEfiled.ToString() + " " + orderBy
            Else
                sql = sql + orderBy
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sql)

            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim tin As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptTin As Object = DataEncryption.Decrypt(tin)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(tin, CStr(decryptTin)).Replace("  ", " ")
            Next

            ds.Tables.Add(DtPrintedRecipients)

            ' This source carries the printed rows, Tables(1), into lstbottom.
            Dim bsListNotPrinted As New BindingSource
            bsListNotPrinted.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsListNotPrinted
            lstbottom.SelectedIndex = -1

            ' Mirrors the top list. The bottom list is filtered only when searchtop is False.
            If searchtext <> "Search for Recipient" Then
                If Not searchtop Then
                    bsListNotPrinted.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bsListNotPrinted.RemoveFilter()
                End If
            Else
                bsListNotPrinted.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsListNotPrinted.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return returnVal
    End Function

    ''' <summary>
    ''' Sets IsPrinted = 1 on the 1099-INT row matching recipient id and ClientId trans. SqlInteger
    ''' parses both values, so text that is not an integer throws before any update, and the error
    ''' is shown in a MsgBox. Always returns an empty string.
    ''' </summary>
    Public Function SetPrinted99Int(ByRef id As String, ByRef trans As String) As String
        Dim sql As String
        Try

            sql = "UPDATE IrsFormData1099Int SET IsPrinted = 1 "
            sql = sql + "WHERE RecipientId = " + SqlInteger(id) + " And ClientId = " + SqlInteger(trans)

            _currMdiHostVm.UpdateDetails(sql)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same as SetPrinted99Int, but sets IsPrinted back to 0. A parse or query failure is shown in
    ''' a MsgBox and no row is changed.
    ''' </summary>
    Public Function SetNotPrinted99Int(ByRef id As String, ByRef trans As String) As String
        Dim sql As String
        Try

            sql = "UPDATE IrsFormData1099Int SET IsPrinted = 0 "
            sql = sql + "WHERE RecipientId = " + SqlInteger(id) + " And ClientId = " + SqlInteger(trans)

            _currMdiHostVm.UpdateDetails(sql)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Decrypts R_SSN and FEDERALID in place and merges the rows into the shared Dt. transId is
    ''' matched as quoted text, not through SqlInteger. Any failure is shown in a MsgBox, and no
    ''' rows of that batch are merged.
    ''' </summary>
    Public Sub Prepare1099Int(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim sql As String
        Dim sZip As String
        Dim sState As String

        Try
            sql = "select * from viewForm1099intPerRecipientPerFiler "
            ' Values are checked here through SqlInteger, so a payerId such as "0042" is sent as
            ' 42.
            sql = sql + "Where CompFedId = " + SqlInteger(payerId) + " AND PERSID = " + SqlInteger(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

            DtListbox = _currMdiHostVm.GetDetails(sql)

            ' Decrypts both TINs before the merge, so Dt holds readable values for PrintLast4Ssn
            ' and GetTaxData.
            For rownum = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(rownum)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(rownum)("R_SSN").ToString)
                DtListbox.Rows(rownum)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(rownum)("FEDERALID").ToString)
                sZip = DtListbox.Rows(rownum)("RecZip").ToString
                ' A RecZip starting with "CA" has its RecState passed through ValidCanadaProvince.
                ' GetTaxData later treats the first four characters of RecZip as a country prefix.
                If Not String.IsNullOrEmpty(sZip.Trim) Then
                    sZip = StringUtil.GetLeft(sZip, 2)

                    If sZip = "CA" Then
                        sState = DtListbox.Rows(rownum)("RecState").ToString
                        DtListbox.Rows(rownum)("RecState") = BaseIrsFormVm.ValidCanadaProvince(sState)
                    End If
                End If
            Next

            ' Appends this batch to the shared Dt. When Dt is still empty and has no columns,
            ' Merge takes the schema from DtListbox.
            Dt.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks every row in Dt, including totals and blank rows. For example "123-45-6789" becomes
    ''' "***-**-6789" and "12-3456789" becomes "**-***6789". Values starting with "000" or "00", and
    ''' any other value, are left blank.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim ssn As String

        Try
            Dim ssn4 As String = String.Empty

            ' Works on Dt's R_SSN values, which Prepare1099Int has already decrypted, so it
            ' belongs after gathering and before Print1099Int. An exception ends the loop with no
            ' message, and rows after that point keep their full value.
            For rownum = 0 To Dt.Rows.Count - 1
                ssn = Dt.Rows(rownum)("R_SSN").ToString
                ssn4 = String.Empty

                If Len(ssn) = 11 AndAlso ssn.Substring(0, 3) <> "000" Then
                    ssn4 = "***-**-" + StringUtil.GetRight(ssn, 4)
                ElseIf Len(ssn) = 10 AndAlso ssn.Substring(0, 2) <> "00" Then
                    ssn4 = "**-***" + StringUtil.GetRight(ssn, 4)
                End If

                Dt.Rows(rownum)("R_SSN") = ssn4
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gathers rows for a totals form. transId "99" runs no query, and any other transId loads the
    ''' same view as Prepare1099Int into Dt2. These rows are not decrypted and do not enter Dt, and
    ''' they build up across calls until PrintTotal clears Dt2.
    ''' </summary>
    Public Sub Combined1099Int(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim sql As String

        Try
            If transId <> "99" Then
                sql = "select * from viewForm1099intPerRecipientPerFiler "
                sql = sql + "Where CompFedId = " + SqlInteger(payerId) + " AND PERSID = " + SqlInteger(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

                DtWorking = _currMdiHostVm.GetDetails(sql)

                Dt2.Merge(DtWorking)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when Dt2 has rows and transid is "99"; otherwise it does nothing and Dt2 keeps its
    ''' rows. It appends one summary row to Dt built from the gathered rows.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If Dt2.Rows.Count <> 0 AndAlso transid = "99" Then
            Dim gatheredRows As DataTable = Dt2.Copy
            Try
                ' The payer name comes from the first gathered row, and both name parts are joined
                ' into P_NAME.
                Dim payerName As String = gatheredRows.Rows(0)("P_NAME").ToString + " " + gatheredRows.Rows(0)("P_NAME2").ToString
                ' The recipient count is the number of gathered rows. For example, three
                ' Combined1099Int calls that each return one row give "3".
                Dim sNoOfRecipnt As String = gatheredRows.Rows.Count.ToString

                ' Compute returns DBNull when a column has no non-null values, and its ToString is
                ' "". The checks below then leave that column unset. For example, interest of 100
                ' and 250.50 gives "350.50", and all-null interest gives "".
                Dim sumOf1 As String = gatheredRows.Compute("SUM(InterestIncome)", "").ToString
                Dim sumOf2 As String = gatheredRows.Compute("SUM(EarlyWithdrawal)", "").ToString
                Dim sumOf3 As String = gatheredRows.Compute("SUM(USSavingsAndTreas)", "").ToString
                Dim sumOf4 As String = gatheredRows.Compute("SUM(FederalIncome)", "").ToString
                Dim sumOf5 As String = gatheredRows.Compute("SUM(Investment)", "").ToString
                Dim sumOf6 As String = gatheredRows.Compute("SUM(ForeignTax)", "").ToString
                Dim sumOf7 As String = gatheredRows.Compute("SUM(TaxExempt)", "").ToString
                Dim sumOf8 As String = gatheredRows.Compute("SUM(SpecifiedPrivate)", "").ToString
                Dim sumOf9 As String = gatheredRows.Compute("SUM(MarketDiscount)", "").ToString
                Dim sumOf10 As String = gatheredRows.Compute("SUM(BondPremium)", "").ToString
                Dim sumOf11 As String = gatheredRows.Compute("SUM(BondPremiumOnTreasury)", "").ToString
                Dim sumOf12 As String = gatheredRows.Compute("SUM(BondPremiumOnTaxExempt)", "").ToString
                Dim sumOf13 As String = gatheredRows.Compute("SUM(StateTaxWithheld1)", "").ToString
                Dim sumOf14 As String = gatheredRows.Compute("SUM(StateTaxWithheld2)", "").ToString

                Dim newRow As DataRow
                newRow = Dt.NewRow

                newRow("P_NAME") = payerName.Trim
                newRow("P_NAME2") = String.Empty
                ' The recipient count goes into the first payer address line, after the
                ' NumberOfRecipients label, so it prints in the address area.
                newRow("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients + " " + sNoOfRecipnt
                If sumOf1 <> "" Then newRow("InterestIncome") = sumOf1
                If sumOf2 <> "" Then newRow("EarlyWithdrawal") = sumOf2
                If sumOf3 <> "" Then newRow("USSavingsAndTreas") = sumOf3
                If sumOf4 <> "" Then newRow("FederalIncome") = sumOf4
                If sumOf5 <> "" Then newRow("Investment") = sumOf5
                If sumOf6 <> "" Then newRow("ForeignTax") = sumOf6
                If sumOf7 <> "" Then newRow("TaxExempt") = sumOf7
                If sumOf8 <> "" Then newRow("SpecifiedPrivate") = sumOf8
                If sumOf9 <> "" Then newRow("MarketDiscount") = sumOf9
                If sumOf10 <> "" Then newRow("BondPremium") = sumOf10
                If sumOf11 <> "" Then newRow("BondPremiumOnTreasury") = sumOf11
                If sumOf12 <> "" Then newRow("BondPremiumOnTaxExempt") = sumOf12
                If sumOf13 <> "" Then newRow("StateTaxWithheld1") = sumOf13
                If sumOf14 <> "" Then newRow("StateTaxWithheld2") = sumOf14

                ' GetTaxData converts these four columns to Boolean, so the totals row must fill
                ' them. Left as DBNull, they would become "" and fail the conversion.
                newRow("IsVoid") = True
                newRow("IsCorrected") = False
                newRow("FATCA") = False
                newRow("TIN_2") = False

                Dt.Rows.Add(newRow)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Runs even when building the row fails, so the next batch of Combined1099Int rows
                ' starts empty.
                Dt2.Clear()
                gatheredRows.Clear()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Inserts a blank row at the front of Dt so the first form slot prints empty. It also sets
    ''' PrintIndex to 1, which makes Print1099Int stamp the year only on the second slot.
    ''' TwoUpKeepPrint sets IsVoid False and TwoUpVoidPrint sets it True. Dt must already have its
    ''' columns, from rows merged by Prepare1099Int; otherwise the column assignments throw and the
    ''' empty Catch drops the row with no message.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef addPrint As String)
        Try
            Dim indexnum As Integer = 0
            Dim blankRow As DataRow = Dt.NewRow()

            If addPrint = PrintTaxForms.TwoUpKeepPrint Then
                blankRow("IsVoid") = False
            ElseIf addPrint = PrintTaxForms.TwoUpVoidPrint Then
                blankRow("IsVoid") = True
            End If

            blankRow("FATCA") = False
            blankRow("TIN_2") = False
            blankRow("IsCorrected") = False

            Dt.Rows.InsertAt(blankRow, indexnum)
            PrintTaxForms.PrintIndex = 1

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' copy chooses the form: "A" uses print5120, "B" uses print5121, and both "1" and "2" use
    ''' print5122. Any other copy produces nothing. output "View" writes a PDF to the temp folder
    ''' and opens it, and any other output sends the forms to the printer.
    ''' </summary>
    Public Sub Print1099Int(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String)
        If BPrintError = True Then
            BPrintError = False
            DtListbox.Clear()
            Dt.Clear()
            Exit Sub
        End If
        Try
            Dim TMargin As Integer
            Dim LRMargin As Integer
            Dim yearField As Integer = 4
            Dim print5120 As New FireFormPDF.Forms2026.Print_5120_1099INT_2026_OUTPUT
            Dim print5121 As New FireFormPDF.Forms2026.Print_5121_1099INT_2026_OUTPUT
            Dim print5122 As New FireFormPDF.Forms2026.Print_5122_1099INT_2026_Copy2_1_Output
            Dim pdfName As String
            Dim tempName As String

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            ' Dt is copied into _dataset1 and then cleared along with DtListbox. The batch is
            ' therefore consumed even if printing fails, and the next run starts empty.
            Dim dtWorking As DataTable = Dt.Copy
            _dataset1.Tables.Add(dtWorking)
            ' CInt throws for margin text that is not numeric. That lands in the outer Catch,
            ' which sets BPrintError.
            LRMargin = CInt(leftright)
            TMargin = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()
            ' Passes the exact row count of the copy, so GetTaxData builds one form object per
            ' gathered row, including totals and blank rows.
            Dim listTax As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)

            ' The margins become the pre-printed offset. For example, leftright "5" and topmargin
            ' "-3" give Point(5, -3).
            Dim pp As New FireFormPDF.PrintParameters() With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Point(LRMargin, TMargin),
                .PrePrintedSizeOffset = New Point(0, 0)
            }

            ' With PrintIndex 0 both form slots get the year field. After PrintOnSecondForm has
            ' set it to 1, only the second slot does, matching the blank first row.
            If PrintTaxForms.PrintIndex = 0 Then
                pp.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndex0, .Value = PrintTaxForms.GetYearFormat(yearField)})
                pp.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndex1, .Value = PrintTaxForms.GetYearFormat(yearField)})
            Else
                pp.DefaultData.Add(New FireFormPDF.FieldDataInt With {.Name = PrintTaxForms.GetPrintIndex1, .Value = PrintTaxForms.GetYearFormat(yearField)})
            End If

            If output = "View" Then
                If copy = "A" Then
                    Try
                        pdfName = "INT_Copy_A.PDF"
                        ' The name returned here is passed to Path.Combine again. If it is already
                        ' a rooted path, Path.Combine returns it unchanged.
                        tempName = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, pdfName))

                        Using sm As System.IO.Stream = print5120.PrintToPDF(listTax, pp)

                            Using fs As System.IO.FileStream = System.IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, tempName))

                                Threading.Thread.Sleep(500)
                                ' CopyTo copies from the current position, so rewinding makes sure
                                ' the whole PDF stream is written to the file.
                                sm.Seek(0, IO.SeekOrigin.Begin)
                                sm.CopyTo(fs)
                                fs.Close()
                            End Using
                        End Using
                        ' Called after both Using blocks have ended, so the file is closed when it
                        ' is opened. Errors in this branch only show a MsgBox and do not set
                        ' BPrintError.
                        WebApiCall.OpenSite(tempName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "B" Then
                    Try
                        pdfName = "INT_Copy_B.PDF"
                        tempName = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, pdfName))
                        Using sm As System.IO.Stream = print5121.PrintToPDF(listTax, pp)

                            Using fs As System.IO.FileStream = System.IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, tempName))

                                Threading.Thread.Sleep(500)
                                sm.Seek(0, IO.SeekOrigin.Begin)
                                sm.CopyTo(fs)

                                fs.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(tempName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "1" Then
                    Try
                        pdfName = "INT_Copy_1.PDF"
                        tempName = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, pdfName))
                        Using sm As System.IO.Stream = print5122.PrintToPDF(listTax, pp)

                            Using fs As System.IO.FileStream = System.IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, tempName))

                                Threading.Thread.Sleep(500)
                                sm.Seek(0, IO.SeekOrigin.Begin)
                                sm.CopyTo(fs)

                                fs.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(tempName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "2" Then
                    Try
                        pdfName = "INT_Copy_2.PDF"
                        tempName = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, pdfName))
                        ' Copy 2 reuses the same print5122 form object as copy 1, and only the
                        ' file name differs.
                        Using sm As System.IO.Stream = print5122.PrintToPDF(listTax, pp)

                            Using fs As System.IO.FileStream = System.IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, tempName))

                                Threading.Thread.Sleep(500)
                                sm.Seek(0, IO.SeekOrigin.Begin)
                                sm.CopyTo(fs)

                                fs.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(tempName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
            Else
                If copy = "A" Then print5120.Print(listTax, pp)
                If copy = "B" Then print5121.Print(listTax, pp)
                ' Copies "1" and "2" send the same form object to the printer.
                If copy = "1" OrElse copy = "2" Then print5122.Print(listTax, pp)
            End If

            ' Normal cleanup. The copy made for this run is cleared too.
            MyMsg.FlushMemory()
            DtListbox.Clear()
            Dt.Clear()
            dtWorking.Clear()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")

            ' Marks the failure so that the next Print1099Int call only resets and returns.
            BPrintError = True

            DtListbox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' "Laser Generated" always gives Free. Any other option gives Free only when IsQAPrint is
    ''' true, and Pre otherwise.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        Dim True1 As Boolean = True
        Dim rc As FireFormPDF.PrintParameters.PrintTypeEnum
        If printOption = "Laser Generated" Then
            rc = FireFormPDF.PrintParameters.PrintTypeEnum.Free
        Else
            Dim qaPrint As Boolean = PrintTaxForms.IsQAPrint()
            If qaPrint = True1 Then
                rc = FireFormPDF.PrintParameters.PrintTypeEnum.Free
            Else
                rc = FireFormPDF.PrintParameters.PrintTypeEnum.Pre
            End If
        End If
        Return rc
    End Function

    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.Original
    End Function

    ''' <summary>
    ''' Parses the text as a Long and writes it back with the invariant culture, so only plain
    ''' integer digits reach the SQL. For example, " 0042 " becomes "42" and "-7" stays "-7". "12a"
    ''' throws FormatException, and a value beyond Long's range throws OverflowException.
    ''' </summary>
    Private Shared Function SqlInteger(value As String) As String
        Return Long.Parse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Maps the first numberOfForms rows of _dataset1's first table to form objects, in row order,
    ''' so the printed order follows Dt's order. Totals and blank rows are mapped the same way as
    ''' recipient rows.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer, Optional copy As String = "") As List(Of Object)
        Dim returnVal As List(Of Object) = New List(Of Object)
        Dim _1099Int As FireFormData.Forms2026._1099_INT
        Dim sFedId As String
        Dim sPName1 As String
        Dim sPName2 As String
        Dim sPAddr1 As String
        Dim sPAddr2 As String
        Dim sPCity As String
        Dim sPState As String
        Dim sPZip As String
        Dim _sPcountry As String = String.Empty
        Dim sPhone As String
        Dim sRecSsn As String
        Dim sRecFirstName As String
        Dim sRecMiddleName As String
        Dim sRecLastName As String
        Dim sRecSuffix As String
        Dim sRecOther As String
        Dim sRecName As String
        Dim sRecName2 As String
        Dim sRecAddr1 As String
        Dim sRecAddr2 As String
        Dim sRecCity As String
        Dim sRecState As String
        Dim sRecZip As String
        Dim sRecCountry As String = String.Empty
        Dim bIsVoid As Boolean
        Dim bIsCorrected As Boolean
        Dim bFATCA As Boolean
        Dim b2ndTIN As Boolean
        Dim sAcctNo As String
        Dim sPayerRTN As String
        Dim sInterestIncome As String
        Dim sEarlyWithdrawal As String
        Dim sUSSavings As String
        Dim sFederalIncome As String
        Dim sInvestment As String
        Dim sForeignTax As String
        Dim sForeignTaxCountry As String
        Dim sTaxExempt As String
        Dim sSpecifiedPrivate As String
        Dim sMarketDiscount As String
        Dim sBondPremium As String
        Dim sBondPremiumTreas As String
        Dim sBondPremiumTaxExempt As String
        Dim sTaxExemptCusip As String
        Dim sState1 As String
        Dim sStateIDNo1 As String
        Dim sStateTaxWithheld1 As String
        Dim sState2 As String
        Dim sStateIDNo2 As String
        Dim sStateTaxWithheld2 As String

        For i As Integer = 0 To numberOfForms - 1
            _1099Int = New FireFormData.Forms2026._1099_INT

            sFedId = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString
            sPName1 = _dataset1.Tables(0).Rows(i)("P_NAME").ToString
            sPName2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString
            sPAddr1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString
            sPAddr2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString
            sPCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString
            sPState = _dataset1.Tables(0).Rows(i)("FilerState").ToString
            sPZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString

            ' A filer zip longer than two characters has its first four characters split off as
            ' the country, with ", " removed. For example, "CA, K1A 0B1" gives country "CA" and
            ' zip "K1A 0B1". A blank zip clears the country.
            If Not String.IsNullOrEmpty(sPZip.Trim) Then 'BLANK OR SPACES
                If Len(sPZip) > 2 Then
                    _sPcountry = StringUtil.GetLeft(sPZip, 4)
                    _sPcountry = Replace(_sPcountry, ", ", "")
                    sPZip = sPZip.Remove(0, 4)
                End If
            Else
                _sPcountry = String.Empty
            End If

            sPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString
            sRecSsn = _dataset1.Tables(0).Rows(i)("R_SSN").ToString
            sRecFirstName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString
            sRecMiddleName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString
            sRecLastName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString
            sRecSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString
            sRecOther = _dataset1.Tables(0).Rows(i)("R_OTHER").ToString
            sRecName = sRecFirstName + " " + sRecMiddleName + " " + sRecLastName + " " + sRecSuffix
            sRecName2 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString
            sRecAddr1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString
            sRecAddr2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString
            sRecCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString
            sRecState = _dataset1.Tables(0).Rows(i)("RecState").ToString
            sRecZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString

            ' The recipient zip is split the same way, but the country also goes through
            ' ValidCountryCode. There is no length check, and the value is not trimmed before the
            ' empty test.
            If Not String.IsNullOrEmpty(sRecZip) Then
                sRecCountry = StringUtil.GetLeft(sRecZip, 4)
                sRecCountry = Replace(sRecCountry, ", ", "")
                sRecCountry = BaseIrsFormVm.ValidCountryCode(sRecCountry)
                sRecZip = sRecZip.Remove(0, 4)
            Else
                sRecCountry = String.Empty
            End If


            ' Assigning text to a Boolean converts "True" or "False". This is why every row added
            ' to Dt outside the view, the totals and blank rows, sets these columns.
            bIsVoid = _dataset1.Tables(0).Rows(i)("IsVoid").ToString
            bIsCorrected = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString
            bFATCA = _dataset1.Tables(0).Rows(i)("FATCA").ToString
            b2ndTIN = _dataset1.Tables(0).Rows(i)("TIN_2").ToString


            sAcctNo = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString
            sPayerRTN = _dataset1.Tables(0).Rows(i)("PayerRTN").ToString
            sInterestIncome = _dataset1.Tables(0).Rows(i)("InterestIncome").ToString
            sEarlyWithdrawal = _dataset1.Tables(0).Rows(i)("EarlyWithdrawal").ToString
            sUSSavings = _dataset1.Tables(0).Rows(i)("USSavingsAndTreas").ToString
            sFederalIncome = _dataset1.Tables(0).Rows(i)("FederalIncome").ToString
            sInvestment = _dataset1.Tables(0).Rows(i)("Investment").ToString
            sForeignTax = _dataset1.Tables(0).Rows(i)("ForeignTax").ToString
            sForeignTaxCountry = _dataset1.Tables(0).Rows(i)("ForeignOrUSpossession").ToString
            sTaxExempt = _dataset1.Tables(0).Rows(i)("TaxExempt").ToString
            sSpecifiedPrivate = _dataset1.Tables(0).Rows(i)("SpecifiedPrivate").ToString
            sMarketDiscount = _dataset1.Tables(0).Rows(i)("MarketDiscount").ToString
            sBondPremium = _dataset1.Tables(0).Rows(i)("BondPremium").ToString
            sBondPremiumTreas = _dataset1.Tables(0).Rows(i)("BondPremiumOnTreasury").ToString
            sBondPremiumTaxExempt = _dataset1.Tables(0).Rows(i)("BondPremiumOnTaxExempt").ToString
            sTaxExemptCusip = _dataset1.Tables(0).Rows(i)("TaxExemptAndCUSIPNo").ToString
            sState1 = _dataset1.Tables(0).Rows(i)("State1").ToString
            sStateIDNo1 = _dataset1.Tables(0).Rows(i)("StateIDNo1").ToString
            sStateTaxWithheld1 = _dataset1.Tables(0).Rows(i)("StateTaxWithheld1").ToString
            sState2 = _dataset1.Tables(0).Rows(i)("State2").ToString
            sStateIDNo2 = _dataset1.Tables(0).Rows(i)("StateIDNo2").ToString
            sStateTaxWithheld2 = _dataset1.Tables(0).Rows(i)("StateTaxWithheld2").ToString

            _1099Int.VOID_ = bIsVoid
            _1099Int.PAYERS_TIN_ = sFedId

            ' Copy B puts P_NAME in the first-name field and P_NAME2 in name_1. Other copies use
            ' only P_NAME2 when the payer TIN is 10 characters, such as "12-3456789", and P_NAME
            ' otherwise. A totals row has no FEDERALID, so its length is 0 and it shows P_NAME,
            ' the combined name set by PrintTotal.
            If copy = "B" Then
                _1099Int.PAYERS_firstname_ = sPName1.Trim
                _1099Int.PAYERS_name_1_ = sPName2.Trim
            Else
                If sFedId.Length = 10 Then
                    _1099Int.PAYERS_name_1_ = sPName2.Trim
                Else
                    _1099Int.PAYERS_name_1_ = sPName1.Trim
                End If
            End If

            ' A single address line goes into the second street slot. Only when both lines exist
            ' is the first slot used.
            If String.IsNullOrEmpty(sPAddr2.Trim) Then
                _1099Int.PAYERS_street_address_2_ = sPAddr1.Trim
            Else
                _1099Int.PAYERS_street_address_1_ = sPAddr1.Trim
                _1099Int.PAYERS_street_address_2_ = sPAddr2.Trim
            End If
            _1099Int.PAYERS_city_ = sPCity.Trim
            _1099Int.PAYERS_state_ = sPState.Trim

            If Not String.IsNullOrEmpty(_sPcountry) Then
                _1099Int.PAYERS_country_ = _sPcountry.Trim
            End If
            _1099Int.PAYERS_postal_code_ = sPZip.Trim
            _1099Int.PAYERS_telephone_no_ = sPhone

            ' Prints whatever R_SSN holds, which is the masked form if PrintLast4Ssn has run.
            _1099Int.RECIPIENTS_TIN_ = sRecSsn

            ' Name parts are joined with single spaces, so empty parts leave inner gaps that Trim
            ' does not remove. For example, "Ann", "", "Lee", "" gives "Ann  Lee". An all-blank
            ' name leaves the field unset.
            If Not String.IsNullOrEmpty(sRecName.Trim) Then
                _1099Int.RECIPIENTS_first_name_ = sRecName.Trim
            End If

            _1099Int.RECIPIENTS_businessname_ = sRecName2.Trim
            If String.IsNullOrEmpty(sRecAddr2.Trim) Then
                _1099Int.RECIPIENTS_street_address_2_ = sRecAddr1.Trim
            Else
                _1099Int.RECIPIENTS_street_address_1_ = sRecAddr1.Trim
                _1099Int.RECIPIENTS_street_address_2_ = sRecAddr2.Trim
            End If
            _1099Int.RECIPIENTS_city_ = sRecCity.Trim
            _1099Int.RECIPIENTS_state_ = sRecState.Trim
            ' Any code other than "US" is replaced by its full name through GetCountryName, while
            ' "US" is printed as the code.
            If sRecCountry <> "US" Then
                sRecCountry = BaseIrsFormVm.GetCountryName(sRecCountry)
                _1099Int.RECIPIENTS_country_ = sRecCountry.Trim
            Else
                _1099Int.RECIPIENTS_country_ = sRecCountry.Trim
            End If
            _1099Int.RECIPIENTS_postal_code_ = sRecZip.Trim
            _1099Int.CORRECTED_ = bIsCorrected
            _1099Int.FATCA_filing_requirement_ = bFATCA
            _1099Int._2nd_TIN_not_ = b2ndTIN

            If Not String.IsNullOrEmpty(sAcctNo) Then _1099Int.Account_number_ = sAcctNo.Trim
            _1099Int.Payers_RTN_a_ = sPayerRTN.Trim

            ' Each amount is set only when its text is not empty. An unset or DBNull column reads
            ' as "" and leaves the box blank.
            If Not String.IsNullOrEmpty(sInterestIncome) Then _1099Int.Interest_income_ = PrintTaxForms.GetNumber(sInterestIncome)
            If Not String.IsNullOrEmpty(sEarlyWithdrawal) Then _1099Int.Early_withdrawal_penalty_ = PrintTaxForms.GetNumber(sEarlyWithdrawal)
            If Not String.IsNullOrEmpty(sUSSavings) Then _1099Int.Interest_US_Savings_ = PrintTaxForms.GetNumber(sUSSavings)
            If Not String.IsNullOrEmpty(sFederalIncome) Then _1099Int.Federal_tax_withheld_ = PrintTaxForms.GetNumber(sFederalIncome)
            If Not String.IsNullOrEmpty(sInvestment) Then _1099Int.Investment_expenses_ = PrintTaxForms.GetNumber(sInvestment)
            If Not String.IsNullOrEmpty(sForeignTax) Then _1099Int.Foreign_tax_paid_ = PrintTaxForms.GetNumber(sForeignTax)
            If Not String.IsNullOrEmpty(sTaxExempt) Then _1099Int.Tax_exempt_interest_ = PrintTaxForms.GetNumber(sTaxExempt)
            If Not String.IsNullOrEmpty(sSpecifiedPrivate) Then _1099Int.Bond_interest_ = PrintTaxForms.GetNumber(sSpecifiedPrivate)
            If Not String.IsNullOrEmpty(sMarketDiscount) Then _1099Int.Market_discount_ = PrintTaxForms.GetNumber(sMarketDiscount)
            If Not String.IsNullOrEmpty(sBondPremium) Then _1099Int.Bond_premium_ = PrintTaxForms.GetNumber(sBondPremium)

            ' Unlike the amounts, this field is always assigned, even when the source text is
            ' blank.
            _1099Int.Foreign_country_USPossession_ = BaseIrsFormVm.GetIRSCountryName(sForeignTaxCountry.Trim)

            If Not String.IsNullOrEmpty(sBondPremiumTreas) Then _1099Int.Bond_treasury_obligations_ = PrintTaxForms.GetNumber(sBondPremiumTreas)
            If Not String.IsNullOrEmpty(sBondPremiumTaxExempt) Then _1099Int.Bond_tax_exempt_bond_ = PrintTaxForms.GetNumber(sBondPremiumTaxExempt)

            If Not String.IsNullOrEmpty(sTaxExemptCusip) Then _1099Int.Tax_exempt_credit_CUSIP_ = sTaxExemptCusip.Trim

            _1099Int.StatePayers_state_a1_ = sState1.Trim
            _1099Int.State_identification_a_ = sStateIDNo1.Trim

            If Not String.IsNullOrEmpty(sStateTaxWithheld1) Then _1099Int.State_tax_withheld_a_ = PrintTaxForms.GetNumber(sStateTaxWithheld1)

            _1099Int.StatePayers_state_b1_ = sState2.Trim
            _1099Int.State_identification_b_ = sStateIDNo2.Trim

            If Not String.IsNullOrEmpty(sStateTaxWithheld2) Then _1099Int.State_tax_withheld_b_ = PrintTaxForms.GetNumber(sStateTaxWithheld2)

            returnVal.Add(_1099Int)
            MyMsg.FlushMemory()

        Next

        Return returnVal
    End Function

    ''' <summary>
    ''' Only copy "B" produces output: a PDF of the back page, built from one form object with VOID
    ''' set, which is written to the temp folder and opened. The print type is always the Laser
    ''' Generated choice, so it is Free.
    ''' </summary>
    Public Sub Print1099IntInstructions(ByRef output As String, ByRef copy As String)
        Dim pdfName As String = "IntInstruction.PDF"
        Dim listInstructions As List(Of Object) = GetInstructions(1)

        Dim pp As FireFormPDF.PrintParameters = New FireFormPDF.PrintParameters()
        pp.PrintType = GetPrintType("Laser Generated")
        pp.FormKind = GetFormKind()

        Dim tempName As String = PrintTaxForms.FileExistIncrementer(IO.Path.Combine(BaseVm.TempFolderPath, pdfName))

        If copy = "B" Then
            Dim p As New FireFormPDF.Forms2026.Print_5121_1099INT_2026_Backer
            Using sm As System.IO.Stream = p.PrintToPDF(listInstructions, pp)
                Using fs As System.IO.FileStream = System.IO.File.Create(IO.Path.Combine(BaseVm.TempFolderPath, tempName))

                    sm.Seek(0, IO.SeekOrigin.Begin)
                    sm.CopyTo(fs)
                    fs.Close()
                End Using
            End Using
            WebApiCall.OpenSite(tempName)
        End If

    End Sub
    ''' <summary>
    ''' Builds numberOfForms empty form objects with only VOID set to True. The one caller passes 1.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim returnVal As List(Of Object) = New List(Of Object)
        Dim _1099Int As FireFormData.Forms2026._1099_INT
        Dim bIsVoid As Boolean
        For i As Integer = 0 To numberOfForms - 1

            _1099Int = New FireFormData.Forms2026._1099_INT

            bIsVoid = True

            _1099Int.VOID_ = bIsVoid

            returnVal.Add(_1099Int)
        Next

        Return returnVal
    End Function

End Class
