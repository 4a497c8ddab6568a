Imports LanraNix.Utilities
Imports FireFormPDF
Imports TaxSoftware.Library

''' <summary>
''' Builds printed and PDF W-2G gambling-winnings forms from database rows, and keeps the printed or
''' not-printed flag of each W-2G record. PopulateRecipientsForPrinting fills two list boxes, one
''' with unprinted and one with printed recipients, and SetPrintedW2G and SetNotPrintedW2G move a
''' record between them. PrepareW2G decrypts and appends each selected recipient's view row to the
''' shared Dt table. CombinedW2G collects rows into Dt2, which PrintTotal turns into one void
''' summary row, and PrintOnSecondForm can insert a blank leading row. PrintW2G then snapshots Dt,
''' clears it, maps each row to a form object in GetTaxData and prints or saves the requested copy.
''' </summary>
Public Class PrintTaxW2G
    Inherits BaseVm

#Region "Private Property"
    ''' <summary>
    ''' Host view model that runs every query and update here; it is set only by the MdiHostVm
    ''' constructor, so the database methods need an instance built that way.
    ''' </summary>
    ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared by every instance, so rows added by PrepareW2G, PrintTotal and PrintOnSecondForm
    ''' build up across calls until PrintW2G copies and clears the table.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Shared flag set when a print fails; the next PrintW2G call clears it and the tables and then
    ''' returns without printing.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Dt2 collects the rows that CombinedW2G reads and PrintTotal sums, and DtListbox holds the
    ''' rows that PrepareW2G last fetched.
    ''' </summary>
    Protected DtWorking As New DataTable, Dt2 As New DataTable, DtListbox As New DataTable
    ''' <summary>
    ''' Data sources for the two list boxes, the unprinted recipients and the printed ones.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable, DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
#End Region

#Region "New"
    ''' <summary>
    ''' Form printers chosen by copy letter in PrintW2G; each is created again on every PrintW2G
    ''' call.
    ''' </summary>
    Public Property Printa As Object
    Public Property Printb As Object
    Public Property Printc As Object
    Public Property Printd As Object
    ''' <summary>
    ''' Copy 1 uses the same form class as copy D, and copy 2 uses the same class as copy C.
    ''' </summary>
    Public Property Print1 As Object
    Public Property Print2 As Object

    Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Sub New()
    End Sub

#End Region

#Region "IsValid"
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

#End Region


