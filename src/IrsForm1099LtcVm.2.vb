' Holds the fields of one 1099-LTC form as properties and moves them to and from a SQLite
' database: it reads payer, recipient and form rows, inserts or updates the form, deletes it, and
' reads its printed flag. A successful save or delete then calls UpdateTax1096, which rebuilds the
' current filer's 1096 summary row for 1099-LTC forms. RetrieveTaxData stores the filer id in
' CurrFilerId, and saving and the 1096 refresh later read it, so form data should be loaded before
' either runs. Most errors appear in message boxes, but UpdateTaxData returns its error in a
' dictionary.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class IrsForm1099LtcVm
    Inherits BaseIrsFormVm

    Public Property RecipientId As Integer
    ''' <summary>
    ''' ClientId of the form row. Empty means the form is not stored yet, so UpdateTaxData inserts
    ''' it and then sets this value.
    ''' </summary>
    Public Property TransId As String
    Public Property CurrFilerId As Integer

    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    Public Property IsQualifiedContract As Boolean
    ''' <summary>
    ''' Text fields default to the literal text "Null", not Nothing. UpdateTaxData passes that text
    ''' as the parameter value when a field was never set.
    ''' </summary>
    Public Property AmtGrossBenefits As String = "Null"
    Public Property AmtDeathBenefits As String = "Null"
    Public Property IsPerDiem As Boolean
    Public Property IsReimbursed As Boolean
    Public Property InsuredTaxId As String
    Public Property InsuredName1 As String = "Null"
    Public Property InsuredName2 As String = "Null"
    Public Property InsuredAddress1 As String = "Null"
    Public Property InsuredCity As String = "Null"
    Public Property InsuredProvince As String = "Null"
    Public Property InsuredPostal As String = "Null"
    Public Property InsuredState As String = "Null"
    Public Property InsuredZip As String = "Null"
    Public Property InsuredCountry As String = "Null"
    Public Property IsChronically As Boolean
    Public Property IsTerminally As Boolean
    Public Property DateCertified As String = "Null"


    Public Sub New(ByVal currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    Public Overrides Function Delete() As String
        Try
            Dim sqlparam(3) As SQLiteParameter
            ' The row is matched by TransId as ClientId together with RecipientId.
            sqlparam(1) = New SQLiteParameter("@ClientId", TransId)
            sqlparam(2) = New SQLiteParameter("@RecipientId", RecipientId)

            ' Rows removed. The 1096 summary is refreshed only when at least one row went.
            Dim iUpdated = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm1099Ltc, sqlparam)

            If iUpdated > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, MsgBoxStyle.OkOnly, "1099-LTC")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-LTC")
        End Try
        ' Returns an empty string whether or not the delete worked. Failures are reported only by
        ' message box.
        Return String.Empty
    End Function

    Public Shadows Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' If the query throws, the table stays cleared, so the caller gets no rows rather than
            ' the previous filer's rows.
            DtFiler.Clear()
            Dim sqlParam(1) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@FilerId", filerId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, sqlParam).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-LTC")
        End Try
        Return DtFiler
    End Function
    Public Function GetCountry(ByVal countryCode As String) As String
        Try
            ' When no country has this code, FirstOrDefault gives Nothing and ToString throws. The
            ' catch then returns the code itself, so an unknown "XX" comes back as "XX".
            Return (From form In Context.lkupCountries Where form.Code = countryCode Select form.Name).FirstOrDefault.ToString
        Catch
            Return countryCode
        End Try
    End Function
    Public Shadows Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()

            ' Kept for the later save and 1096 refresh. The ByRef arguments are never changed
            ' here.
            CurrFilerId = filerId

            Dim sqlParam(3) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlParam(1) = New SQLiteParameter("@FilerId", filerId)
            sqlParam(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve1099Ltc, sqlParam).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-LTC")
        End Try
        Return DtTax
    End Function

    Public Shadows Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' Shares DtTax with RetrieveTaxData, so this result replaces any form data loaded
            ' earlier.
            DtTax.Clear()

            Dim sqlParam(2) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParam(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParam).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-LTC")
        End Try
        Return DtTax
    End Function

    Public Function IsPrinted1099Ltc(ByRef [form] As String) As String
        Try
            Dim dtFlag As DataTable

            Dim sqlParam(2) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParam(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted1099Ltc, sqlParam).Tables(0)
            ' With no matching row, Rows(0) throws and the catch returns "False".
            Return dtFlag.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            ' The form argument is used only as the message box title.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, [form])
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Inserts when TransId is empty and updates otherwise. Returns an empty dictionary on success,
    ''' or one entry holding the exception message.
    ''' </summary>
    Public Shadows Function UpdateTaxData() As Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)
        Try
            Dim rowCount As Integer

            ' The next ClientId is the highest ClientId stored for this recipient plus one. For
            ' example, a highest of "3" gives "4", and no rows gives "1".
            Dim tempTransId As String = (From form In Context.IrsFormData1099Ltc
                                         Where form.RecipientId = RecipientId
                                         Order By form.ClientId.Length Descending, form.ClientId Descending
                                         Take 1
                                         Select form.ClientId).FirstOrDefault

            ' Ordering by length before text makes the string order match numeric order for
            ' digit-only ids. Between "9" and "10", "10" comes first, giving 11. A non-numeric id
            ' makes Integer.Parse throw, and the error is returned.
            If String.IsNullOrWhiteSpace(tempTransId) Then
                tempTransId = 1
            Else
                tempTransId = Integer.Parse(tempTransId) + 1
            End If

            Dim isEdit As Boolean = False


            ' An existing TransId overrides the computed id, so the save becomes an update of that
            ' row.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isEdit = True
                tempTransId = TransId
            End If

            Dim sqlParam(25) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            sqlParam(1) = New SQLiteParameter("@IsQualifiedContract", IsQualifiedContract)
            sqlParam(2) = New SQLiteParameter("@AmtGrossBenefits", AmtGrossBenefits)
            sqlParam(3) = New SQLiteParameter("@AmtDeathBenefits", AmtDeathBenefits)
            sqlParam(4) = New SQLiteParameter("@IsPerDiem", IsPerDiem)
            sqlParam(5) = New SQLiteParameter("@IsReimbursed", IsReimbursed)
            sqlParam(6) = New SQLiteParameter("@InsuredTaxId", InsuredTaxId)
            sqlParam(7) = New SQLiteParameter("@InsuredName1", InsuredName1)
            sqlParam(8) = New SQLiteParameter("@InsuredName2", InsuredName2)
            sqlParam(9) = New SQLiteParameter("@InsuredAddress1", InsuredAddress1)
            sqlParam(10) = New SQLiteParameter("@InsuredCity", InsuredCity)
            sqlParam(11) = New SQLiteParameter("@IsChronically", IsChronically)
            sqlParam(12) = New SQLiteParameter("@IsTerminally", IsTerminally)
            sqlParam(13) = New SQLiteParameter("@DateCertified", DateCertified)
            '--below code is to save default value for EFile
            sqlParam(14) = New SQLiteParameter("@IsEFIle", 0)
            sqlParam(15) = New SQLiteParameter("@IsCorrected", IsCorrected)
            sqlParam(16) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            ' Every save stores finished as 1 and printed as 0, whatever the IsFinished property
            ' holds, so re-saving a printed form clears its printed flag.
            sqlParam(17) = New SQLiteParameter("@IsFinished", 1)
            sqlParam(18) = New SQLiteParameter("@ClientId", tempTransId)
            sqlParam(19) = New SQLiteParameter("@RecipientId", RecipientId)
            sqlParam(20) = New SQLiteParameter("@IsVoid", IsVoid)
            sqlParam(21) = New SQLiteParameter("@IsPrinted", 0)
            sqlParam(22) = New SQLiteParameter("@FilerId", CurrFilerId)
            sqlParam(23) = New SQLiteParameter("@InsuredProvince", InsuredProvince)
            sqlParam(24) = New SQLiteParameter("@InsuredPostal", InsuredPostal)

            If Not isEdit Then
                rowCount = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Ltc, sqlParam)
                ' TransId is set only if the insert wrote a row, so the next save updates this row
                ' instead of inserting again.
                If rowCount > 0 Then TransId = tempTransId.ToString()
            Else
                rowCount = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm1099Ltc, sqlParam)
            End If

            ' A voided form is saved silently, and the 1096 summary is not refreshed.
            If rowCount > 0 AndAlso IsVoid = False Then
                MsgBox(QueryBuilder.Taxformsaved, MsgBoxStyle.OkOnly, "1099-LTC")
                UpdateTax1096()
            End If
        Catch ex As Exception
            returnValue.Add("Database Update Exception", ex.Message)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Rebuilds the filer's 1096 summary for 1099-LTC forms. It clears a temporary 1096 table and
    ''' recalculates it for CurrFilerId, then creates, updates or deletes the filer's
    ''' IrsFormData1096 row flagged IsFiled1099Ltc, depending on whether any 1099-LTC forms remain.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try

            ' insert or update "1096 master table"
            Dim sqlParams099Ltc(0) As SQLiteParameter
            sqlParams099Ltc(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            ' The clear must run before the calculation, which fills the temporary table with this
            ' filer's totals.
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10961099Ltc, sqlParams099Ltc)

            Dim sql As String
            sql = "Select * From viewForm1099LtcPerRecipientPerFiler WHERE CompFedId = @FilerId"
            Dim sqlParamsView(0) As SQLiteParameter
            sqlParamsView(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            Dim tempTransData As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, sql, sqlParamsView).Tables(0)
            ' No 1099-LTC rows are left for the filer, as after deleting its last form, so its
            ' 1099-LTC 1096 row is removed.
            If tempTransData.Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Ltc"), Nothing)
            Else
                ' update
                sql = "Select * From IrsFormData1096 WHERE FilerId = @FilerId AND IsFiled1099Ltc = 1"
                Dim sqlParamsSummary(0) As SQLiteParameter
                sqlParamsSummary(0) = New SQLiteParameter("@FilerId", CurrFilerId)
                Dim dtSummary As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, sql, sqlParamsSummary).Tables(0)
                ' If a 1099-LTC summary row already exists it is updated from the recalculated
                ' totals. Otherwise one is created.
                If dtSummary.Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled1099Ltc"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled1099Ltc"), Nothing)
                End If
            End If

        Catch ex As Exception
            ' The error is only shown. The caller has already reported its own save or delete as
            ' successful.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-LTC")
        End Try
    End Sub

End Class
