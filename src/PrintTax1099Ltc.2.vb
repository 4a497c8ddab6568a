' Gathers 1099-LTC form rows for a filer's recipients and renders them through the FireForm PDF
' classes, either as a PDF opened for viewing or as a direct print. PopulateRecipientsForPrinting
' fills two list boxes with unprinted and printed recipients, and the SetPrinted/SetNotPrinted
' pair move a recipient between them by flipping IsPrinted. A print run first collects rows into
' the shared table Dt through Prepare1099Ltc, or into Dt2 through Combined1099Ltc followed by
' PrintTotal. It may then mask numbers with PrintLast4Ssn and shift rows with PrintOnBlankForm.
' Print1099Ltc finally snapshots Dt, clears it and maps each row to a form object in GetTaxData.
' Transaction id "98" raises the void flag that PrintTotal turns into a void row, and "99"
' triggers the totals row.
Option Strict Off
Imports CRF = LanraNix.TaxSoftware.ViewModel.FilerVm
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Threading
Imports System.Text.RegularExpressions
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports FireFormPDF
Imports FireFormData
Imports FireFormInterfaces

Public Class PrintTax1099Ltc
	Inherits BaseVm

	''' <summary>
	''' Shared across all instances, so rows gathered by one instance are printed by whichever
	''' instance calls Print1099Ltc, and Print1099Ltc empties it for the next batch.
	''' </summary>
	Public Shared Dt As New DataTable
	Private ReadOnly _currMdiHostVm As MdiHostVm
	''' <summary>
	''' One entity context per instance, used only for the filer list and the country and province
	''' lookups; all other data access goes through the host's SQL helpers.
	''' </summary>
	Private ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()
	Protected CurrFilerVm As FilerVm
	Public Filers As New List(Of FilerVm)
	Private _dataset1 As DataSet
	''' <summary>
	''' Holds one Combined1099Ltc query result before it is merged into Dt2.
	''' </summary>
	Protected DtWorking As New DataTable
	''' <summary>
	''' Accumulates the raw rows of a combined run until PrintTotal sums them, then PrintTotal
	''' clears it.
	''' </summary>
	Protected Dt2 As New DataTable
	''' <summary>
	''' Holds the latest Prepare1099Ltc query result, after decryption; it is cleared together with
	''' Dt.
	''' </summary>
	Protected DtListbox As New DataTable
	''' <summary>
	''' Bound to the top list box and holds forms not yet printed; the next table holds printed ones
	''' for the bottom list box.
	''' </summary>
	Protected DtNotPrintRecipients As New DataTable
	Protected DtPrintedRecipients As New DataTable
	Public StrWhere As String = "0"
	''' <summary>
	''' Set by transaction id "98" and by the void and total row builders; PrintTotal reads it to
	''' decide whether to append a void row first.
	''' </summary>
	Private _bVoid As Boolean = False
	''' <summary>
	''' Shared, like Dt, so an error in one instance's print run makes the next Print1099Ltc call on
	''' any instance skip its batch.
	''' </summary>
	Public Shared BPrintError As Boolean = False

	''' <summary>
	''' Only this constructor sets _currMdiHostVm, which every query and update in this class goes
	''' through.
	''' </summary>
	Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
		_currMdiHostVm = currentMdiHostVm
	End Sub

	Public Sub New(ByVal currentFilerVm As CRF)
		CurrFilerVm = currentFilerVm
	End Sub

	Public Sub New()
	End Sub

	''' <summary>
	''' Returns an empty dictionary; nothing is checked.
	''' </summary>
	Public Overrides Function IsValid() As Dictionary(Of String, String)
		Return New Dictionary(Of String, String)
	End Function
	''' <summary>
	''' The editing overrides from BaseVm throw NotImplementedException; only the listing and
	''' printing members below do work.
	''' </summary>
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
	''' Rebuilds Filers with one FilerVm per filer id. The list is cleared before the emptiness
	''' check, so with no filers it ends empty and the message is returned; otherwise the result is
	''' an empty string.
	''' </summary>
	Public Function GetFilers() As String

		Dim qry = From f In Context.Filers
				  Select f.Id

		Filers.Clear()
		If Not qry.Any() Then Return "There are no filers/payers"

		For Each i As Integer In qry
			Filers.Add(New FilerVm(_currMdiHostVm, i))
		Next
		Return String.Empty
	End Function

	''' <summary>
	''' Whether the lookup finds a row, finds none or throws, the code passed in is what comes back.
	''' </summary>
	Public Function GetCountry(ByVal countryCode As String) As String

		Try
			Dim country = From form In Context.lkupCountries Where form.Code = countryCode Select form.Name
			If Not country.FirstOrDefault().ToString() Is Nothing Then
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
	''' Returns the province name for a code. When no row matches, FirstOrDefault yields Nothing and
	''' calling ToString on it throws, so the catch returns the code unchanged.
	''' </summary>
	Public Function GetProvince(ByVal provindeCode As String) As String

		Try
			Dim province = (From form In Context.lkupStateOrProvinces Where form.StateOrProvinceCode = provindeCode Select form.Name).FirstOrDefault() _
			.ToString()
			If province IsNot Nothing Then
				Return province
			End If
			Return provindeCode
		Catch ex As Exception
			Return provindeCode
		End Try

	End Function

	''' <summary>
	''' Lets through only optional spaces, an optional minus and digits, so "42" and " -7 " pass
	''' unchanged while "4a" or Nothing become the literal NULL. A WHERE clause comparing to NULL
	''' matches no rows, so the update or select then touches nothing.
	''' </summary>
	Private Shared Function SqlNumber(ByVal value As String) As String
		If value IsNot Nothing AndAlso Regex.IsMatch(value, "^\s*-?\d+\s*$") Then Return value
		Return "NULL"
	End Function

#Region "Print1099Ltc"


	''' <summary>
	''' Runs the same query twice, once for IsPrinted = 0 rows bound to lstTop and once for
	''' IsPrinted = 1 rows bound to lstbottom, with identical filter and sort rules. Failures are
	''' shown in a message box, and strError is returned as an empty string either way.
	''' </summary>
	Public Function PopulateRecipientsForPrinting(ByRef id As Integer,
												  ByRef lstTop As ListBox,
												  ByRef lstbottom As ListBox,
												  ByRef taxform As String,
												  ByRef sorting As String,
												  ByVal searchtext As String,
												  ByRef isCorrected As Boolean,
												  ByRef isEfiled As Integer,
												  ByRef searchtop As Boolean) As String
		Dim strError As String = String.Empty


		Try

			Dim strSQL As String
			Dim strOrderBy = String.Empty
			' Padding of 100 spaces placed between the name part and ClientId in each display
			' string.
			Dim strSpaces = New String(CChar(" "), 100)
			Dim strFormTable As String
			Dim ds As DataSet

			' "Select Sort Option" and "TIN" both order by TaxId. Any other value adds no ORDER
			' BY, and the rows come back in whatever order the database returns.
			If sorting = "Select Sort Option" Then strOrderBy = " ORDER BY bus.TaxId"
			If sorting = "TIN" Then strOrderBy = " ORDER BY bus.TaxId"
			If sorting = "First Name" Then strOrderBy = " ORDER BY bus.PersNameFirst"
			If sorting = "Last Name" Then strOrderBy = " ORDER BY bus.PersNameLast"
			If sorting = "Company Name" Then strOrderBy = " ORDER BY bus.EntityName2"

			strFormTable = "IrsFormData1099Ltc"

			If strFormTable = String.Empty Then
				Exit Try
			End If


			' TaxIdAndEntityName is built as TaxId, " - ", last, first and middle names, entity
			' name, the padding and ClientId. The stored TaxId is encrypted and sits at the very
			' start of this string, which the decryption loop relies on.
			strSQL = "Select recip.Id as Id, " & _
					 "bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  " & _
					 "IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & strSpaces & "' || " + _
					 strFormTable + ".ClientId " & _
					 "as TaxIdAndEntityName  " & _
					 "From BusinessEntity bus, Recipient recip, " + strFormTable + " where " & _
					 "recip.RecipientEntityId = bus.Id And " + strFormTable + ".RecipientId = recip.Id  And " + _
					 strFormTable + ".IsPrinted = 0 and recip.FilerId = " & CStr(id)

			' Corrected and original forms are never mixed in one list; isCorrected picks one set.
			If isCorrected = True Then
				strSQL = strSQL & " And " & strFormTable & ".IsCorrected = 1 "
			Else
				strSQL = strSQL & " And " & strFormTable & ".IsCorrected = 0 "
			End If

			' An isEfiled value of 2 drops the e-file filter; any other value is compared with
			' IsEfile directly. The ORDER BY is appended in both branches because it has to come
			' last in the statement.
			If isEfiled <> 2 Then
				strSQL = strSQL & " And " & strFormTable & ".IsEfile = " & isEfiled & " " & strOrderBy

			Else
				strSQL = strSQL & strOrderBy
			End If

			DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSQL)
			Dim strEncryptedTaxId As String
			' The first 24 characters are taken as the encrypted TaxId, decrypted, and replaced
			' inside the display string. A row whose text is shorter than 24 characters makes
			' Substring throw, the outer catch shows the message, and the lists are left unbound.
			For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
				strEncryptedTaxId = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
				Dim strDecryptedData = DataEncryption.Decrypt(strEncryptedTaxId)
				DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = _
					DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(strEncryptedTaxId, strDecryptedData)
			Next
			' The DataSet holds both result tables; table 0 feeds the top list and table 1 the
			' bottom list.
			ds = New DataSet
			ds.Tables.Add(DtNotPrintRecipients)
			Dim bindingsources1 = New BindingSource()
			bindingsources1.DataSource = ds.Tables(0)
			lstTop.ValueMember = "Id"
			lstTop.DisplayMember = "TaxIdAndEntityName"
			lstTop.DataSource() = bindingsources1
			' Clears the automatic first-row selection so nothing looks chosen after a refresh.
			lstTop.SelectedIndex = -1

			' Only the list named by searchtop is filtered, and the placeholder text counts as no
			' search. Single quotes are doubled so a name such as O'Neil stays a valid RowFilter
			' literal.
			If searchtext <> "Search for Recipient" AndAlso searchtop = True Then
				bindingsources1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
			Else
				bindingsources1.RemoveFilter()
			End If
			' The SQL ordering for TIN works on encrypted values. Re-sorting the binding source
			' orders by the display text, which now starts with the decrypted TaxId.
			If sorting = "TIN" Then
				bindingsources1.Sort = "TaxIdAndEntityName ASC"
			End If

			' Same query as above except IsPrinted = 1, for forms already printed.
			strSQL = "Select recip.Id as Id, " & _
					 "bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  " & _
					 "IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & strSpaces & "' || " + _
					 strFormTable + ".ClientId " & _
					 "as TaxIdAndEntityName  " & _
					 "From BusinessEntity bus, Recipient recip, " + strFormTable + " where " & _
					 "recip.RecipientEntityId = bus.Id And  " + strFormTable + ".RecipientId = recip.Id  And " + _
					 strFormTable + ".IsPrinted = 1 and recip.FilerId = " & CStr(id)

			If isCorrected = True Then
				strSQL = strSQL & " And " & strFormTable & ".IsCorrected = 1 "
			Else
				strSQL = strSQL & " And " & strFormTable & ".IsCorrected = 0 "
			End If
			If isEfiled <> 2 Then
				strSQL = strSQL & " And " & strFormTable & ".IsEfile = " & isEfiled & " " & strOrderBy
			Else
				strSQL = strSQL & strOrderBy
			End If

			DtPrintedRecipients = _currMdiHostVm.GetDetails(strSQL)
			For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
				strEncryptedTaxId = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
				Dim strDecryptedData = DataEncryption.Decrypt(strEncryptedTaxId)
				DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = _
					DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(strEncryptedTaxId, strDecryptedData)
			Next

			ds.Tables.Add(DtPrintedRecipients)

			Dim bindingsources2 = New BindingSource()
			bindingsources2.DataSource = ds.Tables(1)
			lstbottom.ValueMember = "Id"
			lstbottom.DisplayMember = "TaxIdAndEntityName"
			lstbottom.DataSource() = bindingsources2
			lstbottom.SelectedIndex = -1
			' Filters the bottom list only when searchtop is False, mirroring the top list's rule.
			If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
				bindingsources2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
			Else
				bindingsources2.RemoveFilter()
			End If
			If sorting = "TIN" Then
				bindingsources2.Sort = "TaxIdAndEntityName ASC"
			End If

		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

		Return strError
	End Function

	''' <summary>
	''' A non-numeric id becomes NULL through SqlNumber, so no row is updated, yet the function
	''' still returns an empty string because UpdateDetails raised nothing.
	''' </summary>
	Public Function SetPrinted1099Ltc(ByRef id As String, ByRef trans As String) As String


		Try

			Dim strSQL As String

			strSQL = "UPDATE IrsFormData1099Ltc SET IsPrinted = 1 "
			' Both the recipient and the ClientId must match, so only one form row changes.
			' Errors return their message, and success returns an empty string.
			strSQL = strSQL & "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = '" & Replace(trans, "'", "''") & "'"

			_currMdiHostVm.UpdateDetails(strSQL)

		Catch ex As Exception
			Return ex.Message
		End Try

		Return String.Empty
	End Function

	''' <summary>
	''' Reverses SetPrinted1099Ltc with the same matching rule, so the form reappears in the top
	''' list on the next PopulateRecipientsForPrinting call.
	''' </summary>
	Public Function SetNotPrinted1099Ltc(ByRef id As String, ByRef trans As String) As String


		Try

			Dim strSQL As String

			strSQL = "UPDATE IrsFormData1099Ltc SET IsPrinted = 0 "
			strSQL = strSQL & "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = '" & Replace(trans, "'", "''") & "'"

			_currMdiHostVm.UpdateDetails(strSQL)

		Catch ex As Exception
			Return ex.Message
		End Try

		Return String.Empty
	End Function
