' Collects 1098 form data for one print run and sends it to a Crystal Reports printer job.
' PopulateRecipientsForPrinting fills two list boxes with one filer's unprinted and printed
' recipients, and SetPrinted1098/SetNotPrinted1098 move a recipient between them. Prepare1098
' appends one recipient's rows, with identifiers decrypted, to the shared Dt, and PrintLast4Ssn
' can mask them. Combined1098 gathers rows in Dt2 until PrintTotal, called with "99", turns them
' into one summary row in Dt. Either print method binds Dt to the report, prints, then clears Dt,
' so rows build up only between prints.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports LanraNix.Utilities
Public Class PrintTax1098
    Inherits _BaseVM

    ''' <summary>
    ''' Shared, so every instance adds to the same table. Its columns come from the first Merge in
    ''' Prepare1098, and the NewRow calls in PrintTotal and PrintOnSecondForm need those columns.
    ''' Clear keeps them.
    ''' </summary>
    Public Shared Dt As New DataTable
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    Protected DtWorking As DataTable = New DataTable
    ''' <summary>
    ''' Holds the rows from Combined1098 until PrintTotal totals them and clears the table.
    ''' </summary>
    Protected Dt2 As DataTable = New DataTable
    Protected DtListbox As DataTable = New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Every query and update goes through _currMdiHostVm, and only this constructor sets it.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty dictionary, so this view model never reports a validation error.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Returns a message when no filers exist and an empty string on success. Filers is cleared
    ''' first, so repeated calls don't add duplicates.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = From f In _Context.Filers Select f.Id

        Filers.Clear()
        If filerIds.Any = False Then Return "There are no filers/payers"
        For Each id As Integer In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, id))
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only id, the list boxes, sorting, searchtext, isCorrected, isEfiled and searchtop affect the
    ''' result. taxform is not read.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, _
                                                  ByRef lstbottom As ListBox, ByRef taxform As String, _
                                                   ByRef sorting As String, _
                                                  ByVal searchtext As String, ByRef isCorrected As Boolean, _
                                                  ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try

            Dim Sql As String
            Dim tempstr As String
            Dim formTable As String = String.Empty
            Dim orderby As String = String.Empty

            ' The 100 spaces go between the name parts and ClientId, which keeps ClientId at the
            ' end of each display string, well apart from the name.
            tempstr = New String(" "c, 100)

            ' The default "Select Sort Option" sorts like "TIN". Any other sorting value leaves
            ' orderby empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then orderby = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then orderby = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then orderby = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then orderby = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then orderby = "ORDER BY bus.EntityName2"

            formTable = "IrsFormData1098"

            If formTable = String.Empty Then Exit Function

            Sql = "Select recip.Id as Id, " & _
                    "bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & tempstr & "' || " & _
                    formTable & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id " & _
                    "And " & formTable & ".RecipientId = recip.Id  " & _
                    "And " & formTable & ".IsPrinted = 0 and recip.FilerId = " & id

            ' When isCorrected is False no IsCorrected filter is added, so both corrected and
            ' uncorrected rows come back.
            If isCorrected Then Sql = Sql & " And " & formTable & ".IsCorrected = 1 "

            ' An isEfiled of 2 means no e-file filter. Any other value must equal IsEfile. For
            ' example, 0 keeps only rows with IsEfile = 0.
            If isEfiled <> 2 Then
                Sql = Sql & " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
            Else
                Sql = Sql & " " & orderby
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(Sql)

            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The first 24 characters of the display string are taken as the stored TaxId, and
                ' that exact substring is replaced with its decrypted text.
                Dim encryptedTaxId As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(encryptedTaxId, decryptedTaxId)
            Next

            Dim ds As New DataSet
            ' Each call gets new tables from GetDetails, so they can join this new DataSet. The
            ' unprinted table becomes Tables(0) and the printed one Tables(1).
            ds.Tables.Add(DtNotPrintRecipients)

            Dim bs As New BindingSource()

            bs.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Clearing the selection stops the list from starting with its first recipient
            ' selected.
            lstTop.SelectedIndex = -1

            ' The placeholder text means no search. searchtop chooses which list gets the filter.
            ' Single quotes are doubled so the text can sit inside the filter literal, and the
            ' surrounding % signs make it a substring match.
            If searchtext <> "Search for Recipient" AndAlso searchtop Then
                bs.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
            Else
                bs.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                ' SQL ordered on the stored TaxId, not the decrypted text, so for "TIN" and the
                ' default the bound list is re-sorted on the decrypted display string.
                bs.Sort = "TaxIdAndEntityName ASC"
            End If

            'printed

            Sql = "Select recip.Id as Id, " & _
                   "bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & tempstr & "' || " & _
                   formTable & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id " & _
                   "And  " & formTable & ".RecipientId = recip.Id  " & _
                   "And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & id

            If isCorrected Then Sql = Sql & " And " & formTable & ".IsCorrected = 1 "

            If isEfiled <> 2 Then
                Sql = Sql & " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
            Else
                Sql = Sql & " " & orderby
            End If

            ' Same query as the unprinted list except IsPrinted = 1. The filters and ordering are
            ' applied the same way.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(Sql)

            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encryptedTaxId As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(encryptedTaxId, decryptedTaxId)
            Next

            ds.Tables.Add(DtPrintedRecipients)

            Dim bs1 As New BindingSource()

            bs1.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs1
            lstbottom.SelectedIndex = -1

            ' This is the reverse of the top list's test, so a search filters only one list at a
            ' time.
            If searchtext <> "Search for Recipient" AndAlso Not searchtop Then
                bs1.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
            Else
                bs1.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bs1.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks the 1098 row for one recipient and ClientId pair as printed, which moves it from the
    ''' top list to the bottom list the next time the lists are filled.
    ''' </summary>
    Public Function SetPrinted1098(ByRef id As String, ByRef trans As String) As String
        Try

            Dim sqlFormat As String = "UPDATE IrsFormData1098 " & _
                                      "SET IsPrinted = 1 "

            ' CLng throws on a non-numeric id or trans. No row changes and the Catch shows the
            ' error.
            Dim crit As String = "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)

            sqlFormat += crit

            _currMdiHostVm.UpdateDetails(sqlFormat)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Undoes SetPrinted1098 for the same recipient and ClientId pair.
    ''' </summary>
    Public Function SetNotPrinted1098(ByRef id As String, ByRef trans As String) As String
        Try

            Dim sqlFormat As String = "UPDATE IrsFormData1098 " & _
                                      "SET IsPrinted = 0 "

            ' CLng throws on a non-numeric id or trans. No row changes and the Catch shows the
            ' error.
            Dim crit As String = "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)

            sqlFormat += crit

            _currMdiHostVm.UpdateDetails(sqlFormat)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CLng makes a non-numeric payer or payee id throw, and the Catch shows the message. transId
    ''' is compared as text with its quotes doubled.
    ''' </summary>
    Public Sub Prepare1098(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim Sql As String
        Try
            Sql = "select * from vwTEMP_IrsForm1098PerRecipientPerFiler "
            Sql = Sql & "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) & " AND ID_CLIENT = '" & transId.Replace("'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(Sql)
            For i = 0 To DtListbox.Rows.Count - 1
                ' R_SSN and FEDERALID come back encrypted, so they are replaced in place before
                ' the rows join Dt.
                DtListbox.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("R_SSN").ToString)
                DtListbox.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("FEDERALID").ToString)
            Next
            ' Merge appends these rows to the shared Dt. On the first call it also copies the
            ' view's columns into Dt.
            Dt.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Run after Prepare1098 and before printing, since it rewrites Dt. An 11-character value not
    ''' starting with "000", such as "123-45-6789", becomes "***-**-6789". Every other value is
    ''' written back unchanged. An exception ends the loop silently.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim Ssn As String
        Dim newSSN As String
        Try
            For i = 0 To Dt.Rows.Count - 1
                Ssn = Dt.Rows(i)("R_SSN").ToString
                newSSN = Ssn
                If Len(Ssn) = 11 _
                 AndAlso Ssn.Substring(0, 3) <> "000" Then
                    newSSN = "***-**-" & StringUtil.GetRight(Ssn, 4)
                ElseIf Len(Ssn) = 10 _
                AndAlso Ssn.Substring(0, 2) <> "00" Then
                    newSSN = Ssn
                End If
                Dt.Rows(i)("R_SSN") = newSSN
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A transId of "99" adds nothing here. It is the value PrintTotal expects to trigger the
    ''' summary.
    ''' </summary>
    Public Sub Combined1098(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim Sql As String
        Try
            If transId <> "99" Then

                Sql = "select * from vwTEMP_IrsForm1098PerRecipientPerFiler "
                Sql = Sql & "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) & " AND ID_CLIENT = '" & transId.Replace("'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(Sql)
                Dt2.Merge(DtWorking)
            End If
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early, leaving Dt2 to keep collecting, when nothing has been gathered or transid
    ''' isn't "99". Only the Try path clears Dt2.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If Dt2.Rows.Count = 0 Then Exit Sub

        If transid <> "99" Then Exit Sub

        For i = 0 To Dt2.Rows.Count - 1
            ' A missing mortgage count is treated as 1, so the sum counts those rows as one each.
            ' For example, rows with 2, null and null add up to 4.
            If IsDBNull(Dt2.Rows(i)("NumberMortgage")) = True Then
                Dt2.Rows(i)("NumberMortgage") = 1
            End If
        Next

        Dim Dt3 As DataTable = Dt2.Copy()
        Try
            Dim IsVoid As Boolean = True
            Dim fc As String = "Total number of borrowers "
            Dim ttotal As String
            Dim pname As String
            pname = Dt3.Rows(0)("P_NAME").ToString

            ' Phone holds the row count, and FilerCity holds the borrowers label. The summary row
            ' repurposes those two columns to carry its text.
            ttotal = Dt3.Rows.Count.ToString
            Dim interest As String = Dt3.Compute("SUM(INTEREST)", "").ToString
            Dim OutstandingMortgage As String = Dt3.Compute("SUM(OutstandingMortgage)", "").ToString
            Dim overpaid As String = Dt3.Compute("SUM(OVERPAID)", "").ToString
            Dim insurance As String = Dt3.Compute("SUM(INSURANCE)", "").ToString
            Dim pointpaid As String = Dt3.Compute("SUM(POINTPAID)", "").ToString
            Dim NumberMortgage As String = Dt3.Compute("SUM(NumberMortgage)", "").ToString

            Dim r As DataRow = Dt.NewRow()

            r("P_NAME") = pname
            r("P_NAME2") = String.Empty

            r("FilerCity") = fc
            r("Phone") = ttotal

            ' Compute returns DBNull when a column has no values, which ToString turns into "".
            ' The field is then left unset instead of being given an empty string.
            If interest <> "" Then
                r("INTEREST") = interest
            End If
            If OutstandingMortgage <> "" Then
                r("OutstandingMortgage") = OutstandingMortgage

            End If
            If overpaid <> "" Then
                r("OVERPAID") = overpaid
            End If
            If insurance <> "" Then
                r("INSURANCE") = insurance
            End If
            If pointpaid <> "" Then
                r("POINTPAID") = pointpaid
            End If
            If NumberMortgage <> "" Then
                r("NumberMortgage") = NumberMortgage
            End If

            r("IsVoid") = IsVoid
            Dt.Rows.Add(r)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Clearing in Finally means the next group starts empty even if building the summary
            ' row failed.
            Dt2.Clear()
            Dt3.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an empty row marked void at index 0, so it comes before all recipient rows in the
    ''' report. payerid is not used.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        'add summary page

        Try
            Dim IsVoid As Boolean = True
            Dim index As Integer = 0

            Dim r As DataRow = Dt.NewRow()
            r("IsVoid") = IsVoid
            Dt.Rows.InsertAt(r, index)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Margins arrive as text. CInt throws on non-numeric input, and the Catch runs the cleanup and
    ''' shows the message. The top and bottom margins set the heights of the group header and footer
    ''' sections, and leftright sets only the left page margin.
    ''' </summary>
    Public Sub Print1098Preprinted(ByRef cr As ReportDocument, ByRef topmargin As String,
                                                  ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim sectionc As CrystalDecisions.CrystalReports.Engine.Section
            Dim sectionf As CrystalDecisions.CrystalReports.Engine.Section
            Dim tmargins As CrystalDecisions.Shared.PageMargins

            tmargins = cr.PrintOptions.PageMargins()
            sectionc = cr.ReportDefinition.Sections("GroupHeaderSection1")
            sectionf = cr.ReportDefinition.Sections("GroupFooterSection1")
            sectionc.Height = CInt(topmargin)
            sectionf.Height = CInt(bottommargin)
            tmargins.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(tmargins)

            _dataset1 = New DataSet

            _dataset1.Tables.Clear()

            ' Dt is shared and a DataTable can belong to only one DataSet, so it must be removed
            ' again after printing. Otherwise the next print's Add would throw.
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Pages 0 to 0 print all pages, as on the laser path.
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            ' Clearing Dt and DtListbox empties the batch, so the next print starts with no rows.
            ' Columns stay.
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            ' The report is closed and disposed on both paths, so the caller cannot reuse cr after
            ' this call.
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as Print1098Preprinted without the margin and section changes. The report layout
    ''' is used as it is.
    ''' </summary>
    Public Sub Print1098LaserGenerated(ByRef cr As ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet

            _dataset1.Tables.Clear()

            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' The removal is guarded because the exception may come before Dt was added to the new
            ' DataSet.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
