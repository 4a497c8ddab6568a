' Saves, reads and deletes one recipient's 1099-C record in a SQLite database, using query text
' from QueryBuilder and running it through DbUtils. The read methods clear and refill the shared
' DtFiler and DtTax tables and return them. UpdateTaxData inserts or updates depending on whether
' TransId is set. After a non-void save or any delete that removes rows, UpdateTax1096 rebuilds
' the 1096 summary for CurrFilerId. CurrFilerId is set only in RetrieveTaxData, so that call must
' come first for saves and the summary to target the right filer.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm1099CVm
    Inherits BaseIrsFormVm

    ''' <summary>
    ''' Together with TransId, identifies the stored form row for the read, delete and save queries.
    ''' </summary>
    Public Property RecipientId As Integer

    ''' <summary>
    ''' The stored form's ClientId. Empty means the form has not been saved yet, and a successful
    ''' insert fills it in.
    ''' </summary>
    Public Property TransId As String
    Public Property CurrFilerId As Integer
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    Public Property EventDate As String
    ''' <summary>
    ''' Amounts are kept as text and passed to SQL unchanged, with no numeric parsing here.
    ''' </summary>
    Public Property AmtDebt As String
    Public Property AmtInterest As String
    Public Property Description1 As String
    Public Property Description2 As String
    Public Property IsLiable As String

    Public Property EventCode As String
    Public Property AmtFairMarket As String
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub

    ''' <summary>
    ''' Deletes the row matching TransId and RecipientId. If at least one row goes, it confirms and
    ''' then rebuilds the 1096 summary. It returns an empty string in every case and reports
    ''' failures only through a message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqlipParamList(3) As SQLiteParameter
            sqlipParamList(1) = New SQLiteParameter("@ClientId", TransId)
            sqlipParamList(2) = New SQLiteParameter("@RecipientId", RecipientId)

            Dim iRet = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1099C, sqlipParamList)
            If iRet > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1099-C")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-C")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Clears DtFiler before the query. If the query throws, the caller gets back the emptied table
    ''' rather than stale payer data.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim sqlipParamList(1) As SQLiteParameter
            sqlipParamList(0) = New SQLiteParameter("@FilerId", filerId)

            ' Only the first result table is kept.
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, sqlipParamList).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-C")
        End Try

        Return DtFiler

    End Function
    ''' <summary>
    ''' Returns the IsPrinted column of the first returned row as text. Any failure, including no
    ''' matching row, shows the message under the given title and returns "False".
    ''' </summary>
    Public Function IsPrinted1099C(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim sqlipParamList(2) As SQLiteParameter
            sqlipParamList(0) = New SQLiteParameter("@ClientId", TransId)
            sqlipParamList(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1099C, sqlipParamList).Tables(0)
            Return dtFlag.Rows(0).Item("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Works like IsPrinted1099C but reads IsEFile from the IseFiled1099C query.
    ''' </summary>
    Public Function IsEfiled1099C(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim sqlipParamList(2) As SQLiteParameter
            sqlipParamList(0) = New SQLiteParameter("@ClientId", TransId)
            sqlipParamList(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1099C, sqlipParamList).Tables(0)
            Return dtFlag.Rows(0).Item("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Stores filerId in CurrFilerId before querying, so the filer is remembered for later saves
    ''' even if the query fails.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            CurrFilerId = filerId

            Dim sqlipParamList(3) As SQLiteParameter

            sqlipParamList(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlipParamList(1) = New SQLiteParameter("@FilerId", filerId)
            sqlipParamList(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1099C, sqlipParamList).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-C")
        End Try

        Return DtTax

    End Function

    ''' <summary>
    ''' Fills the same DtTax field as RetrieveTaxData, so calling it replaces any tax rows loaded
    ''' earlier.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim sqlipParamList(2) As SQLiteParameter
            sqlipParamList(0) = New SQLiteParameter("@FilerId", filerId)
            sqlipParamList(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlipParamList).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-C")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Returns an empty dictionary on success. On an exception it returns a single entry keyed
    ''' "Database Update Exception" and shows no message.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Try
            Dim recCount As Integer
            ' The next transaction number is the recipient's highest stored value plus one. For
            ' example, "4" gives "5", and with none stored it starts at "1".
            Dim currentTransaction As String = DataAccess.GetMaxTransaction("IrsFormData1099c", RecipientId)
            If (String.IsNullOrWhiteSpace(currentTransaction)) Then
                currentTransaction = CStr(1)
            Else
                currentTransaction = CStr(Integer.Parse(currentTransaction) + 1)
            End If

            ' A non-empty TransId replaces the computed number, so an existing form keeps its key.
            ' For example, TransId "3" updates row 3 and the max+1 value is discarded.
            Dim isUpdating = False
            If (Not String.IsNullOrWhiteSpace(TransId)) Then
                isUpdating = True
                currentTransaction = TransId
            End If

            Dim sqlipParamList(20) As SQLiteParameter
            sqlipParamList(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            sqlipParamList(1) = New SQLiteParameter("@EventDate", EventDate)
            sqlipParamList(2) = New SQLiteParameter("@AmtDebt", AmtDebt)
            sqlipParamList(3) = New SQLiteParameter("@AmtInterest", AmtInterest)
            sqlipParamList(4) = New SQLiteParameter("@Description1", Description1)
            sqlipParamList(5) = New SQLiteParameter("@Description2", Description2)
            sqlipParamList(6) = New SQLiteParameter("@IsLiable", IsLiable)
            sqlipParamList(7) = New SQLiteParameter("@EventCode", EventCode)
            sqlipParamList(8) = New SQLiteParameter("@AmtFairMarket", AmtFairMarket)
            ' Every save, new or edited, stores the form as not e-filed, not printed and finished,
            ' so editing a printed form clears its printed flag.
            sqlipParamList(9) = New SQLiteParameter("@IsEFile", 0)
            sqlipParamList(10) = New SQLiteParameter("@IsCorrected", IsCorrected)
            sqlipParamList(11) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            sqlipParamList(12) = New SQLiteParameter("@IsFinished", 1)
            sqlipParamList(13) = New SQLiteParameter("@ClientId", currentTransaction)
            sqlipParamList(14) = New SQLiteParameter("@RecipientId", RecipientId)
            sqlipParamList(15) = New SQLiteParameter("@IsVoid", IsVoid)
            sqlipParamList(16) = New SQLiteParameter("@IsPrinted", 0)
            sqlipParamList(17) = New SQLiteParameter("@FilerId", CurrFilerId)

            ' Inserts when there is no TransId and updates otherwise.
            If (Not isUpdating) Then
                recCount = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099C, sqlipParamList)
                ' TransId is set only when the insert wrote a row, so calling save again updates
                ' that row instead of inserting a duplicate.
                If recCount > 0 Then TransId = currentTransaction.ToString()
            Else
                recCount = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1099C, sqlipParamList)
            End If

            ' A voided form or a save that changed no rows skips the confirmation, the
            ' UpdateBoolean1099C query and the 1096 rebuild.
            If recCount > 0 AndAlso Not IsVoid Then
                MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1099-C")
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099C, Nothing)
                UpdateTax1096()
            End If
        Catch exdb As Exception
            errors.Add("Database Update Exception", exdb.Message)
        End Try

        Return errors

    End Function

    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId. It empties the temporary 1096 data, recalculates
    ''' it from this filer's 1099-C rows, then removes, updates or creates the filer's 1096 entry.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            ' An upper bound of 0 gives a one-slot array, enough for the single @FilerId
            ' parameter.
            Dim sqlipParamList(0) As SQLiteParameter

            sqlipParamList(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961099C, sqlipParamList)

            Dim Query = "Select * From viewForm1099CPerRecipientPerFiler WHERE CompFedId = " & CStr(CurrFilerId)
            Dim DtRecipTemp As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Query, Nothing).Tables(0)
            ' With no 1099-C rows left for this filer, its 1099-C flag entry is removed from the
            ' 1096 data.
            If DtRecipTemp.Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099C"), Nothing)
            Else
                Query = "Select * From IrsFormData1096 WHERE FilerId = " & CStr(CurrFilerId) & " AND IsFiled1099C = 1;"
                Dim DtTax1096 As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Query, Nothing).Tables(0)
                ' If a 1096 row for this filer already has IsFiled1099C = 1, it is updated.
                ' Otherwise a new one is created.
                If DtTax1096.Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled1099C"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled1099C"), Nothing)
                End If
            End If
        Catch ex As Exception
            ' Errors stop the rebuild partway and are only shown, so the calling save or delete
            ' still counts as done.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-C")
        End Try
    End Sub

End Class
