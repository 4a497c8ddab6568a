' Backs a 1098-T tuition statement form. It keeps each box value as a string that defaults to
' "Null", loads filer, recipient and saved form rows through stored procedures, and writes the
' form back through SaveForm1098T. The table name set in the constructor is sent as @FormTable to
' the shared RetrieveTaxData and DeleteFormByRecipient procedures, so one set of procedures can
' serve several form tables. TransId and RecipientId must be set before Delete and UpdateTaxData
' are called, because both identify the form by that pair. A non-empty TransId also makes a save
' count as an edit rather than a new form.
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Data.SqlClient

Public Class IrsForm1098TVM
    Inherits _BaseIrsFormVM


    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As System.Text.StringBuilder
    Public Property IsCorrected As Boolean
    Private Property FormTableName As String
    Public Property RecipientId As Integer
    Public Property TransId As String

#Region "1098 T Variables"
    ''' <summary>
    ''' These values go unchanged into SaveForm1098T parameters, so an untouched box is sent as the
    ''' text "Null" rather than a database null.
    ''' </summary>
    Public Property AmtQualifiledReceived As String = "Null"
    Public Property AmtAmountsBilled As String = "Null"
    Public Property AmtAdjustmentsYear As String = "Null"
    Public Property AmtScholarships As String = "Null"
    Public Property AmtInsrefund As String = "Null"
    Public Property AmtAdjustCsholarships As String = "Null"
    Public Property IsVoid As String = "Null"
    Public Property IsMethod As String = "Null"
    Public Property IsGraduate As String = "Null"
    Public Property IsBegininJanuary As String = "Null"
    Public Property IsHalfTime As String = "Null"
    Public Property AccountNumber As String = "Null"
    Public Property isSolicitedTIN As String = "Null"

#End Region
    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
        strSQL = New System.Text.StringBuilder
        ' This is the @FormTable value for Delete and RetrieveTaxData. It must match the table the
        ' LINQ query in UpdateTaxData reads.
        FormTableName = "IrsFormData1098t"
    End Sub

#Region "Form Methods"

    Public Function GetCountry(CountryCode As String) As String
        Try
            ' When no country has the code, FirstOrDefault gives Nothing and ToString throws. The
            ' catch then returns the code itself, so an unmatched "XX" yields "XX".
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault().ToString()

        Catch ex As Exception
            Return CountryCode
        End Try

    End Function

    Public Overrides Function Delete() As String
        Try
            Dim myparams(3) As SqlClient.SqlParameter
            myparams(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            ' TransId is sent as @ClientId. Together with RecipientId it picks the form to delete.
            myparams(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            myparams(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            Dim i = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", myparams)
            If i > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1098-T", MyMsg.FlagType.mbInformation, MyMsg.DefaultButton.mbDefaultButton3)
                Return "1"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' This returns "1" only when a row was deleted, and "0" when nothing matched or an
        ' error was shown.
        Return "0"

    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' The previous filer rows are cleared before the table is replaced with the first
            ' result table. If an error occurs, a message box is shown and the function returns
            ' Nothing.
            DtFiler.Clear()

            Dim myparams1(1) As SqlClient.SqlParameter
            myparams1(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", myparams1).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The ByRef arguments are only read here, never changed. An error shows a message box, and the
    ''' function then returns Nothing.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()

            Dim parms(2) As SqlClient.SqlParameter
            parms(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            parms(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", parms).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            ' A fresh table is built here instead of clearing DtTax. Then only the first result
            ' table of RetrieveTaxData is kept.
            DtTax = New DataTable()

            Dim parms(3) As SqlClient.SqlParameter
            parms(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            parms(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            parms(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            parms(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", parms).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errMessage As New Dictionary(Of String, String)
        ' ClientId is a string, so sorting by length first and then by text finds the numeric
        ' maximum. For example, with "2", "9" and "10", the length sort puts "10" first, and the
        ' next id becomes 11. This local TransId hides the property, which is reached only as
        ' Me.TransId.
        Dim TransId As String = (From form In _Context.IrsFormData1098t
                                 Where form.RecipientId = Me.RecipientId
                                 Order By form.ClientId.Length Descending, form.ClientId Descending
                                 Take 1 Select form.ClientId).FirstOrDefault()
        If (String.IsNullOrWhiteSpace(TransId)) Then
            ' When no form exists yet for the recipient, numbering starts at 1. The integer is
            ' converted to the string "1".
            TransId = 1
        Else
            ' This sits outside the Try, so a non-numeric stored ClientId makes Integer.Parse
            ' throw to the caller instead of filling errMessage.
            TransId = Integer.Parse(TransId) + 1
        End If


        Dim IsEdit As Boolean = False

        Try

            ' A TransId already set on the object means an existing form is being edited. Its id
            ' replaces the computed one, and @IsEdit tells the procedure so.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                IsEdit = True
                TransId = Me.TransId
            End If

            Dim myparams(35) As SqlClient.SqlParameter

            ' @IsEFIle, @IsFinished and @IsPrinted are fixed on every save, whatever the form's
            ' earlier state was.
            myparams(0) = New SqlClient.SqlParameter("@IsEFIle", "False")
            myparams(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            myparams(2) = New SqlClient.SqlParameter("@AmtTuition", Me.AmtQualifiledReceived)
            myparams(3) = New SqlClient.SqlParameter("@AmtRelatedExpenses", Me.AmtAmountsBilled)
            myparams(4) = New SqlClient.SqlParameter("@AmtAdjustments", Me.AmtAdjustmentsYear)
            myparams(5) = New SqlClient.SqlParameter("@AmtGrants", Me.AmtScholarships)
            myparams(6) = New SqlClient.SqlParameter("@AmtRefund", Me.AmtInsrefund)
            myparams(7) = New SqlClient.SqlParameter("@AmtAdjustpriorYear", Me.AmtAdjustCsholarships)
            myparams(8) = New SqlClient.SqlParameter("@IsReportMethod", Me.IsMethod)
            myparams(9) = New SqlClient.SqlParameter("@IsGraduate", Me.IsGraduate)
            myparams(10) = New SqlClient.SqlParameter("@IsAcademicPeriod", Me.IsBegininJanuary)
            myparams(11) = New SqlClient.SqlParameter("@IsHalfTime", Me.IsHalfTime)
            myparams(12) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            myparams(13) = New SqlClient.SqlParameter("@IsFinished", "True")
            myparams(14) = New SqlClient.SqlParameter("@ClientId", TransId)
            myparams(15) = New SqlClient.SqlParameter("@IsVoid", Me.IsVoid)
            myparams(16) = New SqlClient.SqlParameter("@IsPrinted", "False")
            myparams(17) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            myparams(18) = New SqlClient.SqlParameter("@AccountNumber", Me.AccountNumber)
            myparams(19) = New SqlClient.SqlParameter("@IsEdit", IsEdit)
            myparams(20) = New SqlClient.SqlParameter("@isSolicitedTIN", isSolicitedTIN)

            Dim i = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1098T", myparams)
            ' The confirmation appears only when the procedure reports affected rows and the form
            ' is not marked void.
            If (i > 0) Then
                ' IsVoid still holding its default "Null" counts as not void.
                If Me.IsVoid = "Null" OrElse Not CBool(Me.IsVoid) Then
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1098-T")
                End If
            End If

        Catch ex As Exception
            ' An exception is returned under one fixed key. An empty dictionary therefore means no
            ' exception occurred, though a save that affected no rows also returns it empty.
            errMessage.Add("Database Update Exception", ex.Message)
        End Try

        Return errMessage


    End Function
#End Region

End Class
