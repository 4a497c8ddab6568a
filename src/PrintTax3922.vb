' Builds and prints 3922 tax forms for one filer's recipients. PopulateRecipientsForPrinting loads
' unprinted and printed recipients into two list boxes, and SetPrinted3922 and SetNotPrinted3922
' move a recipient between those states. Prepare3922 gathers form rows into the shared table Dt,
' and Combined3922 gathers rows into Dt2 for a totals row. PrintTotal appends void or total rows
' to Dt, and the two print methods send Dt to a Crystal report and then empty it. The void flag
' set by the most recent Prepare3922 or Combined3922 call decides whether PrintTotal adds a void
' row.
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class PrintTax3922
	Inherits _BaseVM
	Private ReadOnly _currMdiHostVm As MdiHostVM
	Protected CurrFilerVm As FilerVm
	Private _viewer As CrystalViewerVM
	Public Filers As New List(Of FilerVm)

	Private _dataset1 As DataSet

	Protected DtWorking As New DataTable
	Protected Dt2 As New DataTable
	''' <summary>
	''' Shared by every instance, so rows merged by one instance are printed and cleared by any
	''' other.
	''' </summary>
	Public Shared Dt As New DataTable
	Protected DtListbox As New DataTable
	Protected DtNotPrintRecipients As New DataTable
	Protected DtPrintedRecipients As New DataTable
	Public StrWhere As String = "0"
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
	''' Returns an empty dictionary, so this view model never reports a validation error.
	''' </summary>
	Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
		Return New System.Collections.Generic.Dictionary(Of String, String)
	End Function

	''' <summary>
	''' Rebuilds Filers from every filer Id in the context on each call. It returns an empty string
	''' on success and a message when there are no filers.
	''' </summary>
	Public Function GetFilers() As String
		Dim q = From f In _Context.Filers
				Select f.Id
		Filers.Clear()
		If Not q.Any Then
			Return "There are no filers/payers"
		End If

		For Each key As Integer In q
			Filers.Add(New FilerVm(_currMdiHostVm, key))
		Next

		Return String.Empty
	End Function

	Private Shared Function IsWholeNumber(value As String) As Boolean
		Dim number As Long
		Return Long.TryParse(value, number)
	End Function

	'******************** Main Listbox for Union Printing *************************
	Public Function PopulateRecipientsForPrinting(ByRef Id As Integer, ByRef lstTop As ListBox,
ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String,
 ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
		Try
			Dim sql As String = String.Empty ' For DB operation
			Dim sqlNotPrinted As String ' Temporary storage
			Dim sqlPrinted As String ' Temporary storage
			Dim formTable As String ' Temporary storage
			Dim orderby As String = String.Empty

			' Any sort option not matched below leaves orderby empty, and the query is then left
			' unordered.
			If sorting = "Select Sort Option" Then
				orderby = "ORDER BY bus.TaxId"
			End If

			If sorting = "TIN" Then
				orderby = "ORDER BY bus.TaxId"
			End If

			If sorting = "First Name" Then
				orderby = "ORDER BY bus.PersNameFirst"
			End If

			If sorting = "Last Name" Then
				orderby = "ORDER BY bus.PersNameLast"
			End If

			If sorting = "Company Name" Then
				orderby = "ORDER BY bus.EntityName2"
			End If

			sqlNotPrinted = String.Empty
			sqlPrinted = String.Empty

			formTable = "IrsFormData3922"
			If formTable = String.Empty Then Exit Function
			' The 100 spaces go between the name and ClientId in the display text, so the ClientId
			' sits far to the right of the name.
			Dim s As String = New String(" "c, 100)

			sqlNotPrinted =
"Select " &
"recip.Id as Id, " &
"bus.TaxId || ' - ' || " &
"IFNULL(bus.PersNameLast, '') || ' ' || " &
"IFNULL(bus.PersNameFirst, '') || ' ' || " &
" IFNULL(bus.PersNameMiddle, '') || '  ' || " &
"IFNULL(bus.EntityName2, '') || '" & s & "' || " & formTable & ".ClientId as TaxIdAndEntityName " &
" From BusinessEntity bus, Recipient recip, " & formTable &
" where recip.RecipientEntityId = bus.Id And " &
formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 0 and recip.FilerId = " & Id

			' When isCorrected is False, the query does not filter on IsCorrected, so corrected
			' and uncorrected forms both appear.
			If isCorrected Then
				sqlNotPrinted = sqlNotPrinted + " And " & formTable & ".IsCorrected = 1 "
			End If

			' A value of 2 means no filter on IsEfile. Any other value, such as 0 or 1, must match
			' the IsEfile column exactly.
			If isEfiled <> 2 Then
				sqlNotPrinted = sqlNotPrinted + " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
			Else
				sqlNotPrinted = sqlNotPrinted & " " & orderby
			End If

			DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlNotPrinted)

			' put back the TIN in the right format as there is a formating inconsistency...
			For j As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
				' Assumes the encrypted TaxId fills the first 24 characters of the concatenated
				' text. A shorter value throws, and the Catch below shows the message.
				Dim encryptedTaxId As String = DtNotPrintRecipients.Rows(j)("TaxIdAndEntityName").ToString().Substring(0, 24)
				Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
				' Replaces the ciphertext prefix with the decrypted TIN. For example, "<24 chars>
				' - DOE JOHN" becomes "123-45-6789 - DOE JOHN".
				DtNotPrintRecipients.Rows(j)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(j)("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId)
			Next


			Dim ds As New DataSet
			' Tables(0) holds the unprinted rows and Tables(1) the printed rows. The bindings
			' below rely on this order.
			ds.Tables.Add(DtNotPrintRecipients)

			Dim bs As New BindingSource() 'Create a new instance of a bindingsource object
			bs.DataSource = ds.Tables(0) 'insert the datasource
			'insert the valuemember and displaymember of the listbox control
			lstTop.ValueMember = "Id" 'the colummn name be exact
			lstTop.DisplayMember = "TaxIdAndEntityName"
			'blank the listbox
			lstTop.DataSource = bs
			lstTop.SelectedIndex = -1
			'sort by Name for Preview classes
			If searchtext <> "Search for Recipient" Then
				If searchtop <> False Then
					' Single quotes are doubled so that a name such as O'Neil does not end the
					' Like string.
					bs.Filter = "TaxIdAndEntityName" & " Like '%" & Replace(searchtext, "'", "''") & "%'" 'display only records with the filter
				Else
					bs.RemoveFilter()
				End If
			Else
				bs.RemoveFilter()
			End If

			' The SQL sorted on the stored encrypted TaxId, so the view sorts again on the
			' decrypted display text to put TINs in order.
			If sorting = "TIN" Then
				bs.Sort = "TaxIdAndEntityName ASC"
			End If

			sqlPrinted =
			"Select " &
			"recip.Id as Id, " &
			"bus.TaxId || ' - ' || " &
			"IFNULL(bus.PersNameLast, '') || ' ' || " &
			"IFNULL(bus.PersNameFirst, '') || ' ' || " &
			" IFNULL(bus.PersNameMiddle, '') || '  ' || " &
			"IFNULL(bus.EntityName2, '') || '" & s & "' || " & formTable & ".ClientId as TaxIdAndEntityName " &
			" From BusinessEntity bus, Recipient recip, " &
			formTable & " where recip.RecipientEntityId = bus.Id And " &
			" " & formTable & ".RecipientId = recip.Id  And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & Id

			If isCorrected Then
				sqlPrinted = sqlPrinted + " And " & formTable & ".IsCorrected = 1 "
			End If

			If isEfiled <> 2 Then
				sqlPrinted = sqlPrinted + " And " & formTable & ".IsEfile = " & isEfiled & " " & orderby
			Else
				sqlPrinted = sqlPrinted & " " & orderby
			End If

			DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlPrinted)

			' put back the TIN in the right format as there is a formating inconsistency...
			For j As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
				Dim encryptedTaxId As String = DtPrintedRecipients.Rows(j)("TaxIdAndEntityName").ToString().Substring(0, 24)
				Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
				DtPrintedRecipients.Rows(j)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(j)("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId)
			Next

			ds.Tables.Add(DtPrintedRecipients)


			'put the print DataTable in teh bottom bindingsource
			Dim bs2 As New BindingSource() 'Create a new instance of a bindingsource object
			bs2.DataSource = ds.Tables(1) 'insert the datasource
			'insert the valuemember and displaymember of the listbox control
			lstbottom.ValueMember = "Id" 'the colummn name be exact
			lstbottom.DisplayMember = "TaxIdAndEntityName"
			'blank the listbox
			lstbottom.DataSource = bs2
			lstbottom.SelectedIndex = -1
			'List sorting
			If searchtext <> "Search for Recipient" Then
				If searchtop = False Then
					bs2.Filter = "TaxIdAndEntityName" & " Like '%" & Replace(searchtext, "'", "''") & "%'" 'display only records with the filter
				Else
					bs2.RemoveFilter()
				End If
			Else
				bs2.RemoveFilter()
			End If


			If sorting = "TIN" Then
				bs2.Sort = "TaxIdAndEntityName ASC"
			End If


		Catch ex As Exception

			MsgBox(ex.Message)

		End Try
	End Function

	''' <summary>
	''' Returns Nothing when either argument is not a whole number, and also when the update
	''' succeeds. An exception's message is returned only when the update fails.
	''' </summary>
	Public Function SetPrinted3922(ByRef id As String, ByRef trans As String) As String
		Try
			If Not IsWholeNumber(id) OrElse Not IsWholeNumber(trans) Then Return Nothing
			Dim sql As String = "UPDATE IrsFormData3922 SET IsPrinted = 1 " ' For DB operation
			sql = sql & "WHERE RecipientId = " & id & " And ClientId = " & trans
			_currMdiHostVm.UpdateDetails(sql)
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function
	''' <summary>
	''' Mirrors SetPrinted3922 but clears the flag, which moves the recipient back to the unprinted
	''' list on the next populate.
	''' </summary>
	Public Function SetNotPrinted3922(ByRef id As String, ByRef trans As String) As String
		Try
			If Not IsWholeNumber(id) OrElse Not IsWholeNumber(trans) Then Return Nothing
			Dim sql As String = "UPDATE IrsFormData3922 SET IsPrinted = 0 "
			sql = sql & "WHERE RecipientId = " & id & " And ClientId = " & trans
			_currMdiHostVm.UpdateDetails(sql)
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function


	Public Sub Prepare3922(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
		Try
			' "98" and "99" skip the query. Only "98" sets the void flag below.
			If transId <> "98" AndAlso transId <> "99" Then
				If IsWholeNumber(payerId) AndAlso IsWholeNumber(payeeId) Then
					Dim sql As String = "select * from vwTEMP_IrsForm3922PerRecipientPerFiler "
					' The numeric ids are checked by IsWholeNumber before being joined in. transId
					' is quoted, with its single quotes doubled.
					sql = sql & "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
					DtListbox = _currMdiHostVm.GetDetails(sql)

					' decrypt and put back the TIN in the right format as there is a formating inconsistency...
					For i As Integer = 0 To DtListbox.Rows.Count - 1
						' Decrypts both tax ids in place so that the report and PrintLast4Ssn see
						' readable values.
						DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString())
						DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
					Next

					' Merge appends to the shared Dt, so repeated calls add up the rows of several
					' recipients until a print method clears Dt.
					Dt.Merge(DtListbox) 'transfer the data from one table to another
				End If
			End If

			' Reset on every call, including "99", so only a "98" call leaves the void flag True.
			_bVoid = False
			If transId = "98" Then
				_bVoid = True
			End If
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

	End Sub
	''' <summary>
	''' Masks each R_SSN in Dt. An 11-character value not starting "000", such as "123-45-6789",
	''' becomes "***-**-6789". A 10-character value not starting "00" is kept as it is. Any other
	''' value is blanked. Exceptions are swallowed silently.
	''' </summary>
	Public Sub PrintLast4Ssn()
		Try
			Dim r_ssn As String
			Dim r_ssn2 As String
			For i As Integer = 0 To Dt.Rows.Count - 1
				r_ssn2 = String.Empty
				r_ssn = Dt.Rows(i)("R_SSN").ToString()
				If Len(r_ssn) = 11 AndAlso r_ssn.Substring(0, 3) <> "000" Then
					r_ssn2 = "***-**-" & StringUtil.GetRight(r_ssn, 4)
				ElseIf Len(r_ssn) = 10 Then
					If r_ssn.Substring(0, 2) <> "00" Then r_ssn2 = r_ssn
				End If
				Dt.Rows(i)("R_SSN") = r_ssn2
			Next

		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Works like Prepare3922 but fills Dt2 for the totals row and does not decrypt. "99" leaves
	''' the void flag unchanged here, unlike in Prepare3922.
	''' </summary>
	Public Sub Combined3922(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
		Try
			If transId <> "98" AndAlso transId <> "99" Then
				If IsWholeNumber(payerId) AndAlso IsWholeNumber(payeeId) Then
					Dim sql As String = "select * from vwTEMP_IrsForm3922PerRecipientPerFiler "
					sql = sql & "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
					DtWorking = _currMdiHostVm.GetDetails(sql)
					Dt2.Merge(DtWorking) 'transfer the data from one table to another
				End If
				_bVoid = False
			Else
				If transId = "98" Then
					_bVoid = True
				End If
			End If

		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Appends a placeholder row to Dt with fixed filler values and IsVoid set, and ID_CLIENT "98"
	''' identifies the row as void.
	''' </summary>
	Private Sub CreateVoidRecord3922(ByRef payerid As String)
		Try
			Dim dr As DataRow
			dr = Dt.NewRow
			dr("ACCT_NO") = "ZZZZZZZ"
			dr("R_SSN") = "XTF"
			dr("R_FNAME") = "ZZZ"
			dr("R_LNAME") = "ZZZ"
			dr("R_NAME2") = "ZZZ"
			dr("ID_CLIENT") = "98"
			dr("IsVoid") = True
			Dt.Rows.Add(dr)
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

	End Sub
	''' <summary>
	''' Adds a void row when the last prepare call set the flag. It adds a totals row only when
	''' transid is "99" and Dt2 has rows.
	''' </summary>
	Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
		' ******************* print void if neccessary **************************
		If _bVoid = True Then
			CreateVoidRecord3922(payerId)
		End If
		' ******************* print void if neccessary **************************
		If Dt2.Rows.Count = 0 Then
			Exit Sub
		End If
		If transid = "99" Then
			' The sums run on a copy of Dt2, and Dt2 itself is cleared in Finally so the next
			' batch starts empty.
			Dim dt01 As DataTable = Dt2.Copy
			Try
				Dim pname As String = dt01.Rows(0).Item("P_NAME").ToString
				' The Phone column carries the row count, for example "12" for twelve merged
				' forms, next to the "Total number of recipients" label.
				Dim Phone As String = dt01.Rows.Count.ToString  'this holds the total number of forms
				' SUM over a column with no non-null values gives DBNull, whose ToString is "", so
				' the column is left unset below.
				Dim FMVGrant As String = dt01.Compute("SUM(FMVGrant)", "").ToString
				Dim FMVExercise As String = dt01.Compute("SUM(FMVExercise)", "").ToString
				Dim ExercisePrice As String = dt01.Compute("SUM(ExercisePrice)", "").ToString
				Dim Shares As String = dt01.Compute("SUM(Shares)", "").ToString
				Dim DeterminedOption As String = dt01.Compute("SUM(DeterminedOption)", "").ToString

				Dim dr As DataRow
				dr = Dt.NewRow
				dr("P_NAME") = pname
				dr("P_NAME2") = String.Empty
				dr("FilerCity") = "Total number of recipients "
				dr("Phone") = Phone
				If FMVGrant <> "" Then dr("FMVGrant") = FMVGrant
				If FMVExercise <> "" Then dr("FMVExercise") = FMVExercise
				If ExercisePrice <> "" Then dr("ExercisePrice") = ExercisePrice
				If Shares <> "" Then dr("Shares") = Shares
				If DeterminedOption <> "" Then dr("DeterminedOption") = DeterminedOption

				' The totals row is flagged IsVoid and given fixed PERSID and ID_CLIENT values,
				' which set it apart from recipient rows.
				dr("IsVoid") = True
				dr("R_SSN") = "XTF"
				dr("PERSID") = "99999"
				dr("ID_CLIENT") = "99"
				Dt.Rows.Add(dr)
			Catch ex As Exception
				MsgBox(ex.Message)
			Finally
				Dt2.Clear()
				dt01.Clear()
			End Try
		End If
	End Sub
	Public Sub Print3922Preprinted(ByRef cr As ReportDocument, ByRef topmargin As String,
			ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
		Try
			Dim PrintLayOut As PageMargins = cr.PrintOptions.PageMargins 'margin layout variable
			Dim Header As CrystalDecisions.CrystalReports.Engine.Section
			Dim Footer As CrystalDecisions.CrystalReports.Engine.Section
			Header = cr.ReportDefinition.Sections("GroupHeaderSection1")
			Footer = cr.ReportDefinition.Sections("GroupFooterSection1")
			' Margins arrive as strings and go through CInt, so a non-numeric value throws and
			' ends up in the Catch cleanup. The group header and footer heights act as the top and
			' bottom margins.
			Header.Height = CInt(topmargin)
			Footer.Height = CInt(bottommargin)
			PrintLayOut.leftMargin = CInt(leftright)
			cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
			cr.PrintOptions.ApplyPageMargins(PrintLayOut)
			' A DataTable can belong to only one DataSet. Dt is therefore removed from this one
			' after printing so the next print can add it again.
			_dataset1 = New DataSet
			_dataset1.Tables.Clear()
			_dataset1.Tables.Add(Dt)
			cr.SetDataSource(_dataset1.Tables(0))
			' Prints copy 1, all pages, as the laser version does.
			cr.PrintToPrinter(1, False, 0, 0)
			' Clearing Dt after a print stops the same rows from being printed twice by the next
			' batch.
			DtListbox.Clear()
			Dt.Clear()
			_dataset1.Tables.Remove(Dt)
			cr.Close()
			cr.Dispose()
		Catch ex As Exception
			DtListbox.Clear()
			Dt.Clear()
			' Removes Dt only if it was added, because the failure may have happened before the
			' Add.
			If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
				_dataset1.Tables.Remove(Dt)
			End If
			cr.Close()
			cr.Dispose()
			MsgBox(ex.Message)
		End Try

	End Sub
	''' <summary>
	''' Same as Print3922Preprinted, without changing margins or section heights, and it uses the
	''' report's own layout.
	''' </summary>
	Public Sub Print3922LaserGenerated(ByRef cr As ReportDocument)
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
			If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
				_dataset1.Tables.Remove(Dt)
			End If
			cr.Close()
			cr.Dispose()
			MsgBox(ex.Message)
		End Try

	End Sub
End Class
