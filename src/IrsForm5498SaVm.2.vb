' Manages one 5498-SA form record in a SQLite database for a recipient. It loads filer, recipient
' and form rows into DataTables, inserts or updates the form from this object's properties, and
' deletes it. A successful save or delete ends by calling UpdateTax1096, which rebuilds the
' filer's 1096 summary for CurrFilerId. CurrFilerId is set only in RetrieveTaxData, so that call
' must come before UpdateTaxData or Delete for the summary to target the right filer. TransId and
' RecipientId identify the record being deleted, checked or updated. Most errors are shown in
' message boxes rather than thrown.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm5498SaVm
    Inherits BaseIrsFormVm
    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer
    Public Property RecipientId As Integer
    Public Property TransId As String
    Public Property CurrFilerId As Integer
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    ''' <summary>
    ''' Amounts are held as strings that start as the text "Null". UpdateTaxData binds them
    ''' unchanged as query parameters.
    ''' </summary>
    Public Property AmtTotalContributions As String = "Null"
    Public Property AmtContributionCurrentYear As String = "Null"
    Public Property AmtContributionNextYear As String = "Null"
    Public Property AmtRollover As String = "Null"
    Public Property AmtFairMarket As String = "Null"
    Public Property IsHsa As Boolean
    Public Property IsArcherHsa As Boolean
    Public Property IsMaHsa As Boolean

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    Public Overrides Function Delete() As String
        Try
            ' Parameters are bound from TransId and RecipientId. The message and 1096 refresh
            ' happen only when at least one row was removed. The method returns an empty string
            ' whether or not anything was deleted.
            Dim sqlParameters(3) As SQLiteParameter
            sqlParameters(1) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(2) = New SQLiteParameter("@RecipientId", RecipientId)
            If DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm5498Sa, sqlParameters) > 0 Then
                Dim msg = QueryBuilder.Taxformdeleted
                MsgBox(msg, vbOKOnly, "5498-SA")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "5498-SA")
        End Try
        Return String.Empty
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' DtFiler is cleared before the query runs. If the query fails, the message is shown
            ' and the cleared table is returned.
            DtFiler.Clear()
            Dim sqlparams(1) As SQLiteParameter
            sqlparams(0) = New SQLiteParameter("@FilerId", filerId)


            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, sqlparams).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "5498-SA")
        End Try
        Return DtFiler

    End Function

    Public Function GetCountry(countryCode As String) As String
        Try
            ' If no country matches the code, FirstOrDefault yields Nothing and ToString throws.
            ' The catch then returns the code itself, so an unknown "ZZ" comes back as "ZZ".
            Return (From form In Context.lkupCountries
                    Where form.Code = countryCode
                    Select form.Name).FirstOrDefault.ToString
        Catch
            Return countryCode
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' The filer is remembered here because UpdateTaxData and UpdateTax1096 bind @FilerId
            ' from CurrFilerId rather than from an argument.
            CurrFilerId = filerId
            Dim sqlparams(3) As SQLiteParameter
            sqlparams(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlparams(1) = New SQLiteParameter("@FilerId", filerId)
            sqlparams(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve5498Sa, sqlparams).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "5498-SA")
        End Try
        Return DtTax

    End Function
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' This reuses DtTax, so any form rows loaded by RetrieveTaxData are replaced by
            ' recipient rows.
            DtTax.Clear()

            Dim sqlparams(2) As SQLiteParameter
            sqlparams(0) = New SQLiteParameter("@FilerId", filerId)
            sqlparams(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlparams).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "5498-SA")
        End Try
        Return DtTax

    End Function
    Public Function IsPrinted5498Sa(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable

            Dim sqlparams(2) As SQLiteParameter
            sqlparams(0) = New SQLiteParameter("@ClientId", TransId)
            sqlparams(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted5498Sa, sqlparams).Tables(0)
            ' This reads the first row's IsPrinted value as text. When no row exists, the indexing
            ' throws, the caption passed in as form is used for the message box, and "False" is
            ' returned.
            Return dtFlag.Rows(0).Item("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, form)
            Return "False"
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim rowsaffected As Integer
        Dim errors = New Dictionary(Of String, String)
        'Check for an existing form record
        Dim lastTransId = (From form In Context.IrsFormData5498Sa
                           Where form.RecipientId = Me.RecipientId
                           Order By form.ClientId.Length Descending, form.ClientId Descending
                           Take 1
                           Select form.ClientId).FirstOrDefault()

        ' ClientId is text, so the query sorts by length before value to find the numeric maximum.
        ' For example, with "9" and "10", "10" sorts first and the next id is 11. With no rows for
        ' this recipient, the next id is 1.
        If String.IsNullOrWhiteSpace(lastTransId) Then
            lastTransId = 1
        Else
            lastTransId = Integer.Parse(lastTransId) + 1
        End If

        Dim isExistingTaxForm As Boolean = False

        Try
            ' A non-empty TransId means an existing form is being edited. The id is reused as
            ' @ClientId, and the update query runs instead of the insert.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isExistingTaxForm = True
                lastTransId = TransId
            End If

            Dim sqlparams(18) As SQLiteParameter
            sqlparams(0) = New SQLiteParameter("@AccountNumber", Me.AccountNumber)
            sqlparams(1) = New SQLiteParameter("@AmtTotalContributions", Me.AmtTotalContributions)
            sqlparams(2) = New SQLiteParameter("@AmtContributionCurrentYear", Me.AmtContributionCurrentYear)
            sqlparams(3) = New SQLiteParameter("@AmtContributionNextYear", Me.AmtContributionNextYear)
            sqlparams(4) = New SQLiteParameter("@AmtRollover", Me.AmtRollover)
            sqlparams(5) = New SQLiteParameter("@AmtFairMarket", Me.AmtFairMarket)
            sqlparams(6) = New SQLiteParameter("@IsHSA", Me.IsHsa)
            sqlparams(7) = New SQLiteParameter("@IsArcherMSA", Me.IsArcherHsa)
            sqlparams(8) = New SQLiteParameter("@IsMaMSA", Me.IsMaHsa)
            ' @IsEFIle and @IsPrinted are bound as 0 and @IsFinished as 1 on every save, whatever
            ' the matching properties hold.
            sqlparams(9) = New SQLiteParameter("@IsEFIle", 0)
            sqlparams(10) = New SQLiteParameter("@IsCorrected", Me.IsCorrected)
            sqlparams(11) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            sqlparams(12) = New SQLiteParameter("@IsFinished", 1)
            sqlparams(13) = New SQLiteParameter("@ClientId", lastTransId)
            sqlparams(14) = New SQLiteParameter("@RecipientId", Me.RecipientId)
            sqlparams(15) = New SQLiteParameter("@IsVoid", Me.IsVoid)
            sqlparams(16) = New SQLiteParameter("@IsPrinted", 0)
            sqlparams(17) = New SQLiteParameter("@FilerId", CurrFilerId)

            If Not isExistingTaxForm Then
                rowsaffected = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm5498Sa, sqlparams)
            Else
                rowsaffected = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm5498Sa, sqlparams)

            End If
            ' A voided form is saved without a message and without refreshing the 1096 summary.
            If rowsaffected > 0 AndAlso Not Me.IsVoid Then
                Dim msg = QueryBuilder.Taxformsaved
                MsgBox(msg, vbOKOnly, "5498-SA")
                UpdateTax1096()
            End If

        Catch ex As Exception
            ' Unlike the other methods, a failure here is returned to the caller in the dictionary
            ' rather than shown. An empty dictionary means no exception occurred.
            errors.Add("Database Update Exception", ex.Message)
        End Try

        Return errors
    End Function

    ''' <summary>
    ''' The temporary 1096 data is emptied and recalculated for CurrFilerId. If the per-recipient
    ''' view then has no 5498-SA rows for the filer, the filer's 5498-SA 1096 entry is deleted.
    ''' Otherwise the entry is updated when an IsFiled5498Sa row exists and created when it does
    ''' not.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim sqlparams(0) As SQLiteParameter
            sqlparams(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            Dim query As String
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10965498Sa, sqlparams)

            ' CurrFilerId is an Integer, so only digits are concatenated into this SQL text.
            query = "Select * From viewForm5498SaPerRecipientPerFiler WHERE CompFedId = " + CurrFilerId.ToString
            If DbUtils.ExecuteSqLiteDataset(DbConnString, query, Nothing).Tables(0).Rows.Count = 0 Then
                query = QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled5498Sa")
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, query, sqlparams)
            Else
                query = "Select * From IrsFormData1096 WHERE FilerId = " + CurrFilerId.ToString + " AND IsFiled5498Sa = 1"
                If DbUtils.ExecuteSqLiteDataset(DbConnString, query, Nothing).Tables(0).Rows.Count > 0 Then
                    query = QueryBuilder.Update1096("IsFiled5498Sa")
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, query, Nothing)
                Else
                    query = QueryBuilder.Create1096("IsFiled5498Sa")
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, query, Nothing)
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "5498-SA")
        End Try
    End Sub
End Class
