' Loads W-2c correction records and W-3c totals for printing, binds recipient lists to Windows
' Forms list boxes, sets IsFinished flags on IrsFormDataW2C, and sends a Crystal Reports document
' to the printer. RetrieveYearData and RetrieveTaxStates supply the year and state choices for a
' filer. PrepareW3CByFiler or PrepareW3CByFilerByState then fill the shared table Dt and decrypt
' its TaxId values. PrintW3CPreprinted prints a copy of Dt and clears it, so a prepare call must
' come before each print. The recipient lists and GetFilers go through the host VM, which only the
' MdiHostVM constructor supplies.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Linq
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.IO
Imports System.Drawing.Printing
Imports System.Data.DataTable
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.ServiceModel
Imports LanraNix.TaxSoftware.Enums.PrintTax

Public Class PrintTaxW3C
    Inherits _BaseVM

    ''' <summary>
    ''' Set only by the MdiHostVM constructor; GetFilers and PopulateRecipientsForPrinting call
    ''' through it, so instances built with the other constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared across all instances: each Retrieve call replaces its table and also returns it.
    ''' </summary>
    Public Shared DtTaxStates As DataTable
    Public Shared DtYear As DataTable
    ''' <summary>
    ''' Shared working table. Both Prepare methods replace it with a fresh result set, and
    ''' PrintW3CPreprinted prints a copy of it and then clears it.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Holds the copy of Dt that is bound to the report during PrintW3CPreprinted.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        MyBase.New()

        _currMdiHostVm = currentMdiHostVm

    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New()

        CurrFilerVm = currentFilerVm

    End Sub
    Public Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' Reports no validation errors: the returned dictionary is always empty.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function
    ''' <summary>
    ''' Rebuilds Filers from every filer Id in the context. It returns an empty string on success,
    ''' or a message when there are no filers. Filers is cleared before that check, so it is left
    ''' empty in that case.
    ''' </summary>
    Public Function GetFilers() As String
        Dim q = From c In _Context.Filers Select c.Id

        Filers.Clear()

        If Not q.Any Then Return "There are no filers/payers"

        ' Each FilerVm receives the host VM and the filer Id.
        For Each i In q
            Filers.Add(New FilerVm(_currMdiHostVm, i))
        Next

        Return String.Empty
    End Function
    ''' <summary>
    ''' The editing members required by _BaseVM throw NotImplementedException when called.
    ''' </summary>
    Public Overrides Function CancelEdit() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New System.NotImplementedException()
    End Function

    ''' <summary>
    ''' Fills two list boxes for one filer: lstTop gets W-2c corrections with IsPrinted = 0, and
    ''' lstbottom gets those with IsPrinted = 1. Each row displays the TaxId, the name parts and the
    ''' ClientId, and uses recip.Id as its value. The ByRef arguments are only read.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByRef searchtext As String, ByRef yearCorrected As String, ByRef methodFiling As String, ByRef searchtop As Boolean) As String

        Try
            Dim query1 As String
            Dim earlyYrStrng As String
            Dim SpaceStr As String
            Dim TblNm As String = String.Empty
            Dim WhereYrStrng As String = String.Empty
            SpaceStr = New String(" "c, 100)

            Dim ordr As String = String.Empty

            ' Maps the sort choice to an ORDER BY clause. The prompt text and TIN both sort on
            ' TaxId, and any other text leaves ordr empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then
                ordr = "ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                ordr = "ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                ordr = "ORDER BY bus.PersNameFirst"
            End If

            If sorting = "Last Name" Then
                ordr = "ORDER BY bus.PersNameLast"
            End If

            If sorting = "Company Name" Then
                ordr = "ORDER BY bus.EntityName2"
            End If
            ' Both queries read this one correction table.
            TblNm = "IrsFormDataW2C"
            If TblNm = String.Empty Then Exit Function

            ' The top list holds corrections with IsPrinted = 0. The second query below
            ' fills the bottom list with 1.
            query1 = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" + SpaceStr + "' || " + TblNm + ".ClientId as TaxIdAndEntityName " _
                     + " From BusinessEntity bus, Recipient recip, " + TblNm + " where recip.RecipientEntityId = bus.Id " _
                     + "And " + TblNm + ".RecipientId = recip.Id  And " + TblNm + ".IsPrinted = 0 and recip.FilerId = " & id
            ' The year filter is added only when yearCorrected is exactly four characters and
            ' numeric; any other value returns all years.
            If yearCorrected <> String.Empty Then
                If Len(yearCorrected) = 4 AndAlso IsNumeric(yearCorrected) Then
                    query1 &= " AND (yearCorrected = '" & yearCorrected & "')"
                End If
            End If
            ' Only the exact strings Paper and E-File filter on IsEfile; any other value includes
            ' both kinds.
            If methodFiling = "Paper" Then
                query1 &= " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                query1 &= " AND IsEfile = 1"
            End If
            query1 &= " " & ordr
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(query1)

            Dim strWorkingTaxId As String
            Dim strTaxID As Object
            ' The display string starts with the stored encrypted TaxId. Its first 24 characters
            ' are decrypted and replaced within the string, so the list shows the plain TaxId. A
            ' display string shorter than 24 characters makes Substring throw, and the Catch
            ' reports it.
            For CntRows As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                strWorkingTaxId = DtNotPrintRecipients.Rows(CntRows).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                strTaxID = DataEncryption.Decrypt(strWorkingTaxId)
                DtNotPrintRecipients.Rows(CntRows).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(CntRows).Item("TaxIdAndEntityName").ToString.Replace(strWorkingTaxId, strTaxID)
            Next

            ' Both tables go into one DataSet: the unprinted table is Tables(0), and the printed
            ' one is added later as Tables(1).
            Dim Dtset As New DataSet

            Dtset.Tables.Add(DtNotPrintRecipients)
            Dim bsPrntrRecs As New BindingSource
            bsPrntrRecs.DataSource = Dtset.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsPrntrRecs
            ' Clears the selection that binding places on the first row.
            lstTop.SelectedIndex = -1

            'printed recpts 
            query1 = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" + SpaceStr + "' || " + TblNm + ".ClientId as TaxIdAndEntityName " _
                     + " From BusinessEntity bus, Recipient recip, " + TblNm + " where recip.RecipientEntityId = bus.Id And  " _
                     + TblNm + ".RecipientId = recip.Id  And " + TblNm + ".IsPrinted = 1 and recip.FilerId = " & id
            If yearCorrected <> String.Empty Then
                If Len(yearCorrected) = 4 AndAlso IsNumeric(yearCorrected) Then
                    query1 &= " AND (yearCorrected = '" & yearCorrected & "')"
                End If
            End If
            If methodFiling = "Paper" Then
                query1 &= " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                query1 &= " AND IsEfile = 1"
            End If
            query1 &= " " & ordr

            ' The printed rows are decrypted and bound in the same way as the unprinted ones
            ' above.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(query1)

            For CntRows As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                strWorkingTaxId = DtPrintedRecipients.Rows(CntRows).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                strTaxID = DataEncryption.Decrypt(strWorkingTaxId)
                DtPrintedRecipients.Rows(CntRows).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(CntRows).Item("TaxIdAndEntityName").ToString.Replace(strWorkingTaxId, strTaxID)
            Next

            Dtset.Tables.Add(DtPrintedRecipients)
            Dim bsPrntrRecs2 As New BindingSource
            bsPrntrRecs2.DataSource = Dtset.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsPrntrRecs2
            lstbottom.SelectedIndex = -1
            ' The search text filters only the bottom list, with apostrophes doubled for the
            ' filter expression. The prompt text or searchtop True removes the bottom filter. The
            ' top list's binding source gets no filter here.
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    bsPrntrRecs2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bsPrntrRecs2.RemoveFilter()
                End If
            Else
                bsPrntrRecs2.RemoveFilter()
            End If
            ' The SQL orders by the stored encrypted TaxId. After decryption both lists are
            ' re-sorted on the display string, which now starts with the plain TaxId.
            If sorting = "TIN" Then
                bsPrntrRecs.Sort = "TaxIdAndEntityName ASC"
                bsPrntrRecs2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets IsFinished to False on every row of IrsFormDataW2C, because the statement has no WHERE
    ''' clause.
    ''' </summary>
    Public Sub RevertW2CToUnFinished()
        Try

            Dim query1 As String

            query1 = "Update IrsFormDataW2C SET IsFinished = 'False'"

            DBUtils.ExecuteLongQuery(DBConnString, query1)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Marks one correction as finished, matched by RecipientId and ClientId. A recipientId that
    ''' does not parse as Long returns without touching the database. Apostrophes in transId are
    ''' doubled inside the quoted literal.
    ''' </summary>
    Public Sub ConvertListOfFinishedW2C(ByRef recipientId As String, ByRef transId As String)
        Try

            Dim query1 As String

            If Not Long.TryParse(recipientId, Nothing) Then Exit Sub

            query1 = "Update IrsFormDataW2C SET IsFinished = 'True' WHERE RecipientId = " & recipientId & " AND ClientId = '" & Replace(transId, "'", "''") & "'"

            DBUtils.ExecuteLongQuery(DBConnString, query1)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of RevertW2CToUnFinished: sets IsFinished to True on every row.
    ''' </summary>
    Public Sub ConvertAllW2CToFinished()
        Try

            Dim query1 As String

            query1 = "Update IrsFormDataW2C SET IsFinished = 'True'"

            DBUtils.ExecuteLongQuery(DBConnString, query1)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Loads W-3c totals into Dt from GetW3CTaxDataForPrinting for one filer, state pair and year,
    ''' then decrypts each TaxId. When StateCodeCorrect is exactly two characters, state and local
    ''' totals from GetW3cTaxStatesByFilerForPrint are copied into the first row of Dt.
    ''' </summary>
    Public Sub PrepareW3CByFilerByState(ByRef payerId As String, ByRef StateCodeCorrect As String, ByRef StateIdCorrect As String, ByRef StateCodeReported As String, ByRef StateIdReported As String, ByRef YearCorrected As String)
        Try
            Dim paramsB() As SqlParameter = New SqlParameter(6) {}
            paramsB(0) = New SqlParameter("@FilerId", payerId)
            paramsB(1) = New SqlParameter("@StateCodeCorrect", StateCodeCorrect)
            paramsB(2) = New SqlParameter("@StateIdCorrect", StateIdCorrect)
            paramsB(3) = New SqlParameter("@StateCodeReported", StateCodeReported)
            paramsB(4) = New SqlParameter("@StateIdReported", StateIdReported)
            paramsB(5) = New SqlParameter("@YearCorrected", YearCorrected)

            Dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3CTaxDataForPrinting",
                                        paramsB).Tables(0)

            Dim strWorkingTaxId As String
            Dim strTaxID As Object
            For CntRows As Integer = 0 To Dt.Rows.Count - 1
                strWorkingTaxId = Dt.Rows(CntRows).Item("TaxId").ToString
                strTaxID = DataEncryption.Decrypt(strWorkingTaxId)
                Dt.Rows(CntRows).Item("TaxId") = strTaxID
            Next
            If StateCodeCorrect <> String.Empty Then
                If Len(StateCodeCorrect) = 2 Then
                    ' The same parameter array is passed to the second stored procedure.
                    DtWorking = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3cTaxStatesByFilerForPrint",
                                             paramsB).Tables(0)

                    ' Every returned row writes into Dt.Rows(0), so when several rows come back
                    ' the values of the last one remain. An empty Dt makes Rows(0) throw, and the
                    ' Catch reports it.
                    For Each row As DataRow In DtWorking.Rows
                        Dim tempStateWagesReported As String = row("StateWagesTotalReported").ToString
                        ' IIf stores 0 when the value is empty or DBNull, because ToString turns
                        ' DBNull into an empty string; otherwise the text is stored as returned.
                        Dt.Rows(0)("SumStateWagesReported") = IIf(String.IsNullOrEmpty(tempStateWagesReported), 0, tempStateWagesReported)

                        Dim tempStateTaxReported As String = row("StateTaxTotalReported").ToString
                        Dt.Rows(0)("SumStateTaxReported") = IIf(String.IsNullOrEmpty(tempStateTaxReported), 0, tempStateTaxReported)

                        Dim tempLocalWagesReported As String = row("LocalWagesTotalReported").ToString
                        Dt.Rows(0)("SumLocalWagesReported") = IIf(String.IsNullOrEmpty(tempLocalWagesReported), 0, tempLocalWagesReported)

                        Dim tempLocalTaxReported As String = row("LocalTaxTotalReported").ToString
                        Dt.Rows(0)("SumLocalTaxReported") = IIf(String.IsNullOrEmpty(tempLocalTaxReported), 0, tempLocalTaxReported)

                        Dim tempStateWagesCorrect As String = row("StateWagesTotalCorrect").ToString
                        Dt.Rows(0)("SumStateWagesCorrect") = IIf(String.IsNullOrEmpty(tempStateWagesCorrect), 0, tempStateWagesCorrect)

                        Dim tempStateTaxCorrect As String = row("StateTaxTotalCorrect").ToString
                        Dt.Rows(0)("SumStateTaxCorrect") = IIf(String.IsNullOrEmpty(tempStateTaxCorrect), 0, tempStateTaxCorrect)

                        Dim tempLocalWagesCorrect As String = row("LocalWagesTotalCorrect").ToString
                        Dt.Rows(0)("SumLocalWagesCorrect") = IIf(String.IsNullOrEmpty(tempLocalWagesCorrect), 0, tempLocalWagesCorrect)

                        Dim tempLocalTaxCorrect As String = row("LocalTaxTotalCorrect").ToString
                        Dt.Rows(0)("SumLocalTaxCorrect") = IIf(String.IsNullOrEmpty(tempLocalTaxCorrect), 0, tempLocalTaxCorrect)


                    Next

                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Year-level counterpart of PrepareW3CByFilerByState: fills Dt from
    ''' GetW3CTaxDataByYearForPrinting for one filer and year, without any state or local totals.
    ''' </summary>
    Public Sub PrepareW3CByFiler(ByRef payerId As String, ByRef YearCorrected As String)
        'GetW3CTaxDataByYearForPrinting
        Try

            Dim paramsB() As SqlParameter = New SqlParameter(2) {}
            paramsB(0) = New SqlParameter("@FilerId", payerId)
            paramsB(1) = New SqlParameter("@YearCorrected", YearCorrected)

            Dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3CTaxDataByYearForPrinting",
                                        paramsB).Tables(0)

            Dim strWorkingTaxId As String
            Dim strTaxID As Object
            ' TaxId is stored encrypted, so each row's value is replaced by its decrypted form
            ' before printing.
            For CntRows As Integer = 0 To Dt.Rows.Count - 1
                strWorkingTaxId = Dt.Rows(CntRows).Item("TaxId").ToString
                strTaxID = DataEncryption.Decrypt(strWorkingTaxId)
                Dt.Rows(CntRows).Item("TaxId") = strTaxID
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the correction years for a filer and also keeps them in the shared DtYear. After an
    ''' exception the message is shown, and the function returns Nothing because it reaches End
    ''' Function without a Return.
    ''' </summary>
    Public Function RetrieveYearData(ByRef FilerId As Integer, ByRef NotEfileFiling As Integer) As DataTable
        Try

            Dim paramsF() As SqlParameter = New SqlParameter(1) {}
            paramsF(0) = New SqlParameter("@FilerId", FilerId)
            paramsF(1) = New SqlParameter("@IsNotEfile", NotEfileFiling)

            DtYear = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3cYearCorrectedByFiler",
                                         paramsF).Tables(0)
            Return DtYear
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the correction states for a filer and year and keeps them in the shared DtTaxStates.
    ''' No return type is declared, so the result is typed Object, and it is Nothing after an
    ''' exception.
    ''' </summary>
    Public Function RetrieveTaxStates(ByRef filerId As Integer, ByRef notEfileFiling As Integer, ByRef YearCorrected As Integer)
        Try

            Dim params() As SqlParameter = New SqlParameter(3) {}
            params(0) = New SqlParameter("@FilerId", filerId)
            params(1) = New SqlParameter("@IsNotEfile", notEfileFiling)
            params(2) = New SqlParameter("@YearCorrected", YearCorrected)

            DtTaxStates = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetW3cTaxStatesByFiler",
                                         params).Tables(0)
            Return DtTaxStates
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Prints the prepared Dt with the given margins. The margin strings are converted to numbers
    ''' on assignment, and leftright sets both side margins.
    ''' </summary>
    Public Sub PrintW3CPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        Try
            Dim PageMargin As CrystalDecisions.Shared.PageMargins
            ' The margins are changed on PageMargin and take effect only through the
            ' ApplyPageMargins call below.
            PageMargin = cr.PrintOptions.PageMargins
            PageMargin.topMargin = topmargin
            PageMargin.bottomMargin = bottommargin
            PageMargin.leftMargin = leftright
            PageMargin.rightMargin = leftright
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(PageMargin)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' The report gets a copy of Dt, so clearing Dt afterwards does not change the bound
            ' data.
            _dataset1.Tables.Add(Dt.Copy())
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one copy, not collated, from page 1 through page 1, so only the first page is
            ' printed.
            cr.PrintToPrinter(1, False, 1, 1)
            ' Dt is emptied here and in the Catch, so a Prepare call is needed again before the
            ' next print.
            Dt.Clear()
            _dataset1.Tables.Clear()
        Catch ex As Exception
            Dt.Clear()
            If _dataset1 IsNot Nothing Then _dataset1.Tables.Clear()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
