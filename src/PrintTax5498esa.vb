' Lists a filer's IrsFormData5498Esa recipients in two list boxes, one for rows not yet printed
' and one for rows already printed, and lets the IsPrinted flag be switched per recipient and
' client. It then gathers view rows for chosen recipients into the shared table Dt, which the
' Crystal Reports print methods bind and send to the printer. Prepare5498Esa fills Dt, and
' Combined5498Esa fills Dt2 for PrintTotal, which appends a void row and a totals row to Dt. The
' data methods must run before a print method, because printing binds whatever Dt holds and then
' clears it for the next batch.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports LanraNix.Utilities
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class PrintTax5498esa
    Inherits _BaseVM
    ''' objects global to the class
    Private ReadOnly _currMdiHostVm As MdiHostVM

    ''' <summary>
    ''' Shared, so every instance of this class reads and appends to the same print batch until a
    ''' print method clears it.
    ''' </summary>
    Public Shared Dt As New System.Data.DataTable

    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)

    '''ds1 contains all the columns we need for all the other tax forms and this is a better one to print the form
    Dim _dataset1 As DataSet

    'put all the perrecipientperfiler info in one table
    Protected DtWorking As New System.Data.DataTable
    ''' <summary>
    ''' Collects the rows passed to Combined5498Esa so PrintTotal can count and sum them; it is
    ''' cleared only after a totals row is built.
    ''' </summary>
    Protected Dt2 As New System.Data.DataTable

    Protected DtListbox As New System.Data.DataTable

    'we will have two listboxes one of top with all the transmitters
    'not printed and other one to view only the ones that are printed
    Protected DtNotPrintRecipients As New System.Data.DataTable
    Protected DtPrintedRecipients As New System.Data.DataTable

    Public StrWhere As String = "0"

    ''' <summary>
    ''' Set when a transaction id of "98" is seen; PrintTotal then adds a void row to Dt. Only
    ''' Combined5498Esa sets it back to False.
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
    ''' Always reports no errors, since the dictionary is returned empty.
    ''' </summary>
    Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
        Dim dxErrors As New Dictionary(Of String, String)
        Return dxErrors
    End Function
    ''' <summary>
    ''' Builds one FilerVm per filer id in the context and returns a message when there are none, or
    ''' an empty string when at least one was loaded.
    ''' </summary>
    Public Function GetFilers() As String

        Dim qFilers = From f In _Context.Filers _
                      Select f.Id()
        Dim ReturnValue As String
        ' Clearing first keeps repeated calls from adding the same filers twice.
        Filers.Clear()
        If Not qFilers.Any Then
            ReturnValue = "There are no filers/payers"
        Else
            For Each fId As Integer In qFilers
                Filers.Add(New FilerVm(_currMdiHostVm, fId))
            Next
            ReturnValue = String.Empty
        End If
        Return ReturnValue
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

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Runs two queries that differ only in IsPrinted ('False' for the top list, 'True' for the
    ''' bottom one), turns the first 24 characters of each display string into their
    ''' DataEncryption.Decrypt result, and binds each table through its own BindingSource. Errors
    ''' are shown in a message box.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef Id As Integer, ByRef lstTop As System.Windows.Forms.ListBox, _
                                                  ByRef lstbottom As System.Windows.Forms.ListBox, _
                                                  ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, _
                                                  ByRef isCorrected As Boolean, ByRef isEfiled As Integer, _
                                                  ByRef searchtop As Boolean) As String


        Try
            Dim strsql As String
            Dim tablename As String = String.Empty
            Dim SortOption, spaces As String
            ' The 100 spaces put ClientId at the end of the display string, well after the name
            ' parts, while keeping it in the same column.
            spaces = New String(" ", 100)
            SortOption = String.Empty

            ' "Select Sort Option" and "TIN" both sort by bus.TaxId; any text not matched here
            ' leaves SortOption empty, so the query has no ORDER BY.
            If (sorting = "Select Sort Option") Then
                SortOption = "ORDER BY bus.TaxId"
            End If

            If (sorting = "TIN") Then
                SortOption = "ORDER BY bus.TaxId"
            End If
            If (sorting = "First Name") Then
                SortOption = "ORDER BY bus.PersNameFirst"
            End If
            If (sorting = "Last Name") Then
                SortOption = "ORDER BY bus.PersNameLast"
            End If
            If (sorting = "Company Name") Then
                SortOption = "ORDER BY bus.EntityName2"
            End If

            tablename = "IrsFormData5498Esa"
            If Not tablename = String.Empty Then
                strsql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' + " & _
                         " bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & spaces & "' + " & tablename & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & _
                         tablename & " where recip.RecipientEntityId = bus.Id And " & _
                         tablename & ".RecipientId = recip.Id  And " & tablename & ".IsPrinted = 'False' and recip.FilerId = " & Id
                If isCorrected = True Then strsql = strsql & " And " & tablename & ".IsCorrected = 'True' "
                ' An isEfiled of 2 drops the IsEfile filter; any other value, such as 0 or 1, is
                ' compared directly. SortOption is appended in both branches so it always comes
                ' last.
                If Not isEfiled = 2 Then
                    strsql = strsql & " And " & tablename & ".IsEfile = " & isEfiled & " " & SortOption
                Else
                    strsql = strsql & SortOption
                End If

                DtNotPrintRecipients = _currMdiHostVm.GetDetails(strsql)

                ' The code takes the first 24 characters as the stored TaxId and swaps them for
                ' the decrypted text, leaving the names and ClientId unchanged.
                For HOLD = 0 To DtNotPrintRecipients.Rows.Count - 1

                    Dim HoldVar As String = DtNotPrintRecipients.Rows(HOLD)("TaxIdAndEntityName").ToString.Substring(0, 24)

                    Dim HoldVar2 As Object = DataEncryption.Decrypt(HoldVar)

                    DtNotPrintRecipients.Rows(HOLD)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(HOLD)("TaxIdAndEntityName").ToString.Replace(HoldVar, HoldVar2)

                Next HOLD

                ' Both result tables go into one DataSet: Tables(0) feeds the top list, and
                ' Tables(1) is added later for the bottom list.
                Dim ds1 As New System.Data.DataSet
                ds1.Tables.Add(DtNotPrintRecipients)
                Dim bs1 As New System.Windows.Forms.BindingSource
                bs1.DataSource = ds1.Tables(0)

                lstTop.ValueMember = "Id"
                lstTop.DisplayMember = "TaxIdAndEntityName"
                lstTop.DataSource = bs1
                ' Clears the selection that binding would otherwise set on the first item.
                lstTop.SelectedIndex = -1

                ' The search box placeholder text means no search; otherwise searchtop decides
                ' which list gets the filter. Single quotes are doubled so the text stays inside
                ' the filter literal.
                If Not searchtext = "Search for Recipient" Then
                    If searchtop = True Then
                        bs1.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
                    Else
                        bs1.RemoveFilter()
                    End If
                Else
                    bs1.RemoveFilter()
                End If

                ' For TIN, the list is sorted again on the decrypted display text, because the SQL
                ' ORDER BY ran on the stored TaxId values.
                If (sorting = "TIN") Then
                    bs1.Sort = "TaxIdAndEntityName ASC"
                End If

                strsql = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' + " & _
                         " bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & spaces & "' + " & tablename & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & _
                         tablename & " where recip.RecipientEntityId = bus.Id And  " & _
                         tablename & ".RecipientId = recip.Id  And " & tablename & ".IsPrinted = 'True' and" & _
                         " recip.FilerId = " & Id
                If isCorrected = True Then strsql = strsql & " And " & tablename & ".IsCorrected = 'True' "
                If Not isEfiled = 2 Then
                    strsql = strsql & " And " & tablename & ".IsEfile = " & isEfiled & " " & SortOption
                Else
                    strsql = strsql & SortOption
                End If

                Dim TempTBL60 As System.Data.DataTable = _currMdiHostVm.GetDetails(strsql)
                DtPrintedRecipients = TempTBL60


                For HOLD = 0 To DtPrintedRecipients.Rows.Count - 1

                    Dim HoldVar As String = DtPrintedRecipients.Rows(HOLD)("TaxIdAndEntityName").ToString.Substring(0, 24)

                    Dim HoldVar2 As Object = DataEncryption.Decrypt(HoldVar)

                    DtPrintedRecipients.Rows(HOLD)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(HOLD)("TaxIdAndEntityName").ToString.Replace(HoldVar, HoldVar2)

                Next HOLD

                ds1.Tables.Add(DtPrintedRecipients)
                Dim bs2 As New System.Windows.Forms.BindingSource
                bs2.DataSource = ds1.Tables(1)
                lstbottom.ValueMember = "Id"
                lstbottom.DisplayMember = "TaxIdAndEntityName"
                lstbottom.DataSource = bs2
                lstbottom.SelectedIndex = -1


                '''filtered bottom list box with the text entered in the search box.
                If Not searchtext = "Search for Recipient" Then
                    If searchtop = False Then
                        bs2.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
                    Else
                        bs2.RemoveFilter()
                    End If
                Else
                    bs2.RemoveFilter()
                End If

                If (sorting = "TIN") Then
                    bs2.Sort = "TaxIdAndEntityName ASC"
                End If

            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Marks one recipient and client row as printed, so it moves to the bottom list the next time
    ''' the lists are filled. Any failure returns the exception message.
    ''' </summary>
    Public Function SetPrinted5498Esa(ByRef id As String, ByRef trans As String) As String
        Try
            Dim tablename, strsql As String
            tablename = String.Empty
            tablename = "IrsFormData5498Esa"
            strsql = "UPDATE " & tablename & " SET IsPrinted = 'True' "
            ' id and trans must parse as integers. Otherwise SqlNumber throws, its message is
            ' returned, and no row changes.
            strsql = strsql & "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = " & SqlNumber(trans)

            _currMdiHostVm.UpdateDetails(strsql)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reverses SetPrinted5498Esa by setting IsPrinted to 'False', so the row returns to the top
    ''' list when the lists are next filled. Failures return the exception message.
    ''' </summary>
    Public Function SetNotPrinted5498Esa(ByRef id As String, ByRef trans As String) As String
        Try
            Dim tablename, strsql As String
            tablename = String.Empty

            tablename = "IrsFormData5498Esa"

            strsql = "UPDATE " & tablename & " SET IsPrinted = 'False' "
            strsql = strsql & "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = " & SqlNumber(trans)
            _currMdiHostVm.UpdateDetails(strsql)


        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Parses with the Integer style and the invariant culture, which allows surrounding white
    ''' space and a leading sign. For example, " 42 " becomes "42" and "-7" stays "-7", while "4.2"
    ''' throws FormatException and values beyond the Long range throw OverflowException.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal value As String) As String
        Return Long.Parse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

#Region "Combine Data"

    ''' <summary>
    ''' For an ordinary transaction id, reads the view rows for one payer, payee and client,
    ''' decrypts R_SSN and FEDERALID in place, and merges them into the shared Dt. An id of "99"
    ''' adds nothing here, and "98" only sets the void flag.
    ''' </summary>
    Public Sub Prepare5498Esa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If Not transId = "98" AndAlso Not transId = "99" Then
                Dim strsql As String = "select * from vwTEMP_IrsForm5498EsaPerRecipientPerFiler "
                ' ID_CLIENT is matched as quoted text with quotes doubled, while payer and payee
                ' must parse as numbers through SqlNumber.
                strsql = strsql & "Where CompFedId = " & SqlNumber(payerId) & " AND PERSID = " & SqlNumber(payeeId) & " AND ID_CLIENT = '" & transId.Replace("'", "''") & "'"
                DtListbox = _currMdiHostVm.GetDetails(strsql)

                For hold = 0 To DtListbox.Rows.Count - 1

                    DtListbox.Rows(hold)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(hold)("R_SSN").ToString)

                    DtListbox.Rows(hold)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(hold)("FEDERALID").ToString)

                Next hold

                ' Merge appends the rows to Dt, so rows from earlier calls stay until a print
                ' method clears Dt.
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
    ''' Replaces each R_SSN in Dt with the text to print. An 11-character value such as
    ''' "123-45-6789" becomes "***-**-6789", and a 10-character value is kept whole. Any other
    ''' length, an 11-character value starting "000", or a 10-character value starting "00" becomes
    ''' empty.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Dim temp As String
        Dim TempLast4 As String = String.Empty
        Try
            For row = 0 To Dt.Rows.Count - 1
                TempLast4 = String.Empty
                temp = Dt.Rows(row)("R_SSN").ToString
                If Len(temp) = 11 Then
                    If temp.Substring(0, 3) <> "000" Then
                        TempLast4 = "***-**-" & StringUtil.GetRight(temp, 4)
                    End If
                ElseIf Len(temp) = 10 Then
                    If temp.Substring(0, 2) <> "00" Then
                        TempLast4 = temp
                    End If
                End If
                Dt.Rows(row)("R_SSN") = TempLast4
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Collects the same view rows as Prepare5498Esa, but without decryption, into Dt2 for the
    ''' totals row. Each ordinary id resets _bVoid, so a later "98" is needed to set it again.
    ''' </summary>
    Public Sub Combined5498Esa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If Not transId = "98" AndAlso Not transId = "99" Then
                Dim strsql As String = "select * from vwTEMP_IrsForm5498EsaPerRecipientPerFiler "
                strsql = strsql & "Where CompFedId = " & SqlNumber(payerId) & " AND PERSID = " & SqlNumber(payeeId) & " AND ID_CLIENT = '" & transId.Replace("'", "''") & "'"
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
    ''' Appends one row to Dt with fixed filler values, ID_CLIENT "98" and IsVoid True. Columns not
    ''' set here stay DBNull.
    ''' </summary>
    Private Sub CreateVoidRecord5498Esa(ByRef payerid As String) 'not passing payee as now it is static
        Try

            Dim newvoidrow As DataRow = Dt.NewRow()
            newvoidrow("ACCT_NO") = "ZZZZZZZ"
            newvoidrow("R_SSN") = "XTF"


            newvoidrow("R_FNAME") = "ZZZ"
            newvoidrow("R_LNAME") = "ZZZ"
            newvoidrow("R_NAME2") = "ZZZ"
            newvoidrow("ID_CLIENT") = "98"
            newvoidrow("IsVoid") = True

            Dt.Rows.Add(newvoidrow)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the void row first when _bVoid is set. When transid is "99" and Dt2 has rows, it also
    ''' adds a totals row built from a copy of Dt2.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then
            CreateVoidRecord5498Esa(payerId)
        End If

        If Not Dt2.Rows.Count = 0 Then

            If transid = "99" Then

                Dim TotalDt As System.Data.DataTable = Dt2.Copy()
                Try

                    Dim Pname, No_of_emp, tempEsa, tempRollover As String

                    Pname = TotalDt.Rows(0)("P_NAME").ToString

                    ' The count goes into the Phone column, and FilerCity carries its label. For
                    ' example, three collected rows give a Phone value of "3".
                    No_of_emp = TotalDt.Rows.Count.ToString  '6/22/2017 Use row count to get #recipients

                    ' Compute returns DBNull when every AmtESA is null, which becomes "" here and
                    ' leaves the column unset below. Values of 100, 200 and null sum to 300.
                    tempEsa = TotalDt.Compute("SUM(AmtESA)", "").ToString


                    tempRollover = TotalDt.Compute("SUM(Rollover)", "").ToString

                    Dim newTotalRow As DataRow = Dt.NewRow()
                    newTotalRow("P_NAME") = Pname
                    newTotalRow("P_NAME2") = String.Empty
                    newTotalRow("FilerCity") = "Total number of recipients "
                    newTotalRow("Phone") = No_of_emp
                    If Not tempEsa = "" Then
                        newTotalRow("AmtESA") = tempEsa
                    End If
                    If Not tempRollover = "" Then
                        newTotalRow("Rollover") = tempRollover
                    End If

                    ' The totals row is flagged IsVoid and given fixed R_SSN, PERSID and ID_CLIENT
                    ' values, which keep it apart from the recipient rows.
                    newTotalRow("IsVoid") = True
                    newTotalRow("R_SSN") = "XTF"
                    newTotalRow("PERSID") = "99999"
                    newTotalRow("ID_CLIENT") = "99"
                    Dt.Rows.Add(newTotalRow)
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    ' Runs even if building the row failed, so the next batch of totals starts
                    ' from an empty Dt2.
                    Dt2.Clear()
                    TotalDt.Clear()
                End Try
            End If

        End If

    End Sub



