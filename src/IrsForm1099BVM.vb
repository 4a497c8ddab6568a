' Backs a 1099-B tax form entry for one recipient. It holds each box value as text, saves the
' values through the SaveForm1099B stored procedure, and reads or deletes stored rows through
' other procedures keyed by recipient, filer and transaction id. RecipientId and TransId are the
' state shared between calls: UpdateTaxData picks or keeps a TransId, and Delete and
' RetrieveTaxData send it as the client id. The filer and tax lookups fill the DtFiler and DtTax
' tables and return them. The retrieval and delete methods show database errors in a message box,
' while UpdateTaxData returns them in a dictionary.
Imports LanraNix.Utilities
Imports System
Imports System.Data.SqlClient
Imports System.Text
Imports System.Linq
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.ExcelConvertor

''' <summary>
''' One instance stands for one recipient's 1099-B entry. Set RecipientId, and TransId for an
''' existing entry, before calling the save, retrieve or delete methods.
''' </summary>
Public Class IrsForm1099BVM
    Inherits _BaseIrsFormVM

#Region "Properties"

    Private _CurrentRecipientVM As RecipientVM
    Private _IsVoid As Boolean
    Private _IsFinished As Boolean
    Private _IsCorrected As Boolean

    Protected Property strSQL As StringBuilder = New StringBuilder
    Public Property RecipientId As Integer
    Public Property TransId As String

    Private Property FormTableName As String = "IrsFormData1099B"

    Public Property IsVoid As Boolean
        Get
            Return _IsVoid
        End Get
        Set(value As Boolean)
            _IsVoid = value
        End Set
    End Property

    Public Property IsFinished As Boolean
        Get
            Return _IsFinished
        End Get
        Set(value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Public Property IsCorrected As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(value As Boolean)
            _IsCorrected = value
        End Set
    End Property

    ''' <summary>
    ''' Every box value is a string that defaults to the text "Null" and is passed unchanged as a
    ''' procedure parameter. Any field the screen never sets therefore reaches SaveForm1099B as that
    ''' four-letter text, not as a database null.
    ''' </summary>
    Public Property AccountNumber As String = "Null"
    Public Property CUSIP As String = "Null"
    Public Property IsFATCA As String = "Null"
    Public Property IsSecondTaxIdNoted As String = "Null"
    Public Property PropertyDescription As String = "Null"
    Public Property DateAcquired As String = "Null"
    Public Property DateSold As String = "Null"
    Public Property AmtProceeds As String = "Null"
    Public Property AmtCost As String = "Null"
    Public Property AmtMarketDiscount As String = "Null"
    Public Property AmtWashSales As String = "Null"
    Public Property IsShortTerm As String = "Null"
    Public Property IsLongTerm As String = "Null"
    Public Property IsOrdinary As String = "Null"
    Public Property IsIrsReported As String = "Null"
    Public Property AmtFederalTax As String = "Null"
    Public Property IsNoncovered As String = "Null"
    Public Property IsGrossProceeds As String = "Null"
    Public Property IsNetProceeds As String = "Null"
    Public Property IsLossNotAllowed As String = "Null"
    Public Property AmtCurrentClosedContract As String = "Null"
    Public Property AmtPriorOpenContract As String = "Null"
    Public Property FORM8949Code As String = "Null"
    Public Property FORM8949CodeDescription As String = "Null"
    Public Property AmtCurrentOpenContract As String = "Null"
    Public Property AmtAggregateProfit As String = "Null"
    Public Property IsCollectibles As String = "Null"
    Public Property AmtBartering As String = "Null"
    Public Property State1 As String = "Null"
    Public Property State2 As String = "Null"
    Public Property StateIdNo1 As String = "Null"
    Public Property StateIdNo2 As String = "Null"
    Public Property StateTaxWithheld1 As String = "Null"
    Public Property StateTaxWithheld2 As String = "Null"

#End Region

#Region "Constructor"

    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)

    End Sub

#End Region

    ''' <summary>
    ''' Removes the stored row for this recipient and TransId. The confirmation box appears only
    ''' when the procedure reports at least one affected row, so deleting a missing row shows
    ''' nothing. On an exception the message is both shown and returned.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim params() As SqlParameter = New SqlParameter(3) {}

            params(0) = New SqlParameter("@FormTable", FormTableName)
            params(1) = New SqlParameter("@ClientId", TransId)
            params(2) = New SqlParameter("@RecipientId", RecipientId)

            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", params) > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-B", MyMsg.FlagType.MB_ICONINFORMATION, MyMsg.DefaultButton.MB_DEFBUTTON3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Clears DtFiler, then replaces it with the first table returned by GetFilerInfo and returns
    ''' that same table. On an exception the message is shown and the function returns Nothing.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim params() As SqlParameter = New SqlParameter(1) {}
            params(0) = New SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", params).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When no country matches, FirstOrDefault yields Nothing and calling ToString on it throws.
    ''' The catch then returns the code that was passed in, so the caller always gets some display
    ''' text.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
        Catch
            Return CountryCode
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored row for one recipient, filer and client id into DtTax, passing
    ''' FormTableName so the procedure reads the 1099-B table. As with the filer lookup, it returns
    ''' Nothing after showing an error.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim params() As SqlParameter = New SqlParameter(3) {}
            params(0) = New SqlParameter("@RecipientId", RecipientId)
            params(1) = New SqlParameter("@FilerId", FilerId)
            params(2) = New SqlParameter("@ClientId", Transaction)
            params(3) = New SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills DtTax as well, so its result replaces any tax data that a previous RetrieveTaxData
    ''' call left there. Copy that table first if both results are needed at once.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim params() As SqlParameter = New SqlParameter(2) {}
            params(0) = New SqlParameter("@FilerId", FilerId)
            params(1) = New SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves the current box values as one 1099-B row. It returns an empty dictionary on success,
    ''' or one entry keyed "Database Update Exception" holding the error text; failures show no
    ''' message box.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim dicResult As New Dictionary(Of String, String)
        Try
            '1. generate new transaction Id - max number of client_id in the irsform data 
            Dim new_TransId As String = (From form In _Context.IrsFormData1099b Where form.RecipientId = RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault
            ' With no earlier row the id starts at 1; otherwise it is the highest id plus one. For
            ' example, stored ids "9" and "10" sort "10" first because longer strings come first,
            ' giving "11". A non-numeric id makes Integer.Parse throw, which lands in the catch
            ' below.
            If String.IsNullOrWhiteSpace(new_TransId) Then
                new_TransId = 1
            Else
                new_TransId = Integer.Parse(new_TransId) + 1
            End If

            '1.1 'Fix for the CT-194, Reason: Duplicate record were being saved when there transactions with same CUSIP and amounts. Resolution: The below code forces an update on a blank transactions 
            Dim isEdit As Boolean = False
            ' A TransId left by a previous save or set by the caller overrides the computed id and
            ' sends @IsEdit as True, telling SaveForm1099B which existing row this is. The newly
            ' computed id is then unused.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isEdit = True
                new_TransId = TransId
            End If

            ' II. Save recipient data
            Dim params() As SqlParameter = New SqlParameter(43) {}
            params(1) = New SqlParameter("@AccountNumber", AccountNumber)
            params(2) = New SqlParameter("@CUSIP", CUSIP)
            params(3) = New SqlParameter("@IsFATCA", IsFATCA)
            params(4) = New SqlParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNoted)
            params(5) = New SqlParameter("@PropertyDescription", PropertyDescription)
            params(6) = New SqlParameter("@DateAcquired", DateAcquired)
            params(7) = New SqlParameter("@DateSold", DateSold)
            params(8) = New SqlParameter("@AmtProceeds", AmtProceeds)
            params(9) = New SqlParameter("@AmtCost", AmtCost)
            params(10) = New SqlParameter("@AmtMarketDiscount", AmtMarketDiscount)
            params(11) = New SqlParameter("@AmtWashSales", AmtWashSales)
            params(12) = New SqlParameter("@IsShortTerm", IsShortTerm)
            params(13) = New SqlParameter("@IsLongTerm", IsLongTerm)
            params(14) = New SqlParameter("@IsOrdinary", IsOrdinary)
            params(15) = New SqlParameter("@IsIrsReported", IsIrsReported)
            params(16) = New SqlParameter("@AmtFederalTax", AmtFederalTax)
            params(17) = New SqlParameter("@IsNoncovered", IsNoncovered)
            params(18) = New SqlParameter("@IsGrossProceeds", IsGrossProceeds)
            params(19) = New SqlParameter("@IsNetProceeds", IsNetProceeds)
            params(20) = New SqlParameter("@IsLossNotAllowed", IsLossNotAllowed)
            params(21) = New SqlParameter("@AmtCurrentClosedContract", AmtCurrentClosedContract)
            params(22) = New SqlParameter("@AmtPriorOpenContract", AmtPriorOpenContract)
            params(23) = New SqlParameter("@AmtCurrentOpenContract", AmtCurrentOpenContract)
            params(24) = New SqlParameter("@StateTaxWithheld2", StateTaxWithheld2)
            params(25) = New SqlParameter("@AmtAggregateProfit", AmtAggregateProfit)
            params(26) = New SqlParameter("@IsCollectibles", IsCollectibles)
            params(27) = New SqlParameter("@State1", State1)
            params(28) = New SqlParameter("@State2", State2)
            params(29) = New SqlParameter("@AmtBartering", AmtBartering)
            params(30) = New SqlParameter("@StateIdNo1", StateIdNo1)
            params(31) = New SqlParameter("@StateIdNo2", StateIdNo2)
            params(32) = New SqlParameter("@StateTaxWithheld1", StateTaxWithheld1)
            ' The @IsEFIle, @IsFinished and @IsPrinted values are fixed literals, not read from
            ' properties.
            params(33) = New SqlParameter("@IsEFIle", False)
            params(34) = New SqlParameter("@IsCorrected", IsCorrected)
            params(35) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
            params(36) = New SqlParameter("@IsFinished", "True")
            params(37) = New SqlParameter("@ClientId", new_TransId)
            params(38) = New SqlParameter("@RecipientId", RecipientId)
            params(39) = New SqlParameter("@IsVoid", IsVoid)
            params(40) = New SqlParameter("@IsPrinted", "False")
            params(41) = New SqlParameter("@FORM8949CodeDescription", FORM8949CodeDescription)
            'Fix for CT-195 : If FORM8949Code has extra spaces - it cannot be saved in the database
            params(42) = New SqlParameter("@FORM8949Code", Trim(FORM8949Code))
            params(43) = New SqlParameter("@IsEdit", isEdit)

            Dim rowsAffected As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099B", params)
            ' Storing the id only after a reported change makes a later save from this instance
            ' take the edit branch above rather than compute a new id.
            If rowsAffected > 0 Then TransId = new_TransId

            ' Voided saves stay quiet; only non-void saves that changed a row confirm with a
            ' message.
            If (rowsAffected > 0 AndAlso IsVoid = False) Then
                MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1099-B")
            End If

        Catch exp As Exception
            dicResult.Add("Database Update Exception", exp.Message)
        End Try

        Return dicResult
    End Function

    ''' <summary>
    ''' Hands callers of this form the second-state message text without changing it.
    ''' </summary>
    Public Function SecondStateDataMessage() As String
        Return SecondSateInfoMessage
    End Function
End Class
