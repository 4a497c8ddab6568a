' Backs a Form 5498 editing screen with SQLite reads and writes: it loads filer, recipient and tax
' rows into the shared DtFiler and DtTax tables, reports the printed and e-filed flags, and saves
' or deletes the form row keyed by TransId (sent as @ClientId) and RecipientId. RetrieveTaxData is
' where CurrFilerId gets set, and saving and the 1096 refresh use it as the filer key, so it
' should run before UpdateTaxData. After a successful save or delete, UpdateTax1096 rebuilds the
' temporary 1096 totals and creates, updates or removes the filer's Form 5498 1096 row. Errors are
' shown in message boxes, except in UpdateTaxData, which returns them in a dictionary.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Interface
Imports LanraNix.Utilities

Public Class IrsForm5498Vm
	Inherits BaseIrsFormVm

#Region "Properties"
	''' <summary>
	''' Together with TransId, identifies the stored form row in delete, the flag lookups and save;
	''' it also selects the counter that GetMaxTransaction reads when a new row is created.
	''' </summary>
	Public Property RecipientId() As Integer

	''' <summary>
	''' Gets or sets the transmitter control code.
	''' </summary>
	''' <value>The transmitter control code.</value>
	Public Property TransId() As String

	''' <summary>
	''' Gets or sets the payer federal identifier.
	''' </summary>
	''' <value>The filer federal identifier.</value>
	Public Property CurrFilerId() As Integer

	''' <summary>
	''' Gets or sets a value indicating whether this instance is void.
	''' </summary>
	''' <value><c>true</c> if this instance is void; otherwise, <c>false</c>.</value>
	Public Property IsVoid() As Boolean

	Public Property IsFinished() As Boolean
	Public Property IsCorrected() As Boolean

	''' <summary>
	''' Amounts, dates, years and codes are kept as strings and passed to the parameters unchanged,
	''' so no formatting or numeric check happens in this class.
	''' </summary>
	Public Property AccountNumber() As String
	Public Property AmtIraContributions() As String
	Public Property AmtRollover() As String
	Public Property AmtRothIraConversion() As String
	Public Property AmtRecharacterized() As String
	Public Property AmtFairMarket() As String
	Public Property AmtLifeInsurance() As String
	''' <summary>
	''' Each account type flag is written to its own column; nothing here checks how many are set.
	''' </summary>
	Public Property IsIra() As Boolean
	Public Property IsSep() As Boolean
	Public Property IsSimple() As Boolean
	Public Property IsRothIra() As Boolean
	Public Property AmtSep() As String
	Public Property AmtSimple() As String
	Public Property AmtRothIra() As String
	Public Property IsRmd() As Boolean
	Public Property DateRmd() As String
	Public Property AmtRmd() As String
	Public Property AmtPostponed() As String
	Public Property YearPostponed() As String
	Public Property CodePostponed() As String
	Public Property AmtRepayments() As String
	Public Property CodeRepayments() As String
	Public Property AmtAssetFairMarket() As String
	Public Property CodeAsset() As String
#End Region

#Region "Constructors"
	''' <summary>
	''' Only hands the recipient view model to BaseIrsFormVm, so TransId, RecipientId and
	''' CurrFilerId keep their defaults until the caller fills them.
	''' </summary>
	Public Sub New(currentRecipientVm As RecipientVm)
		MyBase.New(currentRecipientVm)
	End Sub
#End Region

#Region "Methods"
	''' <summary>
	''' Deletes the Form 5498 tax data.
	''' </summary>
	Public Overrides Function Delete() As String
		Try
			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(3) {}
			sqlParameterList(1) = New SQLite.SQLiteParameter("@ClientId", TransId)
			sqlParameterList(2) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
			' The confirmation and the 1096 refresh happen only when at least one row was removed;
			' zero rows leaves the 1096 data untouched.
			If DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm5498, sqlParameterList) > 0 Then
				Dim result = MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "Form 5498")
				UpdateTax1096()
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Form 5498")
		End Try

		' The returned string is always empty; failures surface only through the message box.
		Return String.Empty
	End Function

	'/// <summary>
	'/// Retrieves the payer data.
	'/// </summary>
	Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
		Try
			' DtFiler is cleared and then replaced by the first table of the result rather than
			' filled in place, so a caller holding the old reference is left with an empty table.
			DtFiler.Clear()
			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(1) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
			DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, sqlParameterList).Tables(0)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Form 5498")
		End Try

		' If the query throws after Clear, the cleared table is returned, so callers see zero rows
		' instead of an exception.
		Return DtFiler
	End Function

	'/// <summary>
	'/// Retrieves the tax data.
	'/// </summary>
	Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
		Try
			DtTax.Clear()
			' Set before the query, so CurrFilerId takes the new filer even if the lookup fails;
			' UpdateTaxData and UpdateTax1096 send it as @FilerId.
			CurrFilerId = filerId

			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(3) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@RecipientId", recipId)
			sqlParameterList(1) = New SQLite.SQLiteParameter("@FilerId", filerId)
			sqlParameterList(2) = New SQLite.SQLiteParameter("@ClientId", transaction)
			DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve5498, sqlParameterList).Tables(0)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Form 5498")
		End Try

		Return DtTax
	End Function

	'/// <summary>
	'/// Retrieves the recipient data.
	'/// </summary>
	Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
		Try
			' Shares DtTax with RetrieveTaxData, so loading recipient data discards tax rows held
			' from an earlier RetrieveTaxData call.
			DtTax.Clear()

			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(2) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
			sqlParameterList(1) = New SQLite.SQLiteParameter("@RecipientId", recipId)
			DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameterList).Tables(0)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Form 5498")
		End Try

		Return DtTax
	End Function

	Public Function IsPrinted5498(ByRef form As String) As String
		Try
			Dim dtFlag As DataTable

			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(2) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
			sqlParameterList(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
			dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted5498, sqlParameterList).Tables(0)
			' Reads the first row only; if no row matches, Rows(0) throws, the message box appears
			' with form as its title, and the method falls through to "False".
			Return dtFlag.Rows(0).Item("IsPrinted").ToString()
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
		End Try
		Return "False"
	End Function

	Public Function IsEfiled5498(ByRef form As String) As String
		Try
			Dim dtFlag As DataTable

			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(2) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
			sqlParameterList(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
			dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled5498, sqlParameterList).Tables(0)
			' Same first-row rule as IsPrinted5498: no matching row ends in the message box and
			' "False".
			Return dtFlag.Rows(0).Item("IsEFile").ToString()
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
		End Try
		Return "False"
	End Function

	'/// <summary>
	'/// Updates the tax data.
	'/// </summary>
	Public Function UpdateTaxData() As Dictionary(Of String, String)
		Dim dict As New Dictionary(Of String, String)()
		Dim rowsAffected As Integer
		' Next identifier for a new row: a blank counter gives "1", otherwise the counter plus
		' one, so "7" becomes "8". This runs outside the Try, so a non-numeric counter makes
		' Integer.Parse throw to the caller instead of landing in the returned dictionary.
		Dim strMaxTransaction As String = DataAccess.GetMaxTransaction("IrsFormData5498", RecipientId)
		If String.IsNullOrWhiteSpace(strMaxTransaction) Then
			strMaxTransaction = CStr(1)
		Else
			strMaxTransaction = CStr(Integer.Parse(strMaxTransaction) + 1)
		End If

		Dim hasTransaction As Boolean = False

		Try
			' A non-blank TransId means the row already exists: it replaces the computed number as
			' @ClientId and the update query is chosen below; otherwise the computed number
			' becomes the new row's @ClientId and the create query runs.
			If Not String.IsNullOrWhiteSpace(TransId) Then
				hasTransaction = True
				strMaxTransaction = TransId
			End If

			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(33) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@AccountNumber", AccountNumber)
			sqlParameterList(1) = New SQLite.SQLiteParameter("@AmtIraContributions", AmtIraContributions)
			sqlParameterList(2) = New SQLite.SQLiteParameter("@AmtRollover", AmtRollover)
			sqlParameterList(3) = New SQLite.SQLiteParameter("@AmtRothIraConversion", AmtRothIraConversion)
			sqlParameterList(4) = New SQLite.SQLiteParameter("@AmtRecharacterized", AmtRecharacterized)
			sqlParameterList(5) = New SQLite.SQLiteParameter("@AmtFairMarket", AmtFairMarket)
			sqlParameterList(6) = New SQLite.SQLiteParameter("@AmtLifeInsurance", AmtLifeInsurance)
			sqlParameterList(7) = New SQLite.SQLiteParameter("@IsIRA", IsIra)
			sqlParameterList(8) = New SQLite.SQLiteParameter("@IsSEP", IsSep)
			sqlParameterList(9) = New SQLite.SQLiteParameter("@IsSIMPLE", IsSimple)
			sqlParameterList(10) = New SQLite.SQLiteParameter("@IsRothIRA", IsRothIra)
			sqlParameterList(11) = New SQLite.SQLiteParameter("@AmtSEP", AmtSep)
			sqlParameterList(12) = New SQLite.SQLiteParameter("@AmtSIMPLE", AmtSimple)
			sqlParameterList(13) = New SQLite.SQLiteParameter("@AmtRothIRA", AmtRothIra)
			sqlParameterList(14) = New SQLite.SQLiteParameter("@IsRMD", IsRmd)
			sqlParameterList(15) = New SQLite.SQLiteParameter("@DateRMD", DateRmd)
			sqlParameterList(16) = New SQLite.SQLiteParameter("@AmtRMD", AmtRmd)
			sqlParameterList(17) = New SQLite.SQLiteParameter("@AmtPostponed", AmtPostponed)
			sqlParameterList(18) = New SQLite.SQLiteParameter("@YearPostponed", YearPostponed)
			sqlParameterList(19) = New SQLite.SQLiteParameter("@CodePostponed", CodePostponed)
			sqlParameterList(20) = New SQLite.SQLiteParameter("@AmtRepayments", AmtRepayments)
			sqlParameterList(21) = New SQLite.SQLiteParameter("@CodeRepayments", CodeRepayments)
			sqlParameterList(22) = New SQLite.SQLiteParameter("@AmtAssetFairMarket", AmtAssetFairMarket)
			sqlParameterList(23) = New SQLite.SQLiteParameter("@CodeAsset", CodeAsset)
			' Every save resets the e-filed flag here and the printed flag below to 0, so an
			' edited form must be printed or e-filed again to have them set.
			sqlParameterList(24) = New SQLite.SQLiteParameter("@IsEFile", 0)
			sqlParameterList(25) = New SQLite.SQLiteParameter("@IsCorrected", IsCorrected)
			' The tax year comes from BaseVm.SoftwareTaxYear, not from any property of this form.
			sqlParameterList(26) = New SQLite.SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
			sqlParameterList(27) = New SQLite.SQLiteParameter("@IsFinished", 1)
			sqlParameterList(28) = New SQLite.SQLiteParameter("@ClientId", strMaxTransaction)
			sqlParameterList(29) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
			sqlParameterList(30) = New SQLite.SQLiteParameter("@IsVoid", IsVoid)
			sqlParameterList(31) = New SQLite.SQLiteParameter("@IsPrinted", 0)
			sqlParameterList(32) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)
			If Not hasTransaction Then
				rowsAffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm5498, sqlParameterList)
			Else
				rowsAffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm5498, sqlParameterList)
			End If

			' A void form is still written, but the confirmation and the 1096 refresh are skipped
			' for it.
			If rowsAffected > 0 AndAlso Not IsVoid Then
				Dim result = MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "Form 5498")
				UpdateTax1096()

			End If
		Catch ex As Exception
			' Database errors are returned rather than shown; an empty dictionary tells the caller
			' the save raised no exception.
			dict.Add("Database Update Exception", ex.Message)
		End Try

		Return dict
	End Function

	Private Sub UpdateTax1096()
		Try
			' One-slot array (upper bound 0) holding the filer id, reused for the temporary
			' calculation and the 1096 delete.
			Dim sqlParameterList() As SQLite.SQLiteParameter = New SQLite.SQLiteParameter(0) {}
			sqlParameterList(0) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)
			' The temporary 1096 data is emptied before the recalculation so the totals below come
			' only from the current Form 5498 rows for CurrFilerId.
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10965498, sqlParameterList)
			Dim Sql As String = "Select * From viewForm5498PerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
			Dim dtRecipient As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Sql, Nothing).Tables(0)
			' No Form 5498 rows left for this filer removes the 1096 row flagged IsFiled5498;
			' otherwise that row is updated if it exists or created if not.
			If (dtRecipient.Rows.Count = 0) Then
				DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(Me.CurrFilerId, "IsFiled5498"), sqlParameterList)
			Else
				Sql = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled5498 = 1;"
				Dim dt1096 As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Sql, Nothing).Tables(0)
				If (dt1096.Rows.Count > 0) Then
					DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled5498"), Nothing)
				Else
					DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled5498"), Nothing)

				End If
			End If
		Catch ex As Exception
			' Errors here show a box but are not passed back to Delete or UpdateTaxData, so the
			' save or delete has already been reported as successful.
			MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Form 5498")
		End Try
	End Sub
#End Region

End Class
