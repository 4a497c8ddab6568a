' View model for one recipient's Form 3922 record. Its properties hold the form's fields, and its
' methods read, save and delete that form's row in an SQLite database through DbUtils and
' QueryBuilder. RetrieveTaxData stores the filer id in CurrFilerId, which UpdateTaxData and the
' 1096 refresh later use, so it should run before a save or delete. TransId and RecipientId
' together pick the form row; an empty TransId makes a save insert a new row. Every successful
' save of a non-void form, and every successful delete, rebuilds the filer's 1096 summary through
' UpdateTax1096.
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.ViewModel.BaseIrsFormVm
Imports LanraNix.Utilities
Imports System.Data.SQLite
Public Class IrsForm3922Vm
    Inherits BaseIrsFormVm
    Public Sub New(ByVal currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub
#Region "Properties"

    Public Property IsCorrected As Boolean
    Public Property RecipientId As Integer
    Public Property TransId As String
    Public Property CurrFilerId As Integer
    Public Property Dategranted As String
    Public Property DateExercised As String
    Public Property AmtFmvGrant As String
    Public Property AmtFmvExercise As String
    Public Property NumberOfShares As String
    Public Property AmtExercisePrice As String
    Public Property DateTransferred As String
    Public Property AmtDeterminedOption As String
    Public Property IsVoid As String
    Public Property AccountNumber As String
    ''' <summary>
    ''' Looks up the country name for the code in Context.lkupCountries. When no row matches,
    ''' FirstOrDefault yields Nothing and reading Name throws, so the catch hands back the code
    ''' itself unchanged.
    ''' </summary>
    Public Function GetCountry(countryCode As String) As String
        Try
            Return (From form In Context.lkupCountries Where form.Code = countryCode).FirstOrDefault.Name.ToString()
        Catch ex As Exception
            Return countryCode
        End Try
    End Function
#End Region
#Region "Functions"

    ''' <summary>
    ''' Removes the row chosen by TransId (sent as the client id) and RecipientId. The notice and
    ''' 1096 refresh happen only when a row was actually deleted; the result is always an empty
    ''' string, and errors appear in a message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim par(3) As SQLiteParameter

            par(1) = New SQLiteParameter("@ClientId", TransId)
            par(2) = New SQLiteParameter("@RecipientId", RecipientId)
            If DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm3922, par) > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, , "Form 3922")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "Form 3922")

        End Try
        Return String.Empty
    End Function
    Public Overloads Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' The shared DtFiler is cleared first, so if the query throws, the caller gets an
            ' empty table rather than the previous filer's data.
            DtFiler.Clear()
            Dim par(1) As SqLiteParameter
            par(0) = New SqLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, par).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "Form 3922")
        End Try
        Return DtFiler
    End Function
    Public Overloads Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' Clears the shared DtTax the same way, so a failed query returns an empty table
            ' instead of stale rows.
            DtTax.Clear()
            Dim par(2) As SQLiteParameter
            par(0) = New SQLiteParameter("@FilerId", filerId)
            par(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, par).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "Form 3922")
        End Try
        Return DtTax
    End Function
    Public Overloads Function RetrieveTaxData(
        ByRef recipId As Integer, byref filerId As Integer, byref transaction as string) As DataTable
        Try
            DtTax.Clear()
            ' CurrFilerId is remembered here because UpdateTaxData sends it as @FilerId and
            ' UpdateTax1096 rebuilds totals for it.
            CurrFilerId = filerId
            Dim par(3) As SQLiteParameter
            par(0) = New SQLiteParameter("@RecipientId", recipId)
            par(1) = New SQLiteParameter("@FilerId", filerId)
            par(2) = new SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, Querybuilder.Retrieve3922, par).Tables(0)


        Catch ex As Exception
            MsgBox(ex.Message, , "Form 3922")
        End Try
        Return DtTax

    End Function
    Public Function IsPrinted3922(ByRef form As String) As String

        Try
            Dim dtFlag As DataTable
            Dim par(2) As SqLiteParameter
            par(0) = New SqLiteParameter("@ClientId", TransId)
            par(1) = New SqLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted3922, par).Tables(0)
            ' Returns the IsPrinted flag as text. If no row matches, Rows(0) throws and the catch
            ' shows the error under the given form title and returns "False".
            Return dtFlag.Rows(0)("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            Return "False"
        End Try

    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim returnValue = New Dictionary(Of String, String)
        Try
            ' Finds this recipient's largest numeric ClientId; ordering by length before value
            ' makes "10" rank above "9", which plain text ordering would not.
            Dim newClientId As String = (From form In Context.IrsFormData3922
                                     Where form.RecipientId = RecipientId
                                     Order By form.ClientId.Length Descending, form.ClientId Descending).Take(1).Select(Of String)(Function(form) form.ClientId).FirstOrDefault

            ' Worked case: with no earlier forms the id becomes 1; with a highest id of "9" it
            ' becomes 10.
            If String.IsNullOrWhiteSpace(newClientId) Then
                newClientId = 1
            Else
                newClientId = Integer.Parse(newClientId) + 1
            End If
            Dim r As Integer
            Dim hasClientIdValue As Boolean = False

            ' A non-empty TransId means the form already exists, so its id is kept and the save
            ' below becomes an update.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                hasClientIdValue = True
                newClientId = TransId
            End If
            'insert record statement
            Dim par(19) As SQLiteParameter
            par(0) = New SQLiteParameter("@IsEFIle", 0)
            par(1) = New SQLiteParameter("@RecipientId", RecipientId)
            par(2) = New SQLiteParameter("@Dategranted", Dategranted)
            par(3) = New SQLiteParameter("@DateExercised", DateExercised)
            par(4) = New SQLiteParameter("@AmtExercisePrice", AmtExercisePrice)
            par(5) = New SQLiteParameter("@AmtFMVGrant", AmtFmvGrant)
            par(6) = New SQLiteParameter("@NumberOfShares", NumberOfShares)
            par(7) = New SQLiteParameter("@AmtFMVExercise", AmtFmvExercise)
            par(8) = New SQLiteParameter("@DateTransferred", DateTransferred)
            par(9) = New SQLiteParameter("@AmtDeterminedOption", AmtDeterminedOption)
            par(10) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            par(11) = New SQLiteParameter("@IsFinished", 1)
            par(12) = New SQLiteParameter("@ClientId", newClientId)
            par(13) = New SQLiteParameter("@IsVoid", IsVoid)
            par(14) = New SQLiteParameter("@IsPrinted", 0)
            par(15) = New SQLiteParameter("@IsCorrected", IsCorrected)
            par(16) = New SQLiteParameter("@AccountNumber", AccountNumber)
            par(17) = New SQLiteParameter("@FilerId", CurrFilerId)

            ' Both the insert and update queries receive the same parameter array; which one runs
            ' depends only on whether TransId was empty.
            If Not hasClientIdValue Then 'INSERT
                r = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm3922, par)
                ' TransId is set only after the insert writes a row, so the next save of this form
                ' updates that row instead of inserting a duplicate.
                If r > 0 Then TransId = newClientId.ToString()
            Else 'UPDATE
                r = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm3922, par)
            End If

            ' Voided forms are saved silently without refreshing the 1096. IsVoid must convert
            ' with CBool (for example "True" or "False"); otherwise the exception lands in the
            ' returned dictionary.
            If r > 0 AndAlso Not CBool(IsVoid) Then
                MsgBox(QueryBuilder.Taxformsaved, , "Form 3922")
                UpdateTax1096()
            End If

        Catch ex As Exception
            ' An empty dictionary means no exception occurred; any failure comes back under the
            ' key "Database Update Exception".
            returnValue.Add("Database Update Exception", ex.Message)
        End Try
        Return returnValue
    End Function
    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId: the temporary 1096 data is cleared and
    ''' recalculated from this filer's Form 3922 rows, then the stored 1096 row is deleted, updated
    ''' or created.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim par(0) As SQLiteParameter
            par(0) = New SqLiteParameter("@FilerId", CurrFilerId)

            Dim tmp1096 = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096)
            Dim result = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10963922, par)
            ' The view matches the filer through its CompFedId column.
            Dim getForm = "Select * From viewForm3922PerRecipientPerFiler WHERE CompFedId = " & CurrFilerId



            Dim dtForm3922 = DbUtils.ExecuteSqLiteDataset(DbConnString, getForm).Tables(0)
            ' When the filer has no Form 3922 rows left, its 1096 row flagged IsFiled3922 is
            ' removed.
            If dtForm3922.Rows.Count() = 0 Then
                Dim delete1096 = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled3922"), par)
            Else
                Dim getTax1096filing = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled3922 = 1;"
                Dim dt1096 = DbUtils.ExecuteSqLiteDataset(DbConnString, getTax1096filing).Tables(0)
                ' Otherwise an existing IsFiled3922 row for the filer is updated, and one is
                ' created only when none exists yet.
                If dt1096.Rows.Count > 0 Then
                    Dim update1096 = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled3922"))
                Else
                    Dim create1096 = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled3922"))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "Form 3922")
        End Try
    End Sub

#End Region


End Class
