' Loads, saves and deletes 1098-E form records for one recipient in SQLite, and keeps the filer's
' 1096 summary in step with them. Reads (payer, recipient, tax data, printed flag) fill the shared
' DtFiler or DtTax tables and return them. RetrieveTaxData records the filer in CurrFilerId, and
' the save and 1096 refresh then use that value. So it must run before UpdateTaxData or Delete for
' the 1096 to be refreshed for the right filer. Errors are shown in message boxes, except in
' UpdateTaxData, which returns them.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class IrsForm1098Enm
    Inherits BaseIrsFormVm
#Region "Properties"

    Public Property RecipientId As Integer
    Public Property TransId As String
    Public Property IsVoid As Boolean
    Public Property IsBoolean As Boolean = True
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    Public Property AmtLoanInterest As String = "Null"
    Public Property IsFeeIncluded As Boolean
    Public Property CurrFilerId As Integer
#End Region
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    Public Overrides Function Delete() As String
        Try
            Dim sqlParams(3) As SQLiteParameter
            sqlParams(1) = New SQLiteParameter("@ClientId", Me.TransId)
            sqlParams(2) = New SQLiteParameter("@RecipientId", Me.RecipientId)

            Dim result As Integer = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm1098E, sqlParams)

            If result > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, vbOKOnly, "1098-E")

                'updating the 1096
                UpdateTax1096()

            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "1098-E")
        End Try
        Return String.Empty
    End Function
    Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' On a failed query the cleared table is returned, so callers get no rows rather than
            ' the previous filer's data.
            DtFiler.Clear()

            Dim sqlParams(1) As SQLiteParameter
            sqlParams(0) = New SQLiteParameter("@FilerId", filerId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, sqlParams).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "1098-E")
        End Try
        Return DtFiler
    End Function

    Public Function GetCountry(countryCode As String) As String
        Try
            ' An unknown code makes FirstOrDefault return Nothing, so ToString throws and the
            ' catch returns the code itself; for example, an unmatched "XX" returns "XX".
            Dim countryName = (From country As lkupCountry In Context.lkupCountries Where country.Code = countryCode Select country.Name).FirstOrDefault()
            Return countryName.ToString()
        Catch e As Exception
            Return countryCode
        End Try

    End Function

    Function RetrieveTaxData(ByRef reciptId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax = New DataTable()
            ' Remembered for UpdateTaxData and UpdateTax1096, which have no filer argument of
            ' their own.
            CurrFilerId = filerId
            Dim sqlParams(3) As SQLiteParameter
            sqlParams(0) = New SQLiteParameter("@RecipientId", reciptId)
            sqlParams(1) = New SQLiteParameter("@FilerId", filerId)
            sqlParams(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve1098E, sqlParams).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "1098-E")
        End Try
        Return DtTax
    End Function
    Function RetrieveRecipientData(ByRef reciptId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' Shares DtTax with RetrieveTaxData, so calling either one replaces the table the
            ' other returned.
            DtTax.Clear()
            Dim sqlParams(2) As SQLiteParameter
            sqlParams(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParams(1) = New SQLiteParameter("@RecipientId", reciptId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParams).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "1098-E")
        End Try
        Return DtTax
    End Function
    Function IsPrinted1098E(ByRef form As String) As String
        Try
            DtFiler.Clear()
            Dim sqlParams(2) As SQLiteParameter
            sqlParams(0) = New SQLiteParameter("@ClientId", Me.TransId)
            sqlParams(1) = New SQLiteParameter("@RecipientId", Me.RecipientId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted1098E, sqlParams).Tables(0)
            ' An empty result throws on Rows(0), which lands in the catch and yields "False". The
            ' form argument only titles the message box.
            Return DtFiler.Rows(0)("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, form)
            Return "False"
        End Try
    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        ' An empty dictionary means the save succeeded; a failure is stored under a single fixed
        ' key.
        Dim exceptions = New Dictionary(Of String, String)()
        Dim rowCount = 0

        ' Ids are ordered by numeric value (Val), not as text. For ids "2" and "10", 10 comes
        ' first and the new id becomes 11, whereas text order would pick "2". With no existing
        ' forms the id starts at 1. This parse runs outside the Try, so a non-numeric stored id
        ' throws to the caller.
        Dim lastClientId = (From form In Context.IrsFormData1098E Where form.RecipientId = Me.RecipientId Select form.ClientId).AsEnumerable().OrderByDescending(Function(id) Val(id)).FirstOrDefault()
        If String.IsNullOrWhiteSpace(lastClientId) Then
            lastClientId = 1
        Else
            lastClientId = Integer.Parse(lastClientId) + 1
        End If


        Dim isupdate As Boolean = False

        Try
            ' A non-blank TransId marks an existing form, so its id replaces the computed one and
            ' the update query is used instead of the insert.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isupdate = True
                lastClientId = Me.TransId
            End If



            Dim sqlParams(17) As SQLiteParameter
            sqlParams(0) = New SQLiteParameter("@AccountNumber", Me.AccountNumber)
            sqlParams(1) = New SQLiteParameter("@AmtLoanInterest", Me.AmtLoanInterest)
            sqlParams(2) = New SQLiteParameter("@IsFeeIncluded", Me.IsFeeIncluded)
            sqlParams(8) = New SQLiteParameter("@IsEFIle", 0)
            sqlParams(9) = New SQLiteParameter("@IsCorrected", Me.IsCorrected)
            sqlParams(10) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            ' Every save marks the form finished and unprinted and not e-filed, whatever the
            ' properties hold.
            sqlParams(11) = New SQLiteParameter("@IsFinished", 1)
            sqlParams(12) = New SQLiteParameter("@ClientId", lastClientId)
            sqlParams(13) = New SQLiteParameter("@RecipientId", RecipientId)
            sqlParams(14) = New SQLiteParameter("@IsVoid", IsVoid)
            sqlParams(15) = New SQLiteParameter("@IsPrinted", 0)
            sqlParams(16) = New SQLiteParameter("@FilerId", CurrFilerId)


            If isupdate = False Then
                rowCount = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1098E, sqlParams)

            Else
                rowCount = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm1098E, sqlParams)

            End If
            ' Voided forms are saved silently and leave the 1096 untouched.
            If rowCount > 0 And Me.IsVoid = False Then
                MsgBox(QueryBuilder.Taxformsaved, vbOKOnly, "1098-E")
                UpdateTax1096()

            End If


        Catch e As Exception
            exceptions.Add("Database Update Exception", e.Message)
        End Try

        Return exceptions
    End Function

    ''' <summary>
    ''' Rebuilds the 1096 for CurrFilerId. It first empties the temp 1096 data, then recalculates
    ''' the 1098-E totals into it, and only then decides the 1096 row.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim sqlParams(0) As SQLiteParameter
            sqlParams(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096, Nothing)

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10961098E, sqlParams)
            Dim query = "Select * From viewForm1098ePerRecipientPerFiler WHERE CompFedId = @FilerId"
            Dim ds = DbUtils.ExecuteSqLiteDataset(DbConnString, query, sqlParams)
            ' When the filer has no 1098-E forms left, its 1096 entry for 1098-E is deleted.
            ' Otherwise, the existing flagged 1096 row is updated, or a new one is created if none
            ' exists.
            If ds.Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1098E"), Nothing)
            Else
                Dim queryTax1096 = "Select * From IrsFormData1096 WHERE FilerId = @FilerId AND IsFiled1098E = 1"
                ' Execute the query to fetch separate dataset
                Dim separateDs = DbUtils.ExecuteSqLiteDataset(DbConnString, queryTax1096, sqlParams)
                If separateDs.Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled1098E"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled1098E"), Nothing)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "1098-E")
        End Try

    End Sub
End Class
