Imports System.Data.SqlClient
Imports LanraNix.Utilities

Public Class IrsForm1096VM
	Inherits _BaseIrsFormVM

	Public Property UseForm1097btc As String
	Public Property UseForm1098 As String
	Public Property UseForm1098c As String
	Public Property UseForm1098e As String
	Public Property UseForm1098q As String
	Public Property UseForm1098t As String
	Public Property UseForm1099a As String
	Public Property UseForm1099b As String
	Public Property UseForm1099c As String
	Public Property UseForm1099cap As String
	Public Property UseForm1099div As String
	Public Property UseForm1099g As String
	Public Property UseForm1099int As String
	Public Property UseForm1099k As String
	Public Property UseForm1099ltc As String
	Public Property UseForm1099misc As String
	Public Property UseForm1099oid As String
	Public Property UseForm1099patr As String
	Public Property UseForm1099q As String
	Public Property UseForm1099r As String
	Public Property UseForm1099s As String
	Public Property UseForm1099sa As String
	Public Property UseForm3921 As String
	Public Property UseForm3922 As String
	Public Property UseForm5498 As String
	Public Property UseForm5498esa As String
	Public Property UseForm5498qa As String
	Public Property UseForm5498sa As String
	Public Property UseFormW2g As String

	''' <summary>
	''' These default to the literal text "Null", not Nothing.
	''' </summary>
	Public Property AccountNumber As String = ("Null")
	Public Property IsVoid As String = ("Null")

	Protected Property strSQL As New System.Text.StringBuilder()

	Public Property IsCorrected As Boolean

	Private Property FormTableName As String = "IrsFormData1096"

	Public Property RecipientId As Integer
	Public Property TransId As String
	Public Property ContactName As String
	Public Property ContactNum As String
	Public Property ContactEmail As String
	Public Property ContactFaxNum As String
	Public Property Federal As String
	Public Property TotalAmout As String

	Sub New(ByVal currentRecipientVm As RecipientVM)
		MyBase.New(currentRecipientVm)
	End Sub

	''' <summary>
	''' Looks up the first lkupCountries row whose Code equals CountryCode and returns its Name.
	''' When no row matches, FirstOrDefault yields Nothing and the ?. operator passes Nothing back
	''' instead of throwing.
	''' </summary>
	Public Function GetCountry(ByVal CountryCode As String) As String
		Return (From form In _Context.lkupCountries
				Where form.Code = CountryCode
				Select form.Name).FirstOrDefault()?.ToString
	End Function

	''' <summary>
	''' DtFiler is reached through the base class name, so every instance shares the latest payer
	''' table.
	''' </summary>
	Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
		Try
			' Clear empties the DataTable currently held in the shared DtFiler, so a table an
			' earlier call returned is emptied too, before the new result replaces the reference.
			_BaseIrsFormVM.DtFiler.Clear()
			Dim _paramArray() As SqlParameter = New SqlParameter(1) {}
			_paramArray(0) = New SqlParameter("@FilerId", filerId)
			' Only the first result set of GetFilerInfo is kept as the payer table.
			_BaseIrsFormVM.DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", _paramArray).Tables(0)
			Return _BaseIrsFormVM.DtFiler
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function

	Public Function RetrieveTaxData(ByRef FormType As String, ByRef FilerId As Integer, ByRef GetFormType As String) As DataTable
		Try
			' DtTax is shared through the base class name in the same way as DtFiler, so its
			' previous contents are cleared before the new query.
			_BaseIrsFormVM.DtTax.Clear()
			Dim _paramArray() As SqlParameter = New SqlParameter(3) {}
			_paramArray(0) = New SqlParameter("@FilerId", FilerId)
			_paramArray(1) = New SqlParameter("@FormType", FormType)
			_paramArray(2) = New SqlParameter("@GetFormType", GetFormType)
			' Get1096TaxData receives the filer id plus both form-type strings, and only its first
			' result table is kept and returned.
			_BaseIrsFormVM.DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "Get1096TaxData", _paramArray).Tables(0)
			Return _BaseIrsFormVM.DtTax
		Catch ex As Exception
			' As in RetrievePayerData, a failure shows a message box and the function returns
			' Nothing.
			MsgBox(ex.Message)
		End Try
	End Function

	''' <summary>
	''' An empty dictionary means no error was caught. The name is required before anything is sent
	''' to the database.
	''' </summary>
	Public Function UpdateTaxData(ByRef GetFormType As String) As Dictionary(Of String, String)
		Dim result As String
		Dim _errors As New Dictionary(Of String, String)

		' A null or empty ContactName skips the whole database step and records a single error, so
		' nothing is saved.
		If Not String.IsNullOrEmpty(ContactName) Then
			' In VB, Nothing = String.Empty is True, so a blank or unset amount is sent as "0".
			Federal = IIf(Federal = String.Empty, "0", Federal)
			' For example, a TotalAmout of Nothing becomes "0", while "125.00" passes through
			' unchanged.
			TotalAmout = IIf(TotalAmout = String.Empty, "0", TotalAmout)
			Try
				Dim _paramArray() As SqlParameter = New SqlParameter(18) {}

				_paramArray(0) = New SqlParameter("@EntityName1", ContactName)
				' The recipient id is read from CurrRecipientVm.Id, not from this class's
				' RecipientId property.
				_paramArray(1) = New SqlParameter("@RecipientId", CurrRecipientVm.Id)
				_paramArray(2) = New SqlParameter("@Phone", ContactNum)
				_paramArray(3) = New SqlParameter("@Email", ContactEmail)
				_paramArray(4) = New SqlParameter("@FoxNum", ContactFaxNum)
				_paramArray(5) = New SqlParameter("@Federal", Federal)
				_paramArray(6) = New SqlParameter("@TotalAmout", TotalAmout)
				_paramArray(7) = New SqlParameter("@FormType", GetFormType)

				' The saved message appears only when the procedure reports at least one affected
				' row. With zero rows the dictionary comes back empty and no message is shown.
				If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "Update1096", _paramArray) > 0 Then
					result = ("Tax form saved.")

					' The value the message box returns is stored in StringUtil.RetVar.
					StringUtil.RetVar = MyMsg.xMsgBox(result, "1096", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
				End If
			Catch ex As Exception
				' The dictionary is new on every call, so Add cannot hit a duplicate key, and at
				' most one entry is ever added.
				_errors.Add("Database Update Exception", ex.Message)
			End Try
		Else
			_errors.Add("Contact Update Exception", "Contact Name can is required.")
		End If

		' Callers can treat a Count of zero as no caught error, though that also covers a save
		' that touched zero rows.
		Return _errors
	End Function

End Class
'END: NameSpace
