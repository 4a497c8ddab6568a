' Fills the shared ReportData and RecipientData tables that a Crystal report is bound to, choosing
' the source from public fields a caller sets before calling LoadReport: StrReport, StrTaxForm,
' StrWhere, StrRecipient, StrSort and StrCopy. When StrCopy is empty, LoadReport builds a query
' against a per-form view, adds filters with parameter placeholders and an ORDER BY, and runs it
' through GetReportData. GetReportData uses the host view model's GetDetails when there are no
' filters, or a parameterized DBUtils call when there are. When StrCopy holds any text, the rows
' come instead from a print class's shared table, which is copied and then cleared. LoadReport
' reports success only when ReportData ends up with at least one row, apart from the early return
' for the "Select Form" placeholder.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports LanraNix.Utilities

Public Class CrystalViewerVM
	Inherits _Base

#Region "Declarations"

	''' <summary>
	''' Each instance gets its own host view model; in this class it is used only to run queries
	''' through GetDetails.
	''' </summary>
	Private _CurrMdiHostVm As New MdiHostVM

	Private Property CurrMdiHostVm() As MdiHostVM
		Get
			Return _CurrMdiHostVm
		End Get
		Set(ByVal value As MdiHostVM)
			_CurrMdiHostVm = value
		End Set
	End Property

#End Region

