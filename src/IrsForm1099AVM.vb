' A 1099-A form for one recipient is kept here as public properties, read from and written to the
' database through stored procedures. Filer, recipient and tax rows are loaded into the base
' class's DataTables. Saving goes through SaveForm1099a, and deleting goes through
' DeleteFormByRecipient. The TransId field ties these calls together: UpdateTaxData chooses or
' reuses it and stores it after a successful save, and Delete passes it as the client id. Errors
' are either shown in a message box, returned as text or collected in a dictionary, not rethrown.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Public Class IrsForm1099AVM
    Inherits _BaseIrsFormVM



#Region " My Variables and Objects "

    Private _CurrentRecipientVM As RecipientVM

    ' common sql string and query builder.
    Protected Property strSQL As New Text.StringBuilder

    ''' <summary>
    ''' Identifies the recipient whose form records are numbered, saved and deleted, so set it
    ''' before calling UpdateTaxData or Delete.
    ''' </summary>
    Public RecipientId As Integer
    ''' <summary>
    ''' When empty, UpdateTaxData inserts a record under a newly numbered id. When set, it edits the
    ''' record with that id.
    ''' </summary>
    Public TransId As String

    Public Property IsVoid As Boolean
    Public Property IsCorrected As Boolean

    Public Property AcquisitionDate As String
    Public Property AmtBalance As String
    Public Property AmtFairMarket As String
    Public Property IsLiabilities As Boolean
    Public Property Desc1 As String
    Public Property Desc2 As String
    Public Property Desc3 As String
    Public Property AccountNumber As String

    Private Property FormTableName As String = "IrsFormData1099a"


#End Region

