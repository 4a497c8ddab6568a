#Region "Imports directives"
Imports LanraNix.Utilities.StringUtil
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

#End Region
''' <summary>
''' Loads the 1099-S recipients of one filer into two list boxes, split by printed status, switches
''' each form record's printed flag, and builds and prints the report rows for those forms. Calls to
''' Prepare1099S for each recipient fill the shared table Dt with decrypted form rows, and
''' Combined1099S collects the same rows, not decrypted, into Dt2 for totals. PrintTotal then adds a
''' void row when the last transaction id was "98", and for "99" a summary row built from Dt2. A
''' print method binds Dt to a Crystal Reports document, prints it and empties Dt, so rows must be
''' gathered before printing.
''' </summary>
Public Class PrintTax1099S
    Inherits _BaseVM
    ''' <summary>
    ''' Only the constructor taking an MdiHostVM sets this, and every query and update in this class
    ''' goes through it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Private _viewer As CrystalViewerVM

#Region "Constructors and populators"

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm

    End Sub

    ''' <summary>
    ''' Leaves _currMdiHostVm unset, so the methods that query or update through it need the first
    ''' constructor instead.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm

    End Sub

    Public Sub New()

    End Sub

#End Region


    ''' <summary>
    ''' Refilled by GetFilers, which clears it first so repeated calls do not duplicate entries.
    ''' </summary>
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Holds the last result of Combined1099S's query before it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As DataTable = New DataTable
    ''' <summary>
    ''' Builds up Combined1099S rows until PrintTotal summarizes them and clears it.
    ''' </summary>
    Protected Dt2 As DataTable = New DataTable
    ''' <summary>
    ''' Holds the last decrypted result of Prepare1099S and is cleared after each print.
    ''' </summary>
    Protected DtListbox As DataTable = New DataTable
    ''' <summary>
    ''' Shared by every instance; its columns come from the first merge in Prepare1099S, which
    ''' CreateVoidRecord1099S and PrintTotal rely on when they call NewRow.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    ''' <summary>
    ''' Replaced on each PopulateRecipientsForPrinting call by the query result for the top list;
    ''' the next field does the same for the bottom list.
    ''' </summary>
    Protected DtNotPrintRecipients As DataTable = New DataTable
    Protected DtPrintedRecipients As DataTable = New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set from the transaction id by Prepare1099S or Combined1099S; PrintTotal adds a void row
    ''' when it is True.
    ''' </summary>
    Private _bVoid As Boolean = False
    ''' <summary>
    ''' Reports no validation errors, since the dictionary is always empty.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function
    ''' <summary>
    ''' Builds one FilerVm for each filer id in the context, all sharing this host. Returns a
    ''' message when there are no filers and an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = From f In _Context.Filers Select f.Id
        Filers.Clear()
        If Not filerIds.Any() Then Return "There are no filers/payers"
        For Each filerId As Integer In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
        Next
        Return String.Empty

    End Function
#Region "implementation of abstract methods"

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

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

#End Region