#Region "PopulateRecipients"
    ''' <summary>
    ''' Binds the top list box to W-2G records not yet printed and the bottom one to records already
    ''' printed, for filer id, both limited to corrected or uncorrected records. The search text
    ''' filters only one list, chosen by searchtop. The return value is the empty string, and any
    ''' error is shown in a message box.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As System.Windows.Forms.ListBox, ByRef lstbottom As ListBox, ByRef taxform As String,
                     ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String


        Dim detailRecord As String = String.Empty
        Try


            Dim commandText As String, strJoin As String, strTable As String
            Dim strCorrected As String = "", strIsEfile As String = "", strOrderBy As String = String.Empty


            ' Text placed between the recipient name and the ClientId in the display string.
            strJoin = PrintTaxForms.ExtraSpaces
            ' "Select Sort Option" and "TIN" both order by TaxId. Any value not listed leaves
            ' strOrderBy empty, so the rows come back in database order.
            If sorting = "Select Sort Option" Then
                strOrderBy = " ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                strOrderBy = " ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                strOrderBy = " ORDER BY bus.PersNameFirst"
            End If

            If sorting = "Last Name" Then
                strOrderBy = " ORDER BY bus.PersNameLast"
            End If

            If sorting = "Company Name" Then
                strOrderBy = " ORDER BY bus.EntityName2"
            End If

            strTable = "IrsFormDataW2g"
            If strTable = String.Empty Then Exit Try

            ' Display text is TaxId, last, first and middle name, company name, the joiner and
            ' ClientId. IfNull keeps a missing name part from making the whole concatenation null.
            commandText = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " &
                                 " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & strJoin & "' || " & strTable & ".ClientId as TaxIdAndEntityName " &
                                 " From BusinessEntity bus, Recipient recip, " & strTable & " where recip.RecipientEntityId = bus.Id And " &
                                 strTable & ".RecipientId = recip.Id " &
                                 " And " & strTable & ".IsPrinted = 0 and recip.FilerId = " & id

            If isCorrected = True Then
                strCorrected = " And " & strTable & ".IsCorrected = 1 "
            Else
                strCorrected = " And " & strTable & ".IsCorrected = 0 "
            End If

            ' A value of 2 means both e-filed and non-e-filed records; any other value must equal
            ' IsEfile. The ORDER BY is kept inside strIsEfile so that it lands at the very end of
            ' the SQL.
            If isEfiled <> 2 Then
                strIsEfile = " And " & strTable & ".IsEfile = " & isEfiled & " " & strOrderBy
            Else
                strIsEfile = strOrderBy
            End If

            commandText = commandText & strCorrected & strIsEfile

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(commandText)

            'decrypt the TaxIdAndEntityName
            For Each row As Integer In Enumerable.Range(0, DtNotPrintRecipients.Rows.Count)
                ' The first 24 characters, which come from bus.TaxId at the start of the display
                ' string, are taken as the cipher text.
                Dim cryptText As String = DtNotPrintRecipients.Rows(row)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim dctext As Object = DataEncryption.Decrypt(cryptText)
                ' Swaps the decrypted TIN in place of the cipher text, then collapses the double
                ' spaces left by empty name parts, so "123 - Doe  John" becomes "123 - Doe John".
                DtNotPrintRecipients.Rows(row)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(row)("TaxIdAndEntityName").ToString.Replace(cryptText, dctext).Replace("  ", " ")
            Next

            ' Both result tables go into one DataSet, so the printed list later reads Tables(1).
            Dim ds As New DataSet
            ds.Tables.Add(DtNotPrintRecipients)

            Dim recipientsPrintingBindingSource As New BindingSource()
            recipientsPrintingBindingSource.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = recipientsPrintingBindingSource
            ' Clears the selection the binding would otherwise give to the first row.
            lstTop.SelectedIndex = -1

            ' The placeholder text counts as no search. Single quotes are doubled so the Like
            ' filter expression still parses, for example O'Neil becomes O''Neil.
            If searchtext <> "Search for Recipient" Then

                If searchtop = True Then
                    recipientsPrintingBindingSource.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    recipientsPrintingBindingSource.RemoveFilter()
                End If

            Else recipientsPrintingBindingSource.RemoveFilter()
            End If

            ' The SQL orders by the stored, encrypted TaxId, so for TIN order the list is sorted
            ' again on the decrypted display text.
            If sorting = "TIN" Then
                recipientsPrintingBindingSource.Sort = "TaxIdAndEntityName ASC"
            End If

            'Load Printed Recipients
            commandText = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " &
                          " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & strJoin & "' || " & strTable & ".ClientId as TaxIdAndEntityName " &
                          " From BusinessEntity bus, Recipient recip, " & strTable & " where recip.RecipientEntityId = bus.Id And  " &
                          strTable & ".RecipientId = recip.Id " &
                          " And " & strTable & ".IsPrinted = 1 and recip.FilerId = " & id

            ' Same query and same filters as the top list, but for records with IsPrinted = 1, so
            ' a record shows in only one of the two lists.
            If isCorrected = True Then
                strCorrected = " And " & strTable & ".IsCorrected = 1 "
            Else
                strCorrected = " And " & strTable & ".IsCorrected = 0 "
            End If

            If isEfiled <> 2 Then
                strIsEfile = " And " & strTable & ".IsEfile = " & isEfiled & " " & strOrderBy
            Else
                strIsEfile = strOrderBy
            End If

            commandText = commandText & strCorrected & strIsEfile

            DtPrintedRecipients = _currMdiHostVm.GetDetails(commandText)

            'decrypt the TaxIdAndEntityName
            For Each row As Integer In Enumerable.Range(0, DtPrintedRecipients.Rows.Count)
                Dim cryptText As String = DtPrintedRecipients.Rows(row)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim dctext As Object = DataEncryption.Decrypt(cryptText)
                DtPrintedRecipients.Rows(row)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(row)("TaxIdAndEntityName").ToString.Replace(cryptText, dctext).Replace("  ", " ")
            Next

            ds.Tables.Add(DtPrintedRecipients)

            Dim recipientsWithoutPrintingBindingSource As New BindingSource()
            recipientsWithoutPrintingBindingSource.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = recipientsWithoutPrintingBindingSource
            lstbottom.SelectedIndex = -1

            ' Mirror of the top-list search: the filter goes here only when searchtop is False.
            If searchtext <> "Search for Recipient" Then

                If searchtop = False Then
                    recipientsWithoutPrintingBindingSource.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    recipientsWithoutPrintingBindingSource.RemoveFilter()
                End If
            Else recipientsWithoutPrintingBindingSource.RemoveFilter()
            End If

            If sorting = "TIN" Then
                recipientsWithoutPrintingBindingSource.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' detailRecord is never reassigned, so callers get the empty string; the useful output is
        ' the two bound list boxes.
        Return detailRecord
    End Function

#End Region


#Region " Set Print W2G "
    ''' <summary>
    ''' Marks the W-2G record for recipient id and client trans as printed, which moves it to the
    ''' bottom list on the next populate. It always returns the empty string and shows errors in a
    ''' message box.
    ''' </summary>
    Public Function SetPrintedW2G(ByRef id As String,
                                     ByRef trans As String
                                     ) As String

        Try
            'Update IrsFormData Form Table To Printed
            Dim strCommand As String = "UPDATE IrsFormDataW2g SET IsPrinted = 1 "
            strCommand += "WHERE RecipientId = " & id & " And ClientId = " & trans

            _currMdiHostVm.UpdateDetails(strCommand)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reverse of SetPrintedW2G: sets IsPrinted to 0 for the same recipient and client pair, which
    ''' returns the record to the top list.
    ''' </summary>
    Public Function SetNotPrintedW2G(ByRef id As String,
                                     ByRef trans As String
                                     ) As String

        Try

            'Update IrsFormData Form Table To Not Printed
            Dim strCommand As String = "UPDATE IrsFormDataW2g SET IsPrinted = 0 "
            strCommand += "WHERE RecipientId = " & id & " And ClientId = " & trans

            _currMdiHostVm.UpdateDetails(strCommand)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

