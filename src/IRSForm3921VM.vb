' Backs a Form 3921 screen: it holds one recipient's form fields as properties and moves them to
' and from the database through stored procedures. The Retrieve methods load filer, recipient and
' saved form rows into the inherited DtFiler and DtTax tables. UpdateTaxData saves the current
' property values through SaveForm3921, and Delete removes the form row matching TransId and
' RecipientId. TransId links these calls: when it is empty, the next save uses a newly numbered
' ClientId with IsEdit false, and a successful save stores that number so later saves and deletes
' act on the same record.
Imports System.Data.SqlClient
Imports System.Text
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class IrsForm3921VM
    Inherits _BaseIrsFormVM

    Private _CurrentRecipientVM As RecipientVM
#Region "Properties"
    Protected Property strSQL As StringBuilder = New StringBuilder
    Public Property IsCorrected As Boolean
    Private Property FormTableName As String = "IrsFormData3921"

    Public Property RecipientId As Integer
    ''' <summary>
    ''' The saved record's ClientId, kept as a string; empty means the record has not been saved
    ''' yet.
    ''' </summary>
    Public Property TransId As String
    Public Property Dategranted As String
    Public Property DateExercised As String
    Public Property AmtExercisePrice As String
    Public Property AmtFairMarket As String
    Public Property NumberOfShares As String
    Public Property PropertyDesc1 As String
    Public Property PropertyDesc2 As String
    Public Property PropertyDesc3 As String
    Public Property PropertyDesc4 As String
    Public Property IsVoid As String
    Public Property AccountNumber As String

#End Region

    Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

    Public Function GetCountry(ByVal CountryCode As String) As String
        Dim countryname As String
        Try
            ' When no country matches, FirstOrDefault returns Nothing and ToString throws, so the
            ' Catch falls back to returning the code itself.
            countryname = (From form In _Context.lkupCountries
                           Where form.Code = CountryCode
                           Select form.Name).FirstOrDefault().ToString()
        Catch ex As Exception
            countryname = CountryCode
        End Try
        Return countryname
    End Function
    Public Overrides Function Delete() As String
        Try
            Dim sqlparam(3) As SqlParameter
            sqlparam(0) = New SqlParameter("@FormTable", Me.FormTableName)
            ' The record is located by TransId as ClientId together with RecipientId, so TransId
            ' must be set by a save or load first.
            sqlparam(1) = New SqlParameter("@ClientId", Me.TransId)
            sqlparam(2) = New SqlParameter("@RecipientId", Me.RecipientId)
            Dim RecordsDeleted = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", sqlparam)
            ' The confirmation appears only when a row was actually removed; zero rows passes
            ' silently.
            If RecordsDeleted > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "3921", MyMsg.FlagType.MB_INFORMATION, MyMsg.DefaultButton.MB_DEFBUTTON1, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
        ' Returns "1" whether or not a row was deleted.
        Return "1"
    End Function

#Region "Data"

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' The result table replaces DtFiler rather than being merged into it. If the call
            ' throws, the function ends without a Return and gives Nothing, so callers must check
            ' for it.
            DtFiler.Clear()
            Dim param1(1) As SqlParameter
            param1(0) = New SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", param1).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' As with the payer data, a failure returns Nothing after the message box.
            DtTax.Clear()
            Dim param1(2) As SqlParameter
            param1(0) = New SqlParameter("@FilerId", FilerId)
            param1(1) = New SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", param1).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer _
                                    , ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim param1 = New SqlParameter() {New SqlParameter("@RecipientId", RecipientId) _
                                            , New SqlParameter("@FilerId", FilerId),
                New SqlParameter("@ClientId", Transaction),
                                            New SqlParameter("@FormTable", FormTableName)}
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", param1).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim _validate = New Dictionary(Of String, String)()
        Try
            Dim TransactionId As String
            ' ClientIds are strings, so sorting by length first puts the numeric maximum on top:
            ' for "9" and "10", "10" is longer and comes first, giving a next id of 11.
            TransactionId = (From form In _Context.IrsFormData3921 Where form.RecipientId = RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault
            If String.IsNullOrWhiteSpace(TransactionId) Then
                TransactionId = 1
            Else
                TransactionId = Integer.Parse(TransactionId) + 1
            End If
            Dim IsEdit As Boolean = False
            ' An existing TransId overrides the computed number and marks the save as an edit of
            ' that record.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsEdit = True
                TransactionId = TransId
            End If

            Dim param1(34) As SqlParameter
            param1(0) = New SqlParameter("@IsEFIle", "False")
            param1(1) = New SqlParameter("@RecipientId", Me.RecipientId)
            param1(2) = New SqlParameter("@Dategranted", Me.Dategranted)
            param1(3) = New SqlParameter("@DateExercised", Me.DateExercised)
            param1(4) = New SqlParameter("@AmtExercisePrice", Me.AmtExercisePrice)
            param1(5) = New SqlParameter("@AmtFairMarket", Me.AmtFairMarket)
            param1(6) = New SqlParameter("@NumberOfShares", Me.NumberOfShares)
            param1(7) = New SqlParameter("@PropertyDesc1", Me.PropertyDesc1)
            param1(8) = New SqlParameter("@PropertyDesc2", Me.PropertyDesc2)
            param1(9) = New SqlParameter("@PropertyDesc3", Me.PropertyDesc3)
            param1(10) = New SqlParameter("@PropertyDesc4", Me.PropertyDesc4)
            param1(12) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
            param1(13) = New SqlParameter("@IsFinished", "True")
            param1(14) = New SqlParameter("@ClientId", TransactionId)
            param1(15) = New SqlParameter("@IsVoid", IsVoid)
            param1(16) = New SqlParameter("@IsPrinted", "False")
            param1(17) = New SqlParameter("@IsCorrected", IsCorrected)
            param1(18) = New SqlParameter("@AccountNumber", AccountNumber)
            param1(34) = New SqlParameter("@IsEdit", IsEdit)
            Dim RecordsAffected As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm3921", param1)
            ' Storing the id after a successful save makes the next call an edit instead of a new
            ' record.
            If RecordsAffected > 0 Then TransId = TransactionId
            If RecordsAffected > 0 AndAlso IsVoid = False Then
                MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "3921")
            End If

        Catch ex As Exception
            ' Errors are returned rather than shown, so an empty dictionary means no exception
            ' occurred.
            _validate.Add("Database Update Exception", ex.Message)
        End Try
        Return _validate
    End Function

#End Region
End Class