#End Region

#Region "Single Print1099Ltc"

	''' <summary>
	''' For an ordinary transaction id, loads that payer and payee's form rows from the view and
	''' decrypts R_SSN and FEDERALID in place. Canadian recipients get their state code replaced by
	''' the province name, and the rows are appended to the shared Dt. Id "99" adds nothing here,
	''' and "98" only raises the void flag.
	''' </summary>
	Public Sub Prepare1099Ltc(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
		Try
			If transId <> "98" AndAlso transId <> "99" Then


				Dim strSQL As String = "select * from viewForm1099LtcPerRecipientPerFiler "
				strSQL = strSQL & "Where CompFedId = " & SqlNumber(payerId) & " AND PERSID = " & SqlNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
				DtListbox = _currMdiHostVm.GetDetails(strSQL)
				Dim zip As String
				Dim state As String
				For i As Integer = 0 To DtListbox.Rows.Count - 1

					DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
					DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)

					zip = DtListbox.Rows(i)("RecZip").ToString
					' RecZip carries a country prefix before the postal code; for "CA, K1A0B1" the
					' first two characters are "CA", so RecState is passed through GetProvince.
					' Blank or whitespace values skip the check.
					If Not String.IsNullOrEmpty(zip.Trim) Then
						zip = StringUtil.GetLeft(zip, 2)

						If zip = "CA" Then
							state = DtListbox.Rows(i)("RecState").ToString
							DtListbox.Rows(i)("RecState") = GetProvince(state)
						End If
					End If


				Next

				' Dt keeps growing across calls until Print1099Ltc copies and clears it.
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
	''' Masks R_SSN and InsuredTaxId in every Dt row; it must run after rows are gathered and before
	''' Print1099Ltc copies Dt. An 11-character SSN "123-45-6789" becomes "***-**-6789", and a
	''' 10-character R_SSN "12-3456789" becomes "**-***6789". Values starting with zeros in the
	''' first group, or of other lengths, come out blank. Errors are silently ignored.
	''' </summary>
	Public Sub PrintLast4Ssn()
		Try
			Dim strSsn As String, strTin As String
			Dim strSsn2, strTin2 As String
			For i As Integer = 0 To Dt.Rows.Count - 1
				strSsn2 = String.Empty
				strTin2 = String.Empty

				strSsn = Dt.Rows(i)("R_SSN").ToString
				strTin = Dt.Rows(i)("InsuredTaxId").ToString

				If Len(strSsn) = 11 Then
					If Not strSsn.Substring(0, 3) = "000" Then
						strSsn2 = "***-**-" & StringUtil.GetRight(strSsn, 4)
					End If
				ElseIf Len(strSsn) = 10 Then
					If Not strSsn.Substring(0, 2) = "00" Then
						strSsn2 = "**-***" & StringUtil.GetRight(strSsn, 4)
					End If
				End If


				If Len(strTin) = 11 Then
					If Not strTin.Substring(0, 3) = "000" Then
						strTin2 = "***-**-" & StringUtil.GetRight(strTin, 4)
					End If
				End If



				' Both columns are overwritten even when the masked string is empty, so a value
				' that matched no pattern is blanked rather than kept in full.
				Dt.Rows(i)("R_SSN") = strSsn2
				Dt.Rows(i)("InsuredTaxId") = strTin2

			Next i

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Like Prepare1099Ltc but keeps the raw, undecrypted rows in Dt2 for PrintTotal to sum. An
	''' ordinary id clears the void flag, "98" raises it, and "99" leaves it unchanged.
	''' </summary>
	Public Sub Combined1099Ltc(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
		Try
			If transId <> "98" AndAlso transId <> "99" Then


				Dim strSQL As String = "select * from viewForm1099LtcPerRecipientPerFiler "
				strSQL = strSQL & "Where CompFedId = " & SqlNumber(payerId) & " AND PERSID = " & SqlNumber(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
				DtWorking = _currMdiHostVm.GetDetails(strSQL)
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
	''' Appends a blank row to Dt whose IsVoid is True and whose other six flags are False.
	''' </summary>
	Private Sub CreateVoidRecord1099Ltc()
		Try

			_bVoid = True

			Dim row1 As DataRow
			row1 = Dt.NewRow()
			row1("ACCT_NO") = ""
			row1("R_SSN") = ""
			row1("R_FNAME") = ""
			row1("R_LNAME") = ""
			row1("R_NAME2") = ""
			row1("ID_CLIENT") = ""


			' All seven flag columns are filled because GetTaxData converts each one to Boolean,
			' and an empty DBNull value would not convert.
			row1("IsVoid") = _bVoid
			row1("IsCorrected") = Not _bVoid
			row1("IsPerDiem") = Not _bVoid
			row1("IsReimbursed") = Not _bVoid
			row1("IsQualifiedContract") = Not _bVoid
			row1("IsChronically") = Not _bVoid
			row1("IsTerminally") = Not _bVoid

			Dt.Rows.Add(row1)


		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Appends a void row first if the flag is raised. Then, for transaction id "99" with combined
	''' rows waiting, it adds one summary row to Dt built from a copy of Dt2. For three rows with
	''' GrossBenefits 100, 200 and 300, P_ADDRLN1 receives the recipient-count label plus "3" and
	''' GrossBenefits receives "600".
	''' </summary>
	Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

		If _bVoid Then CreateVoidRecord1099Ltc()

		If Dt2.Rows.Count <> 0 AndAlso transid = "99" Then
			Dim da = Dt2.Copy
			Try

				' Raised before the row is built so the totals row prints marked void. It stays
				' True afterwards until a Combined1099Ltc call with an ordinary id resets it.
				_bVoid = True

				Dim rowCount As String, sumBenefit As String, sumDeath As String
				' Rows(0) is safe here because the count was checked above.
				Dim name1 As String = da.Rows(0).Item("P_NAME").ToString & " " & da.Rows(0).Item("P_NAME2").ToString

				rowCount = da.Rows.Count.ToString
				' When every value in the column is null, Compute returns DBNull, whose text is
				' empty. The checks below then leave that column unset on the totals row.
				sumBenefit = da.Compute("SUM(GrossBenefits)", "").ToString
				sumDeath = da.Compute("SUM(DeathBenefits)", "").ToString


				Dim rowT As DataRow
				rowT = Dt.NewRow()
				rowT("P_NAME") = name1.Trim
				rowT("P_NAME2") = String.Empty
				rowT("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & rowCount
				If sumBenefit <> "" Then
					rowT("GrossBenefits") = sumBenefit
				End If

				If sumDeath <> "" Then
					rowT("DeathBenefits") = sumDeath
				End If

				rowT("IsVoid") = _bVoid
				rowT("IsCorrected") = Not _bVoid
				rowT("IsPerDiem") = Not _bVoid
				rowT("IsReimbursed") = Not _bVoid
				rowT("IsQualifiedContract") = Not _bVoid
				rowT("IsChronically") = Not _bVoid
				rowT("IsTerminally") = Not _bVoid


				Dt.Rows.Add(rowT)

			Catch ex As Exception
				MsgBox(ex.Message)
			Finally
				' Dt2 is cleared even when building the totals row fails, so the next combined
				' batch never sums stale rows.
				Dt2.Clear()
				da.Clear()
			End Try
		End If
	End Sub

	''' <summary>
	''' Inserts one or two placeholder rows at the top of Dt so the real data shifts down by that
	''' many form positions. Void variants insert rows with IsVoid True, and keep variants insert
	''' rows with every flag False. Any other value inserts nothing, and errors are silently
	''' ignored.
	''' </summary>
	Public Sub PrintOnBlankForm(ByRef addPrint As String)


		Try

			Dim rowV1, rowV2, rowK1, rowK2, rowK3 As DataRow

			If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then

				rowV1 = Dt.NewRow()
				rowV1("IsVoid") = True
				rowV1("IsCorrected") = False
				rowV1("IsPerDiem") = False
				rowV1("IsReimbursed") = False
				rowV1("IsQualifiedContract") = False
				rowV1("IsChronically") = False
				rowV1("IsTerminally") = False
				' All seven flags are set on each inserted row so GetTaxData can convert them to
				' Boolean.
				Dt.Rows.InsertAt(rowV1, 0)

			ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then

				rowK1 = Dt.NewRow()
				rowK1("IsVoid") = False
				rowK1("IsCorrected") = False
				rowK1("IsPerDiem") = False
				rowK1("IsReimbursed") = False
				rowK1("IsQualifiedContract") = False
				rowK1("IsChronically") = False
				rowK1("IsTerminally") = False
				Dt.Rows.InsertAt(rowK1, 0)
			ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then

				rowV1 = Dt.NewRow()
				rowV1("IsVoid") = True
				rowV1("IsCorrected") = False
				rowV1("IsPerDiem") = False
				rowV1("IsReimbursed") = False
				rowV1("IsQualifiedContract") = False
				rowV1("IsChronically") = False
				rowV1("IsTerminally") = False
				Dt.Rows.InsertAt(rowV1, 0)
				rowV2 = Dt.NewRow()
				rowV2("IsVoid") = True
				rowV2("IsCorrected") = False
				rowV2("IsPerDiem") = False
				rowV2("IsReimbursed") = False
				rowV2("IsQualifiedContract") = False
				rowV2("IsChronically") = False
				rowV2("IsTerminally") = False
				' The second row goes in at index 1, behind the first, so both placeholders
				' precede the data.
				Dt.Rows.InsertAt(rowV2, 1)

			ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then

				rowK2 = Dt.NewRow()
				rowK2("IsVoid") = False
				rowK2("IsCorrected") = False
				rowK2("IsPerDiem") = False
				rowK2("IsReimbursed") = False
				rowK2("IsQualifiedContract") = False
				rowK2("IsChronically") = False
				rowK2("IsTerminally") = False
				Dt.Rows.InsertAt(rowK2, 0)
				rowK3 = Dt.NewRow()
				rowK3("IsVoid") = False
				rowK3("IsCorrected") = False
				rowK3("IsPerDiem") = False
				rowK3("IsReimbursed") = False
				rowK3("IsQualifiedContract") = False
				rowK3("IsChronically") = False
				rowK3("IsTerminally") = False
				Dt.Rows.InsertAt(rowK3, 1)

			End If

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Snapshots Dt, clears the shared tables, builds one form object per snapshot row and either
	''' writes a PDF for viewing or prints. A "View" output writes the chosen copy to the temp
	''' folder and opens it, and any other output sends it to the printer. A copy letter other than
	''' A to D produces nothing.
	''' </summary>
	Public Sub Print1099Ltc(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef bottomposition As String, ByRef printOption As String)

		Dim copyAForm As New FireFormPDF.Forms2022.Print_5190_LLTCA_1099LTC_2022_OUTPUT
		Dim copyBForm As New FireFormPDF.Forms2022.Print_5191_LLTCB_1099LTC_2022_OUTPUT
		Dim copyCForm As New FireFormPDF.Forms2022.Print_5192_LLTCC_1099LTC_2022_OUTPUT
		Dim copyDForm As New FireFormPDF.Forms2022.Print_5193_LLTCD_1099LTC_2022_OUTPUT

		Try

			' A failed print sets BPrintError. The next call clears the flag and its gathered
			' rows and returns without printing, so exactly one request is skipped after an error.
			If BPrintError Then
				BPrintError = False
				DtListbox.Clear()
				Dt.Clear()
				Exit Sub

			End If

			' GetTaxData reads _dataset1 rather than Dt, so the snapshot must exist before it is
			' called, since Dt is cleared next.
			_dataset1 = New DataSet
			_dataset1.Tables.Clear()
			Dim da = Dt.Copy


			'append da to _dataset1
			_dataset1.Tables.Add(da)


			' Non-numeric margins make CInt throw, which reaches the outer catch, sets BPrintError
			' and clears the gathered rows.
			Dim leftrightvalue As Integer = CInt(leftright)
			Dim topmarginvalue As Integer = CInt(topmargin)

			DtListbox.Clear()
			Dt.Clear()

			MyMsg.FlushMemory()


			' The copy letter is passed on because Copy A lays out the policyholder address
			' differently.
			Dim orderedFormsData = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)
			' The left/right value becomes the X offset and the top margin the Y offset for
			' pre-printed stock.
			Dim printParams As New PrintParameters With {.PrintType = GetPrintType(printOption),
			.FormKind = GetFormKind(),
			.PrePrintedOffset = New Drawing.Point(leftrightvalue, topmarginvalue),
			.PrePrintedSizeOffset = New Drawing.Point(0, 0)}


			Dim strPdfFileName As String

			If output = "View" Then
				If copy = "A" Then
					' Each view branch has its own catch, so a viewing failure shows a message but
					' does not set BPrintError; only failures outside these blocks, including the
					' direct print calls, skip the next request.
					Try
						strPdfFileName = "1099Ltc_Copy_A.PDF"


						' The stream is rewound before copying so the whole PDF is written
						' whatever position PrintToPDF left it at. Process.Start then opens the
						' written file with the system's default handler.
						Dim fileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, strPdfFileName))
						Dim pdf As Stream = copyAForm.PrintToPDF(orderedFormsData, printParams)
						Dim fs As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
						Thread.Sleep(500)
						pdf.Seek(0, SeekOrigin.Begin)
						pdf.CopyTo(fs)
						fs.Close()
						Process.Start(fileName)
					Catch ex As Exception
						MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
					End Try
				End If
				If copy = "B" Then
					Try
						strPdfFileName = "1099Ltc_Copy_B.PDF"


						Dim fileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, strPdfFileName))
						Dim pdf As Stream = copyBForm.PrintToPDF(orderedFormsData, printParams)
						Dim fs As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
						Thread.Sleep(500)
						pdf.Seek(0, SeekOrigin.Begin)
						pdf.CopyTo(fs)
						fs.Close()
						Process.Start(fileName)
					Catch ex As Exception
						MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
					End Try
				End If
				If copy = "C" Then
					Try
						strPdfFileName = "1099Ltc_Copy_C.PDF"


						Dim fileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, strPdfFileName))
						Dim pdf As Stream = copyCForm.PrintToPDF(orderedFormsData, printParams)
						Dim fs As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
						Thread.Sleep(500)
						pdf.Seek(0, SeekOrigin.Begin)
						pdf.CopyTo(fs)
						fs.Close()
						Process.Start(fileName)
					Catch ex As Exception
						MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
					End Try
				End If
				If copy = "D" Then
					Try
						strPdfFileName = "1099Ltc_Copy_D.PDF"


						Dim fileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, strPdfFileName))
						Dim pdf As Stream = copyDForm.PrintToPDF(orderedFormsData, printParams)
						Dim fs As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
						Thread.Sleep(500)
						pdf.Seek(0, SeekOrigin.Begin)
						pdf.CopyTo(fs)
						fs.Close()
						Process.Start(fileName)
					Catch ex As Exception
						MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")

					End Try

				End If
			Else
				If copy = "A" Then
					copyAForm.Print(orderedFormsData, printParams)
				End If
				If copy = "B" Then
					copyBForm.Print(orderedFormsData, printParams)
				End If
				If copy = "C" Then
					copyCForm.Print(orderedFormsData, printParams)
				End If
				If copy = "D" Then
					copyDForm.Print(orderedFormsData, printParams)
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
	''' Only the exact text "Laser Generated" selects the laser copy; every other option, including
	''' an empty string, selects the imaged copy.
	''' </summary>
	Private Shared Function GetPrintType(ByRef printOption As String) As PrintParameters.PrintTypeEnum
		If printOption = "Laser Generated" Then
			Return FireFormPDF.PrintParameters.PrintTypeEnum.DataDrivenLaserCopy
		End If
		Return FireFormPDF.PrintParameters.PrintTypeEnum.DataDrivenImagedCopy
	End Function

	Private Shared Function GetFormKind() As PrintParameters.FormKindEnum
		Return FireFormPDF.PrintParameters.FormKindEnum.Fire
	End Function


	''' <summary>
	'''  Assembles the data into the structure needed to print the 1099-LTC, ordered in the correct order to be printed. 
	''' </summary>
	Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)
		' Forms are produced in snapshot row order, so placeholder, void and total rows print in
		' the positions they hold in Dt.
		Dim orderedFormsData As New List(Of Object)
		For f As Integer = 0 To numberOfForms - 1
			Dim _1099Ltc As New FireFormData.Forms2022._1099_LTC

			Dim fedId As String = _dataset1.Tables(0).Rows(f)("FEDERALID").ToString
			Dim payerName As String = _dataset1.Tables(0).Rows(f)("P_NAME").ToString & " " & _dataset1.Tables(0).Rows(f)("P_NAME2").ToString
			Dim payerAddress1 As String = _dataset1.Tables(0).Rows(f)("P_ADDRLN1").ToString
			Dim payerAddress2 As String = _dataset1.Tables(0).Rows(f)("P_ADDRLN2").ToString
			Dim payerCity As String = _dataset1.Tables(0).Rows(f)("FilerCity").ToString
			Dim payerState As String = _dataset1.Tables(0).Rows(f)("FilerState").ToString
			' FilerZip holds a four-character country prefix before the postal code, so the
			' variable names are swapped in use. For "CA, K1A 0B1", payerPostal becomes the
			' country code "CA" and payerCountry becomes the postal code "K1A 0B1", while a "US"
			' prefix leaves no country code. A value shorter than four characters makes Remove
			' throw.
			Dim payerCountry = _dataset1.Tables(0).Rows(f)("FilerZip").ToString
			Dim payerPostal As String
			Dim payerPhone As String = _dataset1.Tables(0).Rows(f)("Phone").ToString

			If Not String.IsNullOrEmpty(payerCountry) Then
				payerPostal = StringUtil.GetLeft(payerCountry, 4)
				payerPostal = Replace(payerPostal, ", ", "")
				If payerPostal.ToUpper = "US" Then
					payerPostal = ""
				End If
				payerCountry = payerCountry.Remove(0, 4)
			Else
				payerPostal = String.Empty
			End If

			Dim policyholderTin As String = _dataset1.Tables(0).Rows(f)("R_SSN").ToString
			Dim policyholderFirstName As String = _dataset1.Tables(0).Rows(f)("R_FNAME").ToString
			Dim policyholderMiddleName As String = _dataset1.Tables(0).Rows(f)("R_MNAME").ToString
			Dim policyholderLastName As String = _dataset1.Tables(0).Rows(f)("R_LNAME").ToString
			Dim policyholderSuffix As String = _dataset1.Tables(0).Rows(f)("R_SUFFIX").ToString
			Dim policyholderFullName As String = policyholderFirstName & " " & policyholderMiddleName & " " & policyholderLastName & " " & policyholderSuffix
			Dim policyholderName As String = _dataset1.Tables(0).Rows(f)("R_NAME2").ToString
			Dim policyholderAddress1 As String = _dataset1.Tables(0).Rows(f)("RecAddress1").ToString
			Dim policyholderAddress2 As String = _dataset1.Tables(0).Rows(f)("RecAddress2").ToString
			Dim policyholderStreet_Address As String = policyholderAddress1 & " " & policyholderAddress2
			Dim policyholderCity As String = _dataset1.Tables(0).Rows(f)("RecCity").ToString
			Dim policyholderState As String = _dataset1.Tables(0).Rows(f)("RecState").ToString
			Dim policyholderCountry = _dataset1.Tables(0).Rows(f)("RecZip").ToString
			Dim policyholderPostal As String

			' Same split as the payer's, except a non-US prefix is passed through GetCountry
			' before being placed in the country field.
			If Not String.IsNullOrEmpty(policyholderCountry) Then
				policyholderPostal = StringUtil.GetLeft(policyholderCountry, 4)
				policyholderPostal = Replace(policyholderPostal, ", ", "")
				If policyholderPostal.ToUpper = "US" Then
					policyholderPostal = ""
				Else
					policyholderPostal = GetCountry(policyholderPostal)

				End If
				policyholderCountry = policyholderCountry.Remove(0, 4)
			Else
				policyholderPostal = ""
			End If


			' Under Option Strict Off the text "True" or "False" converts to Boolean; an empty
			' DBNull value would throw, which is why every row added in this class sets all flags.
			Dim IsVoid As Boolean = _dataset1.Tables(0).Rows(f)("IsVoid").ToString
			Dim IsCorrected As Boolean = _dataset1.Tables(0).Rows(f)("IsCorrected").ToString
			Dim IsPerDiem As Boolean = _dataset1.Tables(0).Rows(f)("IsPerDiem").ToString
			Dim IsReimbursed As Boolean = _dataset1.Tables(0).Rows(f)("IsReimbursed").ToString
			Dim IsQualifiedContract As Boolean = _dataset1.Tables(0).Rows(f)("IsQualifiedContract").ToString
			Dim IsChronically As Boolean = _dataset1.Tables(0).Rows(f)("IsChronically").ToString
			Dim IsTerminally As Boolean = _dataset1.Tables(0).Rows(f)("IsTerminally").ToString

			Dim accountNumber As String = _dataset1.Tables(0).Rows(f)("ACCT_NO").ToString
			Dim longTermCare As String = _dataset1.Tables(0).Rows(f)("GrossBenefits").ToString
			Dim accelerate As String = _dataset1.Tables(0).Rows(f)("DeathBenefits").ToString

			Dim insuredTin As String = _dataset1.Tables(0).Rows(f)("InsuredTaxId").ToString
			Dim insuredName As String = _dataset1.Tables(0).Rows(f)("InsuredName1").ToString
			Dim insuredAddress As String = _dataset1.Tables(0).Rows(f)("InsuredAddress1").ToString
			Dim insuredCity As String = _dataset1.Tables(0).Rows(f)("InsuredCity").ToString
			Dim insuredState As String = _dataset1.Tables(0).Rows(f)("InsuredProvince").ToString
			Dim insuredPostal As String = _dataset1.Tables(0).Rows(f)("InsuredPostal").ToString
			Dim dateCertified As String = _dataset1.Tables(0).Rows(f)("DateCertified").ToString

			'PAYERS_TIN_
			If Not String.IsNullOrEmpty(fedId) Then
				_1099Ltc.PAYERS_TIN_ = fedId
			End If
			'PAYERS_Name1_
			If Not String.IsNullOrEmpty(payerName) Then
				_1099Ltc.PAYERS_Name1_ = payerName.Trim
			End If
			'PAYERS_address1_
			If Not String.IsNullOrEmpty(payerAddress1) Then
				_1099Ltc.PAYERS_address1_ = payerAddress1.Trim
			End If
			'PAYERS_address2_
			If Not String.IsNullOrEmpty(payerAddress2) Then
				_1099Ltc.PAYERS_address2_ = payerAddress2.Trim
			End If
			'PAYERS_city_
			If Not String.IsNullOrEmpty(payerCity) Then
				_1099Ltc.PAYERS_city_ = payerCity.Trim
			End If
			'PAYERS_state_
			If Not String.IsNullOrEmpty(payerState) Then
				_1099Ltc.PAYERS_state_ = payerState.Trim
			End If
			'PAYERS_country_code_
			If Not String.IsNullOrEmpty(payerPostal) Then
				_1099Ltc.PAYERS_country_code_ = payerPostal.Trim
			End If
			'PAYERS_postal_code_
			If Not String.IsNullOrEmpty(payerCountry) Then
				_1099Ltc.PAYERS_postal_code_ = payerCountry.Trim
			End If
			'PAYERS_telephone_no_
			If Not String.IsNullOrEmpty(payerPhone) Then
				_1099Ltc.PAYERS_telephone_no_ = payerPhone
			End If
			'POLICYHOLDERS_TIN_
			If Not String.IsNullOrEmpty(policyholderTin) Then
				_1099Ltc.POLICYHOLDERS_TIN_ = policyholderTin
			End If
			'POLICYHOLDERS_name1_
			If Not String.IsNullOrEmpty(policyholderFullName.Trim) Then
				_1099Ltc.POLICYHOLDERS_name1_ = policyholderFullName.Trim

			End If
			'POLICYHOLDERS_name2_
			If Not String.IsNullOrEmpty(policyholderName) Then
				_1099Ltc.POLICYHOLDERS_name2_ = policyholderName.Trim
			End If
			'POLICYHOLDERS_address1_
			If copy = "A" Then
				If Not String.IsNullOrEmpty(policyholderAddress1.Trim) Then
					_1099Ltc.POLICYHOLDERS_address1_ = policyholderStreet_Address.Trim
				End If
			Else
				If Not String.IsNullOrEmpty(policyholderAddress1.Trim) Then
					_1099Ltc.POLICYHOLDERS_address1_ = policyholderAddress1.Trim
				End If
				If Not String.IsNullOrEmpty(policyholderAddress2.Trim) Then
					_1099Ltc.POLICYHOLDERS_address2_ = policyholderAddress2.Trim
				End If


			End If
			'POLICYHOLDERS_city_
			If Not String.IsNullOrEmpty(policyholderCity) Then
				_1099Ltc.POLICYHOLDERS_city_ = policyholderCity.Trim
			End If

			'POLICYHOLDERS_state_
			If Not String.IsNullOrEmpty(policyholderState) Then
				_1099Ltc.POLICYHOLDERS_state_ = policyholderState.Trim
			End If

			'POLICYHOLDERS_country_
			If Not String.IsNullOrEmpty(policyholderPostal) Then
				_1099Ltc.POLICYHOLDERS_country_ = policyholderPostal.Trim
			End If

			'POLICYHOLDERS_postal_code_
			If Not String.IsNullOrEmpty(policyholderCountry) Then
				_1099Ltc.POLICYHOLDERS_postal_code_ = policyholderCountry.Trim
			End If

			'CALENDAR_YEAR
			If Not String.IsNullOrEmpty(payerName.Trim) Then
				_1099Ltc.calendar_year_ = BaseVm.SoftwareTaxYear.ToString.Substring(2, 2)
			Else
				_1099Ltc.calendar_year_ = String.Empty
			End If

			'VOID
			_1099Ltc.VOID_ = IsVoid
			'CORRECTED
			_1099Ltc.CORRECTED_ = IsCorrected
			'Contract
			_1099Ltc.Qualified_contract_ = IsQualifiedContract

			'Chronically
			_1099Ltc.Chronically_ill_ = IsChronically
			'Terminally
			_1099Ltc.Terminally_ill_ = IsTerminally


			' When both flags are true, Reimbursed wins because it is assigned last; when neither
			' is true, the payment type stays at its default.
			If IsPerDiem = "True" Then
				_1099Ltc.Type_Payments_ = FireFormInterfaces.Forms2022.e_1099_LTCType_Payments_.Per_diem
			End If

			If IsReimbursed = "True" Then
				_1099Ltc.Type_Payments_ = FireFormInterfaces.Forms2022.e_1099_LTCType_Payments_.Reimbursed
			End If

			'Account_number_
			If Not String.IsNullOrEmpty(accountNumber) Then
				_1099Ltc.Account_number_ = accountNumber.Trim
			End If

			'LONG-TERM CARE BENEFITS$
			If Not String.IsNullOrEmpty(longTermCare) Then
				_1099Ltc.Longterm_care_benefits_ = PrintTaxForms.GetNumber(longTermCare)
			End If

			'ACCELERATED DEATH BENEFITS$
			If Not String.IsNullOrEmpty(accelerate) Then
				_1099Ltc.Accelerated_death_benefits_ = PrintTaxForms.GetNumber(accelerate)
			End If

			'INSUREDS_TIN_
			If Not String.IsNullOrEmpty(insuredTin) Then
				_1099Ltc.INSUREDS_TIN_ = insuredTin
			End If
			'INSUREDS_name_
			If Not String.IsNullOrEmpty(insuredName.Trim) Then
				_1099Ltc.INSUREDS_name_ = insuredName.Trim
			End If
			'INSUREDS_address_
			If Not String.IsNullOrEmpty(insuredAddress.Trim) Then
				_1099Ltc.INSUREDS_Street_address_ = insuredAddress.Trim
			End If

			'INSUREDS_city_
			If Not String.IsNullOrEmpty(insuredCity.Trim) Then
				_1099Ltc.INSUREDS_city_ = insuredCity.Trim
			End If

			'INSUREDS_state_
			If Not String.IsNullOrEmpty(insuredState.Trim) Then
				_1099Ltc.INSUREDS_state_ = insuredState.Trim
			End If

			'INSUREDS_postal_code_
			If Not String.IsNullOrEmpty(insuredPostal.Trim) Then
				_1099Ltc.INSUREDS_postal_code_ = insuredPostal.Trim
			End If

			'INSUREDS_country_
			_1099Ltc.INSUREDS_country_ = "US"

			'DATE CERTIFIED 
			If Not String.IsNullOrEmpty(dateCertified) Then
				' CDate throws on text that is not a date, which ends the whole print run in
				' Print1099Ltc's catch.
				_1099Ltc.Date_certified_ = CDate(dateCertified)
			End If

			orderedFormsData.Add(_1099Ltc)

			MyMsg.FlushMemory()
		Next

		Return orderedFormsData
	End Function


#End Region

#Region "Print1099CINST"


	''' <summary>
	''' Renders the instruction backer page for copy B or C into a temp PDF and opens it, always as
	''' a laser-generated print. Other copies produce nothing, and there is no catch here, so errors
	''' reach the caller.
	''' </summary>
	Public Sub Print1099LtcInstructions(ByRef output As String, ByRef copy As String)

		Dim strPdfFileName As String
		Dim orderedFormsData = GetInstructions(1)
		Dim printParams As New PrintParameters With {.PrintType = GetPrintType("Laser Generated"), .FormKind = GetFormKind()}

		If copy = "B" Then
			strPdfFileName = "f1099LtcInstruction_B.PDF"
			Dim fileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, strPdfFileName))
			Dim pdf As Stream = New FireFormPDF.Forms2022.Print_5191_LLTCB_1099LTC_2022_Backer().PrintToPDF(orderedFormsData, printParams)
			Dim fs As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
			pdf.Seek(0, SeekOrigin.Begin)
			pdf.CopyTo(fs)
			fs.Close()
			Process.Start(fileName)
		End If

		If copy = "C" Then
			strPdfFileName = "f1099LtcInstruction_C.PDF"
			Dim fileName As String = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, strPdfFileName))
			Dim pdf As Stream = New FireFormPDF.Forms2022.Print_5192_LLTCC_1099LTC_2022_Backer().PrintToPDF(orderedFormsData, printParams)
			Dim fs As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, fileName))
			pdf.Seek(0, SeekOrigin.Begin)
			pdf.CopyTo(fs)
			fs.Close()
			Process.Start(fileName)
		End If
	End Sub

	''' <summary>
	''' Builds numberOfForms empty form objects with only VOID_ set, used as data for the
	''' instruction backer pages.
	''' </summary>
	Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
		Dim orderedFormsData As New List(Of Object)
		For f As Integer = 0 To numberOfForms - 1
			Dim _1099Ltc As New FireFormData.Forms2022._1099_LTC
			_1099Ltc.VOID_ = True
			orderedFormsData.Add(_1099Ltc)
		Next

		Return orderedFormsData
	End Function

#End Region

End Class
