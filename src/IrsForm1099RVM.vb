' A view model for a 1099-R form that keeps the form's field values as strings and moves them to
' and from the database through stored procedures. The retrieve methods fill the base class tables
' DtFiler and DtTax. RetrievePayerData also seeds the first state and state ID from the filer's
' state code. UpdateTaxData sends every field to SaveForm1099R and writes the client ID it used
' back into TransId, so that later saves and Delete act on the same record. RecipientId and
' TransId together identify the record and should be set before Delete or UpdateTaxData runs.
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports LanraNix.Utilities
Public Class IrsForm1099RVM
    Inherits _BaseIrsFormVM
    'FORM FIELDS
    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As New Text.StringBuilder
    Public Property RecipientId As Integer
    Public Property TransId As String

    Private Property FormTableName As String = "IrsFormData1099R"

#Region "FORM FIELD VARIABLES"

    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    ''' <summary>
    ''' Text fields start as the literal text "Null" and are sent to the stored procedure unchanged
    ''' when the user never sets them.
    ''' </summary>
    Public Property AccountNumber As String = "Null"
    Public Property IsFATCA As String = "Null"
    Public Property AmtGrossDistribution As String = "Null"
    Public Property AmtTaxable As String = "Null"
    Public Property IsNotDetermined As String = "Null"
    Public Property IsTotalDistribution As String = "Null"
    Public Property AmtCapitalGain As String = "Null"
    Public Property AmtFederalTax As String = "Null"
    Public Property AmtInsurance As String = "Null"
    Public Property AmtSecurities As String = "Null"
    Public Property DistributionCode As String = "Null"
    Public Property IsIRASEPSIMPLE As Boolean
    Public Property AmtOther As String = "Null"
    Public Property PercentOther As String = "Null"
    Public Property YourPercentage As String = "Null"
    Public Property AmtTotalContribution As String = "Null"
    Public Property AmtToIRR As String = "Null"
    Public Property FirstYearOfRoth As String = "Null"

    Public Property StateTaxWithheld1 As String = "Null"
    Public Property StateTaxWithheld2 As String = "Null"
    Public Property State1 As String = "Null"
    Public Property State2 As String = "Null"
    Public Property StateIdNo1 As String = "Null"
    Public Property StateIdNo2 As String = "Null"
    Public Property StateDistribution1 As String = "Null"
    Public Property StateDistribution2 As String = "Null"
    Public Property LocalTaxWithheld1 As String = "Null"
    Public Property LocalTaxWithheld2 As String = "Null"
    Public Property Local1 As String = "Null"
    Public Property Local2 As String = "Null"
    Public Property LocalDistribution1 As String = "Null"
    Public Property LocalDistribution2 As String = "Null"

