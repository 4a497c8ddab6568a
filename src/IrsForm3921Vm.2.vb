' Backs a Form 3921 editor over a SQLite database. It loads filer, recipient and form rows into
' the inherited DtFiler and DtTax tables, saves the bound properties as a new or updated form row,
' and deletes a form. TransId, RecipientId and CurrFilerId are shared state that picks the row
' each call works on. RetrieveTaxData stores the filer id in CurrFilerId, which saving and the
' 1096 refresh later read, so it is meant to run before UpdateTaxData. Each successful delete, and
' each successful save of a non-void form, rebuilds the filer's 1096 summary through
' UpdateTax1096.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports TaxSoftware.Library
Imports LanraNix.Utilities

Public Class IrsForm3921Vm
    Inherits BaseIrsFormVm

#Region "Properties"

    Public Property IsCorrected As Boolean
    Public Property RecipientId As Integer
    ''' <summary>
    ''' Holds the form's ClientId. When it is empty the next save inserts a row; otherwise the save
    ''' updates the row with this id.
    ''' </summary>
    Public Property TransId As String
    ''' <summary>
    ''' Set by RetrieveTaxData. Saving and the 1096 refresh use it as the filer key, so it stays 0
    ''' until that call runs.
    ''' </summary>
    Public Property CurrFilerId As Integer
    Public Property Dategranted As String
    Public Property DateExercised As String
    Public Property AmtExercisePrice As String
    Public Property AmtFairMarket As String
    Public Property NumberOfShares As String
    Public Property PropertyDesc1 As String
    Public Property PropertyDesc2 As String
    Public Property PropertyDesc3 As String
    Public Property PropertyDesc4 As String
    ''' <summary>
    ''' Kept as text but passed through CBool on save, so it must hold a value such as "True",
    ''' "False" or a number, or the save reports a conversion error.
    ''' </summary>
    Public Property IsVoid As String
    Public Property AccountNumber As String

#End Region