#End Region

#Region " Prepare W2G Print "
    ''' <summary>
    ''' Loads the view rows for one payer, payee and client, decrypts the two TIN columns and merges
    ''' them into the shared Dt. Calling it once per selected recipient builds the batch that
    ''' PrintW2G prints.
    ''' </summary>
    Public Sub PrepareW2G(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim Zip As String

        Try

            Dim strCommand As String = "select * from viewFormW2gPerRecipientPerFiler "
            ' transId is quoted as text here, while payerId and payeeId are placed in the SQL
            ' unquoted, as numbers.
            strCommand += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & transId & "'"

            DtListbox = _currMdiHostVm.GetDetails(strCommand)

            For i As Integer = 0 To DtListbox.Rows.Count - 1
                ' TINs are stored encrypted, so they are decrypted before the rows reach the
                ' shared table.
                DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)

                ' A zip whose first two characters are "CA" marks a Canadian address, and the
                ' state text is then mapped through ValidCanadaProvince.
                Zip = DtListbox.Rows(i)("RecZip").ToString
                If Not String.IsNullOrEmpty(Zip.Trim) Then
                    Zip = StringUtil.GetLeft(Zip, 2)
                    ' Canadian Province check
                    If Zip = "CA" Then
                        Dim recipientState = DtListbox.Rows(i)("RecState").ToString
                        DtListbox.Rows(i)("RecState") = BaseIrsFormVm.ValidCanadaProvince(recipientState)
                    End If
                End If


            Next

            ' Merge appends the rows to the rows Dt already holds instead of replacing them.
            Dt.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Masks every R_SSN in Dt so that only the last four digits show. For an 11-character value
    ''' such as "123-45-6789" the result is "***-**-6789", and for a 10-character value such as
    ''' "12-3456789" it is "**-***6789". An all-zero prefix ("000" or "00") or any other length
    ''' leaves an empty string. Errors end the loop without a message.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim value As String
        Dim tin As String = String.Empty
        Try
            For i As Integer = 0 To Dt.Rows.Count - 1

                value = Dt.Rows(i)("R_SSN").ToString
                tin = String.Empty

                If Len(value) = 11 Then
                    If Not value.Substring(0, 3) = "000" Then
                        tin = "***-**-" & StringUtil.GetRight(value, 4)
                    End If
                ElseIf Len(value) = 10 Then
                    If Not value.Substring(0, 2) = "00" Then
                        tin = "**-***" & StringUtil.GetRight(value, 4)
                    End If
                End If
                Dt.Rows(i)("R_SSN") = tin
            Next

        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Adds the rows for one payer, payee and client to Dt2 for the later PrintTotal summary. The
    ''' client id "99" is the totals marker and fetches nothing.
    ''' </summary>
    Public Sub CombinedW2G(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId = "99" Then Exit Try

            Dim strQuery As String

            strQuery = "select * from viewFormW2gPerRecipientPerFiler "
            strQuery += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & transId & "'"

            DtWorking = _currMdiHostVm.GetDetails(strQuery)


            Dt2.Merge(DtWorking)

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Runs only when rows were collected and transid is the "99" totals marker. It appends to Dt
    ''' one void row that holds the payer name, the winner count and the column sums.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If (Dt2.Rows.Count = 0) Then Exit Sub

        If Not (transid = "99") Then Exit Sub

        ' The sums are computed on a copy; the Finally block clears Dt2, so the next batch starts
        ' empty even after an error.
        Dim dt3 As DataTable = Dt2.Copy
        Try

            ''/* Information to aid in completion  */
            Dim PayerName As String = dt3.Rows(0).Item("P_NAME").ToString & " " & dt3.Rows(0).Item("P_NAME2").ToString

            ' The winner count is the number of collected rows. For example, three CombinedW2G
            ' calls that each returned one row give "3".
            Dim NumberOfRecipients As String = dt3.Rows.Count.ToString

            ' Compute returns DBNull when every value is null, and DBNull.ToString is "", so the
            ' checks below leave such columns unset. For example, ReportWinnings of 1000, 2000 and
            ' 500 give "3500".
            Dim rw4 As String = dt3.Compute("SUM(ReportWinnings)", "").ToString 'Total of line 4 )
            Dim rw6 As String = dt3.Compute("SUM(FederalTax)", "").ToString 'Total of line 6)
            Dim rw8 As String = dt3.Compute("SUM(WagerWinnings)", "").ToString 'Total of line 8)
            Dim rw12 As String = dt3.Compute("SUM(StateWinnings)", "").ToString 'Total of line 12)
            Dim rw13 As String = dt3.Compute("SUM(StateTaxWithheld)", "").ToString 'Total of line 13)
            Dim rw14 As String = dt3.Compute("SUM(LocalWinnings)", "").ToString 'Total of line 14)
            Dim rw15 As String = dt3.Compute("SUM(LocalTaxWithheld)", "").ToString 'Total of line 15)

            Dim summaryrow = Dt.NewRow

            summaryrow("P_NAME") = PayerName.Trim
            summaryrow("P_NAME2") = String.Empty

            ' The recipient count is written into the first payer address line, with "recipients"
            ' replaced by "winners".
            summaryrow("P_ADDRLN1") = Replace(PrintTaxForms.NumberOfRecipients, "recipients", "winners") & " " & NumberOfRecipients
            summaryrow("Phone") = ""

            If Not rw4 = "" Then summaryrow("ReportWinnings") = rw4
            If Not rw6 = "" Then summaryrow("FederalTax") = rw6
            If Not rw8 = "" Then summaryrow("WagerWinnings") = rw8
            If Not rw12 = "" Then summaryrow("StateWinnings") = rw12
            If Not rw13 = "" Then summaryrow("StateTaxWithheld") = rw13
            If Not rw14 = "" Then summaryrow("LocalWinnings") = rw14
            If Not rw15 = "" Then summaryrow("LocalTaxWithheld") = rw15

            'summary form is a void form
            summaryrow("IsVoid") = True
            summaryrow("IsCorrected") = False
            'end of Totals section on first form
            Dt.Rows.Add(summaryrow)

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        Finally
            Dt2.Clear()
            dt3.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts an empty row at position 0 of Dt so the first form slot is left blank, either kept
    ''' or marked void by addPrint. Any other addPrint value leaves IsVoid unset.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef addPrint As String)

        Try
            Dim ct As Integer = 0
            Dim row = Dt.NewRow

            If addPrint = PrintTaxForms.TwoUpKeepPrint Then
                row("IsVoid") = False
            ElseIf addPrint = PrintTaxForms.TwoUpVoidPrint Then
                row("IsVoid") = True
            End If

            row("IsCorrected") = False

            Dt.Rows.InsertAt(row, ct)

            ' The 1 tells PrintW2G to put only the second default year field, because the first
            ' slot is used by the blank row.
            PrintTaxForms.PrintIndex = 1

        Catch ex As Exception
            Exit Sub
        End Try


    End Sub

