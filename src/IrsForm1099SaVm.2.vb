' Backs a 1099-SA form screen: it holds one recipient's form fields as properties and reads and
' writes them in a SQLite database through DbUtils, using query text from QueryBuilder.
' RetrieveTaxData records the filer in CurrFilerId. Saving, deleting and the 1096 recalculation
' all use that value, so it should be loaded before they run. UpdateTaxData inserts a new row when
' TransId is empty and updates the existing row otherwise. After a successful save or delete,
' UpdateTax1096 rebuilds the filer's 1096 summary.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class IrsForm1099SaVm
    Inherits BaseIrsFormVm

    Public Property RecipientId() As Int32
    ''' <summary>
    ''' Client id as text; empty means the form has not been saved yet, and it is filled in after a
    ''' successful insert.
    ''' </summary>
    Public Property TransId() As String
    ''' <summary>
    ''' Set by RetrieveTaxData and read by UpdateTaxData and UpdateTax1096 to tie the form and the
    ''' 1096 summary to one filer.
    ''' </summary>
    Public Property CurrFilerId() As Integer
    Public Property IsVoid() As Boolean
    Public Property IsFinished() As Boolean
    Public Property IsCorrected() As Boolean
    Public Property AccountNumber() As String
    ''' <summary>
    ''' The amount fields are kept as strings and passed to the queries unchanged.
    ''' </summary>
    Public Property AmtGrossDistribution() As String
    Public Property AmtEarnings() As String
    Public Property DistributionCode() As String
    Public Property AmtFairMaket() As String
    Public Property IsHsa() As Boolean
    Public Property IsArcherHsa() As Boolean
    Public Property IsMaHsa() As Boolean

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
        ' Amounts start as the text "Null" until the screen assigns real values.
        AmtGrossDistribution = "Null"
        AmtEarnings = "Null"
        AmtFairMaket = "Null"
    End Sub

    ''' <summary>
    ''' Removes the row matched by TransId and RecipientId. Errors are shown in a message box rather
    ''' than thrown, and the result is always an empty string.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim param(3) As SQLiteParameter

            param(1) = New SQLiteParameter("@ClientId", TransId)
            param(2) = New SQLiteParameter("@RecipientId", RecipientId)

            Dim success As Integer = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm1099Sa, param)

            If success > 0 Then
                ''Recalculate 1096 table for all 1099-Sa of the filer
                MsgBox(QueryBuilder.Taxformdeleted, MsgBoxStyle.OkOnly, "1099-SA")
                ' Runs after the confirmation and recalculates the summary for CurrFilerId, which
                ' Delete itself does not set.
                UpdateTax1096()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-SA")
        End Try

        Return String.Empty
    End Function

    Public Overloads Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Cleared first, so a failed query returns an empty table rather than the previous
            ' filer's data.
            DtFiler.Clear()
            Dim param(1) As SQLiteParameter
            param(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, param).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-SA")
        End Try
        Return DtFiler
    End Function

    Public Function GetCountry(countryCode As String) As String
        Try
            ' When no country matches, FirstOrDefault gives Nothing and ToString throws, so the
            ' catch returns the code itself; an unknown "ZZ" comes back as "ZZ".
            Return (From form In Context.lkupCountries
                    Where form.Code = countryCode
                    Select form.Name).FirstOrDefault.ToString
        Catch ex As Exception
            Return countryCode
        End Try
    End Function

    Public Overloads Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' Stored before the query runs, so the filer id is kept even if the query fails.
            CurrFilerId = filerId
            Dim param(3) As SQLiteParameter
            param(0) = New SQLiteParameter("@RecipientId", recipId)
            param(1) = New SQLiteParameter("@FilerId", filerId)
            param(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve1099Sa, param).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-SA")
        End Try
        Return DtTax
    End Function
    Public Overloads Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' Shares DtTax with RetrieveTaxData, so loading recipient data replaces any tax rows
            ' loaded earlier.
            DtTax.Clear()
            Dim param(2) As SQLiteParameter
            param(0) = New SQLiteParameter("@FilerId", filerId)
            param(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, param).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-SA")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Returns the IsPrinted value of the first row as text. The form argument only titles the
    ''' error box, and any failure, including no rows, yields "False".
    ''' </summary>
    Public Function IsPrinted1099Sa(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim param(2) As SQLiteParameter
            param(0) = New SQLiteParameter("@ClientId", TransId)
            param(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted1099Sa, param).Tables(0)
            Return (dtFlag.Rows(0)("IsPrinted").ToString())

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, form)
            Return "False"
        End Try

    End Function
    ''' <summary>
    ''' An empty dictionary means the save raised no exception; failures are returned here instead
    ''' of shown.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)

        Try
            ' Sorting by length before value makes numeric ids order as numbers, so "10" ranks
            ' above "9".
            Dim newTransId As String = (From form In Context.IrsFormData1099Sa
                                        Where form.RecipientId = Me.RecipientId
                                        Order By form.ClientId.Length Descending, form.ClientId Descending
                                        Take 1
                                        Select form.ClientId).FirstOrDefault

            ' The first form for a recipient gets id 1; otherwise the highest id plus one, e.g.
            ' "9" becomes 10. A non-numeric id makes Parse throw, which is reported as an error.
            If (String.IsNullOrWhiteSpace(newTransId)) Then
                newTransId = 1
            Else
                Dim lastId As Integer = Integer.Parse(newTransId)
                newTransId = lastId + 1
            End If

            Dim update As Boolean = False

            ' An existing TransId wins over the computed id and turns the save into an update.
            If (Not String.IsNullOrWhiteSpace(Me.TransId)) Then
                update = True
                newTransId = Me.TransId
            End If

            Dim param(17) As SQLiteParameter
            param(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            param(1) = New SQLiteParameter("@AmtGrossDistribution", AmtGrossDistribution)
            param(2) = New SQLiteParameter("@AmtEarnings", AmtEarnings)
            param(3) = New SQLiteParameter("@DistributionCode", DistributionCode)
            param(4) = New SQLiteParameter("@AmtFairMaket", AmtFairMaket)
            param(5) = New SQLiteParameter("@IsHSA", IsHsa)
            param(6) = New SQLiteParameter("@IsArcherHSA", IsArcherHsa)
            param(7) = New SQLiteParameter("@IsMaHSA", IsMaHsa)
            param(8) = New SQLiteParameter("@IsEFIle", 0)
            param(9) = New SQLiteParameter("@IsCorrected", IsCorrected)
            param(10) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            ' Each save marks the form finished and resets the e-file and printed flags to 0.
            param(11) = New SQLiteParameter("@IsFinished", 1)
            param(12) = New SQLiteParameter("@ClientId", newTransId)
            param(13) = New SQLiteParameter("@RecipientId", RecipientId)
            param(14) = New SQLiteParameter("@IsVoid", IsVoid)
            param(15) = New SQLiteParameter("@IsPrinted", 0)
            param(16) = New SQLiteParameter("@FilerId", CurrFilerId)

            Dim successno As Integer
            If (Not update) Then
                successno = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Sa, param)
                ' TransId is kept only when the insert affected a row, so the next save updates
                ' that row.
                If successno > 0 Then TransId = newTransId.ToString()
            Else
                successno = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm1099Sa, param)
            End If

            ' Voided forms are saved without the confirmation or the 1096 recalculation.
            If successno > 0 And Not IsVoid Then
                MsgBox(QueryBuilder.Taxformsaved, MsgBoxStyle.OkOnly, "1099-SA")
                UpdateTax1096()
            End If

        Catch ex As Exception
            errors.Add("Database Update Exception", ex.Message)
        End Try

        Return errors
    End Function
    ''' <summary>
    ''' Refills the temporary 1096 table for the filer. It then deletes, updates or creates the
    ''' filer's 1096 entry, depending on whether any 1099-SA forms remain. Errors are shown, not
    ''' thrown.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim param(0) As SQLiteParameter
            param(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10961099Sa, param)

            Dim sqlcheckinactive As String = "Select * From viewForm1099SaPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            ' No 1099-SA rows left for this filer means the 1096 entry for 1099-SA is removed.
            If DbUtils.ExecuteSqLiteDataset(DbConnString, sqlcheckinactive, Nothing).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Sa"), param)
            Else
                Dim sqlcheck As String = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Sa = 1"
                ' An existing 1096 row flagged for 1099-SA is updated; otherwise a new one is
                ' created.
                If DbUtils.ExecuteSqLiteDataset(DbConnString, sqlcheck, Nothing).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled1099Sa"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled1099Sa"), Nothing)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-SA")
        End Try
    End Sub

End Class