#Region " Constructors "

    Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Returns the exception message on failure. Otherwise it reaches End Function without a
    ''' Return, so the String result is Nothing.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim msg As String
            '@FormTable varchar(50),
            '@ClientId varchar(50),
            '@RecipientId int
            Dim SqlPrms(3) As SqlClient.SqlParameter
            SqlPrms(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            SqlPrms(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            SqlPrms(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            Dim returnVal As Integer
            returnVal = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", SqlPrms)
            ' The confirmation box appears only when at least one row was affected. If no row
            ' matched, nothing is shown.
            If returnVal > 0 Then
                ' The return value is the # of records affected.(1) 
                ' If it's <= 0, then no record was deleted.
                msg = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(msg, "1099a", 64, 512, 0, 0, "", "", "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try

            ' Clears the previously loaded filer rows before DtFiler is replaced with the first
            ' result table.
            DtFiler.Clear()
            '@FilerId int
            Dim SqlPrms(1) As SqlClient.SqlParameter
            SqlPrms(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            Dim ds As DataSet
            ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", SqlPrms)

            DtFiler = ds.Tables(0)

            Return DtFiler
        Catch ex As Exception
            ' After the message box, the function ends without a Return, so callers get Nothing
            ' instead of a table.
            MsgBox(ex.Message)
        End Try

    End Function
    Public Function GetCountry(CountryCode As String) As String
        Try

            ' FirstOrDefault yields Nothing for an unknown code, and calling ToString on Nothing
            ' throws, so the catch returns the input itself. For example, an unmatched "XX"
            ' returns "XX".
            Dim country As String = (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault.ToString
            Return country

        Catch ex As Exception
            Return CountryCode
        End Try
    End Function
    Public Function RetrieveTaxData(ByRef RecipientId As Integer,
                                    ByRef FilerId As Integer,
                                    ByRef Transaction As String) As DataTable

        Try
            Dim SqlPrms(3) As SqlClient.SqlParameter
            SqlPrms(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            SqlPrms(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            SqlPrms(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            ' The Transaction argument is sent as @ClientId, the same value that UpdateTaxData and
            ' Delete use as the record id.
            SqlPrms(3) = New SqlClient.SqlParameter("@ClientId", Transaction)

            Dim ds As DataSet
            ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", SqlPrms)

            Me.DtTax = ds.Tables(0)

            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' DtTax is shared with RetrieveTaxData, so calling either method replaces the other's
            ' loaded rows.
            DtTax.Clear()
            '@FilerId int
            '@RecipientId int
            Dim SqlPrms(1) As SqlClient.SqlParameter
            SqlPrms(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            SqlPrms(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            Dim ds As DataSet
            ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", SqlPrms)

            DtTax = ds.Tables(0)

            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errLst As New Dictionary(Of String, String)

        ' #README:IMPORTANT
        ' Modified 10/2018 for additional recipients per form.
        ' The process is:
        ' 1. Get the maximum TransId from the form
        '    - if there is no TransId, then this is the first,
        '      i.e., 1.
        ' 2. Add 1 to that, this is the new Transaction Id.
        ' 3. Add the record with this TransId.
        ' By design, each new record gets 1 higher TransId.
        Dim IsEdit As Boolean = False

        Try
            Dim TransId As String
            ' ClientIds are parsed as integers and sorted highest first, with blanks counted as 0.
            ' For example, "1", "3" and "" give "3", so the new id becomes 4. A non-numeric id
            ' throws, and the catch below reports it in the returned dictionary.
            TransId = (From form In _Context.IrsFormData1099A
                       Where form.RecipientId = Me.RecipientId
                       Select form.ClientId).ToList().OrderByDescending(Function(c) If(String.IsNullOrWhiteSpace(c), 0, Integer.Parse(c))).FirstOrDefault

            If String.IsNullOrWhiteSpace(TransId) Then
                ' TransId is a String, so the integer is converted to "1" here and to text again
                ' on the increment.
                TransId = 1
            Else
                TransId = (Integer.Parse(TransId) + 1)
            End If

            ' An id already set on the object overrides the computed one, which turns the save
            ' into an edit of that record.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                IsEdit = True
                TransId = Me.TransId
            End If

            Dim SqlPrms(27) As SqlClient.SqlParameter
            SqlPrms(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            SqlPrms(2) = New SqlClient.SqlParameter("@AcquisitionDate", AcquisitionDate)
            SqlPrms(3) = New SqlClient.SqlParameter("@AmtBalance", AmtBalance)
            SqlPrms(4) = New SqlClient.SqlParameter("@AmtFairMarket", AmtFairMarket)
            SqlPrms(5) = New SqlClient.SqlParameter("@IsLiabilities", IsLiabilities)
            SqlPrms(6) = New SqlClient.SqlParameter("@Desc1", Desc1)
            SqlPrms(7) = New SqlClient.SqlParameter("@Desc2", Desc2)
            SqlPrms(8) = New SqlClient.SqlParameter("@Desc3", Desc3)

            '@IsVoid bit
            SqlPrms(18) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            ' The tax year comes from the shared base view model. The printed and e-file flags are
            ' reset to "False" on every save.
            SqlPrms(20) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
            SqlPrms(21) = New SqlClient.SqlParameter("@IsPrinted", "False")
            SqlPrms(22) = New SqlClient.SqlParameter("@ClientId", TransId)
            SqlPrms(23) = New SqlClient.SqlParameter("@IsEFIle", "False")
            SqlPrms(24) = New SqlClient.SqlParameter("@IsFinished", "True")
            SqlPrms(25) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            SqlPrms(0) = New SqlClient.SqlParameter("@AccountNumber", (AccountNumber))
            SqlPrms(26) = New SqlClient.SqlParameter("@IsEdit", IsEdit)

            Dim returnVal As Integer
            returnVal = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099a", SqlPrms)
            ' Keeping the id only after a row changed means the next save on this instance edits
            ' the same record instead of adding another.
            If returnVal > 0 Then Me.TransId = TransId

            ' The return value is the # of records affected >= 0.
            '   0 means no data was updated.
            If returnVal > 0 AndAlso Not IsVoid Then
                MsgBox("Tax form saved.", , "1099a")
            End If

        Catch ex As Exception
            ' An empty dictionary means no exception occurred. It does not prove a row was
            ' written, because returnVal 0 also returns it empty.
            errLst.Add("Database Update Exception", ex.Message)
        End Try

        Return errLst
    End Function
#End Region

End Class
