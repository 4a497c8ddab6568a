' Holds one recipient's 1098-E tax form and moves it to and from the database through stored
' procedures. RetrievePayerData, RetrieveRecipientData and RetrieveTaxData load rows into the
' inherited DtFiler and DtTax tables and return them. RetrieveRecipientData and RetrieveTaxData
' both write to DtTax, so whichever runs later replaces the earlier result. Delete and
' UpdateTaxData find their row by RecipientId and TransId, so the caller sets those properties
' first. UpdateTaxData edits the existing row when TransId is set and otherwise inserts a row
' under a newly numbered ClientId.
Imports LanraNix.TaxSoftware.EngineModel
Imports LanraNix.Utilities
Imports System.Data.SqlClient
Imports System.Linq
Imports LanraNix.TaxSoftware.Model

Public Class IrsForm1098EVM
    Inherits _BaseIrsFormVM


#Region "PROPERTIES"

    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As New System.Text.StringBuilder

    Public Property RecipientId As Integer
    Public Property TransId As String

    Private Property FormTableName As String = "IrsFormData1098E"

    Public Property IsVoid As Boolean
    Public Property IsBoolean As Boolean = True
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean

    Public Property AccountNumber As String
    Public Property AmtLoanInterest As String = "Null"
    Public Property IsFeeIncluded As Boolean


#End Region

    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

    Public Overrides Function Delete() As String
        Try
            Dim params(3) As SqlClient.SqlParameter
            params(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            params(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            params(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            If (DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure,
                                       "DeleteFormByRecipient", params)) > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1098-E", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3,
                                                  0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' The filer table is cleared and then replaced by the first table from GetFilerInfo. Errors
    ''' are shown to the user and then rethrown, so the caller still has to handle them.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            DtFiler.Clear()

            Dim params(1) As SqlClient.SqlParameter

            params(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                             "GetFilerInfo", params).Tables(0)

            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        End Try


    End Function
    Function GetCountry(ByVal CountryCode As String) As String
        Try
            ' When no code matches, FirstOrDefault yields Nothing and the ToString call throws.
            ' The catch then returns the input, so an unknown code "XX" comes back as "XX" instead
            ' of a name.
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function
    ''' <summary>
    ''' DtTax gets a new table here, so references to the previous table keep their old contents.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer,
                                    ByRef FilerId As Integer,
                                    ByRef Transaction As String) As DataTable
        Try
            DtTax = New DataTable()

            Dim params(3) As SqlClient.SqlParameter

            params(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            params(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            params(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            params(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                           "RetrieveTaxData", params).Tables(0)

            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        End Try
    End Function

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()

            Dim params(2) As SqlClient.SqlParameter

            params(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            params(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                           "GetRecipientByFilerAndRecipient", params).Tables(0)

            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim valErrors As New Dictionary(Of String, String)

        ' Takes the highest ClientId already stored for this recipient. Sorting by Val makes "10"
        ' rank above "9". The next id is one more, so ids "3" and "10" give "11", and no rows
        ' gives "1".
        Dim TransId As String = _Context.IrsFormData1098E.Where(Function(form) form.RecipientId = RecipientId).Select(Function(form) form.ClientId).AsEnumerable().OrderByDescending(Function(id) Val(id)).FirstOrDefault
        If String.IsNullOrWhiteSpace(TransId) Then
            TransId = 1
        Else
            TransId = Integer.Parse(TransId) + 1
        End If
        Dim IsDataAlreadyExists As Boolean = False

        Try
            ' A TransId already set on the view model wins over the computed one and marks the
            ' save as an edit through @IsEdit.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                IsDataAlreadyExists = True
                TransId = Me.TransId
            End If

            Dim params(22) As SqlClient.SqlParameter

            params(0) = New SqlClient.SqlParameter("@AccountNumber", Me.AccountNumber)
            params(1) = New SqlClient.SqlParameter("@AmtLoanInterest", Me.AmtLoanInterest)
            params(2) = New SqlClient.SqlParameter("@IsFeeIncluded", Me.IsFeeIncluded)

            params(8) = New SqlClient.SqlParameter("@IsEFIle", False)
            params(9) = New SqlClient.SqlParameter("@IsCorrected", Me.IsCorrected)
            params(10) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
            ' IsFinished is sent as "True" and IsPrinted as "False" on every save, whatever the
            ' properties hold, and @IsEFIle is likewise fixed at False.
            params(11) = New SqlClient.SqlParameter("@IsFinished", "True")
            params(12) = New SqlClient.SqlParameter("@ClientId", TransId)
            params(13) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            params(14) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            params(15) = New SqlClient.SqlParameter("@IsPrinted", "False")
            params(16) = New SqlClient.SqlParameter("@IsEdit", IsDataAlreadyExists)

            Dim rowsAffected As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1098E", params)
            If (rowsAffected) > 0 Then
                ' The saved message appears only when rows changed and the form is not void.
                If Not IsVoid Then
                    MsgBox("Tax form saved.",, "1098-E")
                End If
            End If
        Catch ex As System.Exception
            ' Errors come back in the dictionary under one fixed key instead of being thrown, so
            ' an empty dictionary means the save raised no exception.
            valErrors.Add("Database Update Exception", ex.Message)
        End Try
        Return valErrors
    End Function
End Class
