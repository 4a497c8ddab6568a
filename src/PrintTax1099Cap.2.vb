' Gathers Form 1099-CAP data for the recipients the user picks, builds one form data object per
' row, and prints the forms or writes them to PDF. PopulateRecipientsForPrinting fills two list
' boxes, one with unprinted and one with printed recipients, and SetPrinted1099Cap or
' SetNotPrinted1099Cap moves a recipient between them by setting IsPrinted. For each chosen
' recipient, Prepare1099Cap merges decrypted view rows into the shared table Dt, and
' Combined1099Cap merges the same rows, not decrypted, into Dt2. PrintTotal, PrintOnBlankForm and
' PrintLast4Ssn then append, insert or mask rows in Dt. Print1099Cap has to run after them,
' because it copies Dt into _dataset1, empties Dt, and has GetTaxData map each copied row to a
' _1099_CAP object.
Imports System.Data.Entity
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.IO
Imports FireFormPDF
Imports FireFormPDF.Forms2022
Imports FireFormData.Forms2022
Imports LanraNix.TaxSoftware.Enums
Imports System.Drawing
''' <summary>
''' Dt is Shared, so rows gathered through one instance stay visible to every other instance until
''' Print1099Cap or a print error clears them. The other tables belong to each instance.
''' </summary>
Public Class PrintTax1099Cap : Inherits BaseVm
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Each instance opens its own entity context. Only the country, province and filer lookups use
    ''' it. The raw SQL strings go through _currMdiHostVm instead.
    ''' </summary>
    Private ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Public Shared Dt As New DataTable
    Private _dataset1 As DataSet
    ''' <summary>
    ''' DtWorking holds the result of the latest Combined1099Cap query. Dt2 collects those results
    ''' across recipients for PrintTotal, which empties Dt2 when it finishes.
    ''' </summary>
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Holds the rows from the latest Prepare1099Cap query after decryption, before they are merged
    ''' into Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' These back the top list (IsPrinted = 0) and the bottom list (IsPrinted = 1). Each
    ''' PopulateRecipientsForPrinting call replaces both.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Shared flag set when printing fails. The next Print1099Cap call only resets it, clears
    ''' the gathered rows and prints nothing.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    ''' <summary>
    ''' A transId of "98" in Prepare1099Cap or Combined1099Cap sets this flag. Only Combined1099Cap
    ''' clears it, on a transId other than "98" or "99". While it is set, each PrintTotal call
    ''' appends a blank void row to Dt.
    ''' </summary>
    Private _bVoid As Boolean = False


    ''' <summary>
    ''' Only this constructor sets _currMdiHostVm. Every raw SQL query and update in the class goes
    ''' through it, so instances built with the other constructors can use only the Context-based
    ''' lookups.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub
    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub
    Public Sub New()

    End Sub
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
    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per filer id found in Context. It returns a message when
    ''' there are no filers and an empty string otherwise. The Any check and the loop each run the
    ''' query.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = From f In Context.Filers Select f.Id
        Filers.Clear()
        If Not filerIds.Any Then
            Return "There are no filers/payers"
        End If
        For Each filerId In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
        Next
        Return String.Empty
    End Function
    Public Function GetCountry(countryCode As String) As String
        Try
            ' Every path returns countryCode unchanged. The lookup runs, but its result is not
            ' used, and any exception it raises is swallowed.
            If (From form In Context.lkupCountries Where form.Code = countryCode Select form.Name).FirstOrDefault.ToString <> Nothing Then
                If countryCode = "UK" Then
                    Return countryCode
                End If
                Return countryCode
            End If
            Return countryCode
        Catch ex As Exception
            Return countryCode
        End Try
        Return countryCode
    End Function
    Public Function GetProvince(provindeCode As String) As String
        Try
            ' When no row matches, FirstOrDefault yields Nothing, ToString then throws, and the
            ' Catch returns the code itself. A found code returns its province name, and an
            ' unknown code passes through unchanged.
            Dim provinceName = (From form In Context.lkupStateOrProvinces Where form.StateOrProvinceCode = provindeCode Select form.Name).FirstOrDefault.ToString
            If provinceName IsNot Nothing Then
                Return provinceName
            Else
                Return provindeCode
            End If
        Catch ex As Exception
            Return provindeCode
        End Try

    End Function
    ''' <summary>
    ''' Builds the two recipient lists for filer id. The top list shows rows with IsPrinted = 0 and
    ''' the bottom list rows with IsPrinted = 1. Both are limited to the isCorrected state and,
    ''' unless isEfiled is 2, to IsEfile = isEfiled. Errors are shown in a message box, and the
    ''' return value is always an empty string.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox,
                                                  ByRef taxform As String, ByRef sorting As String, searchtext As String,
                                                  ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Dim msg As String = String.Empty
        Try
            Dim strSql As String
            Dim strMultispaces As System.String
            Dim strOrderBy As String = String.Empty
            Dim tableName As String
            Dim strEncryptedTaxId As String

            ' Between the names and ClientId, 100 spaces are inserted into the display text.
            ' ClientId therefore still belongs to the text that the search filter matches.
            strMultispaces = New String(" "c, 100)
            ' An unrecognized sorting value leaves strOrderBy empty, so the database order is
            ' kept.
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
            tableName = "IrsFormData1099Cap"

            If (tableName = String.Empty) Then
                Exit Try
            End If

            ' The display text starts with bus.TaxId as stored in the database. The loop after the
            ' query replaces it with the decrypted value.
            strSql = "Select recip.Id as Id, " &
                     "bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || " &
                        "IFNULL(bus.EntityName2, '') || '" & strMultispaces & "' || " & tableName & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, " &
                               "Recipient recip, " & tableName & " where recip.RecipientEntityId = bus.Id And " &
                               tableName & ".RecipientId = recip.Id  And " & tableName & ".IsPrinted = 0 and recip.FilerId = " & id

            If isCorrected = True Then
                strSql &= " And " & tableName & ".IsCorrected = 1 "
            Else
                strSql &= " And " & tableName & ".IsCorrected = 0 "
            End If

            ' An isEfiled value of 2 adds no IsEfile condition, so e-filed and paper rows both
            ' appear. Any other value is compared directly to the column.
            If isEfiled <> 2 Then
                strSql &= " And " & tableName & ".IsEfile = " & isEfiled & " " & strOrderBy
            Else
                strSql &= strOrderBy
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)

            'decript the ssn and fid
            For intIndex = 0 To DtNotPrintRecipients.Rows.Count - 1

                ' The first 24 characters of the display text are treated as the encrypted TaxId.
                ' The code decrypts them and replaces that substring in place. Text shorter than
                ' 24 characters makes Substring throw, which ends the method at the message box.
                strEncryptedTaxId = DtNotPrintRecipients.Rows(intIndex).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedStr = DataEncryption.Decrypt(strEncryptedTaxId)
                DtNotPrintRecipients.Rows(intIndex).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(intIndex).Item("TaxIdAndEntityName").ToString.Replace(strEncryptedTaxId, decryptedStr)

            Next

            ' Both result tables go into one DataSet, so each list box binds through its own
            ' BindingSource to Tables(0) or Tables(1).
            Dim DS As New DataSet()
            DS.Tables.Add(DtNotPrintRecipients)

            Dim LBSource As New BindingSource()
            LBSource.DataSource = DS.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = LBSource

            ' Setting SelectedIndex to -1 after binding leaves no recipient selected at first.
            lstTop.SelectedIndex = -1

            ' When the placeholder text "Search for Recipient" is present, no filter applies.
            ' Otherwise the search filters only the top list when searchtop is True, and only the
            ' bottom list when it is False. Single quotes are doubled so the filter expression
            ' stays valid.
            If searchtext <> "Search for Recipient" Then
                If searchtop = True Then
                    LBSource.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    LBSource.RemoveFilter()
                End If
            Else
                LBSource.RemoveFilter()
            End If

            ' ORDER BY bus.TaxId sorts the stored encrypted values. For TIN order, and for the
            ' default, the BindingSource therefore re-sorts by the decrypted display text.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                LBSource.Sort = "TaxIdAndEntityName ASC"
            End If

            ' This query is the same as the first except for IsPrinted = 1, so the two lists never
            ' share a row.
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || " &
                        "IFNULL(bus.EntityName2, '') || '" & strMultispaces & "' || " & tableName & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, " &
                               "Recipient recip, " & tableName & " where recip.RecipientEntityId = bus.Id And  " &
                               tableName & ".RecipientId = recip.Id  And " & tableName & ".IsPrinted = 1 and recip.FilerId = " & id

            If isCorrected = True Then
                strSql &= " And " & tableName & ".IsCorrected = 1 "
            Else
                strSql &= " And " & tableName & ".IsCorrected = 0 "
            End If

            If isEfiled <> 2 Then
                strSql &= " And " & tableName & ".IsEfile = " & isEfiled & " " & strOrderBy
            Else
                strSql &= strOrderBy
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)
            'decript the ssn and fid
            For intIndex = 0 To DtPrintedRecipients.Rows.Count - 1

                strEncryptedTaxId = DtPrintedRecipients.Rows(intIndex).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedStr = DataEncryption.Decrypt(strEncryptedTaxId)
                DtPrintedRecipients.Rows(intIndex).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(intIndex).Item("TaxIdAndEntityName").ToString.Replace(strEncryptedTaxId, decryptedStr)

            Next

            DS.Tables.Add(DtPrintedRecipients)

            Dim PNSource As New BindingSource()
            PNSource.DataSource = DS.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = PNSource

            lstbottom.SelectedIndex = -1
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    PNSource.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    PNSource.RemoveFilter()
                End If
            Else
                PNSource.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                PNSource.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return msg
    End Function
    ''' <summary>
    ''' Sets IsPrinted on every IrsFormData1099Cap row that matches both the recipient and the
    ''' client id. On the next PopulateRecipientsForPrinting call those rows move from the top list
    ''' to the bottom list.
    ''' </summary>
    Public Function SetPrinted1099Cap(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String

            strSql = "UPDATE IrsFormData1099Cap SET IsPrinted = 1 "
            ' CLng makes a non-numeric id or trans throw before any SQL is built. Any error
            ' returns its message, and success returns an empty string.
            strSql = strSql & "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)

            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty

    End Function
    Public Function SetNotPrinted1099Cap(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String

            strSql = "UPDATE IrsFormData1099Cap SET IsPrinted = 0 "
            ' Same rules as SetPrinted1099Cap: a non-numeric argument throws, any error
            ' returns its message, and success returns an empty string.
            strSql = strSql & "WHERE RecipientId = " & CLng(id) & " And ClientId = " & CLng(trans)

            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty

    End Function
    ''' <summary>
    ''' Loads the view rows for one payer, recipient and client id, decrypts R_SSN and FEDERALID,
    ''' and merges the rows into the shared Dt. A transId of "98" or "99" skips the query. "98" also
    ''' sets _bVoid for the next PrintTotal call.
    ''' </summary>
    Public Sub Prepare1099Cap(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim strSql As String
            Dim strZip As String
            Dim strState As String
            Dim decryptedString As String

            If transId <> "98" AndAlso transId <> "99" Then

                strSql = "select * from viewForm1099CapPerRecipientPerFiler "
                ' payerId and payeeId must be numeric, or CLng throws before the query runs.
                ' transId is quoted with its single quotes doubled.
                strSql &= "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListbox = _currMdiHostVm.GetDetails(strSql)

                For intIndex = 0 To DtListbox.Rows.Count - 1
                    decryptedString = DataEncryption.Decrypt(DtListbox.Rows(intIndex).Item("R_SSN").ToString)
                    DtListbox.Rows(intIndex).Item("R_SSN") = decryptedString
                    decryptedString = DataEncryption.Decrypt(DtListbox.Rows(intIndex).Item("FEDERALID").ToString)
                    DtListbox.Rows(intIndex).Item("FEDERALID") = decryptedString
                    strZip = DtListbox.Rows(intIndex).Item("RecZip").ToString
                    ' A RecZip that starts with "CA" has its RecState code replaced by the
                    ' province name from GetProvince. An empty or blank zip leaves the state
                    ' unchanged.
                    If Not String.IsNullOrEmpty(strZip.Trim) Then
                        strZip = StringUtil.GetLeft(strZip, 2)
                        If strZip = "CA" Then
                            strState = DtListbox.Rows(intIndex).Item("RecState").ToString
                            DtListbox.Rows(intIndex).Item("RecState") = GetProvince(strState)
                        End If

                    End If


                Next

                ' Merge appends to Dt, so successive calls for different recipients add up until
                ' Print1099Cap or an error clears Dt.
                Dt.Merge(DtListbox)


            End If
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Masks R_SSN in every row of Dt. An 11-character value such as "123-45-6789" becomes
    ''' "***-**-6789". A 10-character value such as "12-3456789" becomes "**-***6789". Any other
    ''' length, or a value that starts with "000" or "00" respectively, becomes an empty string.
    ''' Errors are swallowed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim str As String
            Dim Ssn As String

            'to mask SSN to display only the last 4 digits

            For intIndex = 0 To Dt.Rows.Count - 1

                Ssn = String.Empty
                str = Dt.Rows(intIndex).Item("R_SSN").ToString
                If Len(str) = 11 Then
                    If str.Substring(0, 3) <> "000" Then
                        Ssn = "***-**-" & StringUtil.GetRight(str, 4)
                    End If
                ElseIf Len(str) = 10 Then
                    If str.Substring(0, 2) <> "00" Then
                        Ssn = "**-***" & StringUtil.GetRight(str, 4)
                    End If
                End If
                Dt.Rows(intIndex).Item("R_SSN") = Ssn
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs the same view query as Prepare1099Cap without decrypting anything. The rows build up in
    ''' Dt2, where PrintTotal only reads P_NAME, P_NAME2 and the two sums. A normal transId clears
    ''' _bVoid, "98" sets it, and "99" changes nothing.
    ''' </summary>
    Public Sub Combined1099Cap(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim strSql As String

            If transId <> "98" AndAlso transId <> "99" Then

                strSql = "select * from viewForm1099CapPerRecipientPerFiler "
                strSql &= "Where CompFedId = " & CLng(payerId) & " AND PERSID = " & CLng(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(strSql)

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
    ''' Appends to Dt a row marked void and not corrected, with its recipient fields blank.
    ''' GetTaxData then prints it as an empty void form.
    ''' </summary>
    Private Sub CreateVoidRecord1099Cap()
        Try
            Dim dRow As DataRow
            dRow = Dt.NewRow


            dRow.Item("ACCT_NO") = ""
            dRow.Item("R_SSN") = ""
            dRow.Item("R_FNAME") = ""
            dRow.Item("R_LNAME") = ""
            dRow.Item("R_NAME2") = ""
            dRow.Item("ID_CLIENT") = ""

            dRow.Item("IsVoid") = True
            dRow.Item("IsCorrected") = False


            Dt.Rows.Add(dRow)
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' First appends a void row to Dt if _bVoid is set. A summary row follows only when transid is
    ''' "99" and Dt2 holds rows. The summary row puts the payer name in P_NAME, the recipient count
    ''' in P_ADDRLN1, and the totals in AmtAggregate and NumberOfShares, and it is marked void.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If _bVoid = True Then
            CreateVoidRecord1099Cap()
        End If

        If Dt2.Rows.Count = 0 OrElse transid <> "99" Then
            Exit Sub
        End If

        Dim dtTotal As DataTable = Dt2.Copy

        Try
            Dim strRecipientCount As String
            Dim strPName As String
            Dim bIsCorrected As Boolean = False
            Dim dRow As DataRow

            ' The payer name for the summary comes from the first row of Dt2 only.
            strPName = dtTotal.Rows(0).Item("P_NAME").ToString + " " + dtTotal.Rows(0).Item("P_NAME2").ToString

            ' The count is the number of rows in Dt2, which is the number of merged view rows, not
            ' a count of distinct recipients.
            strRecipientCount = dtTotal.Rows.Count.ToString
            Dim aggAmt As String
            Dim shares As String
            ' With three rows holding 100, 200 and 50, aggAmt is "350". When every value is null,
            ' Compute returns DBNull, ToString yields "", and the column is left unset.
            aggAmt = dtTotal.Compute("SUM(AmtAggregate)", "").ToString
            shares = dtTotal.Compute("SUM(NumberOfShares)", "").ToString

            'Move total records to dataset
            dRow = Dt.NewRow

            dRow.Item("P_NAME") = strPName.Trim()
            dRow.Item("P_NAME2") = String.Empty
            ' The label from PrintTaxForms.NumberOfRecipients and the count share the address
            ' line. With 3 rows, this line reads that label followed by " 3".
            dRow.Item("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & strRecipientCount
            If aggAmt <> "" Then
                dRow.Item("AmtAggregate") = aggAmt
            End If
            If shares <> "" Then
                dRow.Item("NumberOfShares") = shares
            End If

            dRow.Item("IsVoid") = True
            dRow.Item("IsCorrected") = bIsCorrected

            Dt.Rows.Add(dRow)

        Catch ex As Exception
            MsgBox(ex.Message)

        Finally
            ' Dt2 is emptied even when building the summary fails, so the next batch of totals
            ' starts from zero.
            Dt2.Clear()
            dtTotal.Clear()
        End Try

    End Sub
    ''' <summary>
    ''' Inserts one or two empty rows at the top of Dt for the chosen PrintTaxForms option, so the
    ''' real records move down by that many forms. The void options mark the inserted rows void, and
    ''' the keep options leave them not void. Any other value adds nothing, and errors are
    ''' swallowed.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)

        Try
            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim newRow As DataRow
                newRow = Dt.NewRow
                newRow.Item("IsVoid") = True
                newRow.Item("IsCorrected") = False
                Dt.Rows.InsertAt(newRow, 0)

            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim newRow As DataRow
                newRow = Dt.NewRow
                newRow.Item("IsVoid") = False
                newRow.Item("IsCorrected") = False
                Dt.Rows.InsertAt(newRow, 0)


            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim newRow As DataRow
                newRow = Dt.NewRow
                newRow.Item("IsVoid") = True
                newRow.Item("IsCorrected") = False
                Dt.Rows.InsertAt(newRow, 0)


                Dim newRow2 As DataRow
                newRow2 = Dt.NewRow
                newRow2.Item("IsVoid") = True
                newRow2.Item("IsCorrected") = False
                Dt.Rows.InsertAt(newRow2, 1)

            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim newRow As DataRow
                newRow = Dt.NewRow
                newRow.Item("IsVoid") = False
                newRow.Item("IsCorrected") = False
                Dt.Rows.InsertAt(newRow, 0)


                Dim newRow2 As DataRow
                newRow2 = Dt.NewRow
                newRow2.Item("IsVoid") = False
                newRow2.Item("IsCorrected") = False
                Dt.Rows.InsertAt(newRow2, 1)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Prints or shows every row gathered in Dt as copy A, B or C. output "View" writes a PDF to
    ''' TempFolderPath and opens it. Any other output sends the forms to the printer, and a copy
    ''' other than A, B or C produces nothing. leftright and topmargin must be integers, because
    ''' they become the offset for preprinted forms.
    ''' </summary>
    Public Sub Print1099Cap(ByRef output As String, ByRef copy As String, ByRef topmargin As String,
                            ByRef leftright As String, ByRef bottomposition As String, ByRef printOption As String)
        Dim objfileName As String

        Dim Forms As New Print_5197_LCAPA_1099CAP_2022_OUTPUT
        Dim Forms2 As New Print_5198_LCAPB_1099CAP_2022_OUTPUT
        Dim Forms3 As New Print_5199_LCAPC_1099CAP_2022_OUTPUT

        Try
            ' After a failed print, this call only clears the error flag and the rows gathered
            ' for it.
            If BPrintError = True Then
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Try
            End If

            ' Dt is copied into a fresh DataSet and then emptied. Gathering for the next batch can
            ' start at once, and GetTaxData reads only _dataset1.Tables(0).
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            Dim dtTemp As DataTable = Dt.Copy

            _dataset1.Tables.Add(dtTemp)

            Dim intleftright As Integer
            Dim inttopmargin As Integer

            ' A non-numeric margin makes CInt throw. That reaches the outer Catch, which sets
            ' BPrintError and discards the gathered rows.
            intleftright = CInt(leftright)
            inttopmargin = CInt(topmargin)

            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            ' One form object is built for each row in the copy, including placeholder, void and
            ' summary rows.
            Dim objData As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)


            Dim clsParameters As PrintParameters = New PrintParameters() With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Point(intleftright, inttopmargin),
                .PrePrintedSizeOffset = New Point(0, 0)
            }

            ' Errors while viewing are caught by the inner Try blocks and only shown, so they do
            ' not set BPrintError. Errors while printing, and errors while building the data,
            ' reach the outer Catch.
            If output = "View" Then

                If copy = "A" Then

                    Try
                        objfileName = "1099Cap_Copy_A.PDF"

                        ' FileExistIncrementer picks a file name that is not yet taken, so views
                        ' of the same copy do not overwrite each other.
                        Dim strNewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, objfileName))

                        Using retStrm As Stream = Forms.PrintToPDF(objData, clsParameters)

                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, strNewFileName))
                                System.Threading.Thread.Sleep(500)
                                ' The PDF stream is rewound before CopyTo, which copies from the
                                ' current position.
                                retStrm.Seek(0, SeekOrigin.Begin)
                                retStrm.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using

                        System.Diagnostics.Process.Start(strNewFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try


                End If
                If copy = "B" Then

                    Try
                        objfileName = "1099Cap_Copy_B.PDF"

                        Dim strNewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, objfileName))

                        Using retStrm As Stream = Forms2.PrintToPDF(objData, clsParameters)

                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, strNewFileName))
                                System.Threading.Thread.Sleep(500)
                                retStrm.Seek(0, SeekOrigin.Begin)
                                retStrm.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using

                        System.Diagnostics.Process.Start(strNewFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "C" Then

                    Try
                        objfileName = "1099Cap_Copy_C.PDF"

                        Dim strNewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, objfileName))

                        Using retStrm As Stream = Forms3.PrintToPDF(objData, clsParameters)

                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, strNewFileName))
                                System.Threading.Thread.Sleep(500)
                                retStrm.Seek(0, SeekOrigin.Begin)
                                retStrm.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using

                        System.Diagnostics.Process.Start(strNewFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try

                End If


            Else
                ' Each branch hands the same objData and parameters to the printing class for that
                ' copy. Only the output route differs from the view branch.
                If copy = "A" Then
                    Forms.Print(objData, clsParameters)

                End If

                If copy = "B" Then
                    Forms2.Print(objData, clsParameters)

                End If

                If copy = "C" Then
                    Forms3.Print(objData, clsParameters)

                End If
            End If

            MyMsg.FlushMemory()

        Catch Exception2 As Exception
            MsgBox(Exception2.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' "Laser Generated" selects laser-generated forms. Any other value, including an empty one,
    ''' selects preprinted forms.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As PrintParameters.PrintTypeEnum
        If printOption = "Laser Generated" Then
            Return PrintParameters.PrintTypeEnum.LaserGeneratedForm
        Else
            Return PrintParameters.PrintTypeEnum.PreprintedForm
        End If

    End Function
    ''' <summary>
    ''' Every print and view call in the class uses this one fixed form kind.
    ''' </summary>
    Private Shared Function GetFormKind() As PrintParameters.FormKindEnum
        Return PrintParameters.FormKindEnum.W2Forms
    End Function
    ''' <summary>
    ''' Maps the first numberOfForms rows of _dataset1.Tables(0) to _1099_CAP objects. _dataset1
    ''' must be set first, as Print1099Cap does. A field is assigned only when its source text is
    ''' not empty, so placeholder rows leave the form fields at their defaults. A conversion error
    ''' on any row propagates to the caller.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer, Optional copy As String = "") As List(Of Object)

        Dim objData As New List(Of Object)
        Dim govid As String
        Dim name1 As String
        Dim addr1 As String
        Dim addr2 As String
        Dim city As String
        Dim state As String
        Dim zip As String
        Dim zip1 As String
        Dim phone As String
        Dim ssn As String
        Dim firstname As String
        Dim middlename As String
        Dim lastname As String
        Dim sufname As String
        Dim name2 As String
        Dim recname2 As String
        Dim recaddr1 As String
        Dim recaddr2 As String
        Dim prep_street_address As String
        Dim prec As String
        Dim recstate As String
        Dim strzip2 As String
        Dim country As String
        Dim isvoid As Boolean
        Dim iscorrected As Boolean
        Dim RecId As String
        Dim ExchangeDate As String
        Dim AmtAggregate As String
        Dim NumberOfShares As String
        Dim Desc1 As String
        Dim Desc2 As String
        Dim d5 As String
        Dim stockclass As String

        For intIndex = 0 To numberOfForms - 1
            Dim payeeData As New FireFormData.Forms2022._1099_CAP

            govid = _dataset1.Tables(0).Rows(intIndex).Item("FEDERALID").ToString
            name1 = _dataset1.Tables(0).Rows(intIndex).Item("P_NAME").ToString + " " + _dataset1.Tables(0).Rows(intIndex).Item("P_NAME2").ToString
            addr1 = _dataset1.Tables(0).Rows(intIndex).Item("P_ADDRLN1").ToString
            addr2 = _dataset1.Tables(0).Rows(intIndex).Item("P_ADDRLN2").ToString
            city = _dataset1.Tables(0).Rows(intIndex).Item("FilerCity").ToString
            state = _dataset1.Tables(0).Rows(intIndex).Item("FilerState").ToString
            zip = _dataset1.Tables(0).Rows(intIndex).Item("FilerZip").ToString
            ' The filer zip is read as a four-character country prefix followed by the code. "US,
            ' 12345" gives an empty country code and the zip "12345", while "CA, K1A0B1" gives
            ' "CA" and "K1A0B1". Any non-empty value shorter than four characters makes Remove
            ' throw.
            If Not String.IsNullOrEmpty(zip) Then
                zip1 = StringUtil.GetLeft(zip, 4)
                zip1 = Replace(zip1, ", ", "")
                If zip1.ToUpper = "US" Then
                    zip1 = ""
                End If
                zip = zip.Remove(0, 4)
            Else
                zip1 = String.Empty
            End If

            phone = _dataset1.Tables(0).Rows(intIndex).Item("Phone").ToString
            ssn = _dataset1.Tables(0).Rows(intIndex).Item("R_SSN").ToString
            firstname = _dataset1.Tables(0).Rows(intIndex).Item("R_FNAME").ToString
            middlename = _dataset1.Tables(0).Rows(intIndex).Item("R_MNAME").ToString
            lastname = _dataset1.Tables(0).Rows(intIndex).Item("R_LNAME").ToString
            sufname = _dataset1.Tables(0).Rows(intIndex).Item("R_SUFFIX").ToString
            name2 = firstname + " " + middlename + " " + lastname + " " + sufname
            recname2 = _dataset1.Tables(0).Rows(intIndex).Item("R_NAME2").ToString
            recaddr1 = _dataset1.Tables(0).Rows(intIndex).Item("RecAddress1").ToString
            recaddr2 = _dataset1.Tables(0).Rows(intIndex).Item("RecAddress2").ToString
            prep_street_address = recaddr1 + " " + recaddr2
            prec = _dataset1.Tables(0).Rows(intIndex).Item("RecCity").ToString
            recstate = _dataset1.Tables(0).Rows(intIndex).Item("RecState").ToString
            strzip2 = _dataset1.Tables(0).Rows(intIndex).Item("RecZip").ToString
            ' The recipient zip is split the same way. A prefix other than "US" is passed through
            ' GetCountry, which returns it unchanged.
            If Not String.IsNullOrEmpty(strzip2) Then
                country = StringUtil.GetLeft(strzip2, 4)
                country = Replace(country, ", ", "")
                If country.ToUpper = "US" Then
                    country = ""
                Else
                    country = GetCountry(country)
                End If
                strzip2 = strzip2.Remove(0, 4)
            Else
                country = ""
            End If
            ' IsVoid and IsCorrected are read as text and converted to Boolean, so a row must hold
            ' a value such as "True" or "False" there. An empty value fails to convert.
            isvoid = _dataset1.Tables(0).Rows(intIndex).Item("IsVoid").ToString
            iscorrected = _dataset1.Tables(0).Rows(intIndex).Item("IsCorrected").ToString
            RecId = _dataset1.Tables(0).Rows(intIndex).Item("ACCT_NO").ToString
            ExchangeDate = _dataset1.Tables(0).Rows(intIndex).Item("ExchangeDate").ToString
            AmtAggregate = _dataset1.Tables(0).Rows(intIndex).Item("AmtAggregate").ToString
            NumberOfShares = _dataset1.Tables(0).Rows(intIndex).Item("NumberOfShares").ToString
            Desc1 = _dataset1.Tables(0).Rows(intIndex).Item("Desc1").ToString
            Desc2 = _dataset1.Tables(0).Rows(intIndex).Item("Desc2").ToString
            d5 = Desc1 & vbCrLf & Desc2
            stockclass = _dataset1.Tables(0).Rows(intIndex).Item("StockClass").ToString

            ' name1 is P_NAME, a space and P_NAME2, so on a blank row it is " ". That passes the
            ' empty check, and Name1 becomes "" after Trim.
            If Not String.IsNullOrEmpty(govid) Then
                payeeData.CORPORATIONS_TIN_ = govid
            End If
            If Not String.IsNullOrEmpty(name1) Then
                payeeData.CORPORATIONS_Name1_ = name1.Trim()
            End If
            If Not String.IsNullOrEmpty(addr1) Then
                payeeData.CORPORATIONS_address1_ = addr1.Trim()
            End If
            If Not String.IsNullOrEmpty(addr2) Then
                payeeData.CORPORATIONS_address2_ = addr2.Trim()
            End If
            If Not String.IsNullOrEmpty(city) Then
                payeeData.CORPORATIONS_city_ = city.Trim()
            End If

            If Not String.IsNullOrEmpty(state) Then
                payeeData.CORPORATIONS_state_ = state.Trim()
            End If
            If Not String.IsNullOrEmpty(zip1) Then
                payeeData.CORPORATIONS_country_code_ = zip1.Trim()
            End If
            If Not String.IsNullOrEmpty(zip) Then
                payeeData.CORPORATIONS_ZIP_code_ = zip.Trim()
            End If
            If Not String.IsNullOrEmpty(phone) Then
                payeeData.CREDITORS_telephone_number_ = phone
            End If
            If Not String.IsNullOrEmpty(ssn) Then
                payeeData.SHAREHOLDERS_TIN_ = ssn
            End If
            If Not String.IsNullOrEmpty(name2.Trim) Then
                payeeData.SHAREHOLDERS_Name1_ = name2.Trim()
            End If
            If Not String.IsNullOrEmpty(recname2) Then
                payeeData.SHAREHOLDERS_Name2_ = recname2.Trim()
            End If
            ' Copy A puts both recipient address lines on one line, joined by a space. The other
            ' copies fill address1 and address2 separately.
            If copy = "A" Then
                If Not String.IsNullOrEmpty(recaddr1.Trim) Then
                    payeeData.SHAREHOLDERS_address1_ = prep_street_address.Trim()
                End If
            Else
                If Not String.IsNullOrEmpty(recaddr1.Trim) Then
                    payeeData.SHAREHOLDERS_address1_ = recaddr1.Trim()
                End If
                If Not String.IsNullOrEmpty(recaddr2.Trim) Then
                    payeeData.SHAREHOLDERS_address2_ = recaddr2.Trim()
                End If
            End If
            If Not String.IsNullOrEmpty(prec) Then
                payeeData.SHAREHOLDERS_city_ = prec.Trim()
            End If
            If Not String.IsNullOrEmpty(recstate) Then
                payeeData.SHAREHOLDERS_state_ = recstate.Trim()
            End If
            If Not String.IsNullOrEmpty(country) Then
                payeeData.SHAREHOLDERS_country_ = country.Trim()
            End If
            If Not String.IsNullOrEmpty(strzip2) Then
                payeeData.SHAREHOLDERS_ZIP_ = strzip2.Trim()
            End If
            ' The tax year is printed only when the payer name is not blank. It is characters
            ' three and four of SoftwareTaxYear, so placeholder rows show no year.
            If Not String.IsNullOrEmpty(name1.Trim) Then
                payeeData.For_calendar_year_ = BaseVm.SoftwareTaxYear.ToString.Substring(2, 2)
            Else
                payeeData.For_calendar_year_ = String.Empty
            End If

            payeeData.VOID_ = isvoid
            payeeData.CORRECTED_ = iscorrected

            If Not String.IsNullOrEmpty(RecId) Then
                payeeData.Account_number_ = RecId.Trim()
            End If
            If Not String.IsNullOrEmpty(ExchangeDate) Then
                ' ExchangeDate must parse as a date and NumberOfShares as an integer. Otherwise
                ' CDate or CInt throws and the whole print fails.
                payeeData.Date_sale_exchange_ = CDate(ExchangeDate)
            End If

            If Not String.IsNullOrEmpty(AmtAggregate) Then
                payeeData.Aggregate_amount_ = PrintTaxForms.GetNumber(AmtAggregate)
            End If
            If Not String.IsNullOrEmpty(NumberOfShares) Then
                payeeData.No_shares_exchange_ = CInt(NumberOfShares)
            End If
            ' Box 5 holds Desc1 and Desc2 on separate lines. It stays unset when both are blank.
            If Not String.IsNullOrEmpty(d5.Trim) Then
                payeeData.Box5_ = d5.Trim()
            End If
            If Not String.IsNullOrEmpty(stockclass) Then
                payeeData.Classes_stock_exchange_ = stockclass.Trim()
            End If
            objData.Add(payeeData)
            MyMsg.FlushMemory()
        Next

        Return objData

    End Function

    ''' <summary>
    ''' Writes the instruction back page to a new PDF in TempFolderPath and opens it. Only copy "B"
    ''' produces output. output is not used, and the laser-generated print type is always applied.
    ''' </summary>
    Public Sub Print1099CapInstructions(ByRef output As String, ByRef copy As String)

        Dim objfileName As String

        objfileName = "f1099CapInstruction.PDF"

        Dim objData As List(Of Object) = GetInstructions(1)

        Dim clsParameters As PrintParameters = New PrintParameters()
        clsParameters.PrintType = GetPrintType("Laser Generated")
        clsParameters.FormKind = GetFormKind()

        Dim strNewFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, objfileName))

        If copy = "B" Then

            Dim Forms2 As New Print_5198_LCAPB_1099CAP_2022_Backer
            Using retStrm As Stream = Forms2.PrintToPDF(objData, clsParameters)

                Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, strNewFileName))
                    retStrm.Seek(0, SeekOrigin.Begin)
                    retStrm.CopyTo(fileStream)
                    fileStream.Close()
                End Using
            End Using

            Process.Start(strNewFileName)

        End If

    End Sub
    ''' <summary>
    ''' Returns numberOfForms empty _1099_CAP objects, each with VOID_ set to True, to feed the
    ''' instruction back page.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim objData As New List(Of Object)
        For intIndex = 0 To numberOfForms - 1
            Dim InstructionData As New FireFormData.Forms2022._1099_CAP
            InstructionData.VOID_ = True
            objData.Add(InstructionData)
        Next
        Return objData
    End Function


End Class
