' Keeps the Form 3922 fields for one recipient as strings and saves them through a stored
' procedure. It also loads filer, recipient and tax rows into the shared tables and deletes a form
' by recipient and client id. TransId links these steps: an empty value makes UpdateTaxData pick
' the next client id and store it after a successful save, and a set value makes the save an edit
' and tells Delete which form to remove. Exceptions are caught in each method and shown in a
' message box or returned, so callers never see them thrown.
Option Explicit On
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Imports System.Data.Entity
Imports System.Text
Imports LanraNix.Utilities

Public Class IrsForm3922VM
    Inherits _BaseIrsFormVM

#Region "Private Varibles"


    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As StringBuilder = New StringBuilder

    Public Property IsCorrected As Boolean

    Private Property FormTableName As String = "IrsFormData3922"
#End Region

#Region "Public Properites"
    Public Property RecipientId As Integer

    ''' <summary>
    ''' Client id of the form being edited; empty means the next save creates a new one.
    ''' </summary>
    Public Property TransId As String

    Public Property Dategranted As String

    Public Property DateExercised As String

    Public Property AmtFMVGrant As String

    Public Property AmtFMVExercise As String

    Public Property NumberOfShares As String

    Public Property AmtExercisePrice As String

    Public Property DateTransferred As String

    Public Property AmtDeterminedOption As String

    ''' <summary>
    ''' Kept as text but converted with CBool after a save, so it must hold text CBool accepts, such
    ''' as "True" or "False"; anything else ends in an entry in UpdateTaxData's error list.
    ''' </summary>
    Public Property IsVoid As String

    Public Property AccountNumber As String
#End Region

#Region "Constructor"
    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub
#End Region




    ''' <summary>
    ''' With no matching code, FirstOrDefault yields Nothing and ToString throws, so the catch
    ''' returns the code itself; for example "XX" comes back as "XX".
    ''' </summary>
    Public Overloads Function GetCountry(ByVal CountryCode As String) As String
        Try

            Dim people = (From form In _Context.lkupCountries
                       Where form.Code = CountryCode
                       Select form.Name).FirstOrDefault.ToString

            Return people

        Catch ex As Exception
            Return CountryCode
        End Try
    End Function

    Public Overrides Function Delete() As String
        Try

            Dim parameters(3) As SqlClient.SqlParameter
            parameters(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            ' TransId is sent as the client id, so it must be set, by a save or a load, before
            ' deleting.
            parameters(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            parameters(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            If DBUtils.ExecuteNonQuery(DBConnString, Data.CommandType.StoredProcedure, "DeleteFormByRecipient", parameters) > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "3922", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            ' Returning the exception text instead of "1" lets the caller tell a failure from a
            ' completed call.
            Return ex.Message
        End Try
        ' Returns "1" whether or not a row was deleted. The message
        ' appears only when the procedure reports affected rows.
        Return "1"
    End Function



    ''' <summary>
    ''' Replaces DtFiler with the first table of the result; on an error it shows the message and
    ''' returns Nothing, since no Return is reached.
    ''' </summary>
    Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            'Clear datatable:
            DtFiler.Clear()
            Dim parameters(1) As SqlClient.SqlParameter

            parameters(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", parameters).Tables(0)
            Return DtFiler

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Shares DtTax with RetrieveTaxData, so whichever runs last decides what DtTax holds.
    ''' </summary>
    Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            'Clear datatable:
            DtTax.Clear()

            Dim parameters(2) As SqlClient.SqlParameter

            parameters(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            parameters(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", parameters).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Filters by recipient, filer and client id on this form's table; on an error it returns
    ''' Nothing after the message box.
    ''' </summary>
    Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable

        Try
            'Clear datatable:
            DtTax.Clear()

            Dim parameters(3) As SqlClient.SqlParameter

            parameters(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            parameters(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            parameters(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            parameters(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", parameters).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' An empty dictionary means no exception occurred; a zero row count from the procedure also
    ''' returns it empty, with TransId left unchanged and no message shown.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        Dim ErrorCodeList As New Dictionary(Of String, String)

        Try
            ' Next client number for this recipient. With none saved it is "1", and a last value
            ' of "4" gives "5".
            Dim strLastId As String = (From form In _Context.IrsFormData3922
                                       Where form.RecipientId = Me.RecipientId
                                       Order By form.ClientId.Length Descending, form.ClientId Descending
                                       Select form.ClientId).Take(1).FirstOrDefault


            If String.IsNullOrWhiteSpace(strLastId) Then
                strLastId = 1
            Else
                ' A saved id that is not numeric makes Parse throw, and the error is reported in
                ' the returned list.
                strLastId = (Integer.Parse(strLastId) + 1).ToString
            End If


            Dim IsEdit As Boolean = False

            ' When editing, the computed next id is discarded and the form keeps its own id.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsEdit = True


                strLastId = TransId

            End If

            Dim parameters(34) As SqlClient.SqlParameter

            parameters(0) = New SqlClient.SqlParameter("@IsEFIle", "False")
            parameters(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            parameters(2) = New SqlClient.SqlParameter("@Dategranted", Dategranted)
            parameters(3) = New SqlClient.SqlParameter("@DateExercised", DateExercised)
            parameters(4) = New SqlClient.SqlParameter("@AmtExercisePrice", AmtExercisePrice)
            parameters(5) = New SqlClient.SqlParameter("@AmtFMVGrant", AmtFMVGrant)
            parameters(6) = New SqlClient.SqlParameter("@NumberOfShares", NumberOfShares)
            parameters(7) = New SqlClient.SqlParameter("@AmtFMVExercise", AmtFMVExercise)
            parameters(8) = New SqlClient.SqlParameter("@DateTransferred", DateTransferred)
            parameters(9) = New SqlClient.SqlParameter("@AmtDeterminedOption", AmtDeterminedOption)

            parameters(12) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            parameters(13) = New SqlClient.SqlParameter("@IsFinished", "True")
            parameters(14) = New SqlClient.SqlParameter("@ClientId", strLastId)
            parameters(15) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            parameters(16) = New SqlClient.SqlParameter("@IsPrinted", "False")
            parameters(17) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            parameters(18) = New SqlClient.SqlParameter("@AccountNumber", AccountNumber)

            ' Tells the procedure whether TransId was already set before this save.
            parameters(34) = New SqlClient.SqlParameter("@IsEdit", IsEdit)

            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm3922", parameters) > 0 Then
                ' Keeping the id means later saves from this object run as edits of the same form
                ' and Delete targets it.
                TransId = strLastId
                ' Void forms are saved without a confirmation message.
                If Not CBool(IsVoid) Then
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "3922")
                End If
            End If

        Catch ex As Exception

            ' Only one exception can reach here per call, so the fixed key never collides.
            ErrorCodeList.Add("Database Update Exception", ex.Message)
        End Try

        Return ErrorCodeList

    End Function

End Class
