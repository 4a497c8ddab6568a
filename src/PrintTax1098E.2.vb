' Collects 1098-E rows for one filer's recipients, fills the not-printed and printed recipient
' lists, flips each row's printed flag, and renders the gathered rows to a PDF or a printer.
' Prepare1098E decrypts each recipient's view rows and merges them into the Shared table Dt.
' Combined1098E gathers the same rows into Dt2, from which PrintTotal appends a summary row when
' the transaction id is "99", or a blank void row after a "98". PrintOnBlankForm can insert
' placeholder rows at the front. Print1098E runs last: it snapshots Dt, clears it and turns each
' snapshot row into one form object through GetTaxData.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Library
Imports System.Windows.Forms
Imports System.Drawing
Imports LanraNix.Utilities
Imports System.IO

Public Class PrintTax1098E
    Inherits BaseVm

    ''' <summary>
    ''' Only the MdiHostVm constructor sets this, so the query and update methods need an instance
    ''' built that way; otherwise the call fails and the Catch shows the message.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Rebuilt by each Print1098E call, and read by row index in GetTaxData, so GetTaxData only
    ''' works after Print1098E has filled it.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Shared, so every instance adds to and reads the same rows until Print1098E clears them. Its
    ''' columns come from the first Merge in Prepare1098E. The row builders below set columns by
    ''' name, so they throw and show a message if nothing has been merged yet.
    ''' </summary>
    Public Shared Dt As New DataTable
    Public Shared BPrintError As Boolean = False

    ''' <summary>
    ''' Set True by a "98" transaction in Prepare1098E or Combined1098E and read by PrintTotal. Only
    ''' Combined1098E sets it back to False, when it receives a regular transaction.
    ''' </summary>
    Private _bVoid As Boolean = False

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

    'Recipient Listboxes
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox,
                                                  ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) _
        As String

        ' The returned string is always empty. The real results are the two list bindings: lstTop
        ' gets rows with IsPrinted = 0 and lstbottom rows with IsPrinted = 1. Both lists use the
        ' same corrected, e-file and sort filters, and searchtop decides which of the two lists
        ' the search text filters.
        Dim strTax As String = String.Empty

        Try
            Dim strQuery As String
            Dim orderBy As String
            Dim extraSpaces As String
            Dim formTable As String
            orderBy = String.Empty
            ' Put between the name parts and ClientId in the display text. ClientId is the
            ' transaction id that the Set*Printed methods need.
            extraSpaces = PrintTaxForms.ExtraSpaces
            ' Reset as needed to blackbox require "order by" clauses.

            If sorting = "Select Sort Option" Then
                ' "Select Sort Option" sorts the same way as "TIN". Any sort text not handled here
                ' leaves orderBy empty, and the query then has no ORDER BY.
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
            ' The form table's name is spliced into the FROM, join and filter clauses of both
            ' queries below.
            formTable = "IrsFormData1098E"
            If formTable = String.Empty Then
                Return strTax
            End If


            ' Not printed recipients
            strQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || " &
                       "IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || " &
                       "IfNull(bus.EntityName2, '') || '" & extraSpaces & "' || " & formTable & ".ClientId as TaxIdAndEntityName  " &
                       "From BusinessEntity bus, Recipient recip, " & formTable &
                       " where recip.RecipientEntityId = bus.Id And " & formTable & ".RecipientId = recip.Id  And " &
                       formTable & ".IsPrinted = 0 and recip.FilerId = " & id

            ' Corrected and original rows never appear together; the flag picks one set for both
            ' lists.
            If isCorrected = True Then
                strQuery &= " And " & formTable & ".IsCorrected = 1 "
            Else
                strQuery &= " And " & formTable & ".IsCorrected = 0 "
            End If

            ' An isEfiled of 2 means no e-file filter; any other value is matched against IsEfile.
            ' In both branches orderBy is appended last, so the ORDER BY always ends the
            ' statement.
            If isEfiled <> 2 Then
                strQuery &= " And " & formTable & ".IsEfile = " & isEfiled & " " & orderBy
            Else
                strQuery &= orderBy
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strQuery)

            ' The first 24 characters of the display text are the stored TaxId. They are decrypted
            ' and replaced inside the text, and then one pass turns each pair of spaces into one.
            ' Text shorter than 24 characters makes Substring throw, which ends the method in the
            ' Catch with a message.
            For i As Integer = 0 To (DtNotPrintRecipients.Rows.Count - 1)
                Dim st As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim de As Object = DataEncryption.Decrypt(st)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(st, de).Replace("  ", " ")
            Next

            'Get the Filers that have not been printed yet. Put the filer name and id attributes
            'into the listbox control (a listbox control with the checkbox property enabled)
            Dim ds1 As New DataSet()
            ' This table becomes Tables(0); the printed table added later becomes Tables(1), and
            ' the bottom list binds by that index.
            ds1.Tables.Add(DtNotPrintRecipients)

            Dim bsFilers As New BindingSource()
            bsFilers.DataSource = ds1.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            ' ValueMember and DisplayMember are set before DataSource, so the binding shows the
            ' name text and carries recipient Id as the value.
            lstTop.DataSource = bsFilers

            lstTop.SelectedIndex = -1
            ' The placeholder text means no search is active. Single quotes are doubled for the
            ' filter expression, so searching for Smith gives TaxIdAndEntityName Like '%Smith%'.
            If searchtext <> "Search for Recipient" AndAlso searchtop = True Then
                bsFilers.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsFilers.RemoveFilter()
            End If

            ' The SQL sorted by the stored TaxId, not by the decrypted text shown in the list, so
            ' TIN order is applied again here on the display text.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsFilers.Sort = "TaxIdAndEntityName ASC"
            End If


            ' Printed recipients
            strQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || " &
                       "IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || " &
                       "IfNull(bus.EntityName2, '') || '" & extraSpaces & "' || " & formTable & ".ClientId as TaxIdAndEntityName  " &
                       "From BusinessEntity bus, Recipient recip, " & formTable &
                       " where recip.RecipientEntityId = bus.Id And  " & formTable & ".RecipientId = recip.Id  And " &
                       formTable & ".IsPrinted = 1 and recip.FilerId = " & id
            If isCorrected = True Then
                strQuery &= " And " & formTable & ".IsCorrected = 1 "
            Else
                strQuery &= " And " & formTable & ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                strQuery &= " And " & formTable & ".IsEfile = " & isEfiled & " " & orderBy
            Else
                strQuery &= orderBy
            End If


            ' The same filters as the not-printed query apply, with IsPrinted = 1.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strQuery)

            For i As Integer = 0 To (DtPrintedRecipients.Rows.Count - 1)
                Dim st As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim de As Object = DataEncryption.Decrypt(st)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(st, de).Replace("  ", " ")
            Next

            'Get the Filers that have been printed. Put the filer name and id attributes
            'into the listbox control (a listbox control with the checkbox property enabled)
            ds1.Tables.Add(DtPrintedRecipients)

            Dim bsFilers1 As New BindingSource()
            bsFilers1.DataSource = ds1.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsFilers1

            lstbottom.SelectedIndex = -1
            ' The search filters this list only when searchtop is False, the opposite of the top
            ' list.
            If searchtext <> "Search for Recipient" AndAlso Not searchtop Then
                bsFilers1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsFilers1.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bsFilers1.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return strTax
    End Function

    ''' <summary>
    ''' A non-numeric id or trans throws in SqlNumber, and the Catch shows it. No row changes,
    ''' and the caller still receives an empty string.
    ''' </summary>
    Public Function SetPrinted1098E(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sql As String = "UPDATE IrsFormData1098E SET IsPrinted = 1 "
            ' Matching on both RecipientId and ClientId flips only the row for that one
            ' transaction of the recipient.
            sql &= "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = " & SqlNumber(trans)
            _currMdiHostVm.UpdateDetails(sql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' As in SetPrinted1098E, an invalid ID or a failed update leaves IsPrinted unchanged and is
    ''' shown.
    ''' </summary>
    Public Function SetNotPrinted1098E(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sql As String = "UPDATE IrsFormData1098E SET IsPrinted = 0 "
            sql &= "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = " & SqlNumber(trans)
            _currMdiHostVm.UpdateDetails(sql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Integer, so surrounding whitespace and a
    ''' leading sign are accepted. For example, " 0042 " becomes "42", while "12a" throws
    ''' ArgumentException. The id therefore goes into SQL as a bare integer literal.
    ''' </summary>
    Private Shared Function SqlNumber(value As String) As String
        Dim number As Long
        If Not Long.TryParse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, number) Then
            Throw New ArgumentException("Expected a numeric identifier.", NameOf(value))
        End If
        Return number.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Printing Functions

    Public Sub Prepare1098E(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            ' "98" and "99" are markers, not transactions. "98" only sets the void flag below, and
            ' "99" is left to PrintTotal. A real transId is quoted as a text literal with its
            ' quotes doubled.
            If transId <> "98" And transId <> "99" Then
                Dim strSql As String
                Dim recZip As String
                Dim stateFull As String
                strSql = "select * from viewForm1098ePerRecipientPerFiler "
                strSql = strSql + "Where CompFedId = " + SqlNumber(payerId) + " AND PERSID = " + SqlNumber(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "';"

                DtListbox = _currMdiHostVm.GetDetails(strSql)

                'Decrypt SSN
                For i As Integer = 0 To (DtListbox.Rows.Count - 1)
                    ' The TINs are decrypted before the rows reach Dt, so PrintLast4Ssn and
                    ' GetTaxData work on plain text.
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)
                    ' RecZip begins with a country prefix. When its first two characters are "CA",
                    ' RecState is converted with ValidCanadaProvince.
                    recZip = DtListbox.Rows(i)("RecZip").ToString
                    If Not String.IsNullOrEmpty(recZip.Trim) Then
                        recZip = StringUtil.GetLeft(recZip, 2)
                        If recZip = "CA" Then
                            stateFull = DtListbox.Rows(i)("RecState").ToString
                            DtListbox.Rows(i)("RecState") = BaseIrsFormVm.ValidCanadaProvince(stateFull)
                        End If
                    End If
                Next

                ' Merge appends the rows into the shared Dt, so calling this twice for the same
                ' ids adds the rows twice.
                Dt.Merge(DtListbox)
            End If
            If transId = "98" Then _bVoid = True

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks the tax IDs in Dt in place: an 11-character "123-45-6789" becomes "***-**-6789", and a
    ''' 10-character "12-3456789" becomes "**-***6789"; any other value is left blank. It must run
    ''' after Prepare1098E has decrypted R_SSN.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim str As String
            Dim ssnMasked As String = String.Empty
            For i As Integer = 0 To (Dt.Rows.Count - 1)
                str = Dt.Rows(i)("R_SSN").ToString
                ssnMasked = String.Empty
                ' A value of the right length that starts with "000" or "00" is also left blank.
                If Len(str) = 11 AndAlso Not str.Substring(0, 3) = "000" Then
                    ssnMasked = "***-**-" & StringUtil.GetRight(str, 4)
                ElseIf Len(str) = 10 AndAlso Not str.Substring(0, 2) = "00" Then
                    ssnMasked = "**-***" & StringUtil.GetRight(str, 4)
                End If
                Dt.Rows(i)("R_SSN") = ssnMasked
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends a row with empty recipient fields and IsVoid True to the end of Dt. IsCorrected and
    ''' FeeIncluded must be set because GetTaxData applies CBool to their text, and a DBNull gives
    ''' "", which CBool rejects.
    ''' </summary>
    Private Sub CreateVoidRecord1098E()
        Try
            Dim dr As DataRow
            dr = Dt.NewRow
            dr("ACCT_NO") = ""
            dr("R_SSN") = ""
            dr("R_FNAME") = ""
            dr("R_LNAME") = ""
            dr("R_NAME2") = ""
            dr("ID_CLIENT") = ""
            dr("IsVoid") = True
            dr("IsCorrected") = False
            dr("FeeIncluded") = False 'added for CA state addition 11/30/2018
            Dt.Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same view query as Prepare1098E but keeps the rows in Dt2 without decryption or
    ''' province conversion. PrintTotal uses only the count, INTEREST and the payer name from those
    ''' rows.
    ''' </summary>
    Public Sub Combined1098E(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim strSql As String
                strSql = "select * from viewForm1098ePerRecipientPerFiler "
                strSql = strSql + "Where CompFedId = " + SqlNumber(payerId) + " AND PERSID = " + SqlNumber(payeeId) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

                DtWorking = _currMdiHostVm.GetDetails(strSql)

                Dt2.Merge(DtWorking)
                _bVoid = False
            Else
                If transId = "98" Then _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The void row is added before the empty check, so a pending "98" adds it even when Dt2 has no
    ''' rows. Only a "99" builds the summary row and clears Dt2; other ids leave Dt2 to keep
    ''' gathering.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If _bVoid Then
            CreateVoidRecord1098E()
        End If

        If Dt2.Rows.Count = 0 Then Exit Sub
        If transid = "99" Then
            Dim worktable As DataTable = Dt2.Copy

            Try
                Dim totalLive As String
                Dim payerName As String
                Dim INTEREST As String

                ' The payer name is taken from the first gathered row.
                payerName = worktable.Rows(0)("P_NAME").ToString & " " & worktable.Rows(0)("P_NAME2").ToString
                ' This is the row count of Dt2. If three transactions were gathered, P_ADDRLN1
                ' reads the NumberOfRecipients label followed by " 3".
                totalLive = worktable.Rows.Count.ToString
                ' SUM returns DBNull when every INTEREST value is null, and its ToString is "",
                ' which the check below skips.
                INTEREST = worktable.Compute("SUM(INTEREST)", "").ToString

                Dim dr = Dt.NewRow()

                dr("P_NAME") = payerName.Trim
                dr("P_NAME2") = String.Empty
                dr("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients + " " + totalLive

                If INTEREST <> "" Then
                    dr("INTEREST") = INTEREST
                End If

                ' The summary prints as a void form. It has no FEDERALID, so GetTaxData leaves the
                ' account number blank and uses P_NAME.
                dr("IsVoid") = True
                dr("IsCorrected") = False
                dr("FINISHED") = True
                dr("FeeIncluded") = False 'added for CA state addition 11/30/2018
                Dt.Rows.Add(dr)

            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                ' Clearing in Finally starts the next batch empty even when building the summary
                ' row failed.
                Dt2.Clear()
                worktable.Clear()

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Inserts one or two placeholder rows at the front of Dt so that the real forms start in a
    ''' later slot of a three-per-sheet page. The Void options mark the placeholders void and the
    ''' Keep options do not. Any other addPrint value adds nothing.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try
            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim dr As DataRow = Dt.NewRow
                dr("IsVoid") = True
                dr("IsCorrected") = False
                dr("FeeIncluded") = False 'added for CA state addition 11/30/2018
                Dt.Rows.InsertAt(dr, 0)
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim dr As DataRow = Dt.NewRow
                dr("IsVoid") = False
                dr("IsCorrected") = False
                dr("FeeIncluded") = False 'added for CA state addition 11/30/2018
                Dt.Rows.InsertAt(dr, 0)
            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim dr As DataRow = Dt.NewRow
                dr("IsVoid") = True
                dr("IsCorrected") = False
                dr("FeeIncluded") = False 'added for CA state addition 11/30/2018
                Dt.Rows.InsertAt(dr, 0)
                Dim dr2 As DataRow = Dt.NewRow
                dr2("IsVoid") = True
                dr2("IsCorrected") = False
                dr2("FeeIncluded") = False 'added for CA state addition 11/30/2018
                ' dr2 goes in at index 1 after dr took index 0, so the two placeholders stay in
                ' insertion order ahead of the real rows.
                Dt.Rows.InsertAt(dr2, 1)
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim dr As DataRow = Dt.NewRow
                dr("IsVoid") = False
                dr("IsCorrected") = False
                dr("FeeIncluded") = False 'added for CA state addition 11/30/2018
                Dt.Rows.InsertAt(dr, 0)
                Dim dr2 As DataRow = Dt.NewRow
                dr2("IsVoid") = False
                dr2("IsCorrected") = False
                dr2("FeeIncluded") = False
                Dt.Rows.InsertAt(dr2, 1)
            End If
        Catch ex As Exception

        End Try

    End Sub

    '==========================================================================================================================
    ' Print 1098E
    ' Copy to 1096   03/04/2013
    '==========================================================================================================================
    Public Sub Print1098E(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String _
                                          , ByRef bottomposition As String, ByRef printOption As String)
        ' Each copy has its own output object; copy picks which one is used.
        Dim printObj1098E_A As New FireFormPDF.Forms2026.Print_5185_1098E_2026_OUTPUT()
        Dim printObj1098E_B As New FireFormPDF.Forms2026.Print_5186_1098E_2026_OUTPUT()

        Try
            ' After a failed print, the next call only resets the flag, clears the rows gathered
            ' for it and returns, so nothing is printed.
            If BPrintError Then
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Sub
            End If

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            ' Dt is copied before being cleared, so the forms are built from the snapshot while Dt
            ' is already empty for the next batch.
            Dim worktable As DataTable = Dt.Copy
            _dataset1.Tables.Add(worktable)
            ' Non-numeric margin text makes CInt throw, which reaches the outer Catch and sets
            ' BPrintError.
            Dim leftrightInt As Integer = CInt(leftright)
            Dim topmarginInt As Integer = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            ' One form is built per snapshot row, including placeholder, void and summary rows.
            Dim forms As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)
            Dim printParams = New FireFormPDF.PrintParameters() With {
                    .PrintType = GetPrintType(printOption),
                    .FormKind = GetFormKind,
                    .PrePrintedOffset = New Point(leftrightInt, topmarginInt),
                    .PrePrintedSizeOffset = New Point(0, 0)
                }

            ' "View" writes a PDF to the temp folder and opens it. Any other output goes to the
            ' printer. Copy "C", or any copy other than A or B, produces nothing.
            If output = "View" Then
                If copy = "A" Then
                    ' This inner Catch handles viewing failures itself, so they do not set
                    ' BPrintError.
                    Try
                        Dim fileName = "1098E_Copy_A.PDF"
                        Dim fileName2 = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using ms As Stream = printObj1098E_A.PrintToPDF(forms, printParams)
                            Using tmpEFileStream As FileStream =
                                        File.Create(Path.Combine(BaseVm.TempFolderPath, fileName2))
                                System.Threading.Thread.Sleep(500)
                                ' CopyTo copies from the current position, so the stream is
                                ' rewound first.
                                ms.Seek(0, SeekOrigin.Begin)
                                ms.CopyTo(tmpEFileStream)
                                tmpEFileStream.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(fileName2)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

                If copy = "B" Then
                    Try
                        Dim fileName = "1098E_Copy_B.PDF"
                        Dim fileName2 = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using ms As Stream = printObj1098E_B.PrintToPDF(forms, printParams)
                            Using tmpEFileStream As FileStream =
                                        File.Create(Path.Combine(BaseVm.TempFolderPath, fileName2))
                                System.Threading.Thread.Sleep(500)
                                ms.Seek(0, SeekOrigin.Begin)
                                ms.CopyTo(tmpEFileStream)
                                tmpEFileStream.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(fileName2)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

                If copy = "C" Then
                End If

            Else
                If copy = "A" Then
                    printObj1098E_A.Print(forms, printParams)
                End If

                If copy = "B" Then
                    printObj1098E_B.Print(forms, printParams)
                End If

            End If

            MyMsg.FlushMemory()
        Catch ex As Exception
            ' The rows are cleared here as well. With BPrintError set, the next call only resets
            ' the flag.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' "Laser Generated" always gives a preprinted-form layout. Any other option gives preprinted
    ''' only when IsQAPrint returns True, and otherwise the plain box layout.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        Dim laserGen As Boolean = True
        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.PreprintedForm
        Else
            Dim blackbox1099 As Boolean = PrintTaxForms.IsQAPrint()
            If blackbox1099 = laserGen Then
                Return FireFormPDF.PrintParameters.PrintTypeEnum.PreprintedForm
            Else
                Return FireFormPDF.PrintParameters.PrintTypeEnum.PlainOutputBox
            End If
        End If
    End Function

    ''' <summary>
    ''' Both copies and the instruction backer use this one form kind.
    ''' </summary>
    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.Form5186
    End Function

    ''' <summary>
    ''' Turns each row of _dataset1's first table, in order, into one form object. copy decides how
    ''' address lines and country are laid out.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer, Optional ByVal copy As String = "") _
        As List(Of Object)

        Dim irsForms As New List(Of Object)

        For index As Integer = 0 To numberOfForms - 1

            ' A single IRS form
            Dim form1098E As New FireFormData.Forms2026._1098_E()

            Dim FederalIdPayer As String = _dataset1.Tables(0).Rows(index)("FEDERALID").ToString
            Dim P_NAME As String = _dataset1.Tables(0).Rows(index)("P_NAME").ToString
            Dim P_NAME2 As String = _dataset1.Tables(0).Rows(index)("P_NAME2").ToString
            Dim PAddress1 As String = _dataset1.Tables(0).Rows(index)("P_ADDRLN1").ToString
            Dim PAddress2 As String = _dataset1.Tables(0).Rows(index)("P_ADDRLN2").ToString
            Dim PCity As String = _dataset1.Tables(0).Rows(index)("FilerCity").ToString
            Dim PState As String = _dataset1.Tables(0).Rows(index)("FilerState").ToString
            Dim PZip As String = _dataset1.Tables(0).Rows(index)("FilerZip").ToString
            Dim PCountry As String
            ' FilerZip begins with a four-character country prefix. "US, 12345" gives PCountry
            ' "US" and PZip "12345".
            If Not String.IsNullOrEmpty(PZip) Then
                PCountry = StringUtil.GetLeft(PZip, 4)
                PCountry = Replace(PCountry, ", ", "")
                PZip = PZip.Remove(0, 4)
            Else
                PCountry = String.Empty
            End If
            Dim Phone As String = _dataset1.Tables(0).Rows(index)("Phone").ToString
            Dim R_SSN As String = _dataset1.Tables(0).Rows(index)("R_SSN").ToString
            Dim R_FNAME As String = _dataset1.Tables(0).Rows(index)("R_FNAME").ToString
            Dim R_MNAME As String = _dataset1.Tables(0).Rows(index)("R_MNAME").ToString
            Dim R_LNAME As String = _dataset1.Tables(0).Rows(index)("R_LNAME").ToString
            Dim R_SUFFIX As String = _dataset1.Tables(0).Rows(index)("R_SUFFIX").ToString
            ' The four parts are joined with single spaces, and only the ends are trimmed later.
            ' "Ann", "", "Lee", "" gives "Ann  Lee".
            Dim R_NAME As String = R_FNAME.Trim & " " & R_MNAME.Trim & " " & R_LNAME.Trim & " " & R_SUFFIX.Trim
            Dim R_NAME2 As String = _dataset1.Tables(0).Rows(index)("R_NAME2").ToString
            Dim RAddress1 As String = _dataset1.Tables(0).Rows(index)("RecAddress1").ToString
            Dim RAddress2 As String = _dataset1.Tables(0).Rows(index)("RecAddress2").ToString
            Dim RAddress As String = RAddress1 & " " & RAddress2
            Dim RCity As String = _dataset1.Tables(0).Rows(index)("RecCity").ToString
            Dim RState As String = _dataset1.Tables(0).Rows(index)("RecState").ToString
            Dim RZip As String = _dataset1.Tables(0).Rows(index)("RecZip").ToString
            Dim RCountry As String
            ' "CA, K1A0B1" gives RCountry "CA", which is passed through ValidCountryCode, and RZip
            ' "K1A0B1".
            If Not String.IsNullOrEmpty(RZip) Then
                RCountry = StringUtil.GetLeft(RZip, 4)
                RCountry = Replace(RCountry, ", ", "")
                RCountry = BaseIrsFormVm.ValidCountryCode(RCountry)
                RZip = RZip.Remove(0, 4)
            Else
                RCountry = String.Empty
            End If
            ' CBool accepts the "True" and "False" text of the flag columns. A DBNull would give
            ' "", so every row builder sets these three columns.
            Dim IsVoid As Boolean = CBool(_dataset1.Tables(0).Rows(index)("IsVoid").ToString)
            Dim IsCorrected As Boolean = CBool(_dataset1.Tables(0).Rows(index)("IsCorrected").ToString)
            Dim FeeIncluded As Boolean = CBool(_dataset1.Tables(0).Rows(index)("FeeIncluded").ToString)
            Dim ID_CLIENT As String = _dataset1.Tables(0).Rows(index)("ACCT_NO").ToString
            Dim INTEREST As String = _dataset1.Tables(0).Rows(index)("INTEREST").ToString

            ' PAYER'S information
            If Not String.IsNullOrEmpty(FederalIdPayer) Then
                form1098E.LENDERS_TIN_ = FederalIdPayer
            End If
            ' A formatted SSN is 11 characters ("123-45-6789") and a formatted EIN is 10
            ' ("12-3456789"). EIN-length TINs take P_NAME2; SSN-length TINs and rows with no TIN,
            ' such as the total row that PrintTotal names in P_NAME, take P_NAME.
            If FederalIdPayer.Length = 10 Then
                form1098E.LENDERS_name1_ = P_NAME2
            Else
                form1098E.LENDERS_name1_ = P_NAME
            End If
            If Not String.IsNullOrEmpty(PCity) Then
                form1098E.LENDERS_city_ = PCity.Trim
            End If
            If Not String.IsNullOrEmpty(PState) Then
                form1098E.LENDERS_state_ = PState.Trim
            End If
            ' Outside copy A, a one-line address goes in the second line's slot, and a country
            ' name is printed only when the code is not "US". Copy A takes both lines as they are
            ' and the raw country code.
            If Not copy = "A" Then '---------------------------------------------------------- do not show on copy A
                If String.IsNullOrEmpty(PAddress2) Then
                    form1098E.LENDERS_street_address2_ = PAddress1.Trim()
                Else
                    form1098E.LENDERS_street_address1_ = PAddress1.Trim()
                    form1098E.LENDERS_street_address2_ = PAddress2.Trim()
                End If
                If Not PCountry = "US" Then
                    form1098E.LENDERS_country_ = BaseIrsFormVm.GetCountryName(PCountry.Trim)
                End If
            Else '-------------------------------------------------------------------------- do not show on copy A
                form1098E.LENDERS_street_address1_ = PAddress1.Trim()
                form1098E.LENDERS_street_address2_ = PAddress2.Trim()
                form1098E.LENDERS_country_ = PCountry.Trim
            End If '------------------------------------------------------------------------------- do not show on copy A
            If Not String.IsNullOrEmpty(PZip) Then
                form1098E.LENDERS_postal_code_ = PZip.Trim
            End If
            If Not String.IsNullOrEmpty(Phone) Then
                form1098E.LENDERS_telephone_number_ = Phone
            End If

            ' RECECIPIENT'S information
            If Not String.IsNullOrEmpty(R_SSN) Then
                form1098E.BORROWERS_TIN_ = R_SSN
            End If
            If Not String.IsNullOrEmpty(R_NAME.Trim) Then
                form1098E.BORROWERS_name1_ = R_NAME.Trim
            End If
            If Not String.IsNullOrEmpty(R_NAME2) Then
                form1098E.BORROWERS_businessname_ = R_NAME2.Trim
            End If
            If Not String.IsNullOrEmpty(RCity) Then
                form1098E.BORROWERS_city_ = RCity.Trim
            End If
            If Not String.IsNullOrEmpty(RState) Then
                form1098E.BORROWERS_state_ = RState.Trim
            End If
            ' The borrower address follows the same copy A and other-copy layout as the lender
            ' address.
            If Not copy = "A" Then '---------------------------------------------------------- do not show on copy A
                If String.IsNullOrEmpty(RAddress2.Trim) Then
                    form1098E.BORROWERS_address2_ = RAddress1.Trim()
                Else
                    form1098E.BORROWERS_address1_ = RAddress1.Trim()
                    form1098E.BORROWERS_address2_ = RAddress2.Trim()
                End If
                If Not RCountry = "US" Then
                    form1098E.BORROWERS_country_ = BaseIrsFormVm.GetCountryName(RCountry.Trim)
                End If
            Else '-------------------------------------------------------------------------- do not show on copy A
                form1098E.BORROWERS_address1_ = RAddress1.Trim()
                form1098E.BORROWERS_address2_ = RAddress2.Trim()
                form1098E.BORROWERS_country_ = RCountry.Trim
            End If '------------------------------------------------------------------------------- do not show on copy A
            If Not String.IsNullOrEmpty(RZip) Then
                form1098E.BORROWERS_ZIP_ = RZip.Trim
            End If

            form1098E.VOID_ = IsVoid
            form1098E.CORRECTED_ = IsCorrected
            ' Only rows with a payer TIN get the account number, so void, placeholder and summary
            ' rows leave it blank.
            If Not String.IsNullOrEmpty(FederalIdPayer) Then
                form1098E.Account_number_ = ID_CLIENT.Trim
            End If
            '11/30/2018 -- add for CA state
            form1098E.loan_origination_fees_ = FeeIncluded
            If Not String.IsNullOrEmpty(INTEREST) Then
                ' The INTEREST text is converted with GetNumber before being placed in the student
                ' loan interest box.
                form1098E.Student_loan_interest_ = PrintTaxForms.GetNumber(INTEREST)
            End If

            irsForms.Add(form1098E)
            MyMsg.FlushMemory()
        Next
        Return irsForms
    End Function

    ''' <summary>
    ''' Only copy "B" produces output. It renders one void form on the backer object into a temp PDF
    ''' and opens it. Dt is not used.
    ''' </summary>
    Public Sub Print1098EInstructions(ByRef output As String, ByRef copy As String)
        Dim instructionFormName As String = "f1098eInstruction.PDF"
        Dim forms As List(Of Object) = GetInstructions(1)
        Dim printParams = New FireFormPDF.PrintParameters() With {
                .PrintType = GetPrintType(printOption:="Laser Generated"),
                .FormKind = GetFormKind
            }
        Dim fileName = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, instructionFormName))

        If copy = "B" Then
            Dim printObj = New FireFormPDF.Forms2026.Print_5186_1098E_2026_Backer()
            Using ms As Stream = printObj.PrintToPDF(forms, printParams)
                Using tmpEFileStream As FileStream = System.IO.File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
                    ms.Seek(0, SeekOrigin.Begin)
                    ms.CopyTo(tmpEFileStream)
                    tmpEFileStream.Close()
                End Using
            End Using
            WebApiCall.OpenSite(fileName)
        End If
    End Sub

    ''' <summary>
    ''' Builds numberOfForms blank forms with only VOID set, which the backer print needs as its
    ''' input list.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim irsForms As New List(Of Object)

        For index As Integer = 0 To numberOfForms - 1
            Dim form1098E As New FireFormData.Forms2026._1098_E()
            form1098E.VOID_ = True
            irsForms.Add(form1098E)
        Next

        Return irsForms
    End Function

End Class
