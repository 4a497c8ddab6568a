' Gathers 1099-PATR recipient rows from the database and renders them as forms, either sent to a
' printer or written to a PDF that is then opened. PopulateRecipientsForPrinting fills two list
' boxes with unprinted and printed recipients. For each chosen recipient, Prepare1099Patr merges
' decrypted rows into the Shared table Dt and Combined1099Patr collects rows into Dt2. PrintTotal,
' PrintOnBlankForm and PrintLast4Ssn then add or adjust rows in Dt, and Print1099Patr snapshots
' Dt, clears it, and turns each row into a form object through GetTaxData. Dt and BPrintError are
' Shared, so every instance reads and changes the same batch and error flag.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports FireFormPDF
Imports FireFormPDF.Forms2026

Public Class PrintTax1099Patr
    Inherits BaseVm

#Region "Class Level Variables"

    ''' <summary>
    ''' Only the MdiHostVm constructor sets this, and every query or update below goes through it;
    ''' an instance built with the other constructors gets a NullReferenceException there, which
    ''' each method's Catch shows in a message box.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared batch of rows to print. Prepare1099Patr, PrintTotal, CreateVoidRecord1099Patr and
    ''' PrintOnBlankForm add to it, and Print1099Patr copies and then clears it.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    ''' <summary>
    ''' Holds only the result of the latest Combined1099Patr query before it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As DataTable = New DataTable
    ''' <summary>
    ''' Accumulates rows across Combined1099Patr calls for the summary row; only PrintTotal clears
    ''' it, and only when transid is "99".
    ''' </summary>
    Protected Dt2 As DataTable = New DataTable
    ''' <summary>
    ''' Holds the decrypted rows from the latest Prepare1099Patr query; Print1099Patr clears it
    ''' along with Dt.
    ''' </summary>
    Protected DtListbox As DataTable = New DataTable
    ''' <summary>
    ''' Both recipient tables are replaced on every PopulateRecipientsForPrinting call, not added
    ''' to.
    ''' </summary>
    Protected DtNotPrintRecipients As DataTable = New DataTable
    Protected DtPrintedRecipients As DataTable = New DataTable

    Public StrWhere As String = "0"

    'used for voiding or marking Printed documents
    Private _bVoid As Boolean = False

    ''' <summary>
    ''' Shared, so a print failure in one instance makes the next Print1099Patr call on any instance
    ''' return early.
    ''' </summary>
    Public Shared BPrintError As Boolean = False


#End Region

#Region "Public Properties"
    Public Property Printa()

    Public Property Printb()
    Public Property Printc()
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Use this constructor before calling any member that reads or writes the database.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub
#End Region
    ''' <summary>
    ''' These base members are satisfied with no-op results: IsValid returns an empty dictionary and
    ''' the rest return Nothing.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    Public Overrides Function CancelEdit() As String
        Return Nothing
    End Function

    Public Overrides Function Add() As String
        Return Nothing
    End Function

    Public Overrides Function Delete() As String
        Return Nothing
    End Function

    Public Overrides Function GetData() As String
        Return Nothing
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Return Nothing
    End Function


    ''' <summary>
    ''' Binds lstTop to the filer's unprinted 1099-PATR rows and lstbottom to its printed rows, both
    ''' narrowed by the corrected flag and the e-file flag. An isEfiled of 2 drops the e-file
    ''' filter; any other value must match IsEfile exactly. searchtop chooses which list gets the
    ''' search filter. The return value is always an empty string.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        'used in printtaxforms
        Dim returnvalue = String.Empty
        Try
            Dim sql As String
            Dim orderby As String = String.Empty
            Dim space = PrintTaxForms.ExtraSpaces

            ' "Select Sort Option" and "TIN" both order by TaxId. Any text not listed here gives
            ' no ORDER BY clause.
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

            Dim formTable As String = "IrsFormData1099Patr"
            If formTable = String.Empty Then Exit Try

            ' Each display string has the form TaxId, " - ", last, first and middle names, the
            ' entity name, the ExtraSpaces padding, then ClientId. IfNull keeps a missing name
            ' part from turning the whole concatenation NULL.
            sql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & space & "' || " & formTable & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & formTable &
                " where recip.RecipientEntityId = bus.Id And " & formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 0 and recip.FilerId = " & CStr(id)

            ' Corrected and uncorrected rows are never listed together; the flag picks one set.
            If isCorrected Then
                sql = sql & " And " & formTable & ".IsCorrected = 1 "
            Else
                sql = sql & " And " & formTable & ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                sql = sql & " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sql = sql & orderby
            End If

            ' TaxId comes back encrypted inside the display string, so the rows are fixed up in
            ' place before binding.
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sql)
            'decrypt taxid
            For Rec = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The code treats the first 24 characters of the display string as the encrypted
                ' TaxId. A shorter string makes Substring throw, and the Catch shows the message
                ' with the lists left as they were bound so far.
                Dim encryptedTaxId As String = DtNotPrintRecipients.Rows(Rec)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId As Object = DataEncryption.Decrypt(encryptedTaxId)
                ' Replace("  ", " ") makes one non-overlapping pass, so a run of four spaces
                ' becomes two, not one. This also shortens the ExtraSpaces padding.
                DtNotPrintRecipients.Rows(Rec)("TaxIdAndEntityName") = Replace(DtNotPrintRecipients.Rows(Rec)("TaxIdAndEntityName").ToString, encryptedTaxId, decryptedTaxId).Replace("  ", " ")
            Next
            Dim ds = New DataSet
            ' Both result tables go into this one DataSet, so Tables(0) is the unprinted list and
            ' Tables(1) is the printed list.
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As BindingSource = New BindingSource
            bs.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Setting DataSource selects the first row, so the index is reset to leave nothing
            ' selected.
            lstTop.SelectedIndex = -1

            ' The search text filters the top list only when searchtop is True and the text is not
            ' the placeholder prompt. Single quotes are doubled so the text stays a valid
            ' RowFilter literal.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                bs.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs.RemoveFilter()
            End If
            ' The SQL ORDER BY ran on the stored, encrypted TaxId. Sorting the bound view on the
            ' decrypted display string, which begins with the TIN, puts the list in TIN order.
            If sorting = "TIN" Then
                bs.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Same query as the top list, but selecting rows already marked printed.
            sql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & space & "' || " & formTable & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & formTable &
                " where recip.RecipientEntityId = bus.Id And  " & formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & CStr(id)

            If isCorrected Then
                sql = sql & " And " & formTable & ".IsCorrected = 1 "
            Else
                sql = sql & " And " & formTable & ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                sql = sql & " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sql = sql & orderby
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(sql)
            'decrypt taxid for printed recipient box
            For Rec = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encryptedTaxId As String = DtPrintedRecipients.Rows(Rec)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId As Object = DataEncryption.Decrypt(encryptedTaxId)
                DtPrintedRecipients.Rows(Rec)("TaxIdAndEntityName") = Replace(DtPrintedRecipients.Rows(Rec)("TaxIdAndEntityName").ToString, encryptedTaxId, decryptedTaxId).Replace("  ", " ")
            Next
            ds.Tables.Add(DtPrintedRecipients)

            Dim bs2 As BindingSource = New BindingSource
            bs2.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs2
            lstbottom.SelectedIndex = -1

            ' The opposite condition from the top list: the bottom list is filtered only when
            ' searchtop is False.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> True Then
                bs2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bs2.RemoveFilter()
            End If
            If sorting = "TIN" Then
                bs2.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch exception As Exception
            MsgBox(exception.Message)
        End Try
        Return returnvalue
    End Function

    ''' <summary>
    ''' CLng throws for a non-numeric id. The exception message is shown, nothing is updated, and
    ''' an empty string is still returned.
    ''' </summary>
    Public Function SetPrinted1099Patr(ByRef id As String, ByRef trans As String) As String
        ' Every row matching the RecipientId and ClientId pair is marked printed; the number of
        ' rows changed is not checked.
        Try
            Dim strsql As String
            strsql = "UPDATE IrsFormData1099Patr SET IsPrinted = 1 "
            ' ClientId is compared as a number here, while the view queries below compare
            ' ID_CLIENT as quoted text.
            strsql = strsql & "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)
            _currMdiHostVm.UpdateDetails(strsql)

        Catch exception As Exception
            MsgBox(exception.Message)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' This builds the same update as SetPrinted1099Patr, with IsPrinted set back to 0, and shows
    ''' its exception message the same way.
    ''' </summary>
    Public Function SetNotPrinted1099Patr(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strsql As String
            strsql = "UPDATE IrsFormData1099Patr SET IsPrinted = 0 "
            ' Reverses SetPrinted1099Patr for the same RecipientId and ClientId pair, so the row
            ' moves back to the top list on the next populate.
            strsql = strsql & "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)
            _currMdiHostVm.UpdateDetails(strsql)
        Catch exception As Exception
            MsgBox(exception.Message)
        End Try

        Return String.Empty
    End Function

    'this function only works for one recipient
    Public Sub Prepare1099Patr(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        ' The transId values "98" and "99" are markers, not client ids. "98" only sets _bVoid so
        ' PrintTotal adds a void row, and "99" does nothing here. Any other id loads that
        ' recipient's view rows for the payer. _bVoid is never set back to False here; only
        ' Combined1099Patr clears it.
        Try
            If transId <> "98" AndAlso transId <> "99" Then

                Dim strsql As String
                strsql = "select * from viewForm1099PatrPerRecipientPerFiler "
                ' CLng throws for a non-numeric payer or payee id, and the Catch shows the message
                ' with nothing added to Dt.
                strsql = strsql & "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) _
                & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtListbox = _currMdiHostVm.GetDetails(strsql)
                'DECRYPT TAXPAYERID  AND RSSN 

                Dim x As Integer
                For x = 0 To DtListbox.Rows.Count - 1
                    ' Both TIN columns are decrypted in place, so every later reader of Dt sees
                    ' plain values.
                    DtListbox.Rows(x)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(x)("R_SSN").ToString)
                    DtListbox.Rows(x)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(x)("FEDERALID").ToString)

                    ' RecZip starts with a country prefix. When that prefix is "CA", RecState is
                    ' replaced by the result of BaseIrsFormVm.ValidCanadaProvince.
                    Dim provinceTerritoryInitial As String = DtListbox.Rows(x)("RecZip").ToString()
                    If Not String.IsNullOrEmpty(provinceTerritoryInitial.Trim()) Then
                        provinceTerritoryInitial = StringUtil.GetLeft(provinceTerritoryInitial, 2)
                        If provinceTerritoryInitial = "CA" Then
                            Dim provinceTerritory As String = DtListbox.Rows(x)("RecState").ToString()
                            DtListbox.Rows(x)("RecState") = BaseIrsFormVm.ValidCanadaProvince(provinceTerritory)
                        End If
                    End If

                Next

                ' Merge appends the rows. On the first call it also gives the empty Shared Dt the
                ' view's columns, which NewRow in the other methods relies on.
                Dt.Merge(DtListbox)

            End If

            If transId = "98" Then
                _bVoid = True
            End If

        Catch exception As Exception
            MsgBox(exception.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks R_SSN in every Dt row so only the last four digits show. An 11-character value such as
    ''' "123-45-6789" becomes "***-**-6789", and a 10-character value such as "12-3456789" becomes
    ''' "**-***6789". Any other length, or an all-zero leading group, leaves the column empty.
    ''' Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try

            Dim SSN As String
            Dim Last4SSN As String = String.Empty
            For x = 0 To Dt.Rows.Count - 1

                Last4SSN = String.Empty
                SSN = Dt.Rows(x)("R_SSN").ToString
                If Len(SSN) = 11 Then
                    If SSN.Substring(0, 3) <> "000" Then
                        Last4SSN = "***-**-" & StringUtil.GetRight(SSN, 4)
                    End If
                ElseIf Len(SSN) = 10 Then
                    If SSN.Substring(0, 2) <> "00" Then
                        Last4SSN = "**-***" & StringUtil.GetRight(SSN, 4)
                    End If
                End If

                Dt.Rows(x)("R_SSN") = Last4SSN
            Next

        Catch exception As Exception
        End Try
    End Sub

    'this function works for combined
    Public Sub Combined1099Patr(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        ' Loads the same view as Prepare1099Patr but appends the rows to Dt2 for totals only,
        ' without decrypting. A real id sets _bVoid to False, "98" sets it to True, and "99"
        ' changes nothing.
        Try
            If transId <> "98" AndAlso transId <> "99" Then

                Dim strsql As String
                strsql = "select * from viewForm1099PatrPerRecipientPerFiler "
                strsql = strsql & "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) _
                    & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(strsql)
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
    ''' Appends a void row with blank identity fields to Dt. Dt must already have the view's
    ''' columns, or setting the named columns throws and the message is shown.
    ''' </summary>
    Private Sub CreateVoidRecord1099Patr()
        Try

            ' The four flag columns are set because GetTaxData applies CBool to them, which fails
            ' on a null value.
            Dim newRow As DataRow = Dt.NewRow()
            newRow("ACCT_NO") = ""
            newRow("R_SSN") = ""
            newRow("R_FNAME") = ""
            newRow("R_LNAME") = ""
            newRow("R_NAME2") = ""
            newRow("ID_CLIENT") = ""
            newRow("IsVoid") = True
            newRow("IsCorrected") = False
            newRow("IsSecondNoticed") = False
            newRow("IsCoop") = False
            Dt.Rows.Add(newRow)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' A pending void request appends its void row first, even when Dt2 is empty. A summary row is
    ''' built only for transid "99". _bVoid is left as it is, so a void row is added again on the
    ''' next call until Combined1099Patr clears it.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If _bVoid = True Then
            CreateVoidRecord1099Patr()
        End If
        If Dt2.Rows.Count = 0 Then Exit Sub
        If transid = "99" Then

            ' The sums run on a copy, so clearing in Finally does not disturb the Compute calls.
            Dim Dt3 As DataTable = Dt2.Copy

            Try

                ' The payer name is taken from the first collected row only.
                Dim pname = Dt3.Rows(0)("P_NAME").ToString + " " + Dt3.Rows(0)("P_NAME2").ToString
                Dim recipientCount = Dt3.Rows.Count.ToString
                ' SUM gives DBNull when every value is null. Its ToString is then "", so the
                ' matching column is left unset rather than given 0. Patronage values of 100.00
                ' and 250.50 give "350.50".
                Dim totalPatronage = Dt3.Compute("SUM(Patronage)", "").ToString
                Dim totalNonPatronage = Dt3.Compute("SUM(NonPatronage)", "").ToString
                Dim totalPerunit = Dt3.Compute("SUM(PerUnit)", "").ToString
                Dim totalFedtax = Dt3.Compute("SUM(FederalTax)", "").ToString
                Dim totalnonQuali = Dt3.Compute("SUM(AmtNonqualified)", "").ToString
                Dim totalRedemption = Dt3.Compute("SUM(Redemption)", "").ToString
                Dim totalDomestic = Dt3.Compute("SUM(Domestic)", "").ToString
                Dim totalQuali = Dt3.Compute("SUM(QualifiedPayment)", "").ToString
                Dim totalInvestment = Dt3.Compute("SUM(Investment)", "").ToString
                Dim totalWork = Dt3.Compute("SUM(WorkCredit)", "").ToString
                Dim totalAdj = Dt3.Compute("SUM(Adjustment)", "").ToString
                Dim otherCredit = Dt3.Compute("SUM(OtherCredits)", "").ToString

                Dim newRow = Dt.NewRow
                newRow("P_NAME") = pname.Trim
                newRow("P_NAME2") = String.Empty
                ' The address line holds the recipient count instead of an address: with three
                ' collected rows it reads NumberOfRecipients & " 3".
                newRow("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & recipientCount


                If totalPatronage <> "" Then
                    newRow("Patronage") = totalPatronage
                End If

                If totalNonPatronage <> "" Then
                    newRow("NonPatronage") = totalNonPatronage
                End If

                If totalPerunit <> "" Then
                    newRow("PerUnit") = totalPerunit
                End If

                If totalFedtax <> "" Then
                    newRow("FederalTax") = totalFedtax
                End If

                If totalnonQuali <> "" Then
                    newRow("AmtNonqualified") = totalnonQuali
                End If

                If totalRedemption <> "" Then
                    newRow("Redemption") = totalRedemption
                End If

                If totalDomestic <> "" Then
                    newRow("Domestic") = totalDomestic
                End If

                If totalQuali <> "" Then
                    newRow("QualifiedPayment") = totalQuali
                End If

                If totalInvestment <> "" Then
                    newRow("Investment") = totalInvestment
                End If

                If totalWork <> "" Then
                    newRow("WorkCredit") = totalWork
                End If

                If totalAdj <> "" Then
                    newRow("Adjustment") = totalAdj
                End If

                If otherCredit <> "" Then
                    newRow("OtherCredits") = otherCredit
                End If

                ' The summary row is flagged void.
                newRow("IsVoid") = True
                newRow("IsCorrected") = False
                newRow("IsSecondNoticed") = False
                newRow("IsCoop") = False
                Dt.Rows.Add(newRow)

            Catch exception As Exception
                MsgBox(exception.Message)
            Finally
                ' Clearing Dt2 here means the next "99" totals only the rows collected after this
                ' point.
                Dt2.Clear()
                Dt3.Clear()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Inserts placeholder rows at the top of Dt and sets PrintTaxForms.PrintIndex, which
    ''' Print1099Patr reads to decide which index fields get the default year. The two single-row
    ''' options insert one void or one non-void row with index 12. The two double-row options insert
    ''' two rows with index 2. Any other value changes neither Dt nor PrintIndex, and nothing here
    ''' resets PrintIndex. Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try

            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim newRow As DataRow = Dt.NewRow()
                newRow("IsVoid") = True
                newRow("IsCorrected") = False
                newRow("IsSecondNoticed") = False
                newRow("IsCoop") = False
                ' InsertAt puts the placeholder before any recipient rows, so it takes the first
                ' slot in print order.
                Dt.Rows.InsertAt(newRow, 0)
                PrintTaxForms.PrintIndex = 12
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim newRow2 As DataRow = Dt.NewRow()
                newRow2("IsVoid") = False
                newRow2("IsCorrected") = False
                newRow2("IsSecondNoticed") = False
                newRow2("IsCoop") = False
                Dt.Rows.InsertAt(newRow2, 0)
                PrintTaxForms.PrintIndex = 12

            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim newRow As DataRow = Dt.NewRow()
                newRow("IsVoid") = True
                newRow("IsCorrected") = False
                newRow("IsSecondNoticed") = False
                newRow("IsCoop") = False
                Dt.Rows.InsertAt(newRow, 0)
                Dim newRow2 As DataRow = Dt.NewRow()
                newRow2("IsVoid") = True
                newRow2("IsCorrected") = False
                newRow2("IsSecondNoticed") = False
                newRow2("IsCoop") = False
                ' The second placeholder goes at position 1, directly after the first.
                Dt.Rows.InsertAt(newRow2, 1)
                PrintTaxForms.PrintIndex = 2
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim newRow As DataRow = Dt.NewRow()
                newRow("IsVoid") = False
                newRow("IsCorrected") = False
                newRow("IsSecondNoticed") = False
                newRow("IsCoop") = False
                Dt.Rows.InsertAt(newRow, 0)
                Dim newRow2 As DataRow = Dt.NewRow()
                newRow2("IsVoid") = False
                newRow2("IsCorrected") = False
                newRow2("IsSecondNoticed") = False
                newRow2("IsCoop") = False
                Dt.Rows.InsertAt(newRow2, 1)
                PrintTaxForms.PrintIndex = 2
            End If

        Catch exception As Exception
        End Try
    End Sub

    Public Sub Print1099Patr(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String, ByRef year As Integer)


        ' After a failed print sets BPrintError, the next call returns at once and clears the
        ' flag and its gathered rows, so exactly one later request is skipped.
        If BPrintError = True Then
            BPrintError = False
            DtListbox.Clear()
            Dt.Clear()
            Exit Sub
        End If

        year = 4

        Dim fileName As String
        Dim filePath As String

        Dim forms As Print_5166_1099PATR_2026_OUTPUT = New Print_5166_1099PATR_2026_OUTPUT()
        Dim formsB As Print_5167_1099PATR_2026_OUTPUT = New Print_5167_1099PATR_2026_OUTPUT()


        Try
            If BPrintError = True Then
                BPrintError = False
                Exit Sub
            End If
            ' The batch is copied into a fresh DataSet before the Shared Dt is cleared, so
            ' GetTaxData reads the copy while new rows can start a new batch.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            Dim dtCopy As DataTable = Dt.Copy()

            _dataset1.Tables.Add(dtCopy)

            ' CInt throws for a non-numeric margin. The outer Catch then sets BPrintError and
            ' clears the batch.
            Dim leftRightNumber As Integer = CInt(leftright)
            Dim topMarginNumber As Integer = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            ' One form object is built for every copied row, in row order.
            Dim fillData As List(Of Object) = Me.GetTaxData(_dataset1.Tables(0).Rows.Count, copy)

            ' leftright moves the pre-printed output horizontally and topmargin moves it
            ' vertically.
            Dim printParameters As New PrintParameters() With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Point(leftRightNumber, topMarginNumber),
                .PrePrintedSizeOffset = New Point(0, 0)
            }

            'begin set printer options
            If PrintTaxForms.PrintIndex = 0 Then
                'regular 3able
                printParameters.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower0(), .Value = PrintTaxForms.GetYearFormat(year)})
                ' With PrintIndex 0, all three index fields get the year value.
                printParameters.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower1(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParameters.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})

            ElseIf PrintTaxForms.PrintIndex = 12 Then

                ' With PrintIndex 12, the first field is left out, matching the single placeholder
                ' row that PrintOnBlankForm put first.
                printParameters.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower1(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParameters.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})

            ElseIf PrintTaxForms.PrintIndex = 2 Then
                ' With PrintIndex 2, only the last field gets the year value.
                printParameters.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})

            End If
            'end set printer options

            'begin print on pdf
            If output = "View" Then

                ' View writes Copy A with the 5166 form object and Copy B with the 5167 one, then
                ' opens the file. Any other copy value produces no output.
                If copy = "A" Then
                    Try
                        fileName = "1099Patr_Copy_A.PDF"

                        filePath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, fileName))
                        Dim stream As Stream = forms.PrintToPDF(fillData, printParameters)
                        Dim file = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, filePath))
                        Thread.Sleep(500)
                        ' CopyTo reads from the current position, so the stream is rewound to copy
                        ' the whole PDF.
                        stream.Seek(0, SeekOrigin.Begin)
                        stream.CopyTo(file)

                        file.Close()

                        Call WebApiCall.OpenSite(filePath)
                    Catch ex As Exception
                        ' A failure inside the View path is only shown here. It does not reach the
                        ' outer Catch, so BPrintError stays False.
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try

                End If

                If copy = "B" Then
                    Try
                        fileName = "1099Patr_Copy_B.PDF"

                        filePath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, fileName))
                        Dim stream As Stream = formsB.PrintToPDF(fillData, printParameters)
                        Dim file = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, filePath))
                        Thread.Sleep(500)
                        stream.Seek(0, SeekOrigin.Begin)
                        stream.CopyTo(file)
                        file.Close()

                        Call WebApiCall.OpenSite(filePath)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try

                End If

            Else
                ' Any output value other than "View" sends the forms straight to the printer.
                If copy = "A" Then
                    forms.Print(fillData, printParameters)
                End If
                If copy = "B" Then
                    formsB.Print(fillData, printParameters)
                End If
            End If

            MyMsg.FlushMemory()
            'end print on pdf

        Catch ex As Exception
            ' A printing failure sets the Shared error flag and drops the batch, so the next call
            ' is skipped as described above.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' "Laser Generated" always gives Laser. Any other option gives Laser only when
    ''' PrintTaxForms.IsQAPrint is True, and ReportImaging otherwise.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As PrintParameters.PrintTypeEnum
        Dim iTRUE As Boolean = True
        If printOption = "Laser Generated" Then
            GetPrintType = PrintParameters.PrintTypeEnum.Laser
        Else
            Dim b As Boolean = PrintTaxForms.IsQAPrint()
            If b = iTRUE Then
                GetPrintType = PrintParameters.PrintTypeEnum.Laser
            Else
                GetPrintType = PrintParameters.PrintTypeEnum.ReportImaging
            End If
        End If
    End Function

    Private Shared Function GetFormKind() As PrintParameters.FormKindEnum
        Return PrintParameters.FormKindEnum.Form 'When pre-printed forms are used
    End Function

    ''' <summary>
    ''' Builds one 1099-PATR form object per row of _dataset1.Tables(0), reading rows by index, so
    ''' numberOfForms must not exceed that table's row count. Copy "A" lays out the payer name and
    ''' recipient address differently from the other copies.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)
        Dim listOfForms As List(Of Object) = New List(Of Object)()

        Dim fed As String
        Dim payerName As String
        Dim payerName2 As String

        Dim payerLn1 As String
        Dim payerLn2 As String
        Dim payerCity As String
        Dim payerState As String
        Dim payerZip As String
        Dim payerCountry As String
        Dim Rphone As String
        Dim SSN As String
        Dim firstName As String
        Dim middleName As String
        Dim lastName As String
        Dim suffix As String
        Dim recpName As String
        Dim recpName2 As String
        Dim recpAdd1 As String
        Dim recpAdd2 As String
        Dim recpFullAdd As String
        Dim recpCity As String
        Dim recpState As String
        Dim recpZip As String
        Dim recpCountry As String
        Dim isVoid As Boolean
        Dim isCorrected As Boolean
        Dim isSecond As Boolean
        Dim trans As String

        Dim patronage, non, perunit, fed_tax, nonQualified, redemption, domestic, qualified As String
        Dim investment, work, adjustment, other As String
        Dim isCoop As Boolean

        For index As Integer = 0 To numberOfForms - 1
            ' Declare the form
            Dim formData As FireFormData.Forms2026._1099_PATR = New FireFormData.Forms2026._1099_PATR()

            fed = _dataset1.Tables(0).Rows(index)("FEDERALID").ToString()
            payerName = _dataset1.Tables(0).Rows(index)("P_NAME").ToString()
            payerName2 = _dataset1.Tables(0).Rows(index)("P_NAME2").ToString()
            payerLn1 = _dataset1.Tables(0).Rows(index)("P_ADDRLN1").ToString()
            payerLn2 = _dataset1.Tables(0).Rows(index)("P_ADDRLN2").ToString()
            payerCity = _dataset1.Tables(0).Rows(index)("FilerCity").ToString()
            payerState = _dataset1.Tables(0).Rows(index)("FilerState").ToString()
            payerZip = _dataset1.Tables(0).Rows(index)("FilerZip").ToString()
            ' The zip column begins with a four-character country prefix. "CA, K1A0B1" gives
            ' country "CA" after ", " is removed, and zip "K1A0B1". A non-empty value shorter than
            ' four characters makes Remove throw, which fails the whole print.
            If Not String.IsNullOrEmpty(payerZip) Then
                payerCountry = StringUtil.GetLeft(payerZip, 4)
                payerCountry = Replace(payerCountry, ", ", "")
                payerZip = payerZip.Remove(0, 4)
            Else
                payerCountry = String.Empty
            End If

            Rphone = _dataset1.Tables(0).Rows(index)("Phone").ToString()

            SSN = _dataset1.Tables(0).Rows(index)("R_SSN").ToString()
            firstName = _dataset1.Tables(0).Rows(index)("R_FNAME").ToString()
            middleName = _dataset1.Tables(0).Rows(index)("R_MNAME").ToString()
            lastName = _dataset1.Tables(0).Rows(index)("R_LNAME").ToString()
            suffix = _dataset1.Tables(0).Rows(index)("R_SUFFIX").ToString()
            ' Empty name parts leave inner double spaces; only the ends are trimmed when the name
            ' is assigned.
            recpName = firstName + " " + middleName + " " + lastName + " " + suffix

            recpName2 = _dataset1.Tables(0).Rows(index)("R_NAME2").ToString()

            recpAdd1 = _dataset1.Tables(0).Rows(index)("RecAddress1").ToString()
            recpAdd2 = _dataset1.Tables(0).Rows(index)("RecAddress2").ToString()
            recpFullAdd = recpAdd1 + " " + recpAdd2
            recpCity = _dataset1.Tables(0).Rows(index)("RecCity").ToString()
            recpState = _dataset1.Tables(0).Rows(index)("RecState").ToString()
            recpZip = _dataset1.Tables(0).Rows(index)("RecZip").ToString()
            If Not String.IsNullOrEmpty(recpZip) Then
                recpCountry = StringUtil.GetLeft(recpZip, 4)
                recpCountry = Replace(recpCountry, ", ", "")
                ' The recipient country is normalised through BaseIrsFormVm.ValidCountryCode; the
                ' payer country is used as split.
                recpCountry = BaseIrsFormVm.ValidCountryCode(recpCountry)
                recpZip = recpZip.Remove(0, 4)
            Else
                recpCountry = ""
            End If

            ' Every row needs non-null flag columns, because CBool of an empty string throws. All
            ' rows added by this class set all four flags.
            isVoid = CBool(_dataset1.Tables(0).Rows(index)("IsVoid").ToString())
            isCorrected = CBool(_dataset1.Tables(0).Rows(index)("IsCorrected").ToString())
            isSecond = CBool(_dataset1.Tables(0).Rows(index)("IsSecondNoticed").ToString())
            trans = _dataset1.Tables(0).Rows(index)("ACCT_NO").ToString()

            patronage = _dataset1.Tables(0).Rows(index)("Patronage").ToString()
            non = _dataset1.Tables(0).Rows(index)("NonPatronage").ToString()
            perunit = _dataset1.Tables(0).Rows(index)("PerUnit").ToString()
            fed_tax = _dataset1.Tables(0).Rows(index)("FederalTax").ToString()
            nonQualified = _dataset1.Tables(0).Rows(index)("AmtNonqualified").ToString()
            redemption = _dataset1.Tables(0).Rows(index)("Redemption").ToString()
            domestic = _dataset1.Tables(0).Rows(index)("Domestic").ToString()
            qualified = _dataset1.Tables(0).Rows(index)("QualifiedPayment").ToString()
            investment = _dataset1.Tables(0).Rows(index)("Investment").ToString()
            work = _dataset1.Tables(0).Rows(index)("WorkCredit").ToString()
            adjustment = _dataset1.Tables(0).Rows(index)("Adjustment").ToString()
            other = _dataset1.Tables(0).Rows(index)("OtherCredits").ToString()
            isCoop = CBool(_dataset1.Tables(0).Rows(index)("IsCoop").ToString())

            'copy A FORMAT
            If Not String.IsNullOrEmpty(fed) Then
                formData.PAYERS_TIN_ = fed
            End If

            If copy = "A" Then
                ' For Copy A, an 11-character TIN prints P_NAME and any other length prints
                ' P_NAME2. Other copies print both names joined.
                If fed.Length = 11 Then
                    formData.PAYERS_Name1_ = payerName.Trim
                Else

                    formData.PAYERS_Name1_ = payerName2.Trim
                End If
            Else

                formData.PAYERS_Name1_ = (payerName.Trim + " " + payerName2.Trim).Trim
            End If

            ' A single payer address line goes into the second address slot, leaving the first
            ' slot empty.
            If String.IsNullOrEmpty(payerLn2) Then
                formData.PAYERS_address2_ = payerLn1.Trim
            Else
                formData.PAYERS_address1_ = payerLn1.Trim
                formData.PAYERS_address2_ = payerLn2.Trim
            End If

            If Not String.IsNullOrEmpty(payerCity) Then
                formData.PAYERS_city_ = payerCity.Trim
            End If

            If Not String.IsNullOrEmpty(payerState) Then
                formData.PAYERS_state_ = payerState.Trim
            End If

            If Not String.IsNullOrEmpty(payerCountry) Then
                formData.PAYERS_country_code_ = payerCountry.Trim
            End If

            If Not String.IsNullOrEmpty(payerZip) Then
                formData.PAYERS_ZIP_code_ = payerZip.Trim
            End If

            If Not String.IsNullOrEmpty(Rphone) Then
                formData.PAYERS_telephone_number_ = Rphone
            End If

            If Not String.IsNullOrEmpty(SSN) Then
                formData.RECIPIENTS_ = SSN
            End If

            If Not String.IsNullOrEmpty(recpName.Trim) Then
                formData.RECIPIENTS_Name1_ = recpName.Trim

            End If

            If Not String.IsNullOrEmpty(recpName2) Then
                formData.RECIPIENTS_Name2_ = recpName2.Trim
            End If

            ' Copy A joins both recipient lines into the first address slot when RecAddress1 is
            ' not blank. Other copies follow the payer rule: a lone line goes into the second
            ' slot.
            If copy = "A" Then
                If Not String.IsNullOrEmpty(recpAdd1.Trim) Then
                    formData.RECIPIENTS_Address1_ = recpFullAdd.Trim
                End If
            Else
                If String.IsNullOrEmpty(recpAdd2.Trim) Then
                    formData.RECIPIENTS_Address2_ = recpAdd1.Trim
                Else
                    formData.RECIPIENTS_Address1_ = recpAdd1.Trim
                    formData.RECIPIENTS_Address2_ = recpAdd2.Trim
                End If
            End If

            If Not String.IsNullOrEmpty(recpCity) Then
                formData.RECIPIENTS_city_ = recpCity.Trim
            End If

            If Not String.IsNullOrEmpty(recpState) Then
                formData.RECIPIENTS_state_ = recpState.Trim
            End If

            If Not String.IsNullOrEmpty(recpCountry) Then
                formData.RECIPIENTS_country_ = recpCountry.Trim

            End If
            If Not String.IsNullOrEmpty(recpZip) Then
                formData.RECIPIENTS_ZIP_ = recpZip.Trim
            End If

            ' The flags are always assigned, so placeholder and summary rows print their void
            ' state.
            formData.VOID_ = isVoid
            formData.CORRECTED_ = isCorrected
            formData._2nd_TIN_not_ = isSecond
            formData.Specified_Coop_ = isCoop

            If Not String.IsNullOrEmpty(trans) Then
                formData.Account_number_ = trans
            End If

            ' Several amount columns feed form fields with different names: Redemption feeds
            ' deduction_, Domestic feeds Qualified_payments_, QualifiedPayment feeds
            ' Qualified_items_, AmtNonqualified feeds Redemption_nonqualified_notices_, and
            ' Adjustment feeds SSTB_items_.
            If Not String.IsNullOrEmpty(patronage) Then
                formData.Patronage_dividends_ = PrintTaxForms.GetNumber(patronage)
            End If
            If Not String.IsNullOrEmpty(non) Then
                formData.Nonpatronage_distributions_ = PrintTaxForms.GetNumber(non)
            End If
            If Not String.IsNullOrEmpty(perunit) Then
                formData.retain_allocations_ = PrintTaxForms.GetNumber(perunit)
            End If
            If Not String.IsNullOrEmpty(fed_tax) Then
                formData.Fed_incometax_withheld_ = PrintTaxForms.GetNumber(fed_tax)
            End If
            If Not String.IsNullOrEmpty(nonQualified) Then
                formData.Redemption_nonqualified_notices_ = PrintTaxForms.GetNumber(nonQualified)
            End If
            If Not String.IsNullOrEmpty(redemption) Then
                formData.deduction_ = PrintTaxForms.GetNumber(redemption)
            End If
            If Not String.IsNullOrEmpty(domestic) Then
                formData.Qualified_payments_ = PrintTaxForms.GetNumber(domestic)
            End If
            If Not String.IsNullOrEmpty(qualified) Then
                formData.Qualified_items_ = PrintTaxForms.GetNumber(qualified)
            End If
            If Not String.IsNullOrEmpty(investment) Then
                formData.Investment_credit_ = PrintTaxForms.GetNumber(investment)
            End If
            If Not String.IsNullOrEmpty(work) Then
                formData.Work_credit_ = PrintTaxForms.GetNumber(work)
            End If
            If Not String.IsNullOrEmpty(adjustment) Then
                formData.SSTB_items_ = PrintTaxForms.GetNumber(adjustment)
            End If
            If Not String.IsNullOrEmpty(other) Then
                formData._10a_Other_credits_ = PrintTaxForms.GetNumber(other)
            End If

            ' Stream the pages out, mimicking iterating pages
            listOfForms.Add(formData)
            MyMsg.FlushMemory()
        Next

        Return listOfForms
    End Function

    ''' <summary>
    ''' Only copy "B" produces output: one void form rendered through the 5167 backer to a PDF in
    ''' the temp folder, which is then opened. The print type is always Laser. For any other copy a
    ''' file path is computed but nothing is written.
    ''' </summary>
    Public Sub Print1099PatrInstructions(ByRef output As String, ByRef copy As String)
        Dim fileName As String = "f1099PatrInstruction.PDF"
        Dim forms As List(Of Object) = GetInstructions(1)

        Dim filePath As String

        Dim params As PrintParameters = New PrintParameters() With {.PrintType = GetPrintType("Laser Generated"), .FormKind = GetFormKind()}
        Dim printParameters As PrintParameters = params
        filePath = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
        If copy = "B" Then
            Dim stream As Stream = New Print_5167_1099PATR_2026_Backer().PrintToPDF(forms, printParameters)
            Dim file = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, filePath))

            stream.Seek(0, SeekOrigin.Begin)
            stream.CopyTo(file)

            file.Close()

            Call WebApiCall.OpenSite(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Returns numberOfForms empty form objects, each with only VOID_ set, for use as instruction
    ''' pages.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
        Dim listOfForms As List(Of Object) = New List(Of Object)()

        ' Funnel the forms into a collection or an enumerable
        For index As Integer = 0 To numberOfForms - 1
            ' Declare the form
            Dim formData As FireFormData.Forms2026._1099_PATR = New FireFormData.Forms2026._1099_PATR()

            formData.VOID_ = True
            listOfForms.Add(formData)
        Next

        Return listOfForms
    End Function


End Class
