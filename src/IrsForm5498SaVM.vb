' Holds the box values of one 5498-SA form for a recipient and moves them to and from the database
' through stored procedures. Callers set RecipientId, TransId and the box properties, then call
' UpdateTaxData to insert or edit the form, or Delete to remove the record found by those same
' ids. The retrieve functions load filer, recipient and saved form rows into DataTables; the filer
' and form reads reuse the shared DtFiler and DtTax tables. Delete and the retrieve functions show
' failures in a message box, while the save collects them in a returned dictionary.
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Public Class IrsForm5498SaVM
    Inherits _BaseIrsFormVM

#Region "Variables and Properies"
    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As System.Text.StringBuilder = New System.Text.StringBuilder
    Public Property RecipientId As Integer
    ''' <summary>
    ''' Client id of the saved form. A nonblank value makes UpdateTaxData edit that record instead
    ''' of numbering a new one, and Delete uses it with RecipientId to find the row.
    ''' </summary>
    Public Property TransId As String

    Private Property FormTableName As String = "IrsFormData5498SA"

    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String

    ''' <summary>
    ''' Amounts are kept as text and start as the word Null until set; UpdateTaxData sends them
    ''' unchanged.
    ''' </summary>
    Public Property AmtTotalContributions As String = "Null"
    Public Property AmtContributionCurrentYear As String = "Null"
    Public Property AmtContributionNextYear As String = "Null"
    Public Property AmtRollover As String = "Null"
    Public Property AmtFairMarket As String = "Null"

    Public Property IsHSA As Boolean
    Public Property IsArcherHSA As Boolean
    Public Property IsMaHSA As Boolean
    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer

#End Region
    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)


    End Sub

#Region "Database Interactions"
    Public Overrides Function Delete() As String
        Try
            Dim params(3) As SqlClient.SqlParameter

            params(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            params(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            params(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            ' intCnt is the affected row count, so the confirmation appears only when at least one
            ' row was removed.
            Dim intCnt As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", params)
            If intCnt > 0 Then
                Dim strMsg = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(strMsg, "5498-SA", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            ' On failure the message is both shown and returned to the caller.
            Return ex.Message
        End Try
    End Function
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            'retrieve data from database table
            DtFiler.Clear()
            Dim params(1) As SqlClient.SqlParameter


            params(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            ' DtFiler is cleared and then replaced by the first table the procedure returns.
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", params).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try

            ' FirstOrDefault yields Nothing when no lookup row has this code. ToString then
            ' throws, and the catch returns the code itself, so an unknown code comes back
            ' unchanged.
            Dim strName As String = _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault()

            Return strName.ToString
        Catch ex As Exception

            Return CountryCode
        End Try
    End Function
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            'retrieve data from database table
            DtTax.Clear()
            Dim params(3) As SqlClient.SqlParameter
            params(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            params(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            params(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            params(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)

            ' Same clear-then-replace pattern as the filer read, keyed by recipient, filer, client
            ' id and form table.
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            'retrieve data from database table
            Dim params(2) As SqlClient.SqlParameter
            params(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            params(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            ' Returns the first result table directly without keeping it in a field.
            Return DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", params).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

#End Region

#Region "Save to DB"
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        Dim errors As New Dictionary(Of String, String)

        ' Ordering by length and then by text gives numeric order for plain digit ids. With 9 and
        ' 10 stored, 10 sorts first and the next id becomes 11, where text order alone would pick
        ' 9.
        Dim mTransId As String = _Context.IrsFormData5498Sa.Where(Function(form) form.RecipientId = Me.RecipientId) _
                                   .OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()
        ' A recipient with no saved 5498-SA starts at 1, and the number is stored as text in
        ' mTransId.
        If String.IsNullOrWhiteSpace(mTransId) Then
            mTransId = 1
        Else
            mTransId = (Integer.Parse(mTransId) + 1)
        End If

        Dim isEdit As Boolean = False

        Try
            ' A TransId that is already set means an existing form, so its id replaces the
            ' computed one and the procedure is told to edit.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isEdit = True
                mTransId = TransId
            End If


            Dim params(17) As SqlClient.SqlParameter


            params(0) = New SqlClient.SqlParameter("@AccountNumber", AccountNumber)
            params(1) = New SqlClient.SqlParameter("@AmtTotalContributions", AmtTotalContributions)
            params(2) = New SqlClient.SqlParameter("@AmtContributionCurrentYear", AmtContributionCurrentYear)
            params(3) = New SqlClient.SqlParameter("@AmtContributionNextYear", AmtContributionNextYear)
            params(4) = New SqlClient.SqlParameter("@AmtRollover", AmtRollover)
            ' The fair market value takes the last slot although it is set among the amounts; all
            ' 18 slots are filled.
            params(17) = New SqlClient.SqlParameter("@AmtFairMarket", AmtFairMarket)

            params(5) = New SqlClient.SqlParameter("@IsHSA", IsHSA)
            params(6) = New SqlClient.SqlParameter("@IsArcherMSA", IsArcherHSA)
            params(7) = New SqlClient.SqlParameter("@IsMaMSA", IsMaHSA)

            ' The save always marks the form as finished, not e-filed and not printed.
            params(8) = New SqlClient.SqlParameter("@IsEFIle", False)

            params(9) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            params(10) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            params(11) = New SqlClient.SqlParameter("@IsFinished", "True")
            params(12) = New SqlClient.SqlParameter("@ClientId", mTransId)
            params(13) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            params(14) = New SqlClient.SqlParameter("@IsVoid", Me.IsVoid)
            params(15) = New SqlClient.SqlParameter("@IsPrinted", "False")
            params(16) = New SqlClient.SqlParameter("@IsEdit", isEdit)

            Dim rowcount = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm5498SA", params)

            ' Voided forms are saved without a message; others show a confirmation only when the
            ' procedure reports affected rows.
            If rowcount > 0 AndAlso Me.IsVoid = False Then
                MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "5498-SA")
            End If

        Catch ex As Exception
            ' Failures are collected under one key rather than shown, so an empty dictionary means
            ' the save raised no exception inside this block.
            errors.Add("Database Update Exception", ex.Message)
        End Try

        Return errors
    End Function
#End Region
End Class
