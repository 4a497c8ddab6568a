' Holds the fields of one 1099-PATR form for a single recipient and moves them to and from the
' database through stored procedures. RetrieveTaxData and RetrieveRecipientData fill the shared
' DtTax table, and RetrievePayerData fills DtFiler. UpdateTaxData inserts or edits the form, keyed
' by RecipientId and a per-recipient ClientId. After a first save it keeps that ClientId in
' TransId, so a later save by the same instance edits the row instead of adding another, and
' Delete uses the same pair.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports System.Text
Imports System.Data.SqlClient
Imports LanraNix.Utilities
Public Class IrsForm1099PATRVM : Inherits _BaseIrsFormVM
   Private _CurrentRecipientVM As RecipientVM
   Protected Property strSQL As StringBuilder = New StringBuilder()
   Public Property RecipientId As Integer
   Public Property TransId As String
   Private Property FormTableName As String = "IrsFormData1099PATR"
   ' Properties for 1099-PATR FORM
   Public Property IsVoid As Boolean
   Public Property IsFinished As Boolean
   Public Property IsCorrected As Boolean

   Public Property AccountNumber As String
   Public Property IsSecondTaxIdNotice As Boolean
   ''' <summary>
   ''' The amount fields are strings and go to the save procedure exactly as entered.
   ''' </summary>
   Public Property AmtPatronage As String
   Public Property AmtNonPatronage As String
   Public Property AmtPerUnit As String
   Public Property AmtFederalTax As String
   Public Property AmtRedemption As String
   Public Property AmtDomestic As String
   Public Property AmtInvestment As String
   Public Property AmtWorkCredit As String
   Public Property AmtAdjustment As String
   Public Property AmtOtherCredits As String
   Public Property OtherCredits As String
   Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
      MyBase.New(CurrentRecipientVM)
   End Sub
   Public Overrides Function Delete() As String
      Try
         Dim sqlParameters(3) As SqlParameter
         sqlParameters(0) = New SqlParameter("@FormTable", FormTableName)
         sqlParameters(1) = New SqlParameter("@ClientId", TransId)
         sqlParameters(2) = New SqlParameter("@RecipientId", RecipientId)
         ' The row is found by the recipient and this instance's TransId, so TransId must already
         ' be set, as it is after a save.
         Dim nRows As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", sqlParameters)
         If nRows > 0 Then
            ' The confirmation appears only when a row was actually removed, and its result is
            ' kept in StringUtil.RetVar.
            LanraNix.Utilities.StringUtil.RetVar = LanraNix.Utilities.MyMsg.xMsgBox("Tax form deleted.", "1099-PATR", Utilities.MyMsg.FlagType.MB_ICONINFORMATION, Utilities.MyMsg.DefaultButton.MB_DEFBUTTON3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
         End If
      Catch ex As Exception
         MsgBox(ex.Message)
         ' On failure the message is shown and also returned to the caller.
         Return ex.Message
      End Try
   End Function

   Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
      Try
         ' Rows of the previously held table are cleared before it is replaced by the first table
         ' the procedure returns; on an exception the function returns Nothing.
         DtFiler.Clear()
         Dim sqlParameters(1) As SqlParameter
         sqlParameters(0) = New SqlParameter("@FilerId", filerId)
         DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", sqlParameters).Tables(0)
         Return DtFiler
      Catch ex As Exception
         MsgBox(ex.Message)
      End Try
   End Function
   Public Function GetCountry(CountryCode As String) As String
      Try
         Dim country As String
         ' When no country has the code, FirstOrDefault yields Nothing, ToString throws, and the
         ' catch below returns the code unchanged.
         country = (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault.ToString
         Return country
      Catch ex As Exception
         Return CountryCode
      End Try

   End Function

   Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
      Try
         ' Clearing DtTax empties the table handed out by the last RetrieveTaxData or
         ' RetrieveRecipientData call, since both share this field.
         DtTax.Clear()
         Dim sqlParameters(3) As SqlParameter
         sqlParameters(0) = New SqlParameter("@RecipientId", RecipientId)
         sqlParameters(1) = New SqlParameter("@FilerId", FilerId)
         sqlParameters(2) = New SqlParameter("@ClientId", Transaction)
         sqlParameters(3) = New SqlParameter("@FormTable", FormTableName)
         DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", sqlParameters).Tables(0)
         Return DtTax
      Catch ex As Exception
         MsgBox(ex.Message)
      End Try
   End Function
   Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' This reuses DtTax, so a table kept from an earlier RetrieveTaxData call loses its
            ' rows here.
            DtTax.Clear()
            Dim sqlParameters(2) As SqlParameter
            sqlParameters(0) = New SqlParameter("@FilerId", FilerId)
            sqlParameters(1) = New SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", sqlParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
   Public Function UpdateTaxData() As Dictionary(Of String, String)
      Dim errors As New Dictionary(Of String, String)
      Try
         ' The next ClientId is this recipient's top ClientId in IrsFormData1099PATR plus one. For
         ' example, "4" gives 5, and with none found it starts at 1.
         Dim TransId As String = (From form In _Context.IrsFormData1099PATR Where form.RecipientId = Me.RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault()
         If String.IsNullOrWhiteSpace(TransId) Then
            TransId = 1
         Else
            ' A ClientId that is not numeric makes Parse throw, and the failure is reported
            ' through the returned dictionary.
            TransId = Integer.Parse(TransId) + 1
         End If
         Dim blIsUpdate As Boolean = False
         'save or update CURRENT FORM
         If Not String.IsNullOrWhiteSpace(Me.TransId) Then
            blIsUpdate = True
            TransId = Me.TransId
         End If
         Dim sqlParameters(33) As SqlParameter
         sqlParameters(1) = New SqlParameter("@AccountNumber", AccountNumber)
         sqlParameters(3) = New SqlParameter("@IsSecondTaxIdNoticed", IsSecondTaxIdNotice)
         sqlParameters(4) = New SqlParameter("@AmtPatronage", AmtPatronage)
         sqlParameters(5) = New SqlParameter("@AmtNonPatronage", AmtNonPatronage)
         sqlParameters(6) = New SqlParameter("@AmtPerUnit", AmtPerUnit)
         sqlParameters(7) = New SqlParameter("@AmtFederalTax", AmtFederalTax)
         sqlParameters(8) = New SqlParameter("@AmtRedemption", AmtRedemption)
         sqlParameters(9) = New SqlParameter("@AmtDomestic", AmtDomestic)
         sqlParameters(10) = New SqlParameter("@AmtInvestment", AmtInvestment)
         sqlParameters(11) = New SqlParameter("@AmtWorkCredit", AmtWorkCredit)
         sqlParameters(12) = New SqlParameter("@AmtAdjustment", AmtAdjustment)
         sqlParameters(13) = New SqlParameter("@AmtOtherCredits", AmtOtherCredits)
         sqlParameters(14) = New SqlParameter("@OtherCredits", OtherCredits)

         ' Each save marks the form as finished, not e-filed and not printed, whatever the
         ' instance's own IsFinished holds.
         sqlParameters(25) = New SqlParameter("@IsEFIle", False)
         sqlParameters(26) = New SqlParameter("@IsCorrected", IsCorrected)
         sqlParameters(27) = New SqlParameter("@TaxYear", SoftwareTaxYear)
         sqlParameters(28) = New SqlParameter("@IsFinished", "True")
         sqlParameters(29) = New SqlParameter("@ClientId", TransId)
         sqlParameters(30) = New SqlParameter("@RecipientId", RecipientId)
         sqlParameters(31) = New SqlParameter("@IsVoid", IsVoid)
         sqlParameters(32) = New SqlParameter("@IsPrinted", "False")
         sqlParameters(33) = New SqlParameter("@IsEdit", blIsUpdate)
         Dim nRows As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099PATR", sqlParameters)
         If nRows > 0 Then
            ' Keeping the ClientId makes the next save by this instance an edit of the same row.
            Me.TransId = TransId
            ' A voided form is saved without the confirmation message.
            If Not IsVoid Then MsgBox("Tax form saved.", , "1099-PATR")
         End If
      Catch ex As Exception
         ' The dictionary stays empty on success; a failure adds a single entry under a fixed key,
         ' with no message box.
         errors.Add("Database Update Exception", ex.Message)
      End Try
      Return errors
   End Function

End Class