#Region "Constructors"

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' When no country row matches, FirstOrDefault yields Nothing and ToString throws. The catch
    ''' then returns the given code unchanged, as it does for any lookup failure.
    ''' </summary>
    Public Shadows Function GetCountry(countryCode As String) As String
        Try
            Return (From form In Context.lkupCountries
                    Where (form.Code = countryCode)
                    Select form.Name).FirstOrDefault.ToString
        Catch ex As Exception
            Return countryCode
        End Try
    End Function

    ''' <summary>
    ''' Confirms and recalculates the 1096 only when a row was actually removed. Errors are shown in
    ''' a message box, and the method returns an empty string in every case.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim result = 0
            Dim parameters = New SQLiteParameter(3) {}
            parameters(1) = New SQLiteParameter("@ClientId", TransId)
            parameters(2) = New SQLiteParameter("@RecipientId", RecipientId)
            result = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm3921, parameters)
            If result > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, vbOKOnly, "Form 3921")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "Form 3921")
        End Try
        Return String.Empty
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clearing first means a failed query returns an emptied table rather than stale filer
            ' rows.
            DtFiler.Clear()
            Dim parameters = New SQLiteParameter(1) {}
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "Form 3921")
        End Try
        Return DtFiler
    End Function

    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim parameters = New SQLiteParameter(2) {}
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            parameters(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "Form 3921")
        End Try
        Return DtTax
    End Function

    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' Kept here because UpdateTaxData and UpdateTax1096 read the filer id from this
            ' property, not from a parameter.
            CurrFilerId = filerId
            Dim parameters = New SQLiteParameter(3) {}
            parameters(0) = New SQLiteParameter("@RecipientId", recipId)
            parameters(1) = New SQLiteParameter("@FilerId", filerId)
            parameters(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve3921, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "Form 3921")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' If the query fails or finds no row, Rows(0) throws. The message box then uses the passed
    ''' form name as its title, and "False" is returned.
    ''' </summary>
    Public Function IsPrinted3921(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim parameters = New SQLiteParameter(2) {}
            parameters(0) = New SQLiteParameter("@ClientId", TransId)
            parameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted3921, parameters).Tables(0)
            Return dtFlag.Rows(0).Item("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, form)
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty dictionary on success. Any exception is added under one fixed key with its
    ''' message, so callers check Count to detect failure.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim result = 0
        Dim errors As New Dictionary(Of String, String)

        Try
            ' Next ClientId is the highest existing one for this recipient plus one, e.g. "4" gives
            ' "5", or 1 when none exists.
            Dim transactionId As String = (From form In Context.IrsFormData3921 Where form.RecipientId = RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault
            If String.IsNullOrWhiteSpace(transactionId) Then
                ' transactionId is a String, so this 1 and the sum below are stored as text such
                ' as "1" or "5".
                transactionId = 1
            Else
                transactionId = Integer.Parse(transactionId) + 1
            End If

            Dim isUpdate As Boolean = False
            Dim values As SQLiteParameter()
            ' An existing TransId replaces the computed id and turns the save into an update of
            ' that row.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isUpdate = True
                transactionId = TransId 'get transaction Id
            End If

            values = New SQLiteParameter(19) {}
            ' Every save writes IsEFile 0, IsFinished 1 and IsPrinted 0 along with the edited
            ' fields.
            values(0) = New SQLiteParameter("@IsEFIle", 0)
            values(1) = New SQLiteParameter("@RecipientId", RecipientId)
            values(2) = New SQLiteParameter("@Dategranted", Dategranted)
            values(3) = New SQLiteParameter("@DateExercised", DateExercised)
            values(4) = New SQLiteParameter("@AmtExercisePrice", AmtExercisePrice)
            values(5) = New SQLiteParameter("@AmtFairMarket", AmtFairMarket)
            values(6) = New SQLiteParameter("@NumberOfShares", NumberOfShares)
            values(7) = New SQLiteParameter("@PropertyDesc1", PropertyDesc1)
            values(8) = New SQLiteParameter("@PropertyDesc2", PropertyDesc2)
            values(9) = New SQLiteParameter("@PropertyDesc3", PropertyDesc3)
            values(10) = New SQLiteParameter("@PropertyDesc4", PropertyDesc4)
            values(11) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            values(12) = New SQLiteParameter("@IsFinished", 1)
            values(13) = New SQLiteParameter("@ClientId", transactionId)
            values(14) = New SQLiteParameter("@IsVoid", IsVoid)
            values(15) = New SQLiteParameter("@IsPrinted", 0)
            values(16) = New SQLiteParameter("@IsCorrected", IsCorrected)
            values(17) = New SQLiteParameter("@AccountNumber", AccountNumber)
            values(18) = New SQLiteParameter("@FilerId", CurrFilerId)
            If Not isUpdate Then
                result = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm3921, values)
                ' Storing the new id means a second save of the same model updates this row
                ' instead of inserting another.
                If result > 0 Then TransId = transactionId.ToString()
            Else
                result = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm3921, values)
            End If
            ' Void forms are saved without a message and without a 1096 recalculation.
            If result > 0 AndAlso Not CBool(IsVoid) Then
                MsgBox(QueryBuilder.Taxformsaved, vbOKOnly, "Form 3921")
                UpdateTax1096()
            End If
        Catch ex As Exception
            errors.Add("Database Update Exception", ex.Message)
        End Try
        Return errors
    End Function

    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId. The temporary totals are cleared and recomputed.
    ''' Then the filer's 1096 marker is deleted if no Form 3921 rows remain, or updated or created
    ''' if some do.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim values = New SQLiteParameter(0) {}
            values(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            ' The temp table is emptied before CalculateTemp10963921 so totals from an earlier run
            ' are not mixed into this filer's figures.
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10963921, values)

            Dim sQuery = "Select * From viewForm3921PerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            ' No rows in the view means the filer has no Form 3921 data left.
            If DbUtils.ExecuteSqLiteDataset(DbConnString, sQuery).Tables(0).Rows.Count = 0 Then
                Dim strQuery = QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled3921")
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, strQuery, values)
            Else
                sQuery = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled3921 = 1;"
                ' An existing 1096 row already flagged for 3921 is updated; otherwise a new one is
                ' created.
                If DbUtils.ExecuteSqLiteDataset(DbConnString, sQuery).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled3921"))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled3921"))
                End If
            End If

        Catch ex As Exception
            ' Failures here are only shown. The saved or deleted form row stays changed, and its
            ' success message has already appeared.
            MsgBox(ex.Message, vbOKOnly, "Form 3921")
        End Try
    End Sub

#End Region

End Class