#End Region

#Region " Print"
    ''' <summary>
    ''' Prints or views one copy of every row now in Dt. Dt is snapshotted into _dataset1 and
    ''' cleared first, so the next batch starts empty. output "View" writes a PDF to the temp folder
    ''' and opens it; any other output sends it to the printer. copy picks the form among A, B, C,
    ''' D, 1 and 2, and any other value produces nothing.
    ''' </summary>
    Public Sub PrintW2G(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String, ByRef year As Integer)
        ' A failed earlier print leaves stale rows, so this call only discards them and resets the
        ' flag.
        If BPrintError = True Then
            BPrintError = False
            DtListbox.Clear()
            Dt.Clear()
            Exit Sub
        End If
        year = 2

        Printa = New FireFormPDF.Forms2026.Print_5230_W2G_2026_OUTPUT
        Printb = New FireFormPDF.Forms2026.Print_5231_W2G_2026_OUTPUT
        Printc = New FireFormPDF.Forms2026.Print_5232_W2G_2026_OUTPUT
        Printd = New FireFormPDF.Forms2026.Print_5233_W2G_2026_OUTPUT
        Print1 = New FireFormPDF.Forms2026.Print_5233_W2G_2026_OUTPUT
        Print2 = New FireFormPDF.Forms2026.Print_5232_W2G_2026_OUTPUT

        Try

            _dataset1 = New DataSet()

            _dataset1.Tables.Clear()

            ' GetTaxData reads from _dataset1, so the copy must be taken before Dt is cleared
            ' below.
            Dim testDT As DataTable = Dt.Copy()
            _dataset1.Tables.Add(testDT)

            ' CInt throws on non-numeric margin text, and the outer Catch then reports the error
            ' and clears the tables.
            Dim leftOffset As Integer = CInt(leftright)
            Dim topOffset As Integer = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            Dim alldata As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)

            ' The margins become the offset for pre-printed stock. GetPrintType decides whether
            ' pre-printed or generated forms are used.
            Dim para As PrintParameters = New PrintParameters() With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Drawing.Point(leftOffset, topOffset),
                .PrePrintedSizeOffset = New Drawing.Point(0, 0)
            }

            ' With no blank leading row both year fields are filled; after PrintOnSecondForm only
            ' the second one is.
            If PrintTaxForms.PrintIndex = 0 Then
                para.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndex0, .Value = PrintTaxForms.GetYearFormat(year)})
                para.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndex1, .Value = PrintTaxForms.GetYearFormat(year)})
            Else
                para.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndex1, .Value = PrintTaxForms.GetYearFormat(year)})
            End If

            If output = "View" Then
                If copy = "A" Then
                    Dim FileName As String
                    Dim tmPath As String

                    Try

                        FileName = "W-2G_A.PDF"

                        ' FileExistIncrementer gives a path for the file in the temp folder; the
                        ' base name "W-2G_A.PDF" is fixed per copy.
                        tmPath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

                        Using ms As System.IO.Stream = Printa.PrintToPDF(alldata, para)

                            Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))

                                Threading.Thread.Sleep(500)
                                ' The PDF stream is rewound before copying, so the whole document
                                ' is written even if the stream position was left at its end.
                                ms.Seek(0, System.IO.SeekOrigin.Begin)
                                ms.CopyTo(FileStream)
                            End Using
                        End Using

                        ' Opens the saved PDF for the user. Errors in the view branch are shown
                        ' under the "Tax Form Viewing" caption and do not set BPrintError.
                        WebApiCall.OpenSite(tmPath)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try

                End If
                If copy = "B" Then

                    Dim FileName As String
                    Dim tmPath As String

                    Try

                        FileName = "W-2G_B.PDF"

                        tmPath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

                        Using ms As System.IO.Stream = Printb.PrintToPDF(alldata, para)

                            Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))

                                Threading.Thread.Sleep(500)
                                ms.Seek(0, System.IO.SeekOrigin.Begin)
                                ms.CopyTo(FileStream)
                            End Using
                        End Using

                        WebApiCall.OpenSite(tmPath)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "C" Then
                    Dim FileName As String
                    Dim tmPath As String

                    Try

                        FileName = "W-2G_C.PDF"

                        tmPath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

                        Using ms As System.IO.Stream = Printc.PrintToPDF(alldata, para)

                            Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))

                                Threading.Thread.Sleep(500)
                                ms.Seek(0, System.IO.SeekOrigin.Begin)
                                ms.CopyTo(FileStream)
                            End Using
                        End Using

                        WebApiCall.OpenSite(tmPath)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "D" Then
                    Dim FileName As String
                    Dim tmPath As String

                    Try

                        FileName = "W-2G_D.PDF"

                        tmPath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

                        Using ms As System.IO.Stream = Printd.PrintToPDF(alldata, para)

                            Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))

                                Threading.Thread.Sleep(500)
                                ms.Seek(0, System.IO.SeekOrigin.Begin)
                                ms.CopyTo(FileStream)
                            End Using
                        End Using

                        WebApiCall.OpenSite(tmPath)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "1" Then
                    Dim FileName As String
                    Dim tmPath As String

                    Try

                        FileName = "W-2G_1.PDF"

                        tmPath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

                        Using ms As System.IO.Stream = Print1.PrintToPDF(alldata, para)

                            Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))

                                Threading.Thread.Sleep(500)
                                ms.Seek(0, System.IO.SeekOrigin.Begin)
                                ms.CopyTo(FileStream)
                            End Using
                        End Using

                        WebApiCall.OpenSite(tmPath)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "2" Then
                    Dim FileName As String
                    Dim tmPath As String

                    Try

                        FileName = "W-2G_2.PDF"

                        tmPath = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

                        Using ms As System.IO.Stream = Print2.PrintToPDF(alldata, para)

                            Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))

                                Threading.Thread.Sleep(500)
                                ms.Seek(0, System.IO.SeekOrigin.Begin)
                                ms.CopyTo(FileStream)
                            End Using
                        End Using

                        WebApiCall.OpenSite(tmPath)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

            Else
                ' Printer output: each copy letter maps to the printer object of the same name,
                ' and every record goes to one Print call.
                If copy = "A" Then
                    Printa.Print(alldata, para)
                End If
                If copy = "B" Then
                    Printb.Print(alldata, para)
                End If
                If copy = "C" Then
                    Printc.Print(alldata, para)
                End If
                If copy = "D" Then
                    Printd.Print(alldata, para)
                End If

                If copy = "1" Then
                    Print1.Print(alldata, para)
                End If

                If copy = "2" Then
                    Print2.Print(alldata, para)
                End If
            End If

            MyMsg.FlushMemory()

        Catch ex As Exception
            ' Any failure while preparing or printing sets BPrintError and clears the tables, so a
            ' retry has to rebuild the batch.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try

    End Sub


    ''' <summary>
    ''' "Laser Generated" always gives generated output. Other options give generated output only
    ''' while PrintTaxForms.IsQAPrint is true, and pre-printed output otherwise.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As PrintParameters.PrintTypeEnum
        Dim isQAprint As Boolean
        Dim isTrue As Boolean = True
        If printOption = "Laser Generated" Then
            Return PrintParameters.PrintTypeEnum.Generated
        Else
            isQAprint = PrintTaxForms.IsQAPrint

            If isQAprint = isTrue Then
                Return PrintParameters.PrintTypeEnum.Generated
            Else
                Return PrintParameters.PrintTypeEnum.Preprinted
            End If
        End If

    End Function

    Private Shared Function GetFormKind() As PrintParameters.FormKindEnum

        Dim result2 As PrintParameters.FormKindEnum = PrintParameters.FormKindEnum.W2G

        Return result2

    End Function

    ''' <summary>
    ''' Turns the first numberOfForms rows of _dataset1 into W_2G form objects in row order. copy
    ''' changes only how the payer name and the address lines are placed.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)
        Dim response As New List(Of Object)()

        For i As Integer = 0 To numberOfForms - 1
            Dim w2g As New FireFormData.Forms2026.W_2G

            ' 2. Filer’s TIN
            ' 3. PAYERS' name, 
            ' 4. PAYERS' address, 
            ' 5. PAYERS' Telephone number, 
            ' 6. WINNERS' TIN, 
            ' 7. WINNERS' name1, 
            ' 8. WINNERS' address, 
            ' 9. VOID, 
            ' 10. CORRECTED, 
            ' 11. Reportable Winnings
            ' 12. Date Won (MM/DD/YYYY), 
            ' 13. Type of Wager, 
            ' 14. Federal income tax withheld 
            ' 15. Race
            ' 16. Winnings from Identical Wagers, 
            ' 17. Cashier, 
            ' 18. Window, 
            ' 19. 1st Id, 
            ' 20. 2nd Id, 
            ' 21. State, 
            ' 22. State ID no., '23. State’s name1', 
            ' 24. State winnings, 
            ' 25. State income tax withheld, 
            ' 26. Local winnings, 
            ' 27. Local income tax withheld


            Dim Paysforirname As String = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString
            ' FEDERALID holds the payer TIN, decrypted by PrepareW2G.
            Dim Paysname As String = _dataset1.Tables(0).Rows(i)("P_NAME").ToString
            Dim Paysname2 As String = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString
            Dim PaysAddress1 As String = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString
            Dim PaysAddress2 As String = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString
            Dim PaysCity As String = _dataset1.Tables(0).Rows(i)("FilerCity").ToString
            Dim PaysState As String = _dataset1.Tables(0).Rows(i)("FilerState").ToString
            Dim PayszipCode As String = _dataset1.Tables(0).Rows(i)("FilerZip").ToString

            ' The filer zip is expected to start with a four-character country prefix such as "US,
            ' ". For "US, 12345" the country becomes "US" and the zip " 12345", which is trimmed
            ' to "12345" later.
            Dim PaysCountry As String
            If Not String.IsNullOrEmpty(PayszipCode) Then
                PaysCountry = StringUtil.GetLeft(PayszipCode, 4)
                PaysCountry = Replace(PaysCountry, ", ", "")
                PayszipCode = PayszipCode.Remove(0, 4)
            Else
                PaysCountry = " "
            End If

            Dim Phone As String = _dataset1.Tables(0).Rows(i)("Phone").ToString

            ' R_SSN may already be masked by PrintLast4Ssn, since the value goes onto the form as
            ' it is.
            Dim Recipientsirnameforssn As String = _dataset1.Tables(0).Rows(i)("R_SSN").ToString
            Dim Recirname1 As String = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString
            Dim Recirname2 As String = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString
            Dim Reclastname As String = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString
            Dim RecSuffix As String = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString
            ' Empty name parts leave double spaces here; only the outer spaces are trimmed when
            ' the name is placed.
            Dim Recipientsname As String = Recirname1.Trim & " " & Recirname2.Trim & " " & Reclastname.Trim & " " & RecSuffix.Trim
            Dim Recsecondname As String = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString
            Dim RecAddress1 As String = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString
            Dim RecAddress2 As String = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString
            Dim RecCity As String = _dataset1.Tables(0).Rows(i)("RecCity").ToString
            Dim RecState As String = _dataset1.Tables(0).Rows(i)("RecState").ToString
            Dim RecZip As String = _dataset1.Tables(0).Rows(i)("RecZip").ToString
            Dim RecCountry As String
            ' Same four-character country prefix split as for the payer, but the country code is
            ' also checked through ValidCountryCode.
            If Not String.IsNullOrEmpty(RecZip.Trim) Then
                RecCountry = StringUtil.GetLeft(RecZip, 4)
                RecCountry = Replace(RecCountry, ", ", "")
                RecCountry = BaseIrsFormVm.ValidCountryCode(RecCountry)
                RecZip = RecZip.Remove(0, 4)
            Else
                RecCountry = " "
            End If

            ' The flags are read as text and converted to Boolean, so the summary row's True or
            ' False values pass through unchanged.
            Dim isVoid As Boolean = _dataset1.Tables(0).Rows(i)("IsVoid").ToString
            Dim isCorrected As Boolean = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString

            Dim ReportWinnings As String = _dataset1.Tables(0).Rows(i)("ReportWinnings").ToString
            Dim DateWon As String = _dataset1.Tables(0).Rows(i)("DateWon").ToString
            Dim WagerType As String = _dataset1.Tables(0).Rows(i)("WagerType").ToString
            Dim FederalTax As String = _dataset1.Tables(0).Rows(i)("FederalTax").ToString
            Dim Transaction As String = _dataset1.Tables(0).Rows(i)("TransactionName").ToString
            Dim Race As String = _dataset1.Tables(0).Rows(i)("RaceName").ToString
            Dim WagerWinnings As String = _dataset1.Tables(0).Rows(i)("WagerWinnings").ToString
            Dim CashierNumber As String = _dataset1.Tables(0).Rows(i)("CashierNumber").ToString
            Dim WindowNumber As String = _dataset1.Tables(0).Rows(i)("WindowNumber").ToString
            Dim FirstId As String = _dataset1.Tables(0).Rows(i)("FirstId").ToString
            Dim SecondId As String = _dataset1.Tables(0).Rows(i)("SecondId").ToString
            Dim StateName As String = _dataset1.Tables(0).Rows(i)("StateName").ToString
            Dim StateId As String = _dataset1.Tables(0).Rows(i)("StateId").ToString
            Dim StateWinnings As String = _dataset1.Tables(0).Rows(i)("StateWinnings").ToString
            Dim StateTaxWithheld As String = _dataset1.Tables(0).Rows(i)("StateTaxWithheld").ToString
            Dim LocalWinnings As String = _dataset1.Tables(0).Rows(i)("LocalWinnings").ToString
            Dim LocalTaxWithheld As String = _dataset1.Tables(0).Rows(i)("LocalTaxWithheld").ToString
            Dim LocalName As String = _dataset1.Tables(0).Rows(i)("LocalName").ToString

            w2g.PAYERS_TIN_ = Paysforirname
            ' Copy B shows the payer's full two-part name. Other copies show one name part, picked
            ' by TIN length: the second name when the TIN has 10 characters.
            If copy = "B" Then
                w2g.PAYERS_name1_ = (Paysname & " " & Paysname2).Trim
            ElseIf Paysforirname.Length = 10 Then
                ' Don't show the EIN
                w2g.PAYERS_name1_ = Paysname2.Trim
            Else
                ' Don't show the EIN
                w2g.PAYERS_name1_ = Paysname.Trim
            End If
            ' Copy A fills both payer address lines. Other copies put a single line into the
            ' second slot and use both slots only when there is a second line.
            If copy = "A" Then
                w2g.PAYERS_street_address1_ = PaysAddress1.Trim
                w2g.PAYERS_street_address2_ = PaysAddress2.Trim
            Else
                If String.IsNullOrEmpty(PaysAddress2.Trim) Then
                    w2g.PAYERS_street_address2_ = PaysAddress1.Trim
                Else
                    w2g.PAYERS_street_address1_ = PaysAddress1.Trim
                    w2g.PAYERS_street_address2_ = PaysAddress2.Trim
                End If
            End If
            w2g.PAYERS_city_ = PaysCity.Trim
            w2g.PAYERS_State_ = PaysState.Trim
            w2g.PAYERS_Country_ = PaysCountry.Trim
            w2g.PAYERS_ZIP_ = PayszipCode.Trim
            w2g.PAYERS_Telephone_number_ = Phone

            w2g.Winners_TIN_ = Recipientsirnameforssn
            ' With no second winner name, the full name goes into the second name slot, which
            ' matches the single-line address placement below.
            If String.IsNullOrEmpty(Recsecondname.Trim) Then
                w2g.WINNERS_name2_ = Recipientsname.Trim
            Else
                w2g.WINNERS_name1_ = Recipientsname.Trim
                w2g.WINNERS_name2_ = Recsecondname.Trim
            End If
            If copy = "A" Then
                w2g.WINNERS_street_address1_ = RecAddress1.Trim
                w2g.WINNERS_street_address2_ = RecAddress2.Trim
            Else
                If String.IsNullOrEmpty(RecAddress2.Trim) Then
                    w2g.WINNERS_street_address2_ = RecAddress1.Trim
                Else
                    w2g.WINNERS_street_address1_ = RecAddress1.Trim
                    w2g.WINNERS_street_address2_ = RecAddress2.Trim
                End If
            End If
            w2g.WINNERS_City_ = RecCity.Trim
            w2g.WINNERS_State_ = RecState.Trim
            w2g.WINNERS_Country_ = RecCountry.Trim
            w2g.WINNERS_ZIP_ = RecZip.Trim
            w2g.VOID_ = isVoid
            w2g.CORRECTED_ = isCorrected

            ' Money fields are set only when present, so an empty value leaves the box blank
            ' instead of showing zero.
            If Not String.IsNullOrEmpty(ReportWinnings) Then
                w2g.Reportable_winnings_ = PrintTaxForms.GetNumber(ReportWinnings)
            End If

            If Not String.IsNullOrEmpty(DateWon) Then
                ' CDate uses the current culture to read the stored date text.
                w2g.Date_won_ = CDate(DateWon)
            End If

            If Not String.IsNullOrEmpty(WagerType) Then
                w2g.Type_of_wager_ = GetWagerTypeDesc(WagerType)
            End If

            If Not String.IsNullOrEmpty(FederalTax) Then
                w2g.Federal_income_tax_withheld_ = PrintTaxForms.GetNumber(FederalTax)
            End If

            If Not String.IsNullOrEmpty(Transaction) Then
                w2g.Transaction_ = Transaction
            End If

            If Not String.IsNullOrEmpty(Race) Then
                w2g.Race_ = Race
            End If

            If Not String.IsNullOrEmpty(WagerWinnings) Then
                w2g.Winnings_identical_wagers_ = PrintTaxForms.GetNumber(WagerWinnings)
            End If
            If Not String.IsNullOrEmpty(CashierNumber) Then
                w2g.Cashier_ = CashierNumber
            End If
            If Not String.IsNullOrEmpty(WindowNumber) Then
                w2g.Window_ = WindowNumber
            End If
            If Not String.IsNullOrEmpty(FirstId) Then
                w2g.First_ID_ = FirstId
            End If
            If Not String.IsNullOrEmpty(SecondId) Then
                w2g.Second_ID_ = SecondId
            End If
            ' State name and state id are set even when empty, unlike the other optional boxes.
            w2g.State_ = StateName
            w2g.State_identification_no_ = StateId

            If Not String.IsNullOrEmpty(StateWinnings) Then
                w2g.State_winnings_ = PrintTaxForms.GetNumber(StateWinnings)
            End If

            If Not String.IsNullOrEmpty(StateTaxWithheld) Then
                w2g.State_income_tax_withheld_ = PrintTaxForms.GetNumber(StateTaxWithheld)
            End If

            If Not String.IsNullOrEmpty(LocalWinnings) Then
                w2g.Local_winnings_ = PrintTaxForms.GetNumber(LocalWinnings)
            End If

            If Not String.IsNullOrEmpty(LocalTaxWithheld) Then
                w2g.Local_income_tax_withheld_ = PrintTaxForms.GetNumber(LocalTaxWithheld)
            End If

            If Not String.IsNullOrEmpty(LocalName) Then
                w2g.Name_of_Locality_ = LocalName
            End If


            response.Add(w2g)


            MyMsg.FlushMemory()
        Next

        Return response
    End Function

    ''' <summary>
    ''' Maps the stored wager code "1" to "9" to its printed description, for example "5" gives
    ''' "Keno". Any other code returns the empty string.
    ''' </summary>
    Private Function GetWagerTypeDesc(ByRef wagertype As String) As String

        Dim result As String = String.Empty

        If wagertype = "1" Then
            result = "Horse racing"
        End If

        If wagertype = "2" Then
            result = "Dog racing"
        End If

        If wagertype = "3" Then
            result = "Jai-Alai"
        End If

        If wagertype = "4" Then
            result = "State-conducted lottery"
        End If

        If wagertype = "5" Then
            result = "Keno"
        End If

        If wagertype = "6" Then
            result = "Bingo"
        End If

        If wagertype = "7" Then
            result = "Slot machines"
        End If

        If wagertype = "8" Then
            result = "Poker winnings"
        End If

        If wagertype = "9" Then
            result = "Other winnings"
        End If

        Return result

    End Function

