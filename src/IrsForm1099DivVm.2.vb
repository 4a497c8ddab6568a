' Holds one recipient's 1099-DIV form as string properties and moves it between the UI and the
' SQLite data store. Retrieve methods fill the shared DtFiler and DtTax tables, while
' UpdateTaxData and Delete write the form keyed by TransId (sent as @ClientId) and RecipientId.
' RetrieveTaxData must run before saving because it sets CurrFilerId, which the save and
' UpdateTax1096 use as @FilerId. A successful save of a non-void form, or any successful delete,
' rebuilds the filer's 1096 summary. Errors appear as message boxes, except in UpdateTaxData,
' which returns them in a dictionary.
Imports System.IO
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm1099DivVm
	Inherits BaseIrsFormVm
	Public Property RecipientId As Integer
	''' <summary>
	''' Transaction number for this recipient's form; blank means the form is not stored yet, and
	''' UpdateTaxData fills it after a successful insert.
	''' </summary>
	Public Property TransId As String
	Public Property CurrFilerId As Integer
	''' <summary>
	''' When True, a successful save shows no message and does not rebuild the 1096 summary.
	''' </summary>
	Public Property IsVoid As Boolean
	Public Property IsFinished As Boolean
	Public Property IsCorrected As Boolean
	Public Property AccountNumber As String
	Public Property IsFatcaFilingRequirement As String
	Public Property IsSecondTaxIdNotice As String
	''' <summary>
	''' Amounts stay as text and are passed to the SQL parameters unchanged, with no parsing or
	''' range check here.
	''' </summary>
	Public Property TotalDividends As String
	Public Property QualifiedDividends As String
	Public Property TotalCapital As String
	Public Property Sec1250Gain As String
	Public Property Sec1202Gain As String
	Public Property Collectibles As String
	Public Property Ordinary897 As String
	Public Property Capital897 As String
	Public Property NonDividend As String
	Public Property FederalTax As String
	Public Property Section199A As String
	Public Property Expenses As String
	Public Property ForeignTax As String
	Public Property CountryPossession As String
	Public Property CashLiquidation As String
	Public Property NonCashLiquidation As String
	Public Property ExemptInterest As String
	Public Property BondInterest As String
	''' <summary>
	''' RetrievePayerData fills State1 and StateIdNo1 from the filer's first state code row.
	''' </summary>
	Public Property State1 As String
	Public Property State2 As String
	Public Property StateIdNo1 As String
	Public Property StateIdNo2 As String
	Public Property StateTaxWithheld1 As String
	Public Property StateTaxWithheld2 As String

	Public Sub New(currentRecipientVm As RecipientVm)
		MyBase.New(currentRecipientVm)
	End Sub

	''' <summary>
	''' Delete the 1099Div Form...
	''' </summary>
	Public Overrides Function Delete() As String
		' The form is matched on TransId and RecipientId, and the 1096 summary is refreshed only
		' when at least one row was removed.
		Try
			Dim sqlParams(3) As SQLiteParameter
			sqlParams(1) = New SQLiteParameter("@ClientId", TransId)
			sqlParams(2) = New SQLiteParameter("@RecipientId", RecipientId)
			If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTaxForm1099Div, sqlParams) > 0 Then
				MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1099-DIV")
				UpdateTax1096()
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-DIV")
		End Try
		' Every path returns an empty string, so callers learn of a failure only through the
		' message box.
		Return String.Empty
	End Function

	''' <summary>
	''' Load the Payer data into binding source
	''' </summary>
	Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
		' The byref filerId is read but never changed.
		Try
			DtFiler.Clear()
			Dim sqlParams(1) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@FilerId", filerId)
			DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, sqlParams).Tables(0)
			Dim stateCodeVm As New StateCodeVm
			stateCodeVm.Filerld = filerId
			' Only the first state code row is used; with no rows both fields are cleared, so a
			' previously loaded filer's state does not carry over.
			If stateCodeVm.GetStateCode().Rows.Count > 0 Then
				State1 = stateCodeVm.GetStateCode().Rows(0)("StateCode").ToString().Trim()
				StateIdNo1 = stateCodeVm.GetStateCode().Rows(0)("StateID").ToString().Trim()
			Else
				State1 = String.Empty
				StateIdNo1 = String.Empty
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-DIV")
		End Try

		Return DtFiler
	End Function

	''' <summary>
	''' Check whether the 1099Div form is printed
	''' </summary>
	Public Function IsPrinted1099Div(ByRef form As String) As String
		' The form argument is only the message box title.
		Try
			Dim dtFlag As DataTable
			Dim sqlParams(2) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@ClientId", TransId)
			sqlParams(1) = New SQLiteParameter("@RecipientId", RecipientId)
			dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrinted1099Div, sqlParams).Tables(0)
			' An empty result makes Rows(0) throw; the catch then shows the error and reports
			' "False" as text.
			Return dtFlag.Rows(0)("IsPrinted").ToString()
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
			Return "False"
		End Try

	End Function
	Public Function IsEfiled1099Div(ByRef form As String) As String
		Try
			Dim dtFlag As DataTable
			Dim sqlParams(2) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@ClientId", TransId)
			sqlParams(1) = New SQLiteParameter("@RecipientId", RecipientId)
			dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IseFiled1099Div, sqlParams).Tables(0)
			' As in IsPrinted1099Div, a missing row leads to a message box and a "False" result.
			Return dtFlag.Rows(0)("IsEFile").ToString()
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
			Return "False"
		End Try

	End Function

	''' <summary>
	''' Load the 1099Div data
	''' </summary>
	Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
		Try
			DtTax.Clear()
			' CurrFilerId is recorded before the query, so it holds this filer even when loading
			' fails.
			CurrFilerId = filerId
			Dim sqlParams(3) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@RecipientId", recipId)
			sqlParams(1) = New SQLiteParameter("@FilerId", filerId)
			sqlParams(2) = New SQLiteParameter("@ClientId", transaction)
			DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Retrieve1099Div, sqlParams).Tables(0)

		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-DIV")
		End Try

		' If the query throws, the cleared DtTax is returned.
		Return DtTax

	End Function
	''' <summary>
	''' Load the Recipient Data for a new 1099Div Form
	''' </summary>
	Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
		' This reuses DtTax, replacing any loaded 1099-DIV data with the recipient's record for a
		' new form.
		Try
			DtTax.Clear()
			Dim sqlParams(2) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@FilerId", filerId)
			sqlParams(1) = New SQLiteParameter("@RecipientId", recipId)
			DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParams).Tables(0)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-DIV")
		End Try

		Return DtTax
	End Function

	''' <summary>
	''' Create 1099Div Form for one Recipient
	''' </summary>
	Public Function UpdateTaxData() As Dictionary(Of String, String)
		' An empty dictionary means success; a failure adds a single "Database Update Exception"
		' entry holding the exception text.
		Dim dbMessage As New Dictionary(Of String, String)
		Try
			Dim rowsAffected As Integer
			' A new return gets the recipient's highest stored transaction number plus one, for
			' example 4 becomes 5, or 1 when none exists.
			Dim transaction As String = DataAccess.GetMaxTransaction("IrsFormData1099Div", RecipientId)
			' A stored value that is not numeric makes Integer.Parse throw, and the error ends up
			' in the returned dictionary.
			If String.IsNullOrWhiteSpace(transaction) Then
				transaction = 1
			Else
				transaction = Integer.Parse(transaction) + 1
			End If
			Dim update As Boolean = False
			' The next number is computed on every call, but an existing TransId overrides it and
			' turns the save into an update of that transaction.
			If String.IsNullOrWhiteSpace(TransId) = False Then
				update = True
				transaction = TransId
			End If
			Dim sqlParams(36) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
			sqlParams(1) = New SQLiteParameter("@IsFATCA", IsFatcaFilingRequirement)
			sqlParams(2) = New SQLiteParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNotice)
			sqlParams(3) = New SQLiteParameter("@AmtTotalDividends", TotalDividends)
			sqlParams(4) = New SQLiteParameter("@AmtQualifiedDividends", QualifiedDividends)
			sqlParams(5) = New SQLiteParameter("@AmtTotalCapital", TotalCapital)
			sqlParams(6) = New SQLiteParameter("@AmtSec1250Gain", Sec1250Gain)
			sqlParams(7) = New SQLiteParameter("@AmtSec1202Gain", Sec1202Gain)
			sqlParams(8) = New SQLiteParameter("@AmtCollectibles", Collectibles)
			sqlParams(9) = New SQLiteParameter("@AmtNonDividend", NonDividend)
			sqlParams(10) = New SQLiteParameter("@AmtFederalTax", FederalTax)
			sqlParams(11) = New SQLiteParameter("@AmtExpenses", Expenses)
			sqlParams(12) = New SQLiteParameter("@AmtForeignTax", ForeignTax)
			sqlParams(13) = New SQLiteParameter("@CountryPossession", CountryPossession)
			sqlParams(14) = New SQLiteParameter("@AmtCashLiquidation", CashLiquidation)
			sqlParams(15) = New SQLiteParameter("@AmtNonCashLiquidation", NonCashLiquidation)
			sqlParams(16) = New SQLiteParameter("@AmtExemptInterest", ExemptInterest)
			sqlParams(17) = New SQLiteParameter("@AmtBondInterest", BondInterest)
			sqlParams(18) = New SQLiteParameter("@State1", State1)
			sqlParams(19) = New SQLiteParameter("@State2", State2)
			sqlParams(20) = New SQLiteParameter("@StateIDNo1", StateIdNo1)
			sqlParams(21) = New SQLiteParameter("@StateIDNo2", StateIdNo2)
			sqlParams(22) = New SQLiteParameter("@StateTaxWithheld1", StateTaxWithheld1)
			sqlParams(23) = New SQLiteParameter("@StateTaxWithheld2", StateTaxWithheld2)
			' Each save, insert or update, sets IsEFile and IsPrinted to 0 and IsFinished to 1, so
			' a re-saved form reads as finished but not yet printed or e-filed.
			sqlParams(24) = New SQLiteParameter("@IsEFile", 0)
			sqlParams(25) = New SQLiteParameter("@IsCorrected", IsCorrected)
			sqlParams(26) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
			sqlParams(27) = New SQLiteParameter("@IsFinished", 1)
			sqlParams(28) = New SQLiteParameter("@ClientId", transaction)
			sqlParams(29) = New SQLiteParameter("@RecipientId", RecipientId)
			sqlParams(30) = New SQLiteParameter("@IsVoid", IsVoid)
			sqlParams(31) = New SQLiteParameter("@IsPrinted", 0)
			sqlParams(32) = New SQLiteParameter("@FilerId", CurrFilerId)
			sqlParams(33) = New SQLiteParameter("@AmtSection199A", Section199A)
			sqlParams(34) = New SQLiteParameter("@AmtSec897Ordinary", Ordinary897)
			sqlParams(35) = New SQLiteParameter("@AmtSec897Capital", Capital897)

			' TransId is assigned only when the insert wrote a row, so after a failed insert the
			' next save tries the insert again.
			If Not update Then
				rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1099Div, sqlParams)
				If rowsAffected > 0 Then TransId = transaction.ToString()
			Else
				rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1099Div, sqlParams)
			End If

			' UpdateBoolean1099Div runs without parameters, and only after a saved non-void form,
			' followed by the 1096 refresh.
			If rowsAffected > 0 AndAlso Not IsVoid Then
				MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1099-DIV")
				DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean1099Div)
				UpdateTax1096()
			End If


		Catch ex As Exception
			dbMessage.Add("Database Update Exception", ex.Message)
		End Try
		Return dbMessage
	End Function

	''' <summary>
	''' Update the 1096 file
	''' </summary>
	Private Sub UpdateTax1096()
		' The temporary 1096 data is cleared and recalculated for CurrFilerId first. The 1099-DIV
		' view then decides whether the filer's 1096 flag row is removed, updated or created.
		Try
			Dim sqlParams(0) As SQLiteParameter
			sqlParams(0) = New SQLiteParameter("@FilerId", CurrFilerId)
			DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTemp1096)
			DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CalculateTemp10961099Div, sqlParams)
			Dim sqlQuery = "Select * From viewForm1099DivPerRecipientPerFiler WHERE CompFedId = @FilerId"
			Dim dt As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, sqlQuery, {New SQLiteParameter("@FilerId", CurrFilerId)}).Tables(0)
			' For example, deleting a filer's last 1099-DIV leaves the view empty, so the
			' IsFiled1099Div entry is deleted for that filer.
			If dt.Rows.Count = 0 Then
				DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Div"))
			Else
				sqlQuery = "Select * From IrsFormData1096 WHERE FilerId = @FilerId AND IsFiled1099Div = 1"
				dt = DbUtils.ExecuteSqLiteDataset(DataConnString, sqlQuery, {New SQLiteParameter("@FilerId", CurrFilerId)}).Tables(0)
				' An existing 1096 row already flagged IsFiled1099Div is updated; otherwise a new
				' one is created.
				If dt.Rows.Count > 0 Then
					DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Update1096("IsFiled1099Div"))
				Else
					DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Create1096("IsFiled1099Div"))
				End If
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-Div")
		End Try
	End Sub

	''' <summary>
	''' Returns fixed text from QueryBuilder and reads no form state.
	''' </summary>
	Public Function SecondStateDataMessage() As String
		Return QueryBuilder.SecondSateInfoMessage
	End Function
End Class
