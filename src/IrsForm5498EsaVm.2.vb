' Holds the entry state of one 5498-ESA form for a recipient, and reads and writes it through
' parameterized SQLite queries built by QueryBuilder. The retrieve methods fill the inherited
' DtFiler and DtTax tables and return them. RetrieveTaxData also records the filer id that later
' saves and 1096 refreshes rely on. UpdateTaxData inserts a new form or updates the one named by
' TransId. A successful save of a non-void form, or a successful Delete, rebuilds the filer's 1096
' summary through UpdateTax1096. Database errors appear in message boxes, except in UpdateTaxData,
' which returns them in a dictionary.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class IrsForm5498EsaVm
    Inherits BaseIrsFormVm
    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer

    Public Property RecipientId As Integer

    ''' <summary>
    ''' Used as the ClientId of the form row; when it is non-blank, UpdateTaxData updates that row
    ''' instead of inserting a new one.
    ''' </summary>
    Public Property TransId As String

    ''' <summary>
    ''' Set by RetrieveTaxData. UpdateTaxData saves the form under this filer and UpdateTax1096
    ''' summarizes for it, so it must be loaded before either runs.
    ''' </summary>
    Public Property CurrFilerId As Integer

    Public Property IsVoid As Boolean

    Public Property IsFinished As Boolean

    Public Property IsCorrected As Boolean

    Public Property AccountNumber As String

    ''' <summary>
    ''' Passed to the query as the ESA amount text exactly as held; the text "Null" is what is sent
    ''' when no amount has been set.
    ''' </summary>
    Public Property Esa As String = "Null"

    Public Property Rollover As String = "Null"

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    ''' <summary>
    ''' Removes the form matching TransId and RecipientId and, when any row is deleted, confirms and
    ''' recomputes the 1096 totals. It always returns an empty string and reports errors by message
    ''' box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim parameters() As SQLiteParameter = New SQLiteParameter(3) {}
            parameters(1) = New SQLiteParameter("@ClientId", TransId)
            parameters(2) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim resultant = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm5498Esa, parameters)
            If resultant > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, MsgBoxStyle.OkOnly, "5498-ESA")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "5498-ESA")
        End Try

        Return String.Empty
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clearing first means a failed query returns an empty table rather than the previous
            ' filer's rows.
            DtFiler.Clear()
            Dim parameters() As SQLiteParameter = New SQLiteParameter(1) {}
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "5498-ESA")
        End Try

        Return DtFiler
    End Function

    Public Function GetCountry(countryCode As String) As String
        Try
            ' When no country matches, FirstOrDefault yields Nothing and ToString throws, so the
            ' catch falls back to returning the code itself.
            Return Context.lkupCountries.Where(Function(form) form.Code = countryCode).Select(Function(form) form.Name).FirstOrDefault().ToString()
        Catch
            Return countryCode
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' Recorded before the query runs, so later saves and 1096 updates use this filer even
            ' if the query fails.
            CurrFilerId = filerId
            Dim parameters() As SQLiteParameter = New SQLiteParameter(3) {}
            parameters(0) = New SQLiteParameter("@RecipientId", recipId)
            parameters(1) = New SQLiteParameter("@FilerId", filerId)
            parameters(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve5498Esa, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "5498-ESA")
        End Try

        Return DtTax
    End Function

    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' Shares DtTax with RetrieveTaxData, so calling this replaces any loaded form rows
            ' with recipient rows.
            DtTax.Clear()
            Dim parameters() As SQLiteParameter = New SQLiteParameter(2) {}
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            parameters(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "5498-ESA")
        End Try
        Return DtTax
    End Function

    Public Function IsPrinted5498Esa(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim parameters() As SQLiteParameter = New SQLiteParameter(2) {}
            parameters(0) = New SQLiteParameter("@ClientId", TransId)
            parameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted5498Esa, parameters).Tables(0)
            ' Returns the IsPrinted column of the first row as text. With no row the indexer
            ' throws, and the caller gets "False" after the message.
            Return dtFlag.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, form)
            Return "False"
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errorList As New Dictionary(Of String, String)()
        Dim resultant As Integer
        ' Finds the recipient's largest ClientId by ordering on length first and then on text, so
        ' numeric strings compare by value. For example, with "9" and "10", the length puts "10"
        ' first and the next id becomes 11.
        Dim maxClient =
                Context.IrsFormData5498Esa.Where(Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1) _
                    .Select(Function(form) form.ClientId).FirstOrDefault()

        ' With no existing form the new id is 1; otherwise Integer.Parse requires the stored id to
        ' be numeric.
        If String.IsNullOrWhiteSpace(maxClient) Then
            maxClient = CStr(1)
        Else
            maxClient = CStr(Integer.Parse(maxClient) + 1)
        End If

        Dim isUpdate As Boolean
        Try
            ' A non-blank TransId replaces the computed id and turns the save into an update of
            ' that form.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isUpdate = True
                maxClient = TransId
            End If

            Dim parameters() As SQLiteParameter = New SQLiteParameter(12) {}
            parameters(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            parameters(1) = New SQLiteParameter("@AmtESA", Esa)
            parameters(2) = New SQLiteParameter("@AmtRollover", Rollover)
            ' Every save marks the form as finished, not e-filed and not printed, whatever its
            ' earlier state.
            parameters(3) = New SQLiteParameter("@IsEFIle", 0)
            parameters(4) = New SQLiteParameter("@IsCorrected", IsCorrected)
            parameters(5) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            parameters(6) = New SQLiteParameter("@IsFinished", 1)
            parameters(7) = New SQLiteParameter("@ClientId", maxClient)
            parameters(8) = New SQLiteParameter("@RecipientId", RecipientId)
            parameters(9) = New SQLiteParameter("@IsVoid", IsVoid)
            parameters(10) = New SQLiteParameter("@IsPrinted", 0)
            parameters(11) = New SQLiteParameter("@FilerId", CurrFilerId)
            If isUpdate = False Then
                resultant = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm5498Esa, parameters)
            Else
                resultant = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm5498Esa, parameters)
            End If

            ' Void forms are saved without a confirmation and do not trigger the 1096 recompute.
            If resultant > 0 AndAlso IsVoid = False Then
                MsgBox(QueryBuilder.Taxformsaved, MsgBoxStyle.OkOnly, "5498-ESA")
                UpdateTax1096()
            End If

        Catch ex As Exception
            errorList.Add("Database Update Exception", ex.Message)
        End Try

        Return errorList
    End Function

    ''' <summary>
    ''' Rebuilds the temporary 1096 totals for CurrFilerId. It then deletes the filer's 5498-ESA
    ''' 1096 record when the per-filer view has no forms left, updates the record when one is
    ''' already flagged, or creates it otherwise.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim parameters2() As SQLiteParameter = New SQLiteParameter(0) {}
            parameters2(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp1096Esa, parameters2)
            ' The same single-parameter array is reused for each query here, since each refers
            ' only to @FilerId.
            Dim query5498EsaRecipientFiler As String = "Select * From viewForm5498EsaPerRecipientPerFiler WHERE CompFedId = @FilerId"
            If DbUtils.ExecuteSqLiteDataset(DbConnString, query5498EsaRecipientFiler, parameters2).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled5498Esa"), parameters2)
            Else
                Dim query1096Filer As String = "Select * From IrsFormData1096 WHERE FilerId = @FilerId AND IsFiled5498Esa = 1"
                If DbUtils.ExecuteSqLiteDataset(DbConnString, query1096Filer, parameters2).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled5498Esa"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled5498Esa"), Nothing)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "5498-ESA")
        End Try
    End Sub

End Class