#End Region


    ''' <summary>
    ''' Sets the group header and footer heights from the top and bottom margins and the left page
    ''' margin from leftright, with each string converted by CInt, before printing Dt to the
    ''' configured printer. The report is closed and disposed on both paths, so callers must not
    ''' reuse cr.
    ''' </summary>
    Public Sub Print5498EsaPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, _
                                      ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, _
                                      ByVal formatTwo As Boolean)
        Try
            Dim PM As PageMargins = cr.PrintOptions.PageMargins
            Dim sect As Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim sectbott As Section = cr.ReportDefinition.Sections("GroupFooterSection1")

            sect.Height = CInt(topmargin)
            sectbott.Height = CInt(bottommargin)
            PM.leftMargin = CInt(leftright)

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(PM)

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            ' Dt is wrapped in a new DataSet each time because a DataTable can belong to only one
            ' DataSet. It is removed after printing so the next call can add it again.
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one copy of all pages, as the laser method does.
            cr.PrintToPrinter(1, False, 0, 0)

            ' Clearing Dt and DtListbox ends the batch, so the next Prepare5498Esa calls start
            ' from an empty table.
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            Dt.Clear()
            ' The check covers failures before Dt was added, when there is nothing to remove.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same bind, print and clean-up order as the preprinted method, but leaves the
    ''' report's own margins and section heights unchanged.
    ''' </summary>
    Public Sub Print5498EsaLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()


            _dataset1 = New DataSet()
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

End Class