#End Region 'FORM FIELD VARIABLES


    ''' <summary>
    ''' The recipient view model is handed to the base class, which supplies the connection string,
    ''' the data tables and the context used below.
    ''' </summary>
    Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)

    End Sub
    ''' <summary>
    ''' Deletes the stored form that matches TransId and RecipientId. The confirmation appears only
    ''' when at least one row was removed. On an exception the message is shown and also returned to
    ''' the caller.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim prms(3) As SqlParameter
            prms(0) = New SqlParameter("@FormTable", FormTableName)
            prms(1) = New SqlParameter("@ClientId", TransId)
            prms(2) = New SqlParameter("@RecipientId", RecipientId)
            Dim RowsAffectedCnt As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", prms)
            If RowsAffectedCnt > 0 Then
                Dim msg As String
                msg = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(msg, "1099-R", MyMsg.FlagType.OkOnly, MyMsg.DefaultButton.Button1)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Get Filer Information
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' DtFiler is a base class table that this call replaces, so a caller holding the
            ' earlier table reference does not see the new data.
            DtFiler.Clear()
            Dim prms(1) As SqlParameter
            prms(0) = New SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", prms).Tables(0)
            Dim c As New StateCodeVM
            c.Filerld = filerId
            ' Only the first state code row is used. When no rows exist, State1 and StateIdNo1
            ' become empty strings rather than keeping their "Null" default, and that value
            ' reaches the database on the next save.
            If c.GetStateCode.Rows.Count > 0 Then
                State1 = c.GetStateCode.Rows(0)("StateCode").ToString.Trim
                StateIdNo1 = c.GetStateCode.Rows(0)("StateID").ToString.Trim
            Else
                State1 = String.Empty
                StateIdNo1 = String.Empty
            End If
            Return DtFiler
        Catch ex As Exception
            ' After the message box the function ends without a Return, so the caller receives
            ' Nothing.
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The ByRef arguments are only read. The lookup key combines recipient, filer, client ID and
    ''' form table, and the result replaces DtTax.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable

        Try
            DtTax.Clear()
            Dim prms(3) As SqlParameter
            prms(0) = New SqlParameter("@RecipientId", RecipientId)
            prms(1) = New SqlParameter("@FilerId", FilerId)
            prms(2) = New SqlParameter("@ClientId", Transaction)
            prms(3) = New SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", prms).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This method also stores its result in DtTax, so calling it replaces any tax data loaded by
    ''' RetrieveTaxData, and the reverse is also true.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim prms(2) As SqlParameter
            prms(0) = New SqlParameter("@FilerId", FilerId)
            prms(1) = New SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", prms).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the country name for the code given. When no row matches, FirstOrDefault yields
    ''' Nothing and ToString throws. The Catch then returns the original code, so an unknown code
    ''' such as "ZZ" comes back unchanged.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            Dim RecipCountry As String

            RecipCountry = (From form In _Context.lkupCountries
                                                         Where form.Code = CountryCode
                                                         Select form.Name).FirstOrDefault.ToString()
            Return RecipCountry
        Catch
            Return CountryCode
        End Try
    End Function
    ''' <summary>
    ''' Adds form items to the parameter list and sends them to the data layer to update/insert db
    ''' </summary>
	Public Function UpdateTaxData() As Dictionary(Of String, String)
		Dim failedValidationItems As New Dictionary(Of String, String)
		Try
			Dim TransIdCreated As String
			' Finds the highest existing client ID for this recipient. Sorting by length first
			' makes numeric text sort correctly: "10" comes before "9", so the top value is "10"
			' and the next ID becomes 11.
			TransIdCreated = (From form In _Context.IrsFormData1099R
			Where form.RecipientId = Me.RecipientId
			Order By form.ClientId.Length Descending, form.ClientId Descending
			Take 1 Select form.ClientId).FirstOrDefault()
			If String.IsNullOrWhiteSpace(TransIdCreated) Then
				' TransIdCreated is a String, so the integer 1 is stored as "1". A non-numeric
				' stored ID makes Integer.Parse throw, and that exception ends up in the returned
				' dictionary.
				TransIdCreated = 1
			Else
				TransIdCreated = Integer.Parse(TransIdCreated) + 1
			End If

			Dim IsEdit As Boolean = False

			' A non-empty TransId means the form already exists. Its ID replaces the computed one,
			' and IsEdit tells the procedure to update the row instead of inserting a new one.
			If Not String.IsNullOrWhiteSpace(Me.TransId) Then
				IsEdit = True
				TransIdCreated = Me.TransId
			End If

			Dim prms(42) As SqlParameter

			prms(1) = New SqlParameter("@AccountNumber", Me.AccountNumber)
			prms(2) = New SqlParameter("@IsFATCA", Me.IsFATCA)
			prms(3) = New SqlParameter("@AmtGrossDistribution", Me.AmtGrossDistribution)
			prms(4) = New SqlParameter("@AmtTaxable", Me.AmtTaxable)
			prms(5) = New SqlParameter("@IsNotDetermined", Me.IsNotDetermined)
			prms(6) = New SqlParameter("@IsTotalDistribution", Me.IsTotalDistribution)
			prms(7) = New SqlParameter("@AmtCapitalGain", Me.AmtCapitalGain)
			prms(8) = New SqlParameter("@AmtFederalTax", Me.AmtFederalTax)
			prms(9) = New SqlParameter("@AmtInsurance", Me.AmtInsurance)
			prms(10) = New SqlParameter("@AmtSecurities", Me.AmtSecurities)
			prms(11) = New SqlParameter("@DistributionCode", Me.DistributionCode)
			prms(12) = New SqlParameter("@IsIRASEPSIMPLE", Me.IsIRASEPSIMPLE)
			prms(13) = New SqlParameter("@AmtOther", Me.AmtOther)
			prms(14) = New SqlParameter("@PercentOther", Me.PercentOther)
			prms(15) = New SqlParameter("@YourPercentage", Me.YourPercentage)
			prms(17) = New SqlParameter("@AmtTotalContribution", Me.AmtTotalContribution)
			prms(18) = New SqlParameter("@AmtToIRR", Me.AmtToIRR)
			prms(19) = New SqlParameter("@FirstYearOfRoth", Me.FirstYearOfRoth)
			prms(20) = New SqlParameter("@StateTaxWithheld1", Me.StateTaxWithheld1)
			prms(21) = New SqlParameter("@StateTaxWithheld2", Me.StateTaxWithheld2)
			prms(22) = New SqlParameter("@StateIdNo1", Me.StateIdNo1)
			prms(23) = New SqlParameter("@StateIdNo2", Me.StateIdNo2)
			prms(24) = New SqlParameter("@StateDistribution1", Me.StateDistribution1)
			prms(25) = New SqlParameter("@StateDistribution2", Me.StateDistribution2)
			prms(26) = New SqlParameter("@LocalTaxWithheld1", Me.LocalTaxWithheld1)
			prms(27) = New SqlParameter("@LocalTaxWithheld2", Me.LocalTaxWithheld2)
			prms(28) = New SqlParameter("@LocalDistribution1", Me.LocalDistribution1)
			prms(29) = New SqlParameter("@LocalDistribution2", Me.LocalDistribution2)
			prms(30) = New SqlParameter("@IsEFIle", False)
			prms(31) = New SqlParameter("@IsCorrected", Me.IsCorrected)
			prms(32) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
			' Every save marks the form finished and not printed, whatever the values of the
			' IsFinished property and the record's earlier state.
			prms(33) = New SqlParameter("@IsFinished", "True")
			prms(34) = New SqlParameter("@ClientId", TransIdCreated)
			prms(35) = New SqlParameter("@RecipientId", Me.RecipientId)
			prms(36) = New SqlParameter("@IsVoid", Me.IsVoid)
			prms(37) = New SqlParameter("@IsPrinted", "False")
			prms(38) = New SqlParameter("@Local1", Local1)
			prms(39) = New SqlParameter("@Local2", Local2)
			prms(40) = New SqlParameter("@State1", State1)
			prms(41) = New SqlParameter("@State2", State2)
			prms(42) = New SqlParameter("@IsEdit", IsEdit)
			Dim RowsAffectedCnt As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099R", prms)
			If RowsAffectedCnt > 0 Then
				' Storing the ID used means the next call to UpdateTaxData takes the edit path,
				' and Delete targets this record.
				TransId = TransIdCreated
				' A voided form is saved without the confirmation message.
				If Me.IsVoid = False Then
					MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1099-R")
				End If
			End If


		Catch ex As Exception
			' Any failure, whether from the ID query, the parsing or the stored procedure, is
			' reported under this single key. An empty dictionary tells the caller the save raised
			' no exception.
			failedValidationItems.Add("Database Update Exception", ex.Message)
		End Try
		Return failedValidationItems
    End Function


End Class
