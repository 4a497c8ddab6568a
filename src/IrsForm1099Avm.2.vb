' Keeps one recipient's 1099-A form in step with the SQLite database: it loads payer, recipient
' and form rows into the base class tables, saves edits, deletes the form and reads its print
' status. RecipientId and TransId pick out the stored form, and CurrFilerId, set only by
' RetrieveTaxData, supplies the filer for saving and for the 1096 refresh, so RetrieveTaxData
' should run before UpdateTaxData. A delete that removes rows, or a non-void save that changes
' rows, also rebuilds the 1096 summary. Errors appear in message boxes, except in UpdateTaxData,
' which returns them in a dictionary.
Imports System.Data.SQLite
Imports TaxSoftware.Library
Imports LanraNix.Utilities

Public Class IrsForm1099Avm
    Inherits BaseIrsFormVm

    ''' <summary>
    ''' RecipientId and TransId together select the form row for Delete, IsPrinted1099A and
    ''' UpdateTaxData, and a blank TransId makes UpdateTaxData insert rather than update.
    ''' </summary>
    Public RecipientId As Integer
    Public TransId As String
    ''' <summary>
    ''' Written only by RetrieveTaxData and read by UpdateTaxData and UpdateTax1096, so it stays 0
    ''' until RetrieveTaxData has been called.
    ''' </summary>
    Public CurrFilerId As Integer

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

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    ''' <summary>
    ''' Removes the form matched by TransId and RecipientId, and when at least one row goes it
    ''' reports this and rebuilds the 1096. The result is always an empty string, and errors are
    ''' only shown.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqlParameters(3) As SQLite.SQLiteParameter
            sqlParameters(1) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(2) = New SQLiteParameter("@RecipientId", RecipientId)

            Dim rowsAffected As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTaxForm1099A, sqlParameters)
            If rowsAffected > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, , "1099-A")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-A")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Empties DtFiler and then replaces it with the first table of the filer query. If the query
    ''' throws, the emptied table is returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim sqlParameters(1) As SQLite.SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-A")
        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' The filer is stored in CurrFilerId before the query runs, so a later save uses this filer
    ''' even when loading fails.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            CurrFilerId = filerId
            Dim sqlParameters(3) As SQLite.SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)
            sqlParameters(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Retrieve1099A, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-A")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first row as text. Any failure, including a query that
    ''' returns no rows, is shown under the caption given in form and yields "False".
    ''' </summary>
    Public Function IsPrinted1099A(ByRef form As String) As String
        Dim result As String
        Try
            ' The print status is read into its own table, so the payer table already handed to
            ' earlier callers is left as it was.
            Dim printStatus As DataTable
            Dim sqlParameters(2) As SQLite.SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            printStatus = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrinted1099A, sqlParameters).Tables(0)
            result = printStatus.Rows(0)("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            result = "False"
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Clears the same DtTax object that RetrieveTaxData returns, so a table held from that call is
    ''' emptied before DtTax points to the recipient rows.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim sqlParameters(1) As SQLite.SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-A")
        End Try
        Return DtTax
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim rowsAffected As Integer
        Dim updateResults As New Dictionary(Of String, String)

        Try
            ' The next transaction number is one past the recipient's highest, or 1 when none exists;
            ' a maximum of "4" gives 5.
            Dim maxTransaction As String = DataAccess.GetMaxTransaction("IrsFormData1099A", RecipientId)
            If String.IsNullOrWhiteSpace(maxTransaction) Then
                maxTransaction = 1
            Else
                maxTransaction = Integer.Parse(maxTransaction) + 1
            End If
            ' A non-blank TransId marks a stored form. Its number replaces the computed one, and
            ' the update query is chosen instead of the insert.
            Dim isAlreadyInDatabase As Boolean = False
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isAlreadyInDatabase = True
                maxTransaction = TransId
            End If

            ' Most values come from the bound properties, but IsPrinted and IsEFile are fixed at 0
            ' and IsFinished at 1, so each save marks the form as not printed and finished.
            Dim sqlParameters(17) As SQLite.SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@RecipientId", RecipientId)
            sqlParameters(1) = New SQLiteParameter("@AcquisitionDate", AcquisitionDate)
            sqlParameters(2) = New SQLiteParameter("@AmtBalance", AmtBalance)
            sqlParameters(3) = New SQLiteParameter("@AmtFairMarket", AmtFairMarket)
            sqlParameters(4) = New SQLiteParameter("@IsLiabilities", IsLiabilities)
            sqlParameters(5) = New SQLiteParameter("@Desc1", Desc1)
            sqlParameters(6) = New SQLiteParameter("@Desc2", Desc2)
            sqlParameters(7) = New SQLiteParameter("@Desc3", Desc3)
            sqlParameters(8) = New SQLiteParameter("@IsVoid", IsVoid)
            sqlParameters(9) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            sqlParameters(10) = New SQLiteParameter("@IsPrinted", 0)
            sqlParameters(11) = New SQLiteParameter("@ClientId", maxTransaction)
            sqlParameters(12) = New SQLiteParameter("@IsEFile", 0)
            sqlParameters(13) = New SQLiteParameter("@IsFinished", 1)
            sqlParameters(14) = New SQLiteParameter("@IsCorrected", IsCorrected)
            sqlParameters(15) = New SQLiteParameter("@AccountNumber", AccountNumber)
            sqlParameters(16) = New SQLiteParameter("@FilerId", CurrFilerId)

            If Not isAlreadyInDatabase Then
                rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1099A, sqlParameters)
                ' TransId is set only after an insert succeeds, so the next save by the same
                ' object takes the update path.
                If rowsAffected > 0 Then TransId = maxTransaction.ToString()
            Else
                rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1099A, sqlParameters)
            End If

            ' Void forms are written without the saved message and without a 1096 rebuild.
            If rowsAffected > 0 AndAlso Not Me.IsVoid Then
                MsgBox(QueryBuilder.TaxformSaved, , "1099-A")
                UpdateTax1096()
            End If
        Catch ex As Exception
            ' Any exception is stored under a single key, so an empty dictionary means no
            ' exception occurred, even if no row changed.
            updateResults.Add("Database Update Exception", ex.Message)
        End Try

        Return updateResults
    End Function

    ''' <summary>
    ''' Rebuilds the 1096 totals for CurrFilerId in three steps. It empties the temporary 1096 data,
    ''' recalculates it from this filer's 1099-A forms, and then removes, updates or creates the
    ''' 1096 row flagged IsFiled1099A.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim sqlParameters(0) As SQLite.SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CalculateTemp10961099A, sqlParameters)
            ' The view is checked for any 1099-A rows left for this filer. If none remain, the
            ' 1096 entry for 1099-A is deleted rather than kept with empty totals.
            Dim strQuery = "Select * From viewForm1099aPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            If DbUtils.ExecuteSqLiteDataset(DataConnString, strQuery).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099A"))
            Else
                Dim sqlStr As String = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099A = 1"
                ' An existing 1096 row flagged for 1099-A is updated in place, and a new one is
                ' created only when none exists, so repeated saves do not add duplicate 1096 rows.
                If DbUtils.ExecuteSqLiteDataset(DataConnString, sqlStr).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Update1096("IsFiled1099A"))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Create1096("IsFiled1099A"))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-A")
        End Try
    End Sub

End Class