#Region "1099S logic"


    ''' <summary>
    ''' Runs two queries for filer Id, one for forms not yet printed and one for forms already
    ''' printed, and binds them to lstTop and lstbottom with Id as value and a TIN, name and
    ''' ClientId string as display text. isCorrected limits both lists to corrected forms. isEfiled
    ''' of 0 or 1 filters IsEfile, while 2 leaves it unfiltered. Errors appear in a message box.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef Id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Try
            Dim SQLStr As String
            Dim spaces As String
            Dim formTable As String = String.Empty
            Dim strSort As String = String.Empty

            Dim dsname As DataSet
            Dim bindingSrc As BindingSource
            Dim bindingSrc2 As BindingSource
            ' This padding goes between the names and ClientId in both display strings, so
            ' ClientId always ends the text after a wide gap.
            spaces = New String(" "c, 100)
            ' Turns the sort option into an ORDER BY clause; an option not listed here leaves
            ' strSort empty, so no ordering is added.
            If sorting = "Select Sort Option" Then
                strSort = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strSort = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strSort = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strSort = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strSort = "ORDER BY bus.EntityName2"
            End If

            formTable = "IrsFormData1099s"
            If formTable = String.Empty Then Exit Function

            '===============================================================================================================================================================
            'NOT PRINTED
            '===============================================================================================================================================================
            SQLStr = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  " _
                      & "IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" + spaces + "' || " + formTable + ".ClientId as TaxIdAndEntityName " _
                      & " From BusinessEntity bus, Recipient recip, " + formTable + " where recip.RecipientEntityId = bus.Id And " _
                       & formTable + ".RecipientId = recip.Id  And " + formTable + ".IsPrinted = 0 and recip.FilerId = " + CStr(Id)

            ' The corrected filter goes in before the IsEfile clause because strSort has to end
            ' the statement.
            If isCorrected = True Then
                SQLStr = SQLStr + " And " + formTable + ".IsCorrected = 1 "
            End If
            ' Any value other than 2 is compared directly; for example, 1 with TIN sorting adds
            ' "And IrsFormData1099s.IsEfile = 1 ORDER BY bus.TaxId".
            If isEfiled <> 2 Then
                SQLStr = SQLStr + " And " + formTable + ".IsEfile = " + CStr(isEfiled) & " " & strSort
            Else
                SQLStr = SQLStr + " " + strSort

            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(SQLStr)
            ' The first 24 characters of each display string are taken as the stored TaxId,
            ' decrypted and replaced in place, so the list shows the clear TIN; a shorter string
            ' makes Substring throw into the catch.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim tempStr = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim tempClearStr = DataEncryption.Decrypt(tempStr)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(tempStr, tempClearStr)
            Next
            ' Both tables share one DataSet: the not-printed rows are Tables(0), and the printed
            ' rows added later are Tables(1).
            dsname = New DataSet
            dsname.Tables.Add(DtNotPrintRecipients)
            bindingSrc = New BindingSource()
            bindingSrc.DataSource = dsname.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingSrc
            ' Clears the first-item selection that binding makes, so nothing starts selected.
            lstTop.SelectedIndex = -1
            ' The text "Search for Recipient" counts as no search. Otherwise the top list is
            ' filtered only when searchtop is True, and quotes are doubled to keep the text inside
            ' the Like pattern; for example, O'Neil becomes O''Neil.
            If Not searchtext = "Search for Recipient" Then
                If searchtop = True Then
                    bindingSrc.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bindingSrc.RemoveFilter()
                End If
            Else
                bindingSrc.RemoveFilter()
            End If
            ' For TIN sorting the binding source also sorts by display text, which starts with the
            ' decrypted TIN, so the order follows the clear values.
            If sorting = "TIN" Then
                bindingSrc.Sort = "TaxIdAndEntityName ASC"
            End If
            '========================================================================================================================================================
            'PRINTED
            '========================================================================================================================================================
            SQLStr = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  " _
                      & "IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" + spaces + "' || " + formTable + ".ClientId as TaxIdAndEntityName " _
                      & " From BusinessEntity bus, Recipient recip, " + formTable + " where recip.RecipientEntityId = bus.Id And  " _
                       & formTable + ".RecipientId = recip.Id  And " + formTable + ".IsPrinted = 1 and recip.FilerId = " + CStr(Id)

            ' Applies the same corrected and IsEfile rules as the top list, this time to rows with
            ' IsPrinted = 1.
            If isCorrected = True Then
                SQLStr = SQLStr + " And " + formTable + ".IsCorrected = 1 "
            End If


            If isEfiled <> 2 Then
                SQLStr = SQLStr + " And " + formTable + ".IsEfile = " + CStr(isEfiled) & " " & strSort
            Else
                SQLStr = SQLStr + " " + strSort
            End If

            ' Decrypted in the same way as the not-printed rows.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(SQLStr)
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim tempStr = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim tempClearStr = DataEncryption.Decrypt(tempStr)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(tempStr, tempClearStr)
            Next
            dsname.Tables.Add(DtPrintedRecipients)
            bindingSrc2 = New BindingSource()
            bindingSrc2.DataSource = dsname.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bindingSrc2
            lstbottom.SelectedIndex = -1
            ' Mirrors the top list: the search applies here only when searchtop is False.
            If Not searchtext = "Search for Recipient" Then
                If searchtop = False Then
                    bindingSrc2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bindingSrc2.RemoveFilter()
                End If
            Else
                bindingSrc2.RemoveFilter()
            End If
            If sorting = "TIN" Then
                bindingSrc2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets IsPrinted to 1 for the row matching the recipient and ClientId, with both values put
    ''' into the WHERE clause as given. Returns the exception message on failure and Nothing on
    ''' success.
    ''' </summary>
    Public Function SetPrinted1099S(ByRef id As String, ByRef trans As String) As String
        Try
            Dim SQLStr As String
            SQLStr = "UPDATE IrsFormData1099s SET IsPrinted = 1 "
            SQLStr = SQLStr + "WHERE RecipientId = " + id + " And ClientId = " + trans
            _currMdiHostVm.UpdateDetails(SQLStr)

        Catch ex As Exception
            Return ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Reverses SetPrinted1099S by setting IsPrinted back to 0 for the same recipient and ClientId,
    ''' with the same return rules.
    ''' </summary>
    Public Function SetNotPrinted1099S(ByRef id As String, ByRef trans As String) As String
        Try
            Dim SQLStr As String
            SQLStr = "UPDATE IrsFormData1099s SET IsPrinted = 0 "
            SQLStr = SQLStr + "WHERE RecipientId = " + id + " And ClientId = " + trans
            _currMdiHostVm.UpdateDetails(SQLStr)

        Catch ex As Exception
            Return ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Adds the view's rows for one payer, payee and transaction id to the shared Dt, with R_SSN
    ''' and FEDERALID decrypted; transaction ids "98" and "99" fetch nothing.
    ''' </summary>
    Public Sub Prepare1099S(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            If Not (transId = "98" OrElse transId = "99") Then


                Dim qryStr As String =
                        "select * from vwTEMP_IrsForm1099sPerRecipientPerFiler "

                qryStr = qryStr + "Where CompFedId = " + payerId + " AND PERSID = " + payeeId + " AND ID_CLIENT = '" +
                         transId + "'"
                ' DtListbox is replaced by each query while the merge appends, so rows build up in
                ' Dt across calls until a print method clears it; the first merge into the empty
                ' Dt also gives Dt its columns.
                DtListbox = _currMdiHostVm.GetDetails(qryStr)
                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString())
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())

                Next
                Dt.Merge(DtListbox)
            End If


            ' Reset on every call, so only the last transaction id passed decides whether
            ' PrintTotal adds a void row.
            _bVoid = False
            If transId = "98" Then _bVoid = True


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Masks R_SSN in each row of Dt. An 11-character value not starting with "000" becomes
    ''' "***-**-" plus its last four characters, so "123-45-6789" gives "***-**-6789". A
    ''' 10-character value not starting with "00" is kept as is, and anything else, including empty,
    ''' is blanked. It works on whatever Dt holds at the time.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim tmpssnstr As String
            Dim displaystr As String = String.Empty

            For i As Integer = 0 To Dt.Rows.Count - 1

                tmpssnstr = Dt.Rows(i)("R_SSN").ToString()
                displaystr = String.Empty

                If Len(tmpssnstr) = 11 AndAlso tmpssnstr.Substring(0, 3) <> "000" Then
                    displaystr = "***-**-" + GetRight(tmpssnstr, 4)

                ElseIf Len(tmpssnstr) = 10 AndAlso tmpssnstr.Substring(0, 2) <> "00" Then
                    displaystr = tmpssnstr

                End If
                Dt.Rows(i)("R_SSN") = displaystr


            Next


        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Collects the same view rows as Prepare1099S into Dt2, without decrypting them, for
    ''' PrintTotal's count, sums and payer name. Unlike Prepare1099S, a "99" id leaves _bVoid
    ''' unchanged, "98" sets it and any other id clears it.
    ''' </summary>
    Public Sub Combined1099S(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            If Not (transId = "98" OrElse transId = "99") Then


                Dim qryStr As String =
                        "select * from vwTEMP_IrsForm1099sPerRecipientPerFiler "

                qryStr = qryStr + "Where CompFedId = " + payerId + " AND PERSID = " + payeeId + " AND ID_CLIENT = '" +
                         transId + "'"
                DtWorking = _currMdiHostVm.GetDetails(qryStr)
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
    ''' Adds a placeholder row marked IsVoid, with fixed filler values and ID_CLIENT "98"; Dt must
    ''' already have these columns.
    ''' </summary>
    Private Sub CreateVoidRecord1099S(ByRef payerid As String)
        Try
            Dim drw As DataRow = Dt.NewRow()
            drw("ACCT_NO") = "ZZZZZZZ"
            drw("R_SSN") = "XTF"
            drw("R_FNAME") = "ZZZ"
            drw("R_LNAME") = "ZZZ"
            drw("R_NAME2") = "ZZZ"
            drw("ID_CLIENT") = "98"
            drw("IsVoid") = True
            Dt.Rows.Add(drw)


        Catch ex As Exception
            MsgBox(ex.Message)


        End Try

    End Sub
    ''' <summary>
    ''' Adds the void row first when _bVoid is set. Then, only for transid "99" with rows in Dt2, it
    ''' adds one summary row to Dt: the payer name from Dt2's first row, the recipient count in
    ''' Phone with a label in FilerCity, and the sums of both amount columns.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then _
        CreateVoidRecord1099S(payerId)

        If Not Dt2.Rows.Count = 0 Then
            If transid = "99" Then

                Dim dtTemp As DataTable = Dt2.Copy
                Try
                    Dim FilerName1 As String = dtTemp.Rows(0)("P_NAME").ToString
                    Dim Count As String = dtTemp.Rows.Count.ToString
                    ' Compute returns DBNull when no row has a value, and ToString turns that into
                    ' "", so the checks below leave the amount unset. For example, gross proceeds
                    ' of 100, 250 and null give "350".
                    Dim amtGrossProceeds As String = dtTemp.Compute("SUM(AmtGrossProceeds)", "").ToString
                    Dim amtRealEstateTax As String = dtTemp.Compute("SUM(AmtRealEstateTax)", "").ToString
                    Dim dr As DataRow = Dt.NewRow()

                    dr("P_NAME") = FilerName1
                    dr("P_NAME2") = String.Empty
                    dr("FilerCity") = "Total number of recipients "
                    dr("Phone") = Count
                    If amtGrossProceeds <> "" Then
                        dr("AmtGrossProceeds") = amtGrossProceeds

                    End If
                    If amtRealEstateTax <> "" Then
                        dr("AmtRealEstateTax") = amtRealEstateTax

                    End If
                    dr("IsVoid") = True
                    Dt.Rows.Add(dr)
                    ' These values still reach the added row, because it is the same DataRow
                    ' object.
                    dr("R_SSN") = "XTF"
                    dr("PERSID") = "99999"
                    dr("ID_CLIENT") = "99"
                Catch ex As Exception
                    MsgBox(ex.Message)

                Finally
                    ' In this branch Dt2 is emptied even when building the row fails, so the next
                    ' batch starts from zero.
                    Dt2.Clear()
                    dtTemp.Clear()

                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Prints Dt on a preprinted layout. The group header and footer heights come from topmargin
    ''' and bottommargin, and the left margin from leftright, each through CInt, so non-numeric text
    ''' throws into the catch. cr is closed and disposed on both paths, so the caller cannot reuse
    ''' it.
    ''' </summary>
    Public Sub Print1099sPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)

        Try

            Dim PO As CrystalDecisions.Shared.PageMargins
            'Set the print options 
            PO = cr.PrintOptions.PageMargins
            Dim crHeader As Section
            Dim crFooter As Section
            crHeader = cr.ReportDefinition.Sections("GroupHeaderSection1")
            crFooter = cr.ReportDefinition.Sections("GroupFooterSection1")
            crHeader.Height = CInt(topmargin)
            crFooter.Height = CInt(bottommargin)

            PO.leftMargin = CInt(leftright)

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(PO)
            'Set the Dataset and print

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            ' A DataTable can belong to only one DataSet, and Dt is shared and reused, so it is
            ' removed after printing; left attached, it would make the next Tables.Add throw.
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one uncollated copy; start and end page 0 print every page.
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' Dt is the only table ever added, so a count above zero means it is present and
            ' Remove will not throw.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)

            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Binds, prints and cleans up as Print1099sPreprinted does, but keeps the report's own margins
    ''' and section heights.
    ''' </summary>
    Public Sub Print1099SLaserGenerated(ByRef cr As ReportDocument)

        Try


            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            'Set the Dataset and print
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
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)

            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region
End Class
