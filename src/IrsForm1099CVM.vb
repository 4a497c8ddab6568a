' Loads, saves and deletes one 1099-C tax form for a recipient through stored procedures, holding
' the form's boxes as string and flag properties that the caller fills in. TransId ties the calls
' together. When it is empty, the next UpdateTaxData saves under a newly numbered ClientId. When
' it is set, the save is flagged as an edit, and it names the form that Delete removes. A
' successful save writes the ClientId it used back into TransId. RetrieveTaxData and
' RetrieveRecipientData both replace the shared DtTax table, so the later call's result overwrites
' the earlier one.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Linq.Expressions
Imports System.Text

Public Class IrsForm1099CVM : Inherits _BaseIrsFormVM
    Protected Property strSQL As New StringBuilder

    Private _CurrentRecipientVM As RecipientVM

    Public Property RecipientId As Integer
    Public Property TransId As String


    Private Property FormTableName As String = "IrsFormData1099c"
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean

    Public Property AccountNumber As String
    Public Property EventDate As String
    Public Property AmtDebt As String
    Public Property AmtInterest As String
    Public Property Description1 As String
    Public Property Description2 As String
    Public Property IsLiable As String
    Public Property EventCode As String
    Public Property AmtFairMarket As String

    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

    ''' <summary>
    ''' Removes the form matching TransId and RecipientId. A confirmation box appears only when the
    ''' procedure reports affected rows. On success the function ends without a Return and so yields
    ''' Nothing; a failure shows the exception message and also returns it.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sp(3) As SqlClient.SqlParameter
            sp(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            sp(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            sp(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            Dim retval As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure,
                                                    "DeleteFormByRecipient", sp)
            If retval > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-C", MyMsg.FlagType.Information,
                                                  MyMsg.DefaultButton.Button3, 0, 0, "", "", "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clears the old rows, then replaces DtFiler with the first table of the GetFilerInfo
            ' result; on an exception the message is shown and the function returns Nothing.
            DtFiler.Clear()

            Dim sp(1) As SqlClient.SqlParameter

            sp(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                                                "GetFilerInfo", sp).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function GetCountry(CountryCode As String) As String
        Try
            ' FirstOrDefault yields Nothing when no code matches, and calling ToString on it
            ' throws, so the catch returns the code itself; the same fallback covers a failed
            ' query.
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            ' Transaction goes in as @ClientId along with FormTableName; as with
            ' RetrievePayerData, a failed call shows the message and returns Nothing.
            DtTax.Clear()

            Dim sp(3) As SqlClient.SqlParameter
            sp(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            sp(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            sp(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            sp(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                                                "RetrieveTaxData", sp).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' Writes into DtTax too, replacing whatever RetrieveTaxData last loaded.
            DtTax.Clear()

            Dim sp(2) As SqlClient.SqlParameter
            sp(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            sp(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                                                "GetRecipientByFilerAndRecipient", sp).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves the bound field values through SaveForm1099C and returns a dictionary that stays empty
    ''' unless an exception occurs, in which case it holds one entry with the message.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        Dim dic As New Dictionary(Of String, String)

        Try
            ' Ordering by length and then by text sorts digit-only ClientIds numerically: "10"
            ' outranks "9" because it is longer, though "9" is greater as text.
            Dim ClientId As String = (From form In _Context.IrsFormData1099c
                                      Where form.RecipientId = Me.RecipientId
                                      Order By form.ClientId.Length Descending, form.ClientId Descending
                                      Take 1
                                      Select LastClientId = form.ClientId).FirstOrDefault

            ' The new ClientId is one more than the top stored ClientId for this recipient. For
            ' example, "4" gives "5", and no stored form gives 1.
            If String.IsNullOrWhiteSpace(ClientId) Then
                ' The integer 1 is converted implicitly to the string "1".
                ClientId = 1
            Else
                ' A stored ClientId that is not an integer makes Parse throw, and the message
                ' lands in the returned dictionary.
                ClientId = CStr(Integer.Parse(ClientId) + 1)
            End If

            Dim IsEdit As Boolean = False
            ' A set TransId overrides the computed number, so an edit keeps the form's existing
            ' ClientId and the call carries @IsEdit as True.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                IsEdit = True
                ClientId = Me.TransId
            End If

            Dim sp(34) As SqlClient.SqlParameter
            sp(1) = New SqlClient.SqlParameter("@AccountNumber", Me.AccountNumber)
            sp(2) = New SqlClient.SqlParameter("@EventDate", Me.EventDate)
            sp(3) = New SqlClient.SqlParameter("@AmtDebt", Me.AmtDebt)
            sp(4) = New SqlClient.SqlParameter("@AmtInterest", Me.AmtInterest)
            sp(5) = New SqlClient.SqlParameter("@Description1", Me.Description1)
            sp(6) = New SqlClient.SqlParameter("@Description2", Me.Description2)
            sp(7) = New SqlClient.SqlParameter("@IsLiable", Me.IsLiable)
            sp(8) = New SqlClient.SqlParameter("@EventCode", Me.EventCode)
            sp(9) = New SqlClient.SqlParameter("@AmtFairMarket", Me.AmtFairMarket)
            ' The e-file flag, like the printed flag below, always goes in as "False".
            sp(10) = New SqlClient.SqlParameter("@IsEFIle", "False")
            sp(11) = New SqlClient.SqlParameter("@IsCorrected", Me.IsCorrected)
            sp(12) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            ' Sent as "True" whatever the IsFinished property holds.
            sp(13) = New SqlClient.SqlParameter("@IsFinished", "True")

            sp(14) = New SqlClient.SqlParameter("@ClientId", ClientId)
            sp(15) = New SqlClient.SqlParameter("@RecipientId", Me.RecipientId)

            sp(16) = New SqlClient.SqlParameter("@IsVoid", Me.IsVoid)
            sp(17) = New SqlClient.SqlParameter("@IsPrinted", "False")
            ' Index 34 is the last slot of the 35-element array; slots 0 and 18 to 33 stay
            ' Nothing.
            sp(34) = New SqlClient.SqlParameter("@IsEdit", IsEdit)

            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099C", sp) > 0 Then
                ' Storing the used ClientId makes a later save on this instance an edit of the
                ' same form and lets Delete target it.
                TransId = ClientId
                ' Voided saves skip the confirmation box.
                If Not IsVoid Then
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1099-C")
                End If
            End If
        Catch ex As Exception
            dic.Add("Database Update Exception", ex.Message)
        End Try

        Return dic
    End Function

End Class
