' Keeps the values of one 1099-Q form for a recipient and moves them to and from the database
' through stored procedures. Reads fill the shared DtFiler or DtTax tables and return them, while
' saves and deletes find the form by RecipientId and TransId, which is stored as ClientId. TransId
' ties the calls together: when it is empty, UpdateTaxData inserts under a new ClientId and then
' keeps that number, so later saves and Delete act on the same row. Most failures are shown in a
' message box and returned as Nothing or as the error text; UpdateTaxData returns them in a
' dictionary instead.
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Text
Imports LanraNix.TaxSoftware.Enums

Public Class IrsForm1099QVM
    Inherits LanraNix.TaxSoftware.ViewModel._BaseIrsFormVM

#Region "Globals"

#Region "Payees"

    Private _CurrentRecipientVM As RecipientVM

#End Region

    Protected Property strSQL As New StringBuilder

    Public Property RecipientId() As Integer
    ''' <summary>
    ''' Empty means the form is not stored yet, so UpdateTaxData inserts it; any other value makes
    ''' UpdateTaxData edit that row and makes Delete remove it.
    ''' </summary>
    Public Property TransId As String
    Private Property FormTableName() As String = "IrsFormData1099Q"

    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    ''' <summary>
    ''' Amounts are kept as strings and passed to the stored procedure as they are, with no parsing
    ''' here.
    ''' </summary>
    Public Property AmtGrossDistribution As String
    Public Property AmtEarnings As String
    Public Property AmtFair As String
    Public Property DistributionCode As String
    Public Property AmtBasis As String
    Public Property IsTrustee As String
    Public Property IsPrivate As String
    Public Property IsState As String
    Public Property IsCoverdell As String
    Public Property IsBeneficiary As String
    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer

#End Region

    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)

    End Sub

#Region "Methods"


    'Delete the exisitng form in thedatabase by clientid and formtable name 
    Public Overrides Function Delete() As String
        ' Returns the exception message on failure; on success control reaches End Function, so
        ' the String result is Nothing.
        Try
            Dim i As Integer = 0
            Dim sqlParameters(3) As SqlClient.SqlParameter
            sqlParameters(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            sqlParameters(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            sqlParameters(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            i = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", sqlParameters)
            ' ExecuteNonQuery gives the number of affected rows, so the confirmation appears only
            ' when a stored form was actually removed.
            If (i > 0) Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-Q", MyMsg.FlagType.cOKOnly + MyMsg.FlagType.cCritical, MyMsg.DefaultButton.cDefautCancelFirst, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
#Region "Payer Methods"


    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clear empties the table object a previous call returned, because callers receive
            ' DtFiler itself rather than a copy.
            DtFiler.Clear()
            Dim sqlParameters(1) As SqlClient.SqlParameter
            sqlParameters(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", sqlParameters).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function GetCountry(ByVal CountryCode As String) As String
        Try

            ' When no country has this code, FirstOrDefault yields Nothing and ToString throws, so
            ' the Catch returns the code itself; for example, a code missing from lkupCountries
            ' comes back unchanged.
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString()

        Catch
            Return CountryCode
        End Try
    End Function

    'Retrieving all form details by recipientId 
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            ' RetrieveTaxData and RetrieveRecipientData both hand out DtTax, so this Clear also
            ' empties a table that either method returned earlier.
            DtTax.Clear()
            Dim sqlParameters(3) As SqlClient.SqlParameter
            sqlParameters(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            sqlParameters(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            sqlParameters(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            sqlParameters(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", sqlParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Recipient Methods"

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable

        Try
            DtTax.Clear()
            Dim sqlParameters(2) As SqlClient.SqlParameter
            sqlParameters(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            sqlParameters(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            ' Only the first result table is kept, and it replaces DtTax for later callers.
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", sqlParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Update for 1099-Q"

    'Save the particular form details
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)()

        Try
            ' The next transaction number is the recipient's highest stored ClientId plus one. For
            ' example, stored "4" gives "5", and no stored form gives "1".
            Dim transactionId As String = _Context.IrsFormData1099Q.Where(Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()

            If (String.IsNullOrWhiteSpace(transactionId)) Then
                ' The Integer 1 is converted to the String "1" on assignment.
                transactionId = 1
            Else
                ' A ClientId that is not a whole number makes Integer.Parse throw, and the error
                ' ends up in the returned dictionary.
                transactionId = Integer.Parse(transactionId) + 1
            End If

            Dim isEdit As Boolean = False
            ' In edit mode the number computed above is discarded and the form keeps its existing
            ' TransId.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isEdit = True
                transactionId = TransId
            End If

            Dim sqlParameters(33) As SqlClient.SqlParameter


            sqlParameters(1) = New SqlClient.SqlParameter("@AccountNumber", AccountNumber)
            sqlParameters(2) = New SqlClient.SqlParameter("@AmtGrossDistribution", AmtGrossDistribution)
            sqlParameters(3) = New SqlClient.SqlParameter("@AmtEarnings", AmtEarnings)
            sqlParameters(4) = New SqlClient.SqlParameter("@AmtBasis", AmtBasis)
            sqlParameters(5) = New SqlClient.SqlParameter("@IsTrustee", IsTrustee)
            sqlParameters(6) = New SqlClient.SqlParameter("@IsPrivate", IsPrivate)
            sqlParameters(7) = New SqlClient.SqlParameter("@IsState", IsState)
            sqlParameters(8) = New SqlClient.SqlParameter("@IsCoverdell", IsCoverdell)
            sqlParameters(9) = New SqlClient.SqlParameter("@AmtFair", AmtFair)
            sqlParameters(10) = New SqlClient.SqlParameter("@DistributionCode", DistributionCode)
            sqlParameters(11) = New SqlClient.SqlParameter("@IsBeneficiary", IsBeneficiary)

            sqlParameters(22) = New SqlClient.SqlParameter("@IsEFIle", False)
            sqlParameters(23) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            sqlParameters(24) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)

            ' Every save stores IsFinished as "True" and IsPrinted as "False", whatever the
            ' IsFinished property holds.
            sqlParameters(25) = New SqlClient.SqlParameter("@IsFinished", "True")
            sqlParameters(26) = New SqlClient.SqlParameter("@ClientId", transactionId)
            sqlParameters(27) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            sqlParameters(28) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            sqlParameters(29) = New SqlClient.SqlParameter("@IsPrinted", "False")
            sqlParameters(30) = New SqlClient.SqlParameter("@IsEdit", isEdit)

            Dim i As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099Q", sqlParameters)
            ' TransId is set only after rows were written, so the next call edits this row instead
            ' of inserting another one.
            If i > 0 Then TransId = transactionId
            ' Saving a voided form shows no confirmation message.
            If i > 0 AndAlso Not IsVoid Then
                MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, Title:="1099-Q")
            End If
        Catch ex As Exception
            ' Only one exception can be caught per call, so this key is added at most once.
            dict.Add("Database Update Exception", ex.Message)
        End Try
        ' An empty dictionary means the save raised no exception.
        Return dict
    End Function

#End Region

#End Region

End Class
