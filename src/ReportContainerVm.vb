' Loads the data behind a chosen tax report into shared DataTables. Callers set StrReport,
' StrTaxForm, StrWhere, StrRecipient, StrSort and StrCopy, then call LoadReport. LoadReport turns
' those fields into a SQL string, runs it through the host view model's GetDetails, and then
' adjusts the rows: it converts country codes, decrypts identifiers, and re-sorts by TIN. The
' results go in the Shared fields Dt, Dt2 and Con95, so every instance reads and overwrites the
' same tables. The Boolean return tells the caller whether Dt ended up with any rows.
Imports System.Globalization
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports TaxSoftware.Library

Public Class ReportContainerVm
    Inherits Base

#Region "Declarations..."

    ''' <summary>
    ''' Each instance creates its own host view model, and every query in LoadReport goes through
    ''' its GetDetails method.
    ''' </summary>
    Private _CurrMdiHostVm As New MdiHostVm
    Private Property CurrMdiHostVm As MdiHostVm
        Get
            Return _CurrMdiHostVm
        End Get
        Set(value As MdiHostVm)
            _CurrMdiHostVm = value
        End Set
    End Property
    Public StrTaxForm As String
    Public StrReport As String
    ''' <summary>
    ''' "0" means no payer or row filter. Any other value is parsed by SqlInteger before it is
    ''' placed in a WHERE clause.
    ''' </summary>
    Public StrWhere As String = "0"
    ''' <summary>
    ''' The recipient filter applies only when StrWhere is also set, and "0" or an empty string
    ''' means no recipient filter.
    ''' </summary>
    Public StrRecipient As String = "0"
    Public StrSort As String
    ''' <summary>
    ''' When StrCopy is empty, LoadReport takes the report branch keyed on StrReport. Otherwise it
    ''' selects on lowercase form codes instead.
    ''' </summary>
    Public StrCopy As String = String.Empty
    Private _sql As String
    ''' <summary>
    ''' These tables are Shared, so a load in any instance replaces what every other instance sees.
    ''' </summary>
    Public Shared Dt As New System.Data.DataTable
    Public Shared Dt2 As New System.Data.DataTable
    Public Shared dt1099s As New System.Data.DataTable
    ''' <summary>
    ''' This is set to "true" only by the 1095-B and 1095-C summary paths, when at least one row has
    ''' the person-name column filled. Otherwise it is reset to an empty string.
    ''' </summary>
    Public Con95 As String = String.Empty
    Public Shared ReportFolder As String = "Reports"

#End Region

#Region "Methods..."

    ''' <summary>
    ''' Turns a filter value into a SQL integer literal, so only digits and an optional sign ever
    ''' reach the query text. Leading or trailing spaces and a sign are accepted, so " -42 " gives
    ''' "-42". Text like "12a", or a number beyond Long's range, gives NULL. A comparison with NULL
    ''' matches no rows, so a bad filter yields an empty report rather than malformed SQL.
    ''' </summary>
    Private Shared Function SqlInteger(value As String) As String
        Dim number As Long
        If Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
            Return number.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

#Region "Load Report..."

    Public Function LoadReport() As Boolean

        ' The function starts out True, so the "Select Form" early exits below return True without
        ' running a query.
        LoadReport = True

        Dim StrSortField As String

        ' The sort field always comes from this fixed set of column names, which is why it can be
        ' appended to ORDER BY unquoted. An unrecognised StrSort falls back to R_SSN.
        If StrSort = "TIN" Then
            StrSortField = "R_SSN"
        ElseIf StrSort = "First Name" Then
            StrSortField = "R_FNAME"
        ElseIf StrSort = "Last Name" Then
            StrSortField = "R_LNAME"
        ElseIf StrSort = "Business Name" Then
            ' W-2 and 1098-T sort by R_LNAME when a business-name sort is requested, instead of
            ' R_NAME2.
            If StrTaxForm = "W-2" OrElse StrTaxForm = "1098-T" Then
                StrSortField = "R_LNAME"
            Else
                StrSortField = "R_NAME2"
            End If
        Else
            StrSortField = "R_SSN"
        End If
        If StrCopy = String.Empty Then

            Select Case StrReport
                Case "Summary Report"
                    ' Returns True without touching Dt, so the caller sees the table from the
                    ' previous load.
                    If StrTaxForm = "Select Form" Then Exit Function

                    If StrTaxForm = "1098" Then
                        _sql = "select * from viewForm1098PerRecipientPerFiler "
                    ElseIf StrTaxForm = "1098-E" Then
                        _sql = "select * from viewForm1098ePerRecipientPerFiler "
                    ElseIf StrTaxForm = "1098-T" Then
                        _sql = "select * from viewForm1098tPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1095-B" Then
                        _sql = "select * from viewForm1095BPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1095-C" Then
                        _sql = "select * from viewForm1095CPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-A" Then
                        _sql = "select * from viewForm1099aPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-B" Then
                        _sql = "select * from viewForm1099bPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-C" Then
                        _sql = "select * from viewForm1099cPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-DIV" Then
                        _sql = Utilities.QueryBuilder.view1099DIV
                    ElseIf StrTaxForm = "1099-G" Then
                        _sql = "select * from viewForm1099gPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-INT" Then
                        _sql = "select * from viewForm1099intPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-MISC" Then
                        _sql = "select * from viewForm1099miscPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-NEC" Then
                        _sql = "select * from viewForm1099necPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-PATR" Then
                        _sql = "select * from viewForm1099PatrPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-R" Then
                        _sql = "select * from viewForm1099rPerRecipientPerFiler "
                    ElseIf StrTaxForm = "1099-S" Then
                        _sql = "select * from viewForm1099sPerRecipientPerFiler "
                    ElseIf StrTaxForm = "5498" Then
                        _sql = "select * from viewForm5498PerRecipientPerFiler "
                    ElseIf StrTaxForm = "W-2G" Then
                        _sql = "select * from viewFormW2gPerRecipientPerFiler "
                    ElseIf StrTaxForm = "W-2" Then
                        _sql = "select * from viewFormW2PerRecipientPerFiler "
                    Else
                        ' A form with no per-recipient view here, such as 1099-CAP, ends the call
                        ' with False and leaves Dt unchanged.
                        Return False
                    End If

                    ' For example, StrWhere "17", StrRecipient "5" and sort "Last Name" on form
                    ' 1098 give "select * from viewForm1098PerRecipientPerFiler Where CompFedId =
                    ' 17 AND PERSID = 5 ORDER BY CompFedId, R_LNAME".
                    If StrWhere <> "0" Then
                        _sql &= "Where CompFedId = " & SqlInteger(StrWhere)

                        If StrRecipient <> "0" AndAlso StrRecipient <> String.Empty Then
                            _sql &= " AND PERSID = " & SqlInteger(StrRecipient)
                        End If

                    End If
                    _sql &= " ORDER BY CompFedId, " & StrSortField
                    Dt = CurrMdiHostVm.GetDetails(_sql)
                    ' The stored country value is replaced in place with the name returned by
                    ' GetIRSCountryName. The loop does this only when the view exposes that
                    ' column.
                    If StrTaxForm = "1099-DIV" Then

                        For i As Integer = 0 To Dt.Rows.Count - 1

                            If Dt.Columns.Contains("CountryPossession") Then
                                Dt.Rows(i).Item("CountryPossession") = BaseIrsFormVm.GetIRSCountryName(Dt.Rows(i).Item("CountryPossession").ToString)
                            End If
                        Next
                    End If

                    If StrTaxForm = "1099-INT" Then

                        For i As Integer = 0 To Dt.Rows.Count - 1

                            If Dt.Columns.Contains("ForeignOrUSpossession") Then
                                Dt.Rows(i).Item("ForeignOrUSpossession") = BaseIrsFormVm.GetIRSCountryName(Dt.Rows(i).Item("ForeignOrUSpossession").ToString)
                            End If
                        Next
                    End If

                    ' R_SSN is stored encrypted, so the database ORDER BY cannot give TIN order.
                    ' The block decrypts every TIN, sorts the rows in memory, and then encrypts
                    ' them again.
                    If StrSort = "TIN" Then

                        With Dt

                            Dim tempDT As System.Data.DataTable

                            For i As Integer = 0 To .Rows.Count - 1

                                If .Columns.Contains("R_SSN") Then .Rows(i).Item("R_SSN") = DataEncryption.Decrypt(.Rows(i).Item("R_SSN").ToString)
                            Next

                            .DefaultView.Sort = StrSortField

                            With .DefaultView
                                ' This R_SSN sort replaces the one set just above. ToTable then
                                ' copies the rows into a new table in that order.
                                .Sort = "R_SSN"
                                tempDT = .ToTable
                            End With

                            For i As Integer = 0 To tempDT.Rows.Count - 1

                                ' TINs are encrypted again so that Dt holds the same form of R_SSN
                                ' as an unsorted load would.
                                If tempDT.Columns.Contains("R_SSN") Then tempDT.Rows(i).Item("R_SSN") = DataEncryption.Encrypt(tempDT.Rows(i).Item("R_SSN").ToString)
                            Next

                            ' The old shared table is emptied before Dt points at the sorted copy,
                            ' so any other holder of the old table sees no stale rows.
                            Dt.Clear()
                            Dt = tempDT

                            ' The view sort is cleared because the row order of the new table
                            ' already carries the TIN order.
                            Dt.DefaultView.Sort = String.Empty
                        End With
                    End If

                    If StrTaxForm = "1095-C" Then
                        Con95 = ""
                        ' The same query runs a second time into Dt2, so Dt keeps every row while
                        ' Dt2 is filtered.
                        Dt2 = CurrMdiHostVm.GetDetails(_sql)

                        ' The loop walks backwards so that RemoveAt does not shift rows it has not
                        ' yet checked. A DBNull value turns into an empty string and is removed as
                        ' well.
                        For ToRemove As Integer = Dt2.Rows.Count - 1 To 0 Step -1

                            If String.IsNullOrEmpty(Dt2.Rows(ToRemove).Item("L23_FirstName").ToString) Then
                                Dt2.Rows.RemoveAt(ToRemove)
                            End If
                        Next

                        If Dt2.Rows.Count > 0 Then
                            Con95 = "true"
                        End If
                    End If

                    If StrTaxForm = "1095-B" Then

                        Con95 = ""

                        ' This mirrors the 1095-C path, but tests L29_FirstName instead.
                        Dt2 = CurrMdiHostVm.GetDetails(_sql)

                        For ToRemove As Integer = Dt2.Rows.Count - 1 To 0 Step -1

                            If String.IsNullOrEmpty(Dt2.Rows(ToRemove).Item("L29_FirstName").ToString) Then
                                Dt2.Rows.RemoveAt(ToRemove)
                            End If
                        Next

                        If Dt2.Rows.Count > 0 Then
                            Con95 = "true"
                        End If
                    End If

                Case "Totals Report"
                    If StrTaxForm = "Select Form" Then Exit Function

                    If StrTaxForm = "1098" Then
                        _sql = "select * from IrsForm1098Totals "
                    ElseIf StrTaxForm = "1098-E" Then
                        _sql = "select * from IrsForm1098eTotals "
                    ElseIf StrTaxForm = "1098-T" Then
                        _sql = "select * from IrsForm1098tTotals "
                    ElseIf StrTaxForm = "1099-A" Then
                        _sql = "select * from IrsForm1099aTotals "
                    ElseIf StrTaxForm = "1099-B" Then
                        _sql = "select * from IrsForm1099bTotals "
                    ElseIf StrTaxForm = "1099-C" Then
                        _sql = "select * from IrsForm1099cTotals "
                    ElseIf StrTaxForm = "1099-CAP" Then
                        _sql = "select * from IrsForm1099CapTotals "
                    ElseIf StrTaxForm = "1099-DIV" Then
                        _sql = "select * from IrsForm1099divTotals "
                    ElseIf StrTaxForm = "1099-G" Then
                        _sql = "select * from IrsForm1099gTotals "
                    ElseIf StrTaxForm = "1099-INT" Then
                        _sql = "select * from IrsForm1099intTotals "
                    ElseIf StrTaxForm = "1099-LTC" Then
                        _sql = "select * from IrsForm1099LtcTotals "
                    ElseIf StrTaxForm = "1099-MISC" Then
                        _sql = "select * from IrsForm1099miscTotals "
                    ElseIf StrTaxForm = "1099-NEC" Then
                        _sql = "select * from IrsForm1099necTotals "
                    ElseIf StrTaxForm = "1099-OID" Then
                        _sql = "select * from IrsForm1099OidTotals "
                    ElseIf StrTaxForm = "1099-PATR" Then
                        _sql = "select * from IrsForm1099PatrTotals "
                    ElseIf StrTaxForm = "1099-Q" Then
                        _sql = "select * from IrsForm1099QTotals "
                    ElseIf StrTaxForm = "1099-R" Then
                        _sql = "select * from IrsForm1099rTotals "
                    ElseIf StrTaxForm = "1099-S" Then
                        _sql = "select * from IrsForm1099sTotals "
                    ElseIf StrTaxForm = "1099-SA" Then
                        _sql = "select * from IrsForm1099SaTotals "
                    ElseIf StrTaxForm = "3921" Then
                        _sql = "select * from IrsForm3921Totals "
                    ElseIf StrTaxForm = "3922" Then
                        _sql = "select * from IrsForm3922Totals "
                    ElseIf StrTaxForm = "5498" Then
                        _sql = "select * from IrsForm5498Totals "
                    ElseIf StrTaxForm = "5498-ESA" Then
                        _sql = "select * from IrsForm5498EsaTotals "
                    ElseIf StrTaxForm = "5498-SA" Then
                        _sql = "select * from IrsForm5498SaTotals "
                    ElseIf StrTaxForm = "W-2G" Then
                        _sql = "select * from IrsFormW2gTotals "
                    ElseIf StrTaxForm = "W-2" Then
                        _sql = "select * from IrsFormW2Totals "
                    Else
                        Return False
                    End If
                    ' Totals views filter on Id rather than CompFedId, and they take no recipient
                    ' filter or sort.
                    If StrWhere <> "0" Then _sql &= " Where Id = " & SqlInteger(StrWhere)
                    Dt = CurrMdiHostVm.GetDetails(_sql)

                Case "List of Payers Report"
                    ' Both list reports ignore StrWhere and StrSort and always return every row.
                    _sql = "select * from vwFilers ORDER BY name1"
                    Dt = CurrMdiHostVm.GetDetails(_sql)

                Case "List of Recipients Report"
                    _sql = "select * from vwRecipients ORDER BY R_LNAME, R_FNAME"
                    Dt = CurrMdiHostVm.GetDetails(_sql)

                Case "Payer/Recipient Report"
                    _sql = "select * from vwRecipients "
                    ' With a payer filter, rows are ordered by CompFedId. Without one, they are
                    ' ordered by FEDERALID, followed in both cases by the chosen sort field.
                    If StrWhere <> "0" Then
                        _sql &= "Where CompFedId = " & SqlInteger(StrWhere) & " ORDER BY CompFedId, " & StrSortField
                    Else
                        _sql &= "ORDER BY FEDERALID, " & StrSortField
                    End If
                    Dt = CurrMdiHostVm.GetDetails(_sql)

                ' This branch builds the same query as the Payer/Recipient report.
                Case "Company/Employee Report"
                    _sql = "select * from vwRecipients "
                    If StrWhere <> "0" Then
                        _sql &= "Where CompFedId = " & SqlInteger(StrWhere) & " ORDER BY CompFedId, " & StrSortField
                    Else
                        _sql &= "ORDER BY FEDERALID, " & StrSortField
                    End If
                    Dt = CurrMdiHostVm.GetDetails(_sql)
                Case "Error"
                    _sql = "select * from vwExcelErrors "
                    If StrWhere <> "0" Then
                        ' The form name is embedded as a quoted literal with each single quote
                        ' doubled. For example, O'X becomes 'O''X', so the text cannot close the
                        ' literal early.
                        _sql &= "Where Id = " & SqlInteger(StrWhere) & " And FileType = '" & Replace(StrTaxForm, "'", "''") & "'"
                    Else
                        _sql &= "Where FileType = '" & Replace(StrTaxForm, "'", "''") & "'"
                    End If
                    Dt = CurrMdiHostVm.GetDetails(_sql)
                Case "Efile"
                    ' Loads TempEfileList (the e-filed forms, kept by UpdateFormToEfile) with no filter.
                    ' PFIN and RFIN are decrypted for the report, as in the export.
                    _sql = "select * from TempEfileList;"
                    Dt = CurrMdiHostVm.GetDetails(_sql)
                    For i As Integer = 0 To Dt.Rows.Count - 1
                        Dt.Rows(i).Item("PFIN") = DataEncryption.Decrypt(Dt.Rows(i).Item("PFIN").ToString())
                        Dt.Rows(i).Item("RFIN") = DataEncryption.Decrypt(Dt.Rows(i).Item("RFIN").ToString())
                    Next
                Case "Export"
                    _sql = "select * from TempExportPayer "
                    ' The export table filters by PId, and the decryption below runs only for the
                    ' columns the table actually has.
                    If StrWhere <> "0" Then
                        _sql &= "Where PId = " & SqlInteger(StrWhere)
                    End If
                    Dt = CurrMdiHostVm.GetDetails(_sql)
                    For i As Integer = 0 To Dt.Rows.Count - 1
                        If Dt.Columns.Contains("PFIN") Then Dt.Rows(i).Item("PFIN") = DataEncryption.Decrypt(Dt.Rows(i).Item("PFIN").ToString())
                        If Dt.Columns.Contains("RFIN") Then Dt.Rows(i).Item("RFIN") = DataEncryption.Decrypt(Dt.Rows(i).Item("RFIN").ToString())
                    Next
            End Select
        Else
            Select Case StrTaxForm
                Case "1098",
                     "1098e",
                     "1098t",
                     "1099a",
                     "1099b",
                     "1099c",
                     "1099cap",
                     "1099div",
                     "1099g",
                     "1099int",
                     "1099ltc",
                     "1099misc",
                     "1099oid",
                     "1099patr",
                     "1099q",
                     "1099r",
                     "1099s",
                     "1099sa",
                     "3921",
                     "3922",
                     "5498",
                     "5498esa",
                     "5498sa",
                     "w2g",
                     "w2",
                     "w3",
                     "w3c",
                     "w2c",
                     "1096",
                     "1095b",
                     "1095c",
                     "1094b",
                     "1094c"

            End Select
        End If
        ' The count is read from the Shared Dt, so a path that did not reload it reports on
        ' whatever table the last load left there.
        If Dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#End Region

End Class
