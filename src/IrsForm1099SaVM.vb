' Holds one recipient's 1099-SA form values and moves them to and from the database through stored
' procedures. It loads filer, recipient and form rows into the base class tables DtFiler and
' DtTax, saves through SaveForm1099SA and deletes through DeleteFormByRecipient. RecipientId and
' TransId together identify the stored form. TransId is empty until the first successful save and
' is set afterwards, so later saves on the same object run as edits. Most failures show a message
' box, but UpdateTaxData returns its error in a dictionary.
Imports LanraNix.Utilities

Public Class IrsForm1099SaVM
    Inherits _BaseIrsFormVM

#Region " Properties "

    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As New Text.StringBuilder

#Region " Table Properties"
    Public Property RecipientId As Integer
    ''' <summary>
    ''' Holds the form's ClientId as text. When it is non-empty, UpdateTaxData edits that record
    ''' instead of creating a new one.
    ''' </summary>
    Public Property TransId As String
    Private Property FormTableName As String = "IrsFormData1099SA"

#End Region


    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean


#End Region

#Region " 1099SA properties"
    Public Property AccountNumber As String
    ''' <summary>
    ''' The amounts are kept as text. They start as the literal "Null" and go to SaveForm1099SA
    ''' unchanged.
    ''' </summary>
    Public Property AmtGrossDistribution As String = "Null"
    Public Property AmtEarnings As String = "Null"
    Public Property DistributionCode As String
    Public Property AmtFairMaket As String = "Null"
    Public Property IsHSA As Boolean
    Public Property IsArcherHSA As Boolean
    Public Property IsMaHSA As Boolean
#End Region

#Region " Constructors"
    Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub
#End Region

#Region " Database"
    Public Overrides Function Delete() As String
        Try
            Dim msg As String
            Dim Params(3) As SqlClient.SqlParameter
            Params(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            Params(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            Params(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            ' The confirmation appears only when the procedure reports at least one affected row.
            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", Params) > 0 Then
                msg = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(msg, "1099-SA", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim Params(1) As SqlClient.SqlParameter
            Params(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", Params).Tables(0)

            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            ' When no country matches, FirstOrDefault gives Nothing and ToString throws. The catch
            ' then returns the code unchanged.
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim Params(3) As SqlClient.SqlParameter
            Params(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            Params(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            Params(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            Params(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            ' The lookup is keyed by recipient, filer, ClientId and form table, and the result
            ' replaces the table held in DtTax.
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", Params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' This method writes into DtTax, the same table RetrieveTaxData fills. Calling it
            ' replaces any tax rows loaded earlier.
            DtTax.Clear()
            Dim Params(2) As SqlClient.SqlParameter
            Params(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            Params(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", Params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim RetVal As New Dictionary(Of String, String)
        Try
            ' The new ClientId is one more than this recipient's highest stored ClientId, so "3" gives
            ' 4. A recipient with no saved form starts at 1.
            Dim CurrentFormRecord = (From form In _Context.IrsFormData1099Sa Where form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault
            If String.IsNullOrWhiteSpace(CurrentFormRecord) Then
                ' The number is stored back into the text variable as "1".
                CurrentFormRecord = 1
            Else
                CurrentFormRecord = Integer.Parse(CurrentFormRecord) + 1
            End If
            Dim IsEdit As Boolean = False
            ' A non-empty TransId means an existing form is open. Its ClientId replaces the
            ' computed one, and @IsEdit is sent as True.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsEdit = True
                CurrentFormRecord = TransId
            End If
            Dim Params(22) As SqlClient.SqlParameter
            Params(0) = New SqlClient.SqlParameter("@AccountNumber", AccountNumber)
            Params(1) = New SqlClient.SqlParameter("@AmtGrossDistribution", AmtGrossDistribution)
            Params(2) = New SqlClient.SqlParameter("@AmtEarnings", AmtEarnings)
            Params(3) = New SqlClient.SqlParameter("@DistributionCode", DistributionCode)
            Params(4) = New SqlClient.SqlParameter("@AmtFairMaket", AmtFairMaket)
            Params(5) = New SqlClient.SqlParameter("@IsHSA", IsHSA)
            Params(6) = New SqlClient.SqlParameter("@IsArcherHSA", IsArcherHSA)
            Params(7) = New SqlClient.SqlParameter("@IsMaHSA", IsMaHSA)
            Params(8) = New SqlClient.SqlParameter("@IsEFIle", False)
            Params(9) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            Params(10) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)

            ' IsFinished and IsPrinted go as fixed text and IsEFIle as False. The matching
            ' properties are not read here.
            Params(11) = New SqlClient.SqlParameter("@IsFinished", "True")
            Params(12) = New SqlClient.SqlParameter("@ClientId", CurrentFormRecord)
            Params(13) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            Params(14) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            Params(15) = New SqlClient.SqlParameter("@IsPrinted", "False")
            Params(16) = New SqlClient.SqlParameter("@IsEdit", IsEdit)

            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099SA", Params) > 0 Then
                ' TransId changes only after a save that affects rows. A second save on this
                ' object then reuses the same ClientId as an edit.
                TransId = CurrentFormRecord
                Dim Msg As String
                ' Voided forms save without a confirmation message.
                If Not IsVoid Then
                    Msg = "Tax form saved."
                    MsgBox(Msg, vbOKOnly, "1099-SA")
                End If
            End If

        Catch ex As Exception
            ' Errors are returned under a single key rather than shown. An empty dictionary means
            ' no exception was raised.
            RetVal.Add("Database Update Exception", ex.Message)
        End Try
        Return RetVal
    End Function
#End Region

End Class