#End Region

#Region "W2GInstructions"
    ''' <summary>
    ''' Writes the instruction backer as a PDF to the temp folder and opens it, always as generated
    ''' output. Only copy "C" produces a file.
    ''' </summary>
    Public Sub PrintW2GInstructions(ByRef output As String, ByRef copy As String)
        Dim FileName As String = "W2gInstruction.PDF"

        Dim data As List(Of Object) = GetInstructions(1)

        Dim para As PrintParameters = New PrintParameters()
        para.PrintType = GetPrintType("Laser Generated")
        para.FormKind = GetFormKind()
        Dim tmPath As String = PrintTaxForms.FileExistIncrementer(System.IO.Path.Combine(BaseVm.TempFolderPath, FileName))

        If copy = "C" Then
            Dim ip As New FireFormPDF.Forms2026.Print_5232_W2G_2026_Backer()
            Using ms As System.IO.Stream = ip.PrintToPDF(data, para)
                Using FileStream As System.IO.FileStream = System.IO.File.Create(System.IO.Path.Combine(BaseVm.TempFolderPath, tmPath))
                    ms.Seek(0, System.IO.SeekOrigin.Begin)
                    ms.CopyTo(FileStream)
                End Using
            End Using

            WebApiCall.OpenSite(tmPath)
        End If
    End Sub

    ''' <summary>
    ''' Builds numberOfForms blank W_2G objects marked void, which serve as data for the instruction
    ''' backer page.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
        Dim response As New List(Of Object)()


        For k As Integer = 0 To numberOfForms - 1
            Dim vData As New FireFormData.Forms2026.W_2G

            vData.VOID_ = True

            response.Add(vData)
        Next

        Return response
    End Function

#End Region

End Class
