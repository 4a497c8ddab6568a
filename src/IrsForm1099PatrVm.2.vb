' View model for one 1099-PATR form of one recipient, backed by SQLite through DbUtils and queries
' from QueryBuilder. The retrieve methods load filer, tax and recipient rows into the base class's
' DtFiler and DtTax tables; UpdateTaxData inserts or updates the form row from the bound
' properties; Delete removes it. Saving and deleting both end by rebuilding the filer's 1096
' summary through UpdateTax1096. RetrieveTaxData should run before a save because it sets
' CurrFilerId, which the save and the 1096 rebuild both use as the filer key. Errors are shown in
' message boxes, except in UpdateTaxData, which returns them.
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class IrsForm1099PatrVm
    Inherits BaseIrsFormVm

    Public Property RecipientId As Integer
    Public Property TransId As String
    ''' <summary>
    ''' Filer key set by RetrieveTaxData and read by UpdateTaxData and UpdateTax1096. It stays 0
    ''' until RetrieveTaxData has run.
    ''' </summary>
    Public Property CurrFilerId As Integer
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property IsCoop As String
    Public Property AccountNumber As String
    Public Property IsSecondTaxIdNotice As Boolean
    ''' <summary>
    ''' Amounts are kept as strings and passed to the query unchanged, with no numeric parsing here.
    ''' </summary>
    Public Property AmtPatronage As String
    Public Property AmtNonPatronage As String
    Public Property AmtPerUnit As String
    Public Property AmtFederalTax As String
    Public Property AmtNonqualified As String
    Public Property AmtRedemption As String
    Public Property AmtDomestic As String
    Public Property AmtQualified As String
    Public Property AmtAdjustment As String
    Public Property AmtInvestment As String
    Public Property AmtWorkCredit As String
    Public Property AmtOtherCredits As String
    Public Property OtherCredits As String

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    ''' <summary>
    ''' Deletes the row matched by TransId and RecipientId. It always returns an empty string; the
    ''' outcome is reported only by message box. The 1096 is rebuilt only when a row was actually
    ''' removed.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim parameter(3) As SQLiteParameter
            parameter(1) = New SQLiteParameter("@ClientId", TransId)
            parameter(2) = New SQLiteParameter("@RecipientId", RecipientId)
            If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTaxForm1099Patr, parameter) > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1099-PATR")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-PATR")
        End Try

        Return String.Empty
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' The shared table is cleared first. If the query throws, the caller gets the emptied
            ' table and not stale filer data.
            DtFiler.Clear()
            Dim parameters(1) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-PATR")
        End Try

        Return DtFiler
    End Function

    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' Caches the filer for the later save and 1096 rebuild, before the query runs, so it
            ' is set even if the query fails.
            CurrFilerId = filerId
            Dim parameters(3) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@RecipientId", recipId)
            parameters(1) = New SQLiteParameter("@FilerId", filerId)
            parameters(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Retrieve1099Patr, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-PATR")
        End Try

        Return DtTax
    End Function
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable

        Try
            ' Writes into DtTax, so this call replaces whatever RetrieveTaxData loaded there.
            DtTax.Clear()
            Dim parameters(2) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            parameters(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, parameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-PATR")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text. If no row matches, Rows(0)
    ''' throws, and the catch returns "False". The form argument is only used as the message box
    ''' title.
    ''' </summary>
    Public Function IsPrinted1099Patr(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim parameters(2) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@ClientId", TransId)
            parameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrinted1099Patr, parameters).Tables(0)
            IsPrinted1099Patr = dtFlag.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim retValues As New Dictionary(Of String, String)
        Try
            Dim rowIns As Integer
            ' Computes the next key for a new row. If the highest stored key is "4", this gives 5;
            ' with no stored rows it starts at 1.
            Dim clientId As String = DataAccess.GetMaxTransaction("IrsFormData1099Patr", RecipientId)
            If String.IsNullOrWhiteSpace(clientId) Then
                clientId = 1
            Else
                clientId = (Integer.Parse(clientId) + 1)
            End If
            Dim existed = False
            ' A non-empty TransId means the form already exists. Its key overrides the computed
            ' one, and the update query is used.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                existed = True
                clientId = TransId
            End If
            Dim parameter(35) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            parameter(1) = New SQLiteParameter("@IsSecondTaxIdNoticed", IsSecondTaxIdNotice)
            parameter(2) = New SQLiteParameter("@AmtPatronage", AmtPatronage)
            parameter(3) = New SQLiteParameter("@AmtNonPatronage", AmtNonPatronage)
            parameter(4) = New SQLiteParameter("@AmtPerUnit", AmtPerUnit)
            parameter(5) = New SQLiteParameter("@AmtFederalTax", AmtFederalTax)
            parameter(6) = New SQLiteParameter("@AmtRedemption", AmtRedemption)
            parameter(7) = New SQLiteParameter("@AmtDomestic", AmtDomestic)
            parameter(8) = New SQLiteParameter("@AmtInvestment", AmtInvestment)
            parameter(9) = New SQLiteParameter("@AmtWorkCredit", AmtWorkCredit)
            parameter(10) = New SQLiteParameter("@AmtAdjustment", AmtAdjustment)
            parameter(11) = New SQLiteParameter("@AmtOtherCredits", AmtOtherCredits)
            parameter(12) = New SQLiteParameter("@OtherCredits", OtherCredits)
            'New Columns
            parameter(23) = New SQLiteParameter("@IsEFile", 0)
            parameter(24) = New SQLiteParameter("@IsCorrected", IsCorrected)
            parameter(25) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            parameter(26) = New SQLiteParameter("@IsFinished", 1)
            parameter(27) = New SQLiteParameter("@ClientId", clientId)

            parameter(28) = New SQLiteParameter("@RecipientId", RecipientId)
            parameter(29) = New SQLiteParameter("@IsVoid", IsVoid)
            parameter(30) = New SQLiteParameter("@IsPrinted", 0)
            parameter(31) = New SQLiteParameter("@FilerId", CurrFilerId)

            parameter(32) = New SQLiteParameter("@AmtQualifiedPayment", AmtQualified)
            parameter(33) = New SQLiteParameter("@IsCoop", IsCoop)
            parameter(34) = New SQLiteParameter("@AmtNonqualified", AmtNonqualified)

            If Not existed Then
                rowIns = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1099Patr, parameter)
                ' TransId is set only when the insert changed a row, so a failed insert leaves the
                ' next save still on the insert path.
                If rowIns > 0 Then TransId = clientId.ToString()
            Else
                rowIns = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1099Patr, parameter)
            End If

            If rowIns > 0 Then
                ' Voided forms are saved silently. The saved message and the 1096 rebuild happen
                ' only for non-void forms that changed a row.
                If Not IsVoid Then
                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1099-PATR")
                    UpdateTax1096()
                End If
            End If

        Catch ex As Exception
            ' Exceptions are returned, not shown. An empty dictionary means the save raised
            ' nothing, even if no row changed.
            retValues.Add("Database Update Exception", ex.Message)
        End Try

        Return retValues
    End Function

    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId after a 1099-PATR change. The temp 1096 data is
    ''' emptied and recalculated for this filer first. If the filer has no 1099-PATR rows left, its
    ''' IsFiled1099Patr 1096 record is deleted.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim parameter(0) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            Dim sqlstr As String

            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTemp1096, Nothing)

            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CalculateTemp10961099Patr, parameter)

            sqlstr = "Select * From viewForm1099PatrPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            If DbUtils.ExecuteSqLiteDataset(DataConnString, sqlstr, Nothing).Tables(0).Rows.Count = 0 Then
                sqlstr = QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Patr")
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, sqlstr, Nothing)
                Return
            End If

            ' An existing 1096 row flagged IsFiled1099Patr for this filer is updated; otherwise a
            ' new one is created.
            sqlstr = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Patr = 1"
            If DbUtils.ExecuteSqLiteDataset(DataConnString, sqlstr, Nothing).Tables(0).Rows.Count > 0 Then
                sqlstr = QueryBuilder.Update1096("IsFiled1099Patr")
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, sqlstr, Nothing)
            Else
                sqlstr = QueryBuilder.Create1096("IsFiled1099Patr")
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, sqlstr, Nothing)
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-PATR")
        End Try
    End Sub

End Class
