' Loads Form 1099-SA recipient data, fills two list boxes with a filer's unprinted and printed
' recipients, marks recipients as printed or not, and renders the forms to a printer or to PDF
' files through the FireFormPDF classes. Per-recipient calls to Prepare1099Sa merge decrypted view
' rows into the shared table Dt, while Combined1099Sa collects rows in Dt2 so that PrintTotal can
' append a payer summary row. PrintOnBlankForm, CreateVoidRecord1099SA and PrintTotal add
' placeholder rows to Dt, and PrintLast4Ssn masks its recipient numbers. Print1099Sa then copies
' Dt into _dataset1 and empties Dt, and GetTaxData turns each copied row into one form data object
' for the chosen copy. Dt and BPrintError are Shared, so pending rows and the error flag carry
' across every instance until Print1099Sa clears them.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Model.Int

Imports LanraNix.Utilities

Imports System.Threading

Public Class PrintTax1099Sa
    Inherits BaseVm

    ''' <summary>
    ''' Every SQL query and update in this class goes through this host's GetDetails and
    ''' UpdateDetails, and GetFilers passes it to each FilerVm.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Entity context created once per instance; GetFilers, GetCountry and GetProvince query
    ''' through it.
    ''' </summary>
    Private ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Holds the copy of Dt that GetTaxData reads by row index; Print1099Sa replaces it on each
    ''' run.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Holds only the latest Combined1099Sa fetch, before it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects every row fetched by Combined1099Sa; PrintTotal sums it and clears it afterwards,
    ''' so the collecting and the totalling must happen on the same instance.
    ''' </summary>
    Protected Dt2 As New DataTable            'A pointer to the current row on the datagridview
    ''' <summary>
    ''' Latest rows fetched by Prepare1099Sa, decrypted in place before they are merged into Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Data behind the top list box: this filer's rows whose form has IsPrinted = 0.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    ''' <summary>
    ''' Data behind the bottom list box: rows already marked IsPrinted = 1.
    ''' </summary>
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Shared by all instances and holds the rows Print1099Sa will print. The first Merge from
    ''' Prepare1099Sa gives it its columns, so methods that set columns by name on a new row need an
    ''' earlier merge; before that the assignment throws and the method's Catch handles it.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Set by Print1099Sa when printing fails; the next Print1099Sa call only resets it, clears the
    ''' pending rows and returns without printing.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    ''' <summary>
    ''' Set True by Prepare1099Sa and Combined1099Sa when transId is "98"; PrintTotal reads it to
    ''' add a blank void row.
    ''' </summary>
    Dim _bVoid As Boolean = False
    ''' <summary>
    ''' Only this constructor sets _currMdiHostVm; instances built with the other two constructors
    ''' leave it Nothing, so methods that query or update need an instance created here.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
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
    ''' Rebuilds Filers from scratch with one FilerVm per filer Id. Returns a message when the table
    ''' has no rows and an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerQuery = (From f In Context.Filers
                          Select f.Id)
        Filers.Clear()

        If Not filerQuery.Any Then
            Return "There are no filers/payers"
        Else
            For Each filerId In filerQuery
                Filers.Add(New FilerVm(_currMdiHostVm, filerId))
            Next
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Failures in the lookup, including a missing match, return the code as passed in.
    ''' </summary>
    Public Function GetCountry(ByVal countryCode As String) As String

        Try

            Dim countryName = (From form In Context.lkupCountries
                      Where form.Code = countryCode
                      Select form.Name).FirstOrDefault()

            If countryName.ToString <> Nothing Then
                If countryCode = "UK" Then
                End If

                Return countryCode

            End If

            Return countryCode

        Catch ex As Exception
            Return countryCode

        End Try

    End Function
    ''' <summary>
    ''' When no row matches, FirstOrDefault yields Nothing, the chained ToString throws, and the
    ''' Catch returns the code unchanged; a database error takes the same path.
    ''' </summary>
    Public Function GetProvince(ByVal provindeCode As String) As String

        Try
            Dim provinceName = (From form In Context.lkupStateOrProvinces
                    Where form.StateOrProvinceCode = provindeCode
                    Select form.Name).FirstOrDefault().ToString()

            If provinceName IsNot Nothing Then
                Return provinceName
            End If

            Return provindeCode

        Catch ex As Exception
            Return provindeCode
        End Try

    End Function

    ''' <summary>
    ''' Fills lstTop with the recipients of filer id whose 1099-SA row has IsPrinted = 0 and
    ''' lstbottom with those whose row has IsPrinted = 1, both limited by the corrected flag and the
    ''' e-file value. Each item shows TaxId, the name parts and the company name, then 100 spaces
    ''' and the ClientId, with recipient Id as its value. Errors are shown in a message box, and the
    ''' returned string stays empty.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As _
         ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As _
                      Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Dim errormessage As String = String.Empty
        Try

            Dim strPayeeQuery As String

            Dim orderBy As String = String.Empty

            Dim space As New String(" "c, 100)

            ' Sort labels map to ORDER BY clauses; any other label leaves orderBy empty, so no
            ' ORDER BY is added.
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

            Dim IrsFormName As String

            IrsFormName = "IrsFormData1099SA"

            If IrsFormName = String.Empty Then
                Exit Try
            End If

            ' SQLite's || yields NULL when any part is NULL. IFNULL turns a missing name part or
            ' company name into empty text.
            strPayeeQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || " _
                                  & "IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " _
                                  & " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & space & "' || " _
                                  & "" & IrsFormName & ".ClientId as TaxIdAndEntityName" _
                                  & "  From BusinessEntity bus, Recipient recip, " _
                                  & "" & IrsFormName & " where recip.RecipientEntityId = bus.Id" _
                                  & " And " & IrsFormName & ".RecipientId = recip.Id " _
                                  & " And " & IrsFormName & ".IsPrinted = 0 and " _
                                  & "recip.FilerId = " & id

            ' isCorrected selects either corrected or original forms; no call lists both together.
            If isCorrected = True Then
                strPayeeQuery &= " And " & IrsFormName & ".IsCorrected = 1 "
            Else
                strPayeeQuery &= " And " & IrsFormName & ".IsCorrected = 0 "
            End If

            ' isEfiled = 2 drops the e-file condition so both kinds are listed; any other value
            ' must equal the stored IsEfile. The ORDER BY goes last in both branches, after every
            ' condition.
            If Not isEfiled = 2 Then
                strPayeeQuery &= " And " & IrsFormName & ".IsEfile = " & isEfiled & " " & orderBy
            Else
                strPayeeQuery &= orderBy
            End If

            Me.DtNotPrintRecipients = _currMdiHostVm.GetDetails(strPayeeQuery)

            ' The display text starts with bus.TaxId, which the code decrypts: the first 24
            ' characters are decrypted and swapped back into the text. A display text shorter than
            ' 24 characters makes Substring throw, which ends the method at its Catch before
            ' either list is bound.
            For A = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim sid As String = DtNotPrintRecipients.Rows(A)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim sidval = DataEncryption.Decrypt(sid)
                DtNotPrintRecipients.Rows(A)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(A)("TaxIdAndEntityName").ToString().Replace(sid, sidval)
            Next

            Dim ds As New DataSet
            ' Both tables go into one DataSet, so ds.Tables(0) feeds the top list and ds.Tables(1)
            ' the bottom one.
            ds.Tables.Add(Me.DtNotPrintRecipients)

            Dim bsr As New BindingSource
            bsr.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsr
            ' Setting DataSource selects the first item, so SelectedIndex -1 leaves the list with
            ' nothing selected.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search, and searchtop picks
            ' which list is filtered while the other stays unfiltered. Single quotes are doubled
            ' so the text stays inside the RowFilter literal, e.g. a'b becomes a''b.
            If Not searchtext = "Search for Recipient" AndAlso searchtop Then
                bsr.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsr.RemoveFilter()
            End If

            ' For TIN the binding source re-sorts by the display text, which now begins with the
            ' decrypted TaxId, so the list follows the plain numbers rather than the stored values
            ' that ORDER BY used.
            If sorting = "TIN" Then
                bsr.Sort = "TaxIdAndEntityName ASC"
            End If
            ' print recipients ---------------------
            strPayeeQuery =   "Select recip.Id as Id, bus.TaxId || ' - ' || " _
                                                & "IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " _
                                                & " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & space & "' || " _
                                                & "" & IrsFormName & ".ClientId as TaxIdAndEntityName" _
                                                & "  From BusinessEntity bus, Recipient recip, " _
                                                & "" & IrsFormName & " where recip.RecipientEntityId = bus.Id" _
                                                & " And  " & IrsFormName & ".RecipientId = recip.Id " _
                                                & " And " & IrsFormName & ".IsPrinted = 1 and " _
                                                & "recip.FilerId = " & id

            If isCorrected = True Then
                strPayeeQuery &= " And " & IrsFormName & ".IsCorrected = 1 "
            Else
                strPayeeQuery &= " And " & IrsFormName & ".IsCorrected = 0 "
            End If

            If Not isEfiled = 2 Then
                strPayeeQuery &= " And " & IrsFormName & ".IsEfile = " & isEfiled & " " & orderBy
            Else
                strPayeeQuery &= orderBy
            End If

            ' The second query matches the first except for IsPrinted = 1, and its rows get the
            ' same 24-character decryption before filling the bottom list.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strPayeeQuery)

            For B = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim sid2 As String = DtPrintedRecipients.Rows(B)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim sidval2 = DataEncryption.Decrypt(sid2)
                DtPrintedRecipients.Rows(B)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(B)("TaxIdAndEntityName").ToString().Replace(sid2, sidval2)
            Next

            ds.Tables.Add(Me.DtPrintedRecipients)

            Dim bsbottom As New BindingSource
            bsbottom.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsbottom
            lstbottom.SelectedIndex = -1


            ' The bottom list is filtered only when the search targets it, that is when searchtop
            ' is False.
            If Not searchtext = "Search for Recipient" AndAlso Not searchtop Then
                bsbottom.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bsbottom.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bsbottom.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return errormessage

    End Function

    ''' <summary>
    ''' Marks only the row matching both recipient and ClientId. The result is empty on success
    ''' and holds the error text on failure.
    ''' </summary>
    Public Function SetPrinted1099Sa(ByRef id As String, ByRef trans As String) As String

        Try

            Dim strSQL As String

            strSQL = "UPDATE IrsFormData1099sa SET IsPrinted = 1 "
            ' Quotes in both values are doubled so each stays a single SQL string literal;
            ' RecipientId and ClientId are both compared as text.
            strSQL &= "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And " & "ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(strSQL)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Same match as SetPrinted1099Sa, setting IsPrinted back to 0. Errors are returned as text.
    ''' </summary>
    Public Function SetNotPrinted1099Sa(ByRef id As String, ByRef trans As String) As String

        Try

            Dim strSQL As String

            strSQL = "UPDATE IrsFormData1099sa SET IsPrinted = 0 "
            strSQL &= "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And " & "ClientId = '" & Replace(trans, "'", "''") & "'"

            _currMdiHostVm.UpdateDetails(strSQL)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Fetches the view rows for one payer, recipient and ClientId, decrypts the recipient SSN and
    ''' the federal ID, and merges the result into the shared Dt. A transId of "98" or "99" fetches
    ''' nothing, and of the two only "98" leaves _bVoid True.
    ''' </summary>
    Public Sub Prepare1099Sa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            If transId <> "98" AndAlso transId <> "99" Then
                Dim strPayeeQuery = "select * from viewForm1099SaPerRecipientPerFiler "
                ' payerId and payeeId are inserted without quotes, so they must be numeric text;
                ' transId is quoted with its quotes doubled.
                strPayeeQuery &= "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtListbox = _currMdiHostVm.GetDetails(strPayeeQuery)

                Dim recZip As String
                Dim strState As String

                For A = 0 To DtListbox.Rows.Count - 1

                    DtListbox.Rows(A)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(A)("R_SSN").ToString)
                    DtListbox.Rows(A)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(A)("FEDERALID").ToString)

                    'Below is for Processing CA Provinces
                    recZip = DtListbox.Rows(A)("RecZip").ToString
                    ' A blank RecZip skips the check. Otherwise its first two characters are
                    ' compared with "CA", and only on a match is RecState replaced by the name
                    ' from GetProvince, or kept as its code when no province matches.
                    If Not String.IsNullOrEmpty(recZip.Trim()) Then
                        recZip = StringUtil.GetLeft(recZip, 2)
                        If recZip = "CA" Then
                            'Determine Whether it is a  Canadatian Province
                            strState = DtListbox.Rows(A)("RecState").ToString
                            DtListbox.Rows(A)("RecState") = GetProvince(strState)
                        End If
                    End If

                Next

                ' Merge appends the rows; on the first call, when Dt has no columns yet, it also
                ' copies the view's columns into Dt.
                Dt.Merge(DtListbox)

            End If

            ' _bVoid is reset on every call, so only the latest call decides. If the query above
            ' throws, these lines are skipped and the Catch clears _bVoid.
            _bVoid = False
            If transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            _bVoid = False
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Masks R_SSN in every row of Dt in place. An 11-character value not starting with "000" keeps
    ''' only its last four digits, so "123-45-6789" becomes "***-**-6789"; a 10-character value not
    ''' starting with "00", such as "12-3456789", becomes "**-***6789". Any other value, including
    ''' empty text, is replaced with empty text, and errors are swallowed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim ssn As String
            Dim tmp As String = String.Empty
            For i = 0 To Dt.Rows.Count - 1
                ssn = Dt.Rows(i)("R_SSN").ToString
                tmp = String.Empty

                If Len(ssn) = 11 AndAlso ssn.Substring(0,3) <> "000" Then
                    tmp = "***-**-" & StringUtil.GetRight(ssn, 4)
                ElseIf Len(ssn) = 10 AndAlso ssn.Substring(0, 2) <> "00" Then
                    tmp = "**-***" & StringUtil.GetRight(ssn, 4)
                End If

                Dt.Rows(i)("R_SSN") = tmp
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fetches the same view rows as Prepare1099Sa, without decryption, and merges them into Dt2 so
    ''' PrintTotal can sum them. A successful fetch sets _bVoid False, "98" sets it True, and "99"
    ''' or a failed fetch leaves it unchanged.
    ''' </summary>
    Public Sub Combined1099Sa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try

            If transId <> "98" AndAlso transId <> "99" Then
                Dim strPayeeQuery = "select * from viewForm1099SaPerRecipientPerFiler "
                strPayeeQuery &= "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(strPayeeQuery)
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
    ''' Appends one row with empty text fields and IsVoid True. Every flag column is set because
    ''' GetTaxData applies CBool to each flag's text, and a null flag gives empty text that CBool
    ''' cannot convert.
    ''' </summary>
    Private Sub CreateVoidRecord1099SA()

        Try

            Dim drVoid As DataRow = Dt.NewRow

            drVoid("ACCT_NO") = ""
            drVoid("R_SSN") = ""
            drVoid("R_FNAME") = ""
            drVoid("R_LNAME") = ""
            drVoid("R_NAME2") = ""
            drVoid("ID_CLIENT") = ""
            drVoid("IsVoid") = True
            drVoid("IsCorrected") = False
            drVoid("IsHSA") = False
            drVoid("IsArcherHSA") = False
            drVoid("IsMaHSA") = False

            Dt.Rows.Add(drVoid)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the void row when _bVoid is set, then, only when transid is "99" and Dt2 holds rows,
    ''' appends one summary row built from Dt2. _bVoid is not cleared here, so each call made while
    ''' it is True adds another void row. Early returns leave Dt2 untouched; once the summary is
    ''' attempted, the Finally empties Dt2 even if building the row failed.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If _bVoid Then
            CreateVoidRecord1099SA()
            'Print the Void form
        End If

        Dim dtTmp As DataTable

        If Dt2.Rows.Count = 0 Then
            Exit Sub
        End If

        If transid <> "99" Then     'not Print Last Listbox. Empty the array
            Exit Sub
        End If

        dtTmp = Dt2.Copy()

        Try

            ' The payer name is taken from the first row alone.
            Dim payerName As String = dtTmp.Rows(0)("P_NAME").ToString & " " & dtTmp.Rows(0)("P_NAME2").ToString

            Dim recipientCount As String = dtTmp.Rows.Count.ToString

            ' Compute sums each column over all rows, e.g. gross distributions 100, 250 and 50
            ' give "400". With no non-null values it returns DBNull, whose text is empty, and the
            ' matching field is left unset below.
            Dim sumGrossDistribution As String = dtTmp.Compute("SUM(GrossDistribution)", "").ToString
            Dim sumEarnings As String = dtTmp.Compute("SUM(Earnings)", "").ToString
            Dim sumFairMaket As String = dtTmp.Compute("SUM(FairMaket)", "").ToString

            Dim drPayer As DataRow = Dt.NewRow

            drPayer("P_NAME") = payerName.Trim
            drPayer("P_NAME2") = String.Empty
            ' The address line carries the NumberOfRecipients label, a space and the row count,
            ' e.g. "3" for three rows.
            drPayer("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & recipientCount
            If sumGrossDistribution <> "" Then drPayer("GrossDistribution") = sumGrossDistribution
            If sumEarnings <> "" Then drPayer("Earnings") = sumEarnings
            If sumFairMaket <> "" Then drPayer("FairMaket") = sumFairMaket

            ' The summary row is marked void, and every flag is set so GetTaxData can convert it.
            drPayer("IsVoid") = True
            drPayer("IsCorrected") = False
            drPayer("IsHSA") = False
            drPayer("IsArcherHSA") = False
            drPayer("IsMaHSA") = False

            Dt.Rows.Add(drPayer)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Dt2.Clear()
            dtTmp.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts placeholder rows ahead of every other row in Dt, so the first one or two form
    ''' positions print with no recipient data. ThreeUpVoidPrintBlank and ThreeUpVoidPrintPrint add
    ''' one void row, ThreeUpKeepPrintBlank and ThreeUpKeepPrintPrint one non-void row,
    ''' ThreeUpVoidVoidPrint two void rows and ThreeUpKeepKeepPrint two non-void rows; any other
    ''' value adds nothing. Errors are swallowed.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try

            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim drVoid As DataRow = Dt.NewRow()
                drVoid("IsVoid") = True
                drVoid("IsCorrected") = False
                drVoid("IsHSA") = False
                drVoid("IsArcherHSA") = False
                drVoid("IsMaHSA") = False

                Dt.Rows.InsertAt(drVoid, 0)

            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim drVoid As DataRow = Dt.NewRow()
                drVoid("IsVoid") = False
                drVoid("IsCorrected") = False
                drVoid("IsHSA") = False
                drVoid("IsArcherHSA") = False
                drVoid("IsMaHSA") = False
                Dt.Rows.InsertAt(drVoid, 0)

            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim drVoid As DataRow = Dt.NewRow()
                drVoid("IsVoid") = True
                drVoid("IsCorrected") = False
                drVoid("IsHSA") = False
                drVoid("IsArcherHSA") = False
                drVoid("IsMaHSA") = False
                Dt.Rows.InsertAt(drVoid, 0)

                Dim drVoid1 As DataRow = Dt.NewRow()
                drVoid1("IsVoid") = True
                drVoid1("IsCorrected") = False
                drVoid1("IsHSA") = False
                drVoid1("IsArcherHSA") = False
                drVoid1("IsMaHSA") = False
                ' Index 1 places the second placeholder right after the first, still ahead of
                ' every recipient row.
                Dt.Rows.InsertAt(drVoid1, 1)

            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim drVoid As DataRow = Dt.NewRow()
                drVoid("IsVoid") = False
                drVoid("IsCorrected") = False
                drVoid("IsHSA") = False
                drVoid("IsArcherHSA") = False
                drVoid("IsMaHSA") = False
                Dt.Rows.InsertAt(drVoid, 0)

                Dim drVoid1 As DataRow = Dt.NewRow()
                drVoid1("IsVoid") = False
                drVoid1("IsCorrected") = False
                drVoid1("IsHSA") = False
                drVoid1("IsArcherHSA") = False
                drVoid1("IsMaHSA") = False
                Dt.Rows.InsertAt(drVoid1, 1)

            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Prints or views the rows gathered in Dt as copy A, B or C, then leaves Dt and DtListbox
    ''' empty. output "View" writes a PDF to the temp folder under a name from FileExistIncrementer
    ''' and opens it; any other output sends the forms to the printer. leftright and topmargin
    ''' become the pre-printed offset as Point(left, top).
    ''' </summary>
    Public Sub Print1099Sa(ByRef output As String, ByRef copy As String, ByRef topmargin As String, _
                            ByRef leftright As String, ByRef bottomPosition As String, ByRef printOption As String)

        Dim dtTmp As DataTable
        Dim varListOfObjects As List(Of Object)
        Dim Print_5123_LSAA_1099SA_2022 As New FireFormPDF.Forms2022.Print_5123_LSAA_1099SA_2022_OUTPUT
        Dim Print_5124_LSAA_B_1099SA_2022 As New FireFormPDF.Forms2022.Print_5124_LSAA_B_1099SA_2022_OUTPUT
        Dim Print_5125_LSAC_1099SA_2022 As New FireFormPDF.Forms2022.Print_5125_LSAC_1099SA_2022_OUTPUT

        Try

            ' A failure on the previous call leaves BPrintError set; this call only clears that
            ' flag and the pending rows, so nothing prints until the call after it.
            If BPrintError Then
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Sub
            End If

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' Dt is copied into a new DataSet before being cleared, because GetTaxData reads
            ' _dataset1.Tables(0) by index, and Dt then starts empty for the next batch even if
            ' printing fails.
            dtTmp = Dt.Copy()
            _dataset1.Tables.Add(dtTmp)

            ' CInt throws on non-numeric margins; the outer Catch then shows the error, sets
            ' BPrintError and clears Dt.
            Dim oleft As Integer = CInt(leftright)
            Dim otop As Integer = CInt(topmargin)
            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            ' One form data object per copied row, in row order, so placeholder rows inserted at
            ' the top print first.
            varListOfObjects = GetTaxData(_dataset1.Tables(0).Rows.Count)

            ' Set up the parameters.
            Dim ClsPrntPara As New FireFormPDF.PrintParameters()
            ClsPrntPara.PrintType = GetPrintType(printOption)
            ClsPrntPara.FormKind = GetFormKind()
            ClsPrntPara.PrePrintedOffset = New Point(oleft, otop)
            ClsPrntPara.PrePrintedSizeOffset = New Point(0, 0)


            Dim toViewPath As String

            If output = "View" Then
                Dim childToView As String

                ' Errors inside each viewing block are shown here and do not set BPrintError,
                ' unlike errors that reach the outer Catch.
                If copy = "A" Then
                    'Need to view the form
                    Try
                        toViewPath = Path.Combine(BaseVm.TempFolderPath, "1099Sa_Copy_A.PDF")
                        childToView = PrintTaxForms.FileExistIncrementer(toViewPath)

                        Dim printStream As Stream = Print_5123_LSAA_1099SA_2022.PrintToPDF(varListOfObjects, ClsPrntPara)
                        Dim File1SavePath = Path.Combine(BaseVm.TempFolderPath, childToView)

                        Dim fs As FileStream = File.Create(File1SavePath)
                        Thread.Sleep(500)
                        ' Rewinding makes CopyTo write the stream from its first byte, whatever
                        ' position PrintToPDF left it at.
                        printStream.Seek(0, SeekOrigin.Begin)
                        printStream.CopyTo(fs)
                        fs.Close()

                        Process.Start(childToView)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

                If copy = "B" Then
                    'Need to view the form
                    Try
                        toViewPath = Path.Combine(BaseVm.TempFolderPath, "1099Sa_Copy_B.PDF")
                        childToView = PrintTaxForms.FileExistIncrementer(toViewPath)

                        Dim printStream As Stream = Print_5124_LSAA_B_1099SA_2022.PrintToPDF(varListOfObjects, ClsPrntPara)
                        Dim File1SavePath = Path.Combine(BaseVm.TempFolderPath, childToView)

                        Dim fs As FileStream = File.Create(File1SavePath)
                        Thread.Sleep(500)
                        printStream.Seek(0, SeekOrigin.Begin)
                        printStream.CopyTo(fs)
                        fs.Close()

                        Process.Start(childToView)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If

                If copy = "C" Then
                    'Need to view the form
                    Try
                        toViewPath = Path.Combine(BaseVm.TempFolderPath, "1099Sa_Copy_C.PDF")
                        childToView = PrintTaxForms.FileExistIncrementer(toViewPath)

                        Dim printStream As Stream = Print_5125_LSAC_1099SA_2022.PrintToPDF(varListOfObjects, ClsPrntPara)
                        Dim File1SavePath = Path.Combine(BaseVm.TempFolderPath, childToView)

                        Dim fs As FileStream = File.Create(File1SavePath)
                        Thread.Sleep(500)
                        printStream.Seek(0, SeekOrigin.Begin)
                        printStream.CopyTo(fs)
                        fs.Close()

                        Process.Start(childToView)

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try


                End If

            Else
                ' Copies A, B and C each use their own output class; a copy value other than those
                ' three prints nothing.
                If copy = "A" Then
                    Print_5123_LSAA_1099SA_2022.Print(varListOfObjects, ClsPrntPara)
                End If

                If copy = "B" Then
                    Print_5124_LSAA_B_1099SA_2022.Print(varListOfObjects, ClsPrntPara)
                End If

                If copy = "C" Then
                    Print_5125_LSAC_1099SA_2022.Print(varListOfObjects, ClsPrntPara)
                End If
            End If
            MyMsg.FlushMemory()

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")

            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()

        End Try

    End Sub

    ''' <summary>
    ''' Only the exact text "Laser Generated" selects Laser; every other option, including empty
    ''' text, selects PrePrinted.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum

        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.Laser
        Else
            Return FireFormPDF.PrintParameters.PrintTypeEnum.PrePrinted
        End If

    End Function



    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum

        Return FireFormPDF.PrintParameters.FormKindEnum.Form

    End Function


    ''' <summary>
    ''' Builds one _1099_SA object for each of the first numberOfForms rows of _dataset1.Tables(0),
    ''' so Print1099Sa must fill _dataset1 first. Text fields are copied only when non-empty, and
    ''' the rest stay unassigned.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)

        Dim listOfTaxData = New List(Of Object)
        Dim RECIPIENTS_TIN As String
        Dim TRUSTEES_Name1 As String
        Dim TRUSTEES_Name2 As String
        Dim TRUSTEES_address_1 As String
        Dim TRUSTEES_address_2 As String
        Dim TRUSTEES_city As String
        Dim TRUSTEES_state As String
        Dim First4ZipCodeF As String
        Dim TRUSTEES_ZIP_code As String
        Dim TRUSTEES_telephone_number As String
        Dim R_SSN As String
        Dim R_FNAME As String
        Dim R_MNAME As String
        Dim R_LNAME As String
        Dim R_SUFFIX As String
        Dim RECIPIENTS_Name1 As String
        Dim RECIPIENTS_Name2 As String
        Dim RECIPIENTS_address As String
        Dim RECIPIENTS_city As String
        Dim RECIPIENTS_state As String
        Dim First4ZipCode As String
        Dim RECIPIENTS_ZIP As String
        Dim IsVoid As Boolean
        Dim IsCorrected As Boolean
        Dim IsHSA As Boolean
        Dim IsArcherHSA As Boolean
        Dim IsMaHSA As Boolean
        Dim Account_number_ As String
        Dim Gross_distribution_ As String
        Dim Earnings_on_excess_cont_ As String
        Dim FMV_date_of_death_ As String
        Dim Distribution_code_ As String

        For i = 0 To numberOfForms - 1

            'Input the data to the class object
            Dim Print_5123_LSAA_1099SA_2022 As New FireFormData.Forms2022._1099_SA

            ' FEDERALID, decrypted in Prepare1099Sa, fills TRUSTEES_TIN_ below, while R_SSN fills
            ' RECIPIENTS_TIN_.
            RECIPIENTS_TIN = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString
            TRUSTEES_Name1 = _dataset1.Tables(0).Rows(i)("P_NAME").ToString
            TRUSTEES_Name2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString
            TRUSTEES_address_1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString
            TRUSTEES_address_2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString
            TRUSTEES_city = _dataset1.Tables(0).Rows(i)("FilerCity").ToString
            TRUSTEES_state = _dataset1.Tables(0).Rows(i)("FilerState").ToString
            TRUSTEES_ZIP_code = _dataset1.Tables(0).Rows(i)("FilerZip").ToString

            ' The first four characters are treated as a country prefix: with ", " removed, "US,
            ' 12345" gives "US", which is dropped, and the remainder "12345" becomes the ZIP. A
            ' non-empty value shorter than four characters makes Remove throw, ending the run in
            ' Print1099Sa's Catch.
            If Not String.IsNullOrEmpty(TRUSTEES_ZIP_code) Then

                First4ZipCodeF = StringUtil.GetLeft(TRUSTEES_ZIP_code, 4)
                First4ZipCodeF = Replace(First4ZipCodeF, ", ", "")

                If First4ZipCodeF.ToUpper() = "US" Then
                    'Remove the US code if any
                    First4ZipCodeF = ""
                End If

                TRUSTEES_ZIP_code = TRUSTEES_ZIP_code.Remove(0, 4)
            Else
                First4ZipCodeF = String.Empty
            End If

            TRUSTEES_telephone_number = _dataset1.Tables(0).Rows(i)("Phone").ToString

            R_SSN = _dataset1.Tables(0).Rows(i)("R_SSN").ToString
            R_FNAME = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString
            R_MNAME = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString
            R_LNAME = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString
            R_SUFFIX = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString
            ' Name parts are joined with single spaces, so missing parts leave extra inner spaces;
            ' only the ends are trimmed below.
            RECIPIENTS_Name1 = R_FNAME & " " & R_MNAME & " " & R_LNAME & " " & R_SUFFIX
            RECIPIENTS_Name2 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString

            Dim RECIPIENTS_address_Line1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
            Dim RECIPIENTS_address_Line2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()

            RECIPIENTS_address = RECIPIENTS_address_Line1 & " " & RECIPIENTS_address_Line2
            RECIPIENTS_city = _dataset1.Tables(0).Rows(i)("RecCity").ToString
            RECIPIENTS_state = _dataset1.Tables(0).Rows(i)("RecState").ToString
            RECIPIENTS_ZIP = _dataset1.Tables(0).Rows(i)("RecZip").ToString

            ' Same split as for the trustee, except that a non-US prefix goes through GetCountry
            ' before it fills RECIPIENTS_country_.
            If Not String.IsNullOrEmpty(RECIPIENTS_ZIP) Then

                First4ZipCode = StringUtil.GetLeft(RECIPIENTS_ZIP, 4)
                First4ZipCode = Replace(First4ZipCode, ", ", "")

                If First4ZipCode.ToUpper() = "US" Then
                    'Remove the US code if any
                    First4ZipCode = ""
                Else
                    First4ZipCode = GetCountry(First4ZipCode)
                End If

                RECIPIENTS_ZIP = RECIPIENTS_ZIP.Remove(0, 4)
            Else
                First4ZipCode = ""
            End If


            ' CBool on a null flag column throws, since its text is empty; this is why rows added
            ' by this class set every flag.
            IsVoid = CBool(_dataset1.Tables(0).Rows(i)("IsVoid").ToString)
            IsCorrected = CBool(_dataset1.Tables(0).Rows(i)("IsCorrected").ToString)
            IsHSA = CBool(_dataset1.Tables(0).Rows(i)("IsHSA").ToString)
            IsArcherHSA = CBool(_dataset1.Tables(0).Rows(i)("IsArcherHSA").ToString)
            IsMaHSA = CBool(_dataset1.Tables(0).Rows(i)("IsMaHSA").ToString)

            Account_number_ = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString
            Gross_distribution_ = _dataset1.Tables(0).Rows(i)("GrossDistribution").ToString
            Earnings_on_excess_cont_ = _dataset1.Tables(0).Rows(i)("Earnings").ToString
            FMV_date_of_death_ = _dataset1.Tables(0).Rows(i)("FairMaket").ToString
            Distribution_code_ = _dataset1.Tables(0).Rows(i)("DistributionCode").ToString

            If Not String.IsNullOrEmpty(RECIPIENTS_TIN) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_TIN_ = RECIPIENTS_TIN

            Print_5123_LSAA_1099SA_2022.TRUSTEES_Name1_ = (TRUSTEES_Name1 & " " & TRUSTEES_Name2).Trim

            If Not String.IsNullOrEmpty(TRUSTEES_address_1) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_address_1_ = TRUSTEES_address_1

            If Not String.IsNullOrEmpty(TRUSTEES_address_2) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_address_2_ = TRUSTEES_address_2
            If Not String.IsNullOrEmpty(TRUSTEES_city) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_city_ = TRUSTEES_city.Trim
            If Not String.IsNullOrEmpty(TRUSTEES_state) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_state_ = TRUSTEES_state.Trim
            If Not String.IsNullOrEmpty(First4ZipCodeF) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_country_code_ = First4ZipCodeF.Trim
            If Not String.IsNullOrEmpty(TRUSTEES_ZIP_code) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_ZIP_code_ = TRUSTEES_ZIP_code.Trim
            If Not String.IsNullOrEmpty(TRUSTEES_telephone_number) Then Print_5123_LSAA_1099SA_2022.TRUSTEES_telephone_number_ = TRUSTEES_telephone_number

            If Not String.IsNullOrEmpty(R_SSN) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_TIN_ = R_SSN

            If Not String.IsNullOrEmpty(RECIPIENTS_Name1.Trim) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_Name1_ = RECIPIENTS_Name1.Trim
            If Not String.IsNullOrEmpty(RECIPIENTS_Name2) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_Name2_ = RECIPIENTS_Name2.Trim
            If Not String.IsNullOrEmpty(RECIPIENTS_address.Trim) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_address_ = RECIPIENTS_address.Trim

            If Not String.IsNullOrEmpty(RECIPIENTS_city) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_city_ = RECIPIENTS_city.Trim
            If Not String.IsNullOrEmpty(RECIPIENTS_state) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_state_ = RECIPIENTS_state.Trim
            If Not String.IsNullOrEmpty(First4ZipCode) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_country_ = First4ZipCode.Trim
            If Not String.IsNullOrEmpty(RECIPIENTS_ZIP) Then Print_5123_LSAA_1099SA_2022.RECIPIENTS_ZIP_ = RECIPIENTS_ZIP.Trim


            ' The year prints only when the trustee name is non-blank, as characters three and
            ' four of the year text, which are the last two digits of a four-digit year;
            ' placeholder rows without P_NAME therefore print no year.
            If Not String.IsNullOrEmpty(TRUSTEES_Name1.Trim) Then
                Print_5123_LSAA_1099SA_2022.calendar_year_ = BaseVm.SoftwareTaxYear.ToString.Substring(2, 2)
            Else
                Print_5123_LSAA_1099SA_2022.calendar_year_ = String.Empty
            End If

            Print_5123_LSAA_1099SA_2022.VOID_ = IsVoid
            Print_5123_LSAA_1099SA_2022.CORRECTED_ = IsCorrected

            If Not String.IsNullOrEmpty(Account_number_) Then Print_5123_LSAA_1099SA_2022.Account_number_ = Account_number_
            If Not String.IsNullOrEmpty(Distribution_code_) Then Print_5123_LSAA_1099SA_2022.Distribution_code_ = Distribution_code_

            If Not String.IsNullOrEmpty(Gross_distribution_) Then Print_5123_LSAA_1099SA_2022.Gross_distribution_ = PrintTaxForms.GetNumber(Gross_distribution_)
            If Not String.IsNullOrEmpty(Earnings_on_excess_cont_) Then Print_5123_LSAA_1099SA_2022.Earnings_on_excess_cont_ = PrintTaxForms.GetNumber(Earnings_on_excess_cont_)
            If Not String.IsNullOrEmpty(FMV_date_of_death_) Then Print_5123_LSAA_1099SA_2022.FMV_date_of_death_ = PrintTaxForms.GetNumber(FMV_date_of_death_)
            ' If several account flags are true, the last matching line wins, so IsMaHSA overrides
            ' IsArcherHSA, which overrides IsHSA; with none set, Type_of_account_ is not assigned.
            If IsHSA Then Print_5123_LSAA_1099SA_2022.Type_of_account_ = FireFormInterfaces.Forms2022.e_1099_SAType_of_account_.ar1
            If IsArcherHSA Then Print_5123_LSAA_1099SA_2022.Type_of_account_ = FireFormInterfaces.Forms2022.e_1099_SAType_of_account_.ar2
            If IsMaHSA Then Print_5123_LSAA_1099SA_2022.Type_of_account_ = FireFormInterfaces.Forms2022.e_1099_SAType_of_account_.ar3

            listOfTaxData.Add(Print_5123_LSAA_1099SA_2022)
            MyMsg.FlushMemory()

        Next

        Return listOfTaxData
    End Function

    ''' <summary>
    ''' Writes the back page of copy B to a PDF in the temp folder and opens it, always in laser
    ''' layout; any other copy value produces nothing.
    ''' </summary>
    Public Sub Print1099SaInstructions(ByRef output As String, ByRef copy As String)

        Dim Print_5124_LSAA_B_1099SA_2022 As New FireFormPDF.Forms2022.Print_5124_LSAA_B_1099SA_2022_Backer
        Dim toSavePath As String
        Dim varListOfObjects As List(Of Object)

        toSavePath = "f1099SaInstruction.PDF"
        varListOfObjects = GetInstructions(1)

        ' Set up the parameters.
        Dim ClsPrntPara As New FireFormPDF.PrintParameters() With {.PrintType = GetPrintType("Laser Generated"),
                                                                   .FormKind = GetFormKind()}

        Dim childToView As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, toSavePath))
        If copy = "B" Then
            'Need to view the form
            Dim pdfStream As Stream = Print_5124_LSAA_B_1099SA_2022.PrintToPDF(varListOfObjects, ClsPrntPara)
            Dim toTempPath = Path.Combine(BaseVm.TempFolderPath, childToView)
            Dim fs As FileStream = File.Create(toTempPath)
            pdfStream.Seek(0, SeekOrigin.Begin)
            pdfStream.CopyTo(fs)
            fs.Close()

            Process.Start(childToView)
        End If

    End Sub


    ''' <summary>
    ''' Returns numberOfForms data objects, each with only VOID_ set to True.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)

        Dim listOfTaxData = New List(Of Object)

        For i = 0 To numberOfForms - 1

            Dim Print_5124_LSAA_B_1099SA_2022 As New FireFormData.Forms2022._1099_SA

            Print_5124_LSAA_B_1099SA_2022.VOID_ = True

            listOfTaxData.Add(Print_5124_LSAA_B_1099SA_2022)

        Next

        Return listOfTaxData

    End Function

End Class
