' Builds the data behind printed IRS 1098-E forms and drives their printing through Crystal
' Reports. PopulateRecipientsForPrinting fills two list boxes with a filer's not-yet-printed and
' already-printed recipients, and SetPrinted1098E and SetNotPrinted1098E move a recipient between
' them by flipping the IsPrinted flag. For each selected form, Prepare1098E appends decrypted rows
' to the shared ReportRows table and Combined1098E collects the same rows in CombinedRows.
' PrintTotal then adds a void row and a totals row, and one of the two print methods sends
' ReportRows to the printer and clears it. Transaction ids "98" and "99" mark the void and totals
' steps rather than real form records.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.EFileService
Imports CrystalDecisions.CrystalReports.Engine
Imports DocumentFormat.OpenXml.ExtendedProperties
Imports System.IO
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.EFileService.Structures

''' <summary>
''' View model for one 1098-E print run; most methods talk to the database through the MdiHostVM
''' passed to the first constructor, so the other constructors leave that host unset.
''' </summary>
Public Class PrintTax1098e : Inherits _BaseVM
     ReadOnly _currMdiHostVm As MdiHostVM
     Protected CurrFilerVm As FilerVm
     Public Filers As New List(Of FilerVM)
     ''' <summary>
     ''' Shared by every instance, so rows merged by any instance pile up here until one of the
     ''' print methods clears the table. The table keeps the columns it gained from the first merge,
     ''' which the void and totals rows depend on.
     ''' </summary>
     Public Shared ReportRows As New DataTable()
     Private _dataset1 As DataSet
     Protected DtWorking As New DataTable
     ''' <summary>
     ''' Holds the undecrypted view rows from Combined1098E; PrintTotal counts and sums it and
     ''' empties it only on the totals step.
     ''' </summary>
     Protected CombinedRows As New DataTable
     Protected DtListbox As New DataTable
     Protected DtNotPrintRecipients As New DataTable
     Protected DtPrintedRecipients As New DataTable
     Public StrWhere As String = "0"
     ''' <summary>
     ''' Set when transaction id "98" is seen; tells PrintTotal to append a void placeholder row.
     ''' </summary>
     Private _bVoid As Boolean = False

     Public Sub New(currentMdiHostVm As MdiHostVM)
         _currMdiHostVm = currentMdiHostVm
     End Sub

     Public Sub New(currentFilerVm As FilerVm)
         CurrFilerVm = currentFilerVm
     End Sub

     Public Sub New()

     End Sub

     ''' <summary>
     ''' Wraps a value in single quotes and doubles any embedded quote, so O'Neil becomes 'O''Neil'
     ''' inside the built SQL.
     ''' </summary>
     Private Shared Function SqlText(value As String) As String
         Return "'" & Replace(value, "'", "''") & "'"
     End Function

     Public Overrides Function IsValid() As Dictionary(Of String, String)
         Return New Dictionary(Of string, string)()
     End Function

     ''' <summary>
     ''' Rebuilds the Filers list from every filer id in the context and returns an error message
     ''' when there are none, or an empty string on success.
     ''' </summary>
     Public Function GetFilers() As String
         Dim filerIds = From f In _Context.Filers Select f.ID
         Filers.Clear()
         If Not filerIds.Any() Then Return "There are no filers/payers"
         For Each id As Integer In filerIds
             Filers.Add(New FilerVM(_currMdiHostVm, id))
         Next
         Return String.Empty
     End Function

     ''' <summary>
     ''' Runs two queries over IrsFormData1098E for filer id: rows with IsPrinted 'False' feed
     ''' lstTop and rows with IsPrinted 'True' feed lstbottom. Both lists show the decrypted TIN and
     ''' names and hold the recipient Id as their value. Errors are shown in a message box, not
     ''' rethrown.
     ''' </summary>
     Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox,
                                          ByRef lstbottom As ListBox, ByRef taxform As String,
                                          ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean,
                                          ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
         Try
             Dim sqlstring As String
             Dim spaces As String
             Dim filter1 As String = String.Empty
             Dim sortstring As String = String.Empty
             spaces = New String(" "c, 100)

             ' Any sort text not listed here leaves sortstring empty, so the query has no ORDER
             ' BY.
             If sorting = "Select Sort Option" Then sortstring = "ORDER BY bus.TaxId"
             If sorting = "TIN" Then sortstring = "ORDER BY bus.TaxId"
             If sorting = "First Name" Then sortstring = "ORDER BY bus.PersNameFirst"
             If sorting = "Last Name" Then sortstring = "ORDER BY bus.PersNameLast"
             If sorting = "Company Name" Then sortstring = "ORDER BY bus.EntityName2"

             filter1 = "IrsFormData1098E"
             If filter1 = String.Empty Then Exit Function
             ' Each display string is TaxId, names, 100 spaces and then the form's ClientId, so
             ' the ClientId travels with the item but sits far to the right of the visible text.
             sqlstring = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + spaces + "' + " + filter1 + ".ClientId as TaxIdAndEntityName  " +
                 "From BusinessEntity bus, Recipient recip, " & (filter1) & " where recip.RecipientEntityId = bus.Id And " & filter1 &
                 ".RecipientId = recip.Id  And " & filter1 & ".IsPrinted = 'False' and recip.FilerId = " & CStr(id)

             ' isCorrected limits both lists to corrected forms; when it is False, corrected and
             ' uncorrected forms are both listed.
             If isCorrected = True Then
                 sqlstring = sqlstring & " And " & filter1 & ".IsCorrected = 'True' "
             End If
             ' An isEfiled of 2 means no e-file filter; any other value must match the IsEfile
             ' column exactly.
             If isEfiled <> 2 Then
                 sqlstring = sqlstring & (" And " & filter1 & ".IsEfile = " & CStr(isEfiled)) & " " & sortstring
             Else
                 sqlstring = sqlstring & sortstring
             End If

             DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlstring)

             For ii As Int32 = 0 To DtNotPrintRecipients.Rows.Count - 1
                 ' Treats the first 24 characters of the display string as the stored, encrypted
                 ' TaxId, decrypts them, and swaps the plain TIN into the text. Rows whose text is
                 ' shorter than 24 characters make Substring throw and end the whole method.
                 Dim SplitTin As String = DtNotPrintRecipients.Rows(ii)("TaxIdAndEntityName").ToString.Substring(0, 24)
                 Dim DecryptedTin = DataEncryption.Decrypt(SplitTin)
                 DtNotPrintRecipients.Rows(ii)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(ii)("TaxIdAndEntityName").ToString.Replace(SplitTin, CStr(DecryptedTin))
             Next

             ' Both result tables go into one DataSet, the top list as table 0 and the bottom list
             ' as table 1.
             Dim ds As New DataSet()
             ds.Tables.Add(DtNotPrintRecipients)

             Dim bind1 As New BindingSource
             bind1.DataSource = ds.Tables(0)

             lstTop.ValueMember = "Id"
             lstTop.DisplayMember = "TaxIdAndEntityName"
             lstTop.DataSource = bind1
             lstTop.SelectedIndex = -1
             ' The placeholder text means no search; otherwise searchtop decides which of the two
             ' lists the search filter applies to, and the other list is left unfiltered.
             If searchtext <> "Search for Recipient" Then
                 If searchtop <> False Then
                     bind1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                 Else
                     bind1.RemoveFilter()
                 End If
             Else
                 bind1.RemoveFilter()
             End If
             ' The SQL ORDER BY works on the encrypted TaxId, so for TIN order the binding
             ' re-sorts on the decrypted display text, which begins with the plain TIN.
             If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                 bind1.Sort = "TaxIdAndEntityName ASC"
             End If
             '=========================This is the bottom list box generation======================================
             sqlstring = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + spaces + "' + " + filter1 + ".ClientId as TaxIdAndEntityName  " &
                 "From BusinessEntity bus, Recipient recip, " & (filter1) & " where recip.RecipientEntityId = bus.Id And  " & filter1 &
                 ".RecipientId = recip.Id  And " & filter1 & ".IsPrinted = 'True' and recip.FilerId = " & CStr(id)

             If isCorrected = True Then
                 sqlstring = sqlstring & " And " & filter1 & ".IsCorrected = 'True' "
             End If

             If isEfiled <> 2 Then
                 sqlstring = sqlstring & (" And " & filter1 & ".IsEfile = " & CStr(isEfiled)) & " " & sortstring
             Else
                 sqlstring = sqlstring & sortstring
             End If

             ' Same query as the top list except that IsPrinted must be 'True'; the corrected and
             ' e-file filters are applied the same way.
             DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlstring)

             For ii As Int32 = 0 To DtPrintedRecipients.Rows.Count - 1
                 Dim SplitTin As String = DtPrintedRecipients.Rows(ii)("TaxIdAndEntityName").ToString.Substring(0, 24)
                 Dim DecryptedTin = DataEncryption.Decrypt(SplitTin)
                 DtPrintedRecipients.Rows(ii)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(ii)("TaxIdAndEntityName").ToString.Replace(SplitTin, CStr(DecryptedTin))
             Next

             ds.Tables.Add(DtPrintedRecipients)

             Dim abind1 As New BindingSource
             abind1.DataSource = ds.Tables(1)

             lstbottom.ValueMember = "Id"
             lstbottom.DisplayMember = "TaxIdAndEntityName"
             lstbottom.DataSource = abind1
             lstbottom.SelectedIndex = -1

             ' Mirror of the top-list rule: the search applies here only when searchtop is False.
             If searchtext <> "Search for Recipient" Then
                 If searchtop <> True Then abind1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'" Else abind1.RemoveFilter()
             Else
                 abind1.RemoveFilter()
             End If
             If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                 abind1.Sort = "TaxIdAndEntityName ASC"
             End If
         Catch e As Exception
             MsgBox(e.Message)
         End Try

     End Function

     ''' <summary>
     ''' Marks one form, found by recipient id and ClientId, as printed so it shows in the bottom
     ''' list on the next populate; returns Nothing.
     ''' </summary>
     Public Function SetPrinted1098E(ByRef id As String, ByRef trans As String) As String
         Try
             Dim szsqlstring As String
             szsqlstring = "UPDATE IrsFormData1098E SET IsPrinted = 'True' "
             szsqlstring = szsqlstring & ("WHERE RecipientId = " & SqlText(id) & " And ClientId = " & SqlText(trans))

             _currMdiHostVm.UpdateDetails(szsqlstring)

         Catch e As Exception
             MsgBox(e.Message)
         End Try

     End Function

     ''' <summary>
     ''' Reverse of SetPrinted1098E: clears IsPrinted so the form returns to the top list.
     ''' </summary>
     Public Function SetNotPrinted1098E(ByRef id As String, ByRef trans As String) As String
         Try

             Dim szsqlstring As String
             szsqlstring = "UPDATE IrsFormData1098E SET IsPrinted = 'False' "
             szsqlstring = szsqlstring & ("WHERE RecipientId = " & SqlText(id) & " And ClientId = " & SqlText(trans))

             _currMdiHostVm.UpdateDetails(szsqlstring)

         Catch e As Exception
             MsgBox(e.Message)
         End Try

     End Function

     ''' <summary>
     ''' Loads one recipient's 1098-E row from the view by payer federal id, recipient id and
     ''' ClientId, decrypts the SSN and federal id columns, and merges the rows into ReportRows for
     ''' printing.
     ''' </summary>
     Public Sub Prepare1098E(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
         Try
             ' "98" and "99" are the void and totals markers used by CreateVoidRecord1098E and
             ' PrintTotal, so they never query the view.
             If Not transId = "98" AndAlso Not transId = "99" Then

                 Dim SqlString = "select * from vwTEMP_IrsForm1098ePerRecipientPerFiler "
                 SqlString = SqlString & "Where CompFedId = " & SqlText(payerId) & " AND PERSID = " & SqlText(payeeId) & " AND ID_CLIENT = " & SqlText(transId)

                 DtListbox = _currMdiHostVm.GetDetails(SqlString)
                 For ii As Int32 = 0 To DtListbox.Rows.Count - 1
                     DtListbox.Rows(ii)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(ii)("R_SSN").ToString)
                     DtListbox.Rows(ii)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(ii)("FEDERALID").ToString)
                 Next
                 PrintTax1098e.ReportRows.Merge(DtListbox)
             End If
             ' The void flag is only ever set here, never cleared, so a later call to
             ' Combined1098E is what resets it.
             If transId = "98" Then _bVoid = True
         Catch ex As Exception
             MsgBox(ex.Message)
         End Try
     End Sub

     ''' <summary>
     ''' Masks the recipient SSN in every ReportRows row. An 11-character value such as 987-65-4321
     ''' becomes ***-**-4321; a 10-character value is kept as it is. An 11-character value starting
     ''' 000 or a 10-character value starting 00 is cleared, and any other length is kept.
     ''' Exceptions are ignored.
     ''' </summary>
     Public Sub PrintLast4Ssn()
         Try

             Dim ssn As String
             Dim ssn4 As String
             For ii As Int32 = 0 To ReportRows.Rows.Count - 1

                 ssn = ReportRows.Rows(ii)("R_SSN").ToString
                 If Len(ssn) = 11 AndAlso ssn.Substring(0, 3) <> "000" Then
                     ssn4 = "***-**-" & StringUtil.GetRight(ssn, 4)
                 ElseIf Len(ssn) = 10 AndAlso ssn.Substring(0, 2) <> "00" Then
                     ssn4 = ssn
                 ElseIf Len(ssn) <> 11 AndAlso Len(ssn) <> 10 Then
                     ssn4 = ssn
                 Else
                     ssn4 = Nothing
                 End If
                 ReportRows.Rows(ii)("R_SSN") = ssn4
             Next
         Catch ex As Exception
         End Try
     End Sub

     ''' <summary>
     ''' Appends a void placeholder row to ReportRows. ReportRows must already have these columns
     ''' from an earlier merge; otherwise the assignment fails and the error is shown in a message
     ''' box.
     ''' </summary>
     Private Sub CreateVoidRecord1098E(ByRef payerid As String)
         Try
             '========== Making Void Row ===========
             Dim newRow As DataRow
             newRow = ReportRows.NewRow()
             newRow("ACCT_NO") = "ZZZZZZZ"
             newRow("R_SSN") = "XTF" 'Starting with string XTF Generate XTF X Void, T Not Preprinted,F not efiled
             newRow("R_FNAME") = "ZZZ"
             newRow("R_LNAME") = "ZZZ"
             newRow("R_NAME2") = "ZZZ"
             newRow("ID_CLIENT") = "98"
             newRow("IsVoid") = True
             ReportRows.Rows.Add(newRow)
         Catch ex As Exception
             MsgBox(ex.Message)
         End Try
     End Sub

     ''' <summary>
     ''' Loads the same view rows as Prepare1098E but without decryption, collecting them in
     ''' CombinedRows for the totals row. It also sets the void flag: False after a real
     ''' transaction, True for "98".
     ''' </summary>
     Public Sub Combined1098E(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
         Try

             If Not transId = "98" AndAlso Not transId = "99" Then

                 Dim SqlString = "select * from vwTEMP_IrsForm1098ePerRecipientPerFiler "
                 SqlString = SqlString & "Where CompFedId = " & SqlText(payerId) & " AND PERSID = " & SqlText(payeeId) & " AND ID_CLIENT = " & SqlText(transId)

                 DtWorking = _currMdiHostVm.GetDetails(SqlString)
                 ' Merging keeps earlier rows, so CombinedRows holds every form of the run until
                 ' PrintTotal clears it.
                 CombinedRows.Merge(DtWorking)
                 _bVoid = False
             ElseIf (transId = "98") Then
                 _bVoid = True
             End If
         Catch ex As Exception
             MsgBox(ex.Message)
         End Try
     End Sub

     ''' <summary>
     ''' Finishes a run: adds the void row when the flag is set, and on transaction "99" adds one
     ''' totals row built from CombinedRows. The void flag is not reset here, so a second call adds
     ''' a second void row.
     ''' </summary>
     Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
         If _bVoid Then CreateVoidRecord1098E(payerId)
         If Not (CombinedRows.Rows.Count = 0) Then

             ' On any transaction other than "99", CombinedRows is left as is and keeps collecting
             ' rows.
             If transid = "99" Then
                 '=========Total Row=============
                 Dim DtTemp As DataTable
                 DtTemp = CombinedRows.Copy

                 Try
                     Dim bVoid As Boolean = True
                     Dim strTotal As String = "Total number of recipients "
                     Dim strCntRec As String
                     Dim strPayerName As String
                     Dim str1099Total As String

                     ' The payer name comes from the first collected row; the count and the
                     ' interest sum cover every row. For three rows with INTEREST 100, 250.50 and
                     ' null, Phone gets "3" and INTEREST gets 350.50.
                     strPayerName = DtTemp.Rows(0)("P_NAME").ToString
                     strCntRec = DtTemp.Rows.Count.ToString
                     str1099Total = DtTemp.Compute("SUM(INTEREST)", "").ToString

                     Dim newRow As DataRow
                     newRow = ReportRows.NewRow()
                     newRow("P_NAME") = strPayerName
                     newRow("P_NAME2") = String.Empty
                     newRow("FilerCity") = strTotal
                     newRow("Phone") = strCntRec
                     ' SUM over a column that is null in every row returns DBNull, whose text is
                     ' empty, so INTEREST is then left unset.
                     If Not str1099Total = "" Then
                         newRow("INTEREST") = str1099Total
                     End If
                     newRow("IsVoid") = bVoid
                     newRow("R_SSN") = "XTF"
                     newRow("PERSID") = "99999"
                     newRow("ID_CLIENT") = "99"
                     ReportRows.Rows.Add(newRow)
                 Catch ex As Exception
                     MsgBox(ex.Message)
                 Finally
                     ' Runs even when building the row fails, so the next run starts with an empty
                     ' CombinedRows.
                     CombinedRows.Clear()
                     DtTemp.Clear()
                 End Try
             End If
         End If
     End Sub
     ' Pre-printed 1098E forms
     Public Sub Print1098EPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument,
                                     ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
         Try

             Dim pmo As CrystalDecisions.Shared.PageMargins
             pmo = cr.PrintOptions.PageMargins

             Dim sectionHeaderObject As CrystalDecisions.CrystalReports.Engine.Section
             sectionHeaderObject = cr.ReportDefinition.Sections("GroupHeaderSection1")
             Dim reportFooterObject As CrystalDecisions.CrystalReports.Engine.Section
             reportFooterObject = cr.ReportDefinition.Sections("GroupFooterSection1")

             sectionHeaderObject.Height = CType(topmargin, Integer)
             reportFooterObject.Height = CType(bottommargin, Integer)
             pmo.leftMargin = CType(leftright, Integer)

             cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
             cr.PrintOptions.ApplyPageMargins(pmo)

             _dataset1 = New DataSet()
             _dataset1.Tables.Clear()
             ' A DataTable can belong to only one DataSet, so ReportRows is wrapped in a fresh set
             ' for each print and removed again afterwards.
             _dataset1.Tables.Add(ReportRows)
             cr.SetDataSource(_dataset1.Tables(0))
             ' Prints every page of the report, as the laser version does.
             cr.PrintToPrinter(1, False, 0, 0)

             ' Clearing keeps the columns of ReportRows, so the next run's void and totals rows
             ' can still be added.
             DtListbox.Clear()
             ReportRows.Clear()
             _dataset1.Tables.Remove(ReportRows)
             ' The report document is closed and disposed here, so the caller must load a new one
             ' for each print.
             cr.Close()
             cr.Dispose()
         Catch e As Exception
             ' Same cleanup as the success path; removal is skipped when the set holds no tables.
             DtListbox.Clear()
             ReportRows.Clear()
             If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(ReportRows)
             cr.Close()
             cr.Dispose()
             MsgBox(e.Message)
         End Try
     End Sub
     ' Laser generated and e-file processed 1098E forms
     Public Sub Print1098ELaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
         Try

             cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

             _dataset1 = New DataSet()
             _dataset1.Tables.Clear()
             _dataset1.Tables.Add(ReportRows)
             cr.SetDataSource(_dataset1.Tables(0))
             cr.PrintToPrinter(1, False, 0, 0)

             DtListbox.Clear()
             ReportRows.Clear()
             ' Detaching ReportRows lets the next print add the same shared table to a new DataSet
             ' without the add failing.
             _dataset1.Tables.Remove(ReportRows)
             cr.Close()
             cr.Dispose()
         Catch e As Exception
             DtListbox.Clear()
             ReportRows.Clear()
             ' Mirrors the success-path cleanup so a failed print does not leave stale rows in the
             ' shared table.
             If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(ReportRows)
             cr.Close()
             cr.Dispose()
             MsgBox(e.Message)
         End Try
     End Sub
 End Class