#Region "Variables used on Crystal Viewer"
	Public StrTaxForm As String
	Public StrReport As String
	Public StrWhere As String = "0"
	''' <summary>
	''' The string "0" means all recipients; a recipient filter is applied only in the Summary
	''' Report, and only when StrWhere is also set.
	''' </summary>
	Public StrRecipient As String = "0"
	''' <summary>
	''' Picks the secondary sort column, and "TIN" also triggers the in-memory re-sort of decrypted
	''' R_SSN values in the Summary Report.
	''' </summary>
	Public StrSort As String
	''' <summary>
	''' Empty selects the database-query branch of LoadReport; any other text selects the branch
	''' that takes rows from a print class's pending table.
	''' </summary>
	Public StrCopy As String = String.Empty
	Public StrPrintLayout As String = String.Empty
	Public StrContinuation As String = String.Empty
	Public StrPage As String = String.Empty
	''' <summary>
	''' Holds the query text of the latest call; each branch overwrites it before appending filters.
	''' </summary>
	Dim _sql As String
	''' <summary>
	''' Set to "true" only when a 1095-C or 1095-B summary keeps recipient rows with a first name;
	''' reset to an empty string for those two forms and left as it was for all others.
	''' </summary>
	Public HasRecipientRows As String = String.Empty
	Public MReport As ReportDocument
#End Region

#Region "Function to bind data set"
	''' <summary>
	''' Shared, so every instance reads and writes the same tables; a path that assigns nothing
	''' leaves an earlier call's rows in place, and those rows then decide LoadReport's result.
	''' </summary>
	Public Shared ReportData As New DataTable
	Public Shared RecipientData As New DataTable

	''' <summary>
	''' Returns False for an unrecognised form name or when no rows come back, and True when
	''' ReportData has rows; the "Select Form" placeholder returns True at once without querying.
	''' </summary>
	Public Function LoadReport() As Boolean
		Dim isSuccess As Boolean = True
		Dim _secondSortColumn As String
		Dim _orderString As String
		' _secondSortColumn holds the secondary sort column, appended after this
		' clause. For example, "Last Name" yields " ORDER BY CompFedId, R_LNAME". Any other
		' value falls back to R_SSN.
		_orderString = " ORDER BY CompFedId"
		If StrSort = "TIN" Then
			_secondSortColumn = ", R_SSN"
		ElseIf StrSort = "First Name" Then
			_secondSortColumn = ", R_FNAME"
		ElseIf StrSort = "Last Name" Then
			_secondSortColumn = ", R_LNAME"
		ElseIf StrSort = "Company Name" Then
			_secondSortColumn = ", R_NAME2"
		Else
			_secondSortColumn = ", R_SSN"
		End If
		If StrCopy = String.Empty Then
			Select Case StrReport
				Case "Summary Report"

					' Returns True without touching _sql, ReportData or RecipientData.
					If StrTaxForm = "Select Form" Then
						Return isSuccess
					Else
						If StrTaxForm = "1098" Then
							_sql = "select * from vwTEMP_IrsForm1098PerRecipientPerFiler "
						ElseIf StrTaxForm = "1098-E" Then
							_sql = "select * from vwTEMP_IrsForm1098ePerRecipientPerFiler "
						ElseIf StrTaxForm = "1095-C" Then
							_sql = "select * from vwTEMP_IrsForm1095CPerRecipientPerFiler "
						ElseIf StrTaxForm = "1095-B" Then
							_sql = "select * from vwTEMP_IrsForm1095BPerRecipientPerFiler "
						ElseIf StrTaxForm = "1098-T" Then
							_sql = "select * from vwTEMP_IrsForm1098tPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-A" Then
							_sql = "select * from vwTEMP_IrsForm1099aPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-B" Then
							_sql = "select * from vwTEMP_IrsForm1099bPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-C" Then
							_sql = "select * from vwTEMP_IrsForm1099cPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-CAP" Then
							_sql = "select * from vwTEMP_IrsForm1099CapPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-DIV" Then
							_sql = "select * from vwTEMP_IrsForm1099divPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-G" Then
							_sql = "select * from vwTEMP_IrsForm1099gPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-INT" Then
							_sql = "select * from vwTEMP_IrsForm1099intPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-LTC" Then
							_sql = "select * from vwTEMP_IrsForm1099LtcPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-MISC" Then
							_sql = "select * from vwTEMP_IrsForm1099miscPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-OID" Then
							_sql = "select * from vwTEMP_IrsForm1099OidPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-PATR" Then
							_sql = "select * from vwTEMP_IrsForm1099PatrPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-Q" Then
							_sql = "select * from vwTEMP_IrsForm1099qPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-R" Then
							_sql = "select * from vwTEMP_IrsForm1099rPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-S" Then
							_sql = "select * from vwTEMP_IrsForm1099sPerRecipientPerFiler "
						ElseIf StrTaxForm = "1099-SA" Then
							_sql = "select * from vwTEMP_IrsForm1099SaPerRecipientPerFiler "
						ElseIf StrTaxForm = "3921" Then
							_sql = "select * from vwTEMP_IrsForm3921PerRecipientPerFiler "
						ElseIf StrTaxForm = "3922" Then
							_sql = "select * from vwTEMP_IrsForm3922PerRecipientPerFiler "
						ElseIf StrTaxForm = "5498" Then
							_sql = "select * from vwTEMP_IrsForm5498PerRecipientPerFiler "
						ElseIf StrTaxForm = "5498-ESA" Then
							_sql = "select * from vwTEMP_IrsForm5498EsaPerRecipientPerFiler "
						ElseIf StrTaxForm = "5498-SA" Then
							_sql = "select * from vwTEMP_IrsForm5498SaPerRecipientPerFiler "
						ElseIf StrTaxForm = "W-2G" Then
							_sql = "select * from vwTEMP_IrsFormW2gPerRecipientPerFiler "
						ElseIf StrTaxForm = "W-2" Then
							_sql = "select * from vwTEMP_IrsFormW2PerRecipientPerFiler "
						Else
							' Unknown form names end the method with False before any query runs.
							isSuccess = False
							Return isSuccess
						End If

						Dim summaryFilters As New Dictionary(Of String, String)
						' Filters go into the text as placeholders and into the dictionary as
						' values, which GetReportData binds as SqlParameters. With StrWhere "A1",
						' StrRecipient "7" and StrSort "Last Name", the text ends "Where CompFedId
						' = @CompFedId AND PERSID = @PersId ORDER BY CompFedId, R_LNAME".
						If Not StrWhere = "0" Then
							_sql &= "Where CompFedId = @CompFedId"
							summaryFilters.Add("@CompFedId", StrWhere)
							If Not StrRecipient = "0" Then
								_sql &= " AND PERSID = @PersId"
								summaryFilters.Add("@PersId", StrRecipient)
							End If
						End If
						_sql &= _orderString & _secondSortColumn
						ReportData = GetReportData(_sql, summaryFilters)
						' R_SSN is decrypted with DataEncryption.Decrypt, so the ORDER BY on it
						' orders the encrypted values; the rows are decrypted, re-sorted through a
						' DataView, and encrypted again, so the report gets encrypted values in
						' plaintext order.
						If StrSort = "TIN" Then
							Dim dtTemp As DataTable
							Dim dvTemp As DataView
							Dim dtSorted As DataTable
							' dtTemp is the same object as ReportData, so the decryption writes
							' into ReportData's rows; ToTable then builds a separate sorted table.
							dtTemp = ReportData
							For iCnt As Integer = 0 To dtTemp.Rows.Count - 1
								If dtTemp.Columns.Contains("R_SSN") Then
									dtTemp.Rows(iCnt)("R_SSN") = DataEncryption.Decrypt(dtTemp.Rows(iCnt)("R_SSN").ToString())
								End If
							Next
							dvTemp = dtTemp.DefaultView
							dvTemp.Sort = "R_SSN"
							dtSorted = dvTemp.ToTable()
							For iCnt As Integer = 0 To dtSorted.Rows.Count - 1
								If dtSorted.Columns.Contains("R_SSN") Then
									dtSorted.Rows(iCnt)("R_SSN") = DataEncryption.Encrypt(dtSorted.Rows(iCnt)("R_SSN").ToString())
								End If
							Next
							' Empties the original table before ReportData is pointed at the
							' sorted copy.
							ReportData.Clear()
							ReportData = dtSorted
						End If
						If StrTaxForm = "1095-C" Then
							HasRecipientRows = ""
							' Re-runs the same query into a separate table, so the rows dropped
							' below leave ReportData intact.
							RecipientData = GetReportData(_sql, summaryFilters)
							' Walks backwards so RemoveAt does not shift rows still to be checked;
							' a null L23_FirstName gives an empty string from ToString and is
							' dropped too.
							For cnt As Integer = RecipientData.Rows.Count - 1 To 0 Step -1
								If String.IsNullOrEmpty(RecipientData.Rows(cnt).Item("L23_FirstName").ToString) Then
									RecipientData.Rows.RemoveAt(cnt)
								End If
							Next
							If RecipientData.Rows.Count > 0 Then
								HasRecipientRows = "true"
							End If
						End If

						If StrTaxForm = "1095-B" Then
							HasRecipientRows = ""
							' Same filtering as the 1095-C block, keyed on L29_FirstName instead.
							RecipientData = GetReportData(_sql, summaryFilters)
							For cnt As Integer = RecipientData.Rows.Count - 1 To 0 Step -1
								If String.IsNullOrEmpty(RecipientData.Rows(cnt).Item("L29_FirstName").ToString) Then
									RecipientData.Rows.RemoveAt(cnt)
								End If
							Next
							If RecipientData.Rows.Count > 0 Then
								HasRecipientRows = "true"
							End If
						End If
					End If

					Exit Select
				' Totals views are filtered on Id rather than CompFedId and get no ORDER BY; the
				' recipient filter, the TIN re-sort and RecipientData do not apply here.
				Case "Totals Report"

					If StrTaxForm = "Select Form" Then
						Return isSuccess
					Else
						If StrTaxForm = "1098" Then
							_sql = "select * from vw_IrsForm1098Totals "
						ElseIf StrTaxForm = "1098-E" Then
							_sql = "select * from vw_IrsForm1098eTotals "
						ElseIf StrTaxForm = "1098-T" Then
							_sql = "select * from vw_IrsForm1098tTotals "
						ElseIf StrTaxForm = "1099-A" Then
							_sql = "select * from vw_IrsForm1099aTotals "
						ElseIf StrTaxForm = "1099-B" Then
							_sql = "select * from vw_IrsForm1099bTotals "
						ElseIf StrTaxForm = "1099-C" Then
							_sql = "select * from vw_IrsForm1099cTotals "
						ElseIf StrTaxForm = "1099-CAP" Then
							_sql = "select * from vw_IrsForm1099CapTotals "
						ElseIf StrTaxForm = "1099-G" Then
							_sql = "select * from vw_IrsForm1099gTotals "
						ElseIf StrTaxForm = "1099-DIV" Then
							_sql = "select * from vw_IrsForm1099divTotals "
						ElseIf StrTaxForm = "1099-INT" Then
							_sql = "select * from vw_IrsForm1099intTotals "
						ElseIf StrTaxForm = "1099-LTC" Then
							_sql = "select * from vw_IrsForm1099LtcTotals "
						ElseIf StrTaxForm = "1099-MISC" Then
							_sql = "select * from vw_IrsForm1099miscTotals "
						ElseIf StrTaxForm = "1099-OID" Then
							_sql = "select * from vw_IrsForm1099OidTotals "
						ElseIf StrTaxForm = "1099-PATR" Then
							_sql = "select * from vw_IrsForm1099PatrTotals "
						ElseIf StrTaxForm = "1099-Q" Then
							_sql = "select * from vw_IrsForm1099QTotals "
						ElseIf StrTaxForm = "1099-R" Then
							_sql = "select * from vw_IrsForm1099rTotals "
						ElseIf StrTaxForm = "1099-S" Then
							_sql = "select * from vw_IrsForm1099sTotals "
						ElseIf StrTaxForm = "1099-SA" Then
							_sql = "select * from vw_IrsForm1099SaTotals "
						ElseIf StrTaxForm = "3921" Then
							_sql = "select * from vw_IrsForm3921Totals "
						ElseIf StrTaxForm = "3922" Then
							_sql = "select * from vw_IrsForm3922Totals "
						ElseIf StrTaxForm = "5498" Then
							_sql = "select * from vw_IrsForm5498Totals "
						ElseIf StrTaxForm = "5498-ESA" Then
							_sql = "select * from vw_IrsForm5498EsaTotals "
						ElseIf StrTaxForm = "5498-SA" Then
							_sql = "select * from vw_IrsForm5498SaTotals "
						ElseIf StrTaxForm = "W-2G" Then
							_sql = "select * from vw_IrsFormW2gTotals "
						ElseIf StrTaxForm = "W-2" Then
							_sql = "select * from vw_IrsFormW2Totals "
						Else
							isSuccess = False
							Return isSuccess
						End If

						Dim totalsFilters As New Dictionary(Of String, String)
						If Not StrWhere = "0" Then
							_sql &= "Where Id = @Id"
							totalsFilters.Add("@Id", StrWhere)
						End If
						ReportData = GetReportData(_sql, totalsFilters)
					End If
					Exit Select
				' Loads filers into ReportData and recipients into RecipientData, both unfiltered;
				' recipients are ordered by CompFedId alone, without the secondary sort column.
				Case "Master Database Report"

					_sql = "select * from vwFilers ORDER BY Id"
					ReportData = CurrMdiHostVm.GetDetails(_sql)
					_sql = "select * from vwRecipients "
					_sql &= _orderString
					RecipientData = CurrMdiHostVm.GetDetails(_sql)

					Exit Select

				' The filter and the ORDER BY are appended together, so when StrWhere is "0" the
				' recipients come back unfiltered and with no ORDER BY clause.
				Case "Payer/Recipient Report"

					_sql = "select * from vwRecipients "

					Dim payerFilters As New Dictionary(Of String, String)
					If Not StrWhere = "0" Then
						_sql &= "Where CompFedId = @CompFedId" & _orderString & _secondSortColumn
						payerFilters.Add("@CompFedId", StrWhere)
					End If

					ReportData = GetReportData(_sql, payerFilters)

					Exit Select

				' Same query and filtering as the Payer/Recipient Report; the two cases differ
				' only in the StrReport value that selects them.
				Case "Company/Employee Report"

					_sql = "select * from vwRecipients "

					Dim companyFilters As New Dictionary(Of String, String)
					If Not StrWhere = "0" Then
						_sql &= "Where CompFedId = @CompFedId" & _orderString & _secondSortColumn
						companyFilters.Add("@CompFedId", StrWhere)
					End If

					ReportData = GetReportData(_sql, companyFilters)

					Exit Select
				Case "Error"

					_sql = "select * from vwExcelError "

					Dim errorFilters As New Dictionary(Of String, String)
					If Not StrWhere = "0" Then
						_sql &= "Where Id = @Id"
						errorFilters.Add("@Id", StrWhere)
					End If
					' FileType is added as a literal with single quotes doubled, not through the
					' dictionary; the joining word is " Where" when no Id filter was added and "
					' And" otherwise, so StrWhere "5" yields "Where Id = @Id And FileType = '…'".
					_sql = _sql + If(StrWhere = "0", " Where", " And") + " FileType = '" + Replace(StrTaxForm, "'", "''") + "'"
					ReportData = GetReportData(_sql, errorFilters)
					Exit Select
				Case "Efile"
					' Filtering is left to the GetEmployeeEfileByFilter stored procedure, which
					' receives the form name and StrWhere as given, so a "0" reaches it unchanged.
					Dim efileParams(3) As SqlParameter
					efileParams(0) = New SqlParameter("@FormType", StrTaxForm)
					efileParams(1) = New SqlParameter("@FilterId", StrWhere)
					Dim _dtEmployeeEfile As DataTable = LanraNix.Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetEmployeeEfileByFilter", efileParams).Tables(0)
					For iCnt As Integer = 0 To _dtEmployeeEfile.Rows.Count - 1
						' TIN comes back encrypted and is decrypted in place before the rows are
						' copied to ReportData; the working table is then emptied.
						Dim _tin = DataEncryption.Decrypt(_dtEmployeeEfile.Rows(iCnt)("TIN").ToString())
						_dtEmployeeEfile.Rows(iCnt).Item("TIN") = _tin
					Next
					ReportData = _dtEmployeeEfile.Copy()
					_dtEmployeeEfile.Clear()
			End Select

		Else

			' Keys here are lowercase and mostly without hyphens (for example "1098e", "w2c"),
			' unlike the "1098-E" style of the query branch. The If blocks are separate, but the
			' keys are distinct, so at most one matches. A match copies that print class's shared
			' table into ReportData and clears the source, so a pending print set is handed over
			' once.
			If StrTaxForm = "1098" Then

				ReportData = PrintTax1098.Dt.Copy
				PrintTax1098.Dt.Clear()

			End If

			If StrTaxForm = "1098e" Then

				ReportData = PrintTax1098e.Dt.Copy
				PrintTax1098e.Dt.Clear()

			End If

			If StrTaxForm = "1098t" Then

				' For 1098t, w2 and 1095b the source is their DtPrintable table rather than Dt.
				ReportData = PrintTax1098T.DtPrintable.Copy
				PrintTax1098T.DtPrintable.Clear()

			End If

			If StrTaxForm = "1099a" Then

				ReportData = PrintTax1099a.Dt.Copy
				PrintTax1099a.Dt.Clear()

			End If

			If StrTaxForm = "1099b" Then

				ReportData = PrintTax1099b.Dt.Copy
				PrintTax1099b.Dt.Clear()

			End If

			If StrTaxForm = "1099c" Then

				ReportData = PrintTax1099c.Dt.Copy
				PrintTax1099c.Dt.Clear()

			End If
			If StrTaxForm = "1099cap" Then

				ReportData = PrintTax1099cap.Dt.Copy
				PrintTax1099cap.Dt.Clear()

			End If
			If StrTaxForm = "1099div" Then

				ReportData = PrintTax1099div.Dt.Copy
				PrintTax1099div.Dt.Clear()

			End If
			If StrTaxForm = "1099g" Then

				ReportData = PrintTax1099g.Dt.Copy
				PrintTax1099g.Dt.Clear()

			End If
			If StrTaxForm = "1099int" Then

				ReportData = PrintTax1099int.Dt.Copy
				PrintTax1099int.Dt.Clear()

			End If
			If StrTaxForm = "1099ltc" Then

				ReportData = PrintTax1099ltc.Dt.Copy
				PrintTax1099ltc.Dt.Clear()

			End If
			If StrTaxForm = "1099misc" Then

				' 1099misc, 1099oid, 1099r, 3921, w2c, 1094b and 1094c read from differently named
				' tables, but the copy-then-clear step is the same.
				ReportData = PrintTax1099Misc.PrintRows.Copy
				PrintTax1099Misc.PrintRows.Clear()

			End If
			If StrTaxForm = "1099oid" Then

				ReportData = PrintTax1099Oid.ReportRows.Copy
				PrintTax1099Oid.ReportRows.Clear()

			End If
			If StrTaxForm = "1099patr" Then

				ReportData = PrintTax1099patr.Dt.Copy
				PrintTax1099patr.Dt.Clear()

			End If
			If StrTaxForm = "1099q" Then

				ReportData = PrintTax1099q.Dt.Copy
				PrintTax1099q.Dt.Clear()

			End If
			If StrTaxForm = "1099r" Then

				ReportData = PrintTax1099R.PrintData.Copy
				PrintTax1099R.PrintData.Clear()

			End If
			If StrTaxForm = "1099s" Then

				ReportData = PrintTax1099S.Dt.Copy
				PrintTax1099S.Dt.Clear()

			End If
			If StrTaxForm = "1099sa" Then

				ReportData = PrintTax1099SA.Dt.Copy
				PrintTax1099SA.Dt.Clear()

			End If
			If StrTaxForm = "3921" Then

				ReportData = PrintTax3921.ReportRows.Copy
				PrintTax3921.ReportRows.Clear()

			End If
			If StrTaxForm = "3922" Then

				ReportData = PrintTax3922.Dt.Copy
				PrintTax3922.Dt.Clear()

			End If
			If StrTaxForm = "5498" Then

				ReportData = PrintTax5498.Dt.Copy
				PrintTax5498.Dt.Clear()

			End If
			If StrTaxForm = "5498esa" Then

				ReportData = PrintTax5498esa.Dt.Copy
				PrintTax5498esa.Dt.Clear()

			End If
			If StrTaxForm = "5498sa" Then

				ReportData = PrintTax5498sa.Dt.Copy
				PrintTax5498sa.Dt.Clear()

			End If
			If StrTaxForm = "w2g" Then

				ReportData = PrintTaxW2g.Dt.Copy
				PrintTaxW2g.Dt.Clear()

			End If
			If StrTaxForm = "w2" Then

				ReportData = PrintTaxW2.DtPrintable.Copy
				PrintTaxW2.DtPrintable.Clear()

			End If
			If StrTaxForm = "w3" Then

				ReportData = PrintTaxW3.Dt.Copy
				PrintTaxW3.Dt.Clear()

			End If
			If StrTaxForm = "w3c" Then

				ReportData = PrintTaxW3C.Dt.Copy
				PrintTaxW3C.Dt.Clear()

			End If
			If StrTaxForm = "w2c" Then

				ReportData = PrintTaxW2C.PendingPrintTable.Copy
				PrintTaxW2C.PendingPrintTable.Clear()

			End If
			If StrTaxForm = "1096" Then

				ReportData = PrintTax1096.Dt.Copy
				PrintTax1096.Dt.Clear()

			End If
			If StrTaxForm = "1095b" Then

				ReportData = PrintTax1095B.DtPrintable.Copy
				PrintTax1095B.DtPrintable.Clear()

			End If
			If StrTaxForm = "1095c" Then

				ReportData = PrintTax1095C.Dt.Copy
				PrintTax1095C.Dt.Clear()

			End If
			If StrTaxForm = "1094b" Then

				ReportData = PrintTax1094B.DtMerged.Copy
				PrintTax1094B.DtMerged.Clear()

			End If

			If StrTaxForm = "1094c" Then

				ReportData = PrintTax1094C.MergedRecipients.Copy
				PrintTax1094C.MergedRecipients.Clear()

			End If

		End If

		' The result rests only on ReportData; RecipientData and HasRecipientRows do not affect
		' it, so a Master Database Report with filers but no recipients still returns True.
		If ReportData.Rows.Count > 0 Then
			isSuccess = True
		Else
			isSuccess = False
		End If
		Return isSuccess
	End Function

	''' <summary>
	''' Without filters the text runs through the host view model's GetDetails. With filters each
	''' dictionary entry becomes a SqlParameter with the same name and value, and the first table of
	''' the DBUtils result is returned.
	''' </summary>
	Private Function GetReportData(ByVal sql As String, ByVal filterValues As Dictionary(Of String, String)) As DataTable
		If filterValues.Count = 0 Then
			Return CurrMdiHostVm.GetDetails(sql)
		End If
		Dim sqlParams As New List(Of SqlParameter)
		For Each filterValue As KeyValuePair(Of String, String) In filterValues
			sqlParams.Add(New SqlParameter(filterValue.Key, filterValue.Value))
		Next
		Return LanraNix.Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.Text, sql, sqlParams.ToArray()).Tables(0)
	End Function

#End Region

End Class
