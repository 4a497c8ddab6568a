' Holds the fields of one 1099-CAP tax form for a recipient and moves them between the screen and
' the database through stored procedures. Callers set RecipientId, TransId and the box properties,
' then call UpdateTaxData to save. An empty TransId makes the save pick a new transaction number;
' a filled one saves as an edit of that transaction. Delete and RetrieveTaxData send the same
' table name, recipient and transaction values, and RetrieveTaxData and RetrieveRecipientData both
' overwrite DtTax. Errors show as message boxes or come back as text instead of being thrown.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model
Imports System.Data
Imports System.Data.SqlClient
Public Class IrsForm1099CAPVM
    Inherits _BaseIrsFormVM


    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As New System.Text.StringBuilder

    Private _RecipientId As Integer
    ''' <summary>
    ''' Picks the recipient whose form is saved, deleted or loaded, and filters the
    ''' transaction-number lookup in UpdateTaxData.
    ''' </summary>
    Public Property RecipientId() As Integer
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Integer)
            _RecipientId = value
        End Set
    End Property

    Private _TransId As String
    ''' <summary>
    ''' The transaction number, stored in the ClientId column. Once a save succeeds, UpdateTaxData
    ''' writes the number back here, so a second save of the same object goes in as an edit.
    ''' </summary>
    Public Property TransId() As String
        Get
            Return _TransId
        End Get
        Set(ByVal value As String)
            _TransId = value
        End Set
    End Property
    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

    Private Property FormTableName As String = "IrsFormData1099CAP"

    Private _IsVoid As Boolean
    ''' <summary>
    ''' A void save still writes the form, but UpdateTaxData shows no "saved" message for it.
    ''' </summary>
    Public Property IsVoid() As Boolean
        Get
            Return _IsVoid
        End Get
        Set(ByVal value As Boolean)
            _IsVoid = value
        End Set
    End Property
    Private _IsFinished As Boolean
    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Private _IsCorrected As Boolean
    Public Property IsCorrected() As Boolean
        Get
            Return _IsCorrected

        End Get
        Set(ByVal value As Boolean)
            _IsCorrected = value
        End Set
    End Property
    Private _AccountNumber As String
    Public Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal value As String)
            _AccountNumber = value
        End Set
    End Property


    ''' <summary>
    ''' The box values stay as strings and go to the procedure as entered, with no parsing here.
    ''' </summary>
    Private _ExchangeDate As String
    Public Property ExchangeDate() As String
        Get
            Return _ExchangeDate
        End Get
        Set(ByVal value As String)
            _ExchangeDate = value
        End Set
    End Property


    Private _AmtAggregate As String
    Public Property AmtAggregate() As String
        Get
            Return _AmtAggregate
        End Get
        Set(ByVal value As String)
            _AmtAggregate = value
        End Set
    End Property


    Private _NumberOfShares As String
    Public Property NumberOfShares() As String
        Get
            Return _NumberOfShares
        End Get
        Set(ByVal value As String)
            _NumberOfShares = value
        End Set
    End Property

    Private _StockClass As String
    Public Property StockClass() As String
        Get
            Return _StockClass
        End Get
        Set(ByVal value As String)
            _StockClass = value
        End Set
    End Property


    Private _Description1 As String
    Public Property Description1() As String
        Get
            Return _Description1
        End Get
        Set(ByVal value As String)
            _Description1 = value
        End Set
    End Property
    Private _Description2 As String
    Public Property Description2() As String
        Get
            Return _Description2
        End Get
        Set(ByVal value As String)
            _Description2 = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the confirmation only when the procedure reports more than zero affected rows, so a
    ''' delete that matches nothing stays silent. On an exception it shows the message and also
    ''' returns it.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim spname As New SqlParameter("@FormTable", FormTableName)
            ' The transaction number goes in under the ClientId name that the form table uses for
            ' it.
            Dim spAccountId As New SqlParameter("@ClientId", TransId)
            Dim spRecipientId As New SqlParameter("@RecipientId", RecipientId)
            Dim sqlParams As SqlParameter() = {spname, spAccountId, spRecipientId, Nothing}
            If LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", sqlParams) > 0 Then
                Dim strMSGONE As String = String.Empty
                strMSGONE = "Tax form deleted."
                LanraNix.Utilities.StringUtil.RetVar = LanraNix.Utilities.MyMsg.xMsgBox(strMSGONE, "1099-CAP", LanraNix.Utilities.MyMsg.FlagType.MsgBoxOk, LanraNix.Utilities.MyMsg.DefaultButton.btn1, 0, 0, "", "", "OK", Nothing, 0)
            End If
        Catch ex As System.Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Clears DtFiler, then replaces it with the first table of the GetFilerInfo result for this
    ''' filer.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim sp As New SqlParameter("@FilerId", filerId)
            Dim sqlParams As SqlParameter() = {sp, Nothing}
            DtFiler = LanraNix.Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", sqlParams).Tables(0)
            Return DtFiler
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' With no matching code, FirstOrDefault yields Nothing and ToString throws, so the catch
    ''' returns the code unchanged. For example, an unknown "ZZ" comes back as "ZZ".
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String

        Try
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault.ToString

        Catch ex As Exception
            Return CountryCode
        End Try

    End Function
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim spRecipientId As New SqlParameter("@RecipientId", RecipientId)
            Dim spFilerId As New SqlParameter("@FilerId", FilerId)
            Dim spClientId As New SqlParameter("@ClientId", Transaction)
            Dim spFormTableName As New SqlParameter("@FormTable", FormTableName)

            Dim sqlParams As SqlParameter() = {spRecipientId, spFilerId, spClientId, spFormTableName}
            DtTax = LanraNix.Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", sqlParams).Tables(0)
            Return DtTax
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads into DtTax too, so it replaces whatever RetrieveTaxData last put there.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()

            Dim spFilerId As New SqlParameter("@FilerId", FilerId)
            Dim spRecipientId As New SqlParameter("@RecipientId", RecipientId)

            Dim sqlParams As SqlParameter() = {spFilerId, spRecipientId, Nothing}
            DtTax = LanraNix.Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", sqlParams).Tables(0)
            Return DtTax
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a dictionary of errors, and an empty one means no exception occurred. Callers check
    ''' its count rather than a success flag.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim exes = New Dictionary(Of String, String)
        Try
            ' The next transaction number is the highest ClientId stored for this recipient plus
            ' one. If the last is "4", this gives "5". With no forms it gives "1".
            Dim TransactionId As String = (From form In _Context.IrsFormData1099Cap Where form.RecipientId = Me.RecipientId Select form.ClientId).AsEnumerable().OrderByDescending(Function(id) If(String.IsNullOrWhiteSpace(id), 0, Integer.Parse(id))).FirstOrDefault
            If String.IsNullOrWhiteSpace(TransactionId) Then
                TransactionId = 1
            Else
                TransactionId = Integer.Parse(TransactionId) + 1
            End If
            Dim isE As Boolean = False
            ' A TransId that is already set overrides the computed number and sets @IsEdit. For
            ' example, TransId "3" saves as an edit of 3 even when the highest stored id is 7.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                isE = True
                TransactionId = Me.TransId
            End If
            Dim spAccountNumber As New SqlParameter("@AccountNumber", AccountNumber)
            Dim spExchangeDate As New SqlParameter("@ExchangeDate", ExchangeDate)
            Dim spAmtAggregate As New SqlParameter("@AmtAggregate", AmtAggregate)
            Dim spNumberOfShares As New SqlParameter("@NumberOfShares", NumberOfShares)
            Dim spStockClass As New SqlParameter("@StockClass", StockClass)
            Dim spDesc1 As New SqlParameter("@Desc1", Description1)
            Dim spDesc2 As New SqlParameter("@Desc2", Description2)

            ' Every save sends IsEFile and IsPrinted as "False" and IsFinished as "True", whatever
            ' their earlier state.
            Dim spIsEF As New SqlParameter("@IsEFIle", "False")
            Dim spIsC As New SqlParameter("@IsCorrected", IsCorrected)

            ' The tax year comes from SoftwareTaxYear, not from any field of the form.
            Dim spTaxYear As New SqlParameter("@TaxYear", Me.SoftwareTaxYear)
            Dim spisFinished As New SqlParameter("@IsFinished", "True")
            Dim spClientId As New SqlParameter("@ClientId", TransactionId)
            Dim spRecipientId As New SqlParameter("@RecipientId", RecipientId)
            Dim spIsVoid As New SqlParameter("@IsVoid", IsVoid)
            Dim spIsPrinted = New SqlParameter("@IsPrinted", "False")
            Dim spIsEDit = New SqlParameter("@IsEdit", isE)
            Dim sqlParams As SqlParameter() = {Nothing, spAccountNumber, spExchangeDate, spAmtAggregate, spNumberOfShares, spStockClass, spDesc1, spDesc2, spIsEF, spIsC, spTaxYear, spisFinished, spClientId, spRecipientId, spIsVoid, spIsPrinted, spIsEDit,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
            ' TransId is recorded only when rows were affected. If a save changes nothing, TransId
            ' stays empty and the next call computes a fresh number again.
            If LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099CAP", sqlParams) > 0 Then
                TransId = TransactionId
                If Not IsVoid Then
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1099-CAP")
                End If


            End If
        Catch ex As Exception
            ' Only one Add can run per call, so the fixed key never collides.
            exes.Add("Database Update Exception", ex.Message)
        End Try
        Return exes
    End Function

End Class
