' Holds the data of one W-2G tax form for a recipient and moves it between the form screen and the
' database through stored procedures. The retrieval methods clear and refill the shared DtFiler
' and DtTax tables and return them. When the database fails, they show the message in a box and
' return Nothing. UpdateTaxData sends every form property to SaveFormW2G and returns errors in a
' dictionary instead of throwing. It picks a new ClientId for a new form, or reuses TransId when
' editing. Callers set RecipientId, TransId and the form fields before saving or deleting.
Imports System.Data.SqlClient
Imports LanraNix.Utilities

Public Class IrsFormW2GVM
    Inherits _BaseIrsFormVM

    ''' <summary>
    ''' Hands the recipient view model to the base class and sets the W-2G table name.
    ''' </summary>
    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)

        _FormTableName = "IrsFormDataW2G"

    End Sub

#Region "Properties"
    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As New System.Text.StringBuilder

    Public Property RecipientId As Integer
    ''' <summary>
    ''' Client id of the form being worked on; when it is not blank, UpdateTaxData saves over that
    ''' form instead of creating one, and Delete uses it to choose the form.
    ''' </summary>
    Public Property TransId As String

    Private Property FormTableName As String
    ' Tax data loaded from IrsFormDataW2G
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    ''' <summary>
    ''' Amounts and dates are kept as strings and passed to the stored procedure unchanged, and this
    ''' class does no parsing or validation of them.
    ''' </summary>
    Public Property AmtReportWinnings As String
    Public Property DateWon As String
    Public Property WagerType As String
    Public Property WindowTaxId As String
    Public Property AmtFederalTax As String
    Public Property TransactionName As String
    Public Property RaceName As String
    Public Property AmtWagerWinnings As String
    Public Property CashierNumber As String
    Public Property WindowNumber As String
    Public Property FirstId As String
    Public Property SecondId As String
    Public Property StateName As String
    Public Property StateId As String
    Public Property StateWinnings As String
    Public Property StateTaxWithheld As String
    Public Property LocalWinnings As String
    Public Property LocalTaxWithheld As String
    Public Property LocalName As String

#End Region

#Region "Form Methods"
    ''' <summary>
    ''' Deletes the form matching TransId and RecipientId through DeleteFormByRecipient, and
    ''' confirms only when a row was affected. On success the function returns Nothing; on failure
    ''' it shows the message and also returns it.
    ''' </summary>
    Public Overrides Function Delete() As String

        Try

            Dim Count As Integer
            Dim msg As String

            Dim sqlParam(3) As SqlParameter
            sqlParam(0) = New SqlParameter("@FormTable", FormTableName)
            sqlParam(1) = New SqlParameter("@ClientId", TransId)
            sqlParam(2) = New SqlParameter("@RecipientId", RecipientId)

            Count = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", sqlParam)
            If Count > 0 Then
                msg = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(msg, "W2G", MyMsg.FlagType.xOKOnly + MyMsg.FlagType.xInformation, MyMsg.DefaultButton.xDefaultButton1, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Replaces the shared DtFiler with the first result table of GetFilerInfo, or shows the error
    ''' and returns Nothing; filerId is ByRef but never changed.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            DtFiler.Clear()

            Dim sqlParam(1) As SqlParameter
            sqlParam(0) = New SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", sqlParam).Tables(0)

            Return DtFiler

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When no country matches, FirstOrDefault yields Nothing and ToString throws, so the catch
    ''' returns the code itself; an unknown code comes back unchanged.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String

        Try

            Dim Country = (From form In _Context.lkupCountries
                              Where form.Code = CountryCode
                              Select form.Name).FirstOrDefault().ToString()

            Return Country
        Catch ex As Exception
            Return CountryCode
        End Try

    End Function

    ''' <summary>
    ''' Loads one form's row from the W-2G table for the given recipient, filer and client id into
    ''' the shared DtTax; on error it shows the message and returns Nothing.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()

            Dim sqlParam(3) As SqlParameter
            sqlParam(0) = New SqlParameter("@RecipientId", RecipientId)
            sqlParam(1) = New SqlParameter("@FilerId", FilerId)
            sqlParam(2) = New SqlParameter("@ClientId", Transaction)
            sqlParam(3) = New SqlParameter("@FormTable", FormTableName)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", sqlParam).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes into the same DtTax as RetrieveTaxData, so calling this afterwards replaces the tax
    ''' row with the recipient row.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()

            Dim sqlParam(2) As SqlParameter
            sqlParam(0) = New SqlParameter("@FilerId", FilerId)
            sqlParam(1) = New SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", sqlParam).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty dictionary on success, or one entry keyed "Database Update Exception"
    ''' holding the database error.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim Errors As New Dictionary(Of String, String)
        ' Get highest id in database.
        Dim ClientId As String = (From form In _Context.IrsFormDataW2G
                                Where form.RecipientId = Me.RecipientId
                                Order By form.ClientId.Length Descending, form.ClientId Descending
                                Select LastClientId = form.ClientId).Take(1) _
                                .FirstOrDefault()
        ' Ids are strings, so sorting by length and then by value gives the numeric maximum: with
        ' "9" and "10" stored, "10" wins and the new id is 11. With none stored, the first id is
        ' 1. This parse runs before the Try, so a non-numeric stored id throws to the caller
        ' instead of landing in Errors.
        If String.IsNullOrWhiteSpace(ClientId) Then
            ClientId = 1
        Else
            ClientId = Integer.Parse(ClientId) + 1
        End If
        Dim IsEdit As Boolean = False
        Try
            ' An edit keeps the existing TransId and discards the id computed above.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                'This is an edit
                IsEdit = True
                ClientId = TransId
            End If
            ' Each parameter is placed at a fixed index. IsFinished is always sent as "True",
            ' IsPrinted as "False" and IsEFIle as False, whatever the properties hold.
            Dim sqlParam(33) As SqlParameter
            sqlParam(2) = New SqlParameter("@AmtReportWinnings", AmtReportWinnings)
            sqlParam(3) = New SqlParameter("@DateWon", DateWon)
            sqlParam(4) = New SqlParameter("@WagerType", WagerType)
            sqlParam(5) = New SqlParameter("@AmtFederalTax", AmtFederalTax)
            sqlParam(6) = New SqlParameter("@TransactionName", TransactionName)
            sqlParam(7) = New SqlParameter("@RaceName", RaceName)
            sqlParam(8) = New SqlParameter("@AmtWagerWinnings", AmtWagerWinnings)
            sqlParam(9) = New SqlParameter("@CashierNumber", CashierNumber)
            sqlParam(10) = New SqlParameter("@WindowNumber", WindowNumber)
            sqlParam(11) = New SqlParameter("@FirstId", FirstId)
            sqlParam(12) = New SqlParameter("@SecondId", SecondId)
            sqlParam(13) = New SqlParameter("@StateName", StateName)
            sqlParam(14) = New SqlParameter("@StateId", StateId)
            sqlParam(15) = New SqlParameter("@StateWinnings", StateWinnings)
            sqlParam(16) = New SqlParameter("@StateTaxWithheld", StateTaxWithheld)
            sqlParam(17) = New SqlParameter("@LocalWinnings", LocalWinnings)
            sqlParam(18) = New SqlParameter("@LocalTaxWithheld", LocalTaxWithheld)
            sqlParam(19) = New SqlParameter("@LocalName", LocalName)
            sqlParam(25) = New SqlParameter("@IsEFIle", False)
            sqlParam(26) = New SqlParameter("@IsCorrected", IsCorrected)
            sqlParam(27) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
            sqlParam(28) = New SqlParameter("@IsFinished", "True")
            sqlParam(29) = New SqlParameter("@ClientId", ClientId)
            sqlParam(30) = New SqlParameter("@RecipientId", RecipientId)
            sqlParam(31) = New SqlParameter("@IsVoid", IsVoid)
            sqlParam(32) = New SqlParameter("@IsPrinted", "False")
            sqlParam(33) = New SqlParameter("@IsEdit", IsEdit)

            Dim Count As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveFormW2G", sqlParam)
            ' The saved message depends on the procedure reporting affected rows; a zero count
            ' shows nothing and still returns no errors.
            If Count > 0 Then
                If Not IsVoid Then 'The void action has its own messaging
                    MsgBox("Tax form saved.", , "W2G")
                End If
            End If
        Catch ex As Exception
            Errors.Add("Database Update Exception", ex.Message)
        End Try
        Return Errors
    End Function
#End Region
End Class
