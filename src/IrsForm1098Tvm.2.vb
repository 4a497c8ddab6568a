' Loads, saves and deletes one recipient's 1098-T form record in the SQLite data store, and keeps
' the filer's 1096 summary in step with it. The retrieve methods put their results in the
' inherited DtFiler and DtTax tables and also return them, so each call replaces what the previous
' one left there. RetrieveTaxData records CurrFilerId, which UpdateTaxData and the 1096 rebuild
' later use as the filer key, so it should run before a save. After a successful save or delete,
' UpdateTax1096 recalculates the summary. Database errors are shown in message boxes, except in
' UpdateTaxData, which returns them to the caller.
Imports System.Data.SQLite
Imports LanraNix.Utilities


Public Class IrsForm1098Tvm
    Inherits BaseIrsFormVm

    Public Property IsCorrected As Boolean

    Public Property RecipientId As Integer

    Public Property TransId As String

    Public Property CurrFilerId As Integer

    ''' <summary>
    ''' Form fields are kept as strings that start as the literal "Null", which the save check on
    ''' IsVoid treats as not set.
    ''' </summary>
    Public Property AccountNumber As String = "Null"

    Public Property AmtQualifiledReceived As String = "Null"

    Public Property AmtAmountsBilled As String = "Null"

    Public Property IsMethod As String = "Null"

    Public Property AmtAdjustmentsYear As String = "Null"

    Public Property AmtScholarships As String = "Null"

    Public Property AmtAdjustCsholarships As String = "Null"

    Public Property IsBegininJanuary As String = "Null"

    Public Property IsHalfTime As String = "Null"

    Public Property IsGraduate As String = "Null"

    Public Property AmtInsrefund As String = "Null"

    Public Property IsVoid As String = "Null"

    Public Property IsSolicitedTin As String = "Null"

    Public Sub New(currentRecipientVm As RecipientVm)

        MyBase.New(currentRecipientVm)


    End Sub

    ''' <summary>
    ''' Returns "1" only when the delete query removed at least one row, and otherwise "0",
    ''' including when an exception was caught and shown. A successful delete also rebuilds the 1096
    ''' summary.
    ''' </summary>
    Public Overrides Function Delete() As String
        Dim success = "0"

        Try
            Dim dbParams(3) As SQLiteParameter
            ' TransId is bound as the ClientId key, the same value UpdateTaxData writes as
            ' ClientId when it creates the row.
            dbParams(1) = New SQLiteParameter("@ClientId", TransId)
            dbParams(2) = New SQLiteParameter("@RecipientId", RecipientId)

            Dim rowCount As Integer = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1098T, dbParams)
            If rowCount > 0 Then
                success = "1"

                MsgBox(QueryBuilder.TaxformDeleted, vbApplicationModal, "1098-T")
                UpdateTax1096()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "1098-T")
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Clears DtFiler and then replaces it with the first table of the query result. If the query
    ''' fails, the cleared table is returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try

            DtFiler.Clear()
            Dim dbParams(1) As SQLiteParameter

            dbParams(0) = New SQLiteParameter("@FilerId", filerId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, dbParams).Tables(0)

        Catch ex As Exception

            MsgBox(ex.Message, vbApplicationModal, "1098-T")

        End Try

        Return DtFiler

    End Function

    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable

        Try

            DtTax.Clear()
            Dim dbParams(2) As SQLiteParameter

            dbParams(0) = New SQLiteParameter("@FilerId", filerId)
            dbParams(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, dbParams).Tables(0)

        Catch ex As Exception

            MsgBox(ex.Message, vbApplicationModal, "1098-T")

        End Try

        Return DtTax

    End Function

    ''' <summary>
    ''' Besides loading the form rows, this stores filerId in CurrFilerId for later saves and 1096
    ''' updates.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable

        Try

            DtTax = New DataTable()
            CurrFilerId = filerId
            Dim dbParams(3) As SQLiteParameter

            dbParams(0) = New SQLiteParameter("@RecipientId", recipId)
            dbParams(1) = New SQLiteParameter("@FilerId", filerId)
            dbParams(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1098T, dbParams).Tables(0)

        Catch ex As Exception

            MsgBox(ex.Message, vbApplicationModal, "1098-T")

        End Try

        Return DtTax

    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text. If no row matches, Rows(0)
    ''' throws and the method returns "False" after showing the message. The form argument is used
    ''' only as the message box title.
    ''' </summary>
    Public Function IsPrinted1098T(ByRef form As String) As String

        Try

            DtFiler.Clear()
            Dim dbParams(2) As SQLiteParameter

            dbParams(0) = New SQLiteParameter("@ClientId", TransId)
            dbParams(1) = New SQLiteParameter("@RecipientId", RecipientId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1098T, dbParams).Tables(0)
            Return DtFiler.Rows(0)("IsPrinted").ToString

        Catch ex As Exception

            MsgBox(ex.Message, vbApplicationModal, form)

            Return "False"
        End Try

    End Function

    ''' <summary>
    ''' Works like IsPrinted1098T, but reads the IsEFile column.
    ''' </summary>
    Public Function IsEfiled1098T(ByRef form As String) As String

        Try

            DtFiler.Clear()
            Dim dbParams(2) As SQLiteParameter

            dbParams(0) = New SQLiteParameter("@ClientId", TransId)
            dbParams(1) = New SQLiteParameter("@RecipientId", RecipientId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1098T, dbParams).Tables(0)
            Return DtFiler.Rows(0)("IsEFile").ToString

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, form)

            Return "False"
        End Try

    End Function


    ''' <summary>
    ''' Inserts a new form when TransId is blank and updates the existing one otherwise. The
    ''' returned dictionary is empty on success and holds one entry when an exception was caught.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        Dim errorDict As New Dictionary(Of String, String)
        Dim rowCount As Integer
        ' The next transaction number is one past the recipient's current maximum, so "4" gives 5,
        ' and a blank result gives 1.
        Dim lastTrans = DataAccess.GetMaxTransaction("IrsFormData1098T", RecipientId)

        If String.IsNullOrWhiteSpace(lastTrans) Then
            lastTrans = 1
        Else
            lastTrans = (CInt(lastTrans) + 1)
        End If

        Dim update As Boolean = False

        Try

            ' A non-blank TransId overrides the computed number, so the update targets the form
            ' already loaded.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                update = True
                lastTrans = TransId
            End If

            Dim dbParams(20) As SQLiteParameter

            ' Every save writes IsEFile 0, IsVoid 0, IsPrinted 0 and IsFinished 1, whatever values
            ' were loaded before.
            dbParams(0) = New SQLiteParameter("@IsEFile", 0)
            dbParams(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dbParams(2) = New SQLiteParameter("@AmtTuition", AmtQualifiledReceived)
            dbParams(3) = New SQLiteParameter("@AmtAdjustments", AmtAdjustmentsYear)
            dbParams(4) = New SQLiteParameter("@AmtGrants", AmtScholarships)
            dbParams(5) = New SQLiteParameter("@AmtRefund", AmtInsrefund)
            dbParams(6) = New SQLiteParameter("@AmtAdjustPriorYear", AmtAdjustCsholarships)
            dbParams(7) = New SQLiteParameter("@IsGraduate", IsGraduate)
            dbParams(8) = New SQLiteParameter("@IsAcademicPeriod", IsBegininJanuary)
            dbParams(9) = New SQLiteParameter("@IsHalfTime", IsHalfTime)
            dbParams(10) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            dbParams(11) = New SQLiteParameter("@IsFinished", 1)
            dbParams(12) = New SQLiteParameter("@ClientId", lastTrans)
            dbParams(13) = New SQLiteParameter("@IsVoid", 0)
            dbParams(14) = New SQLiteParameter("@IsPrinted", 0)
            dbParams(15) = New SQLiteParameter("@IsCorrected", IsCorrected)
            dbParams(16) = New SQLiteParameter("@AccountNumber", AccountNumber)
            dbParams(17) = New SQLiteParameter("@IsSolicitedTIN", IsSolicitedTin)
            dbParams(18) = New SQLiteParameter("@FilerId", CurrFilerId)

            If Not update Then
                rowCount = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1098T, dbParams)
            Else
                rowCount = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1098T, dbParams)
            End If
            ' The follow-up work runs only when the query affected rows and the form is not void.
            ' A value other than "Null" goes through CBool, and if it can't be converted, the
            ' exception is reported through the returned dictionary.
            If rowCount > 0 AndAlso (IsVoid = "Null" OrElse CBool(IsVoid) = False) Then

                MsgBox(QueryBuilder.TaxformSaved, vbApplicationModal, "1098-T")

                ' This runs without parameters, after the form row has been written.
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1098T)
                UpdateTax1096()
            End If

        Catch ex As Exception
            errorDict.Add("Database Update Exception", ex.Message)

        End Try
        Return errorDict

    End Function

    ''' <summary>
    ''' Rebuilds the filer's 1096 data from its 1098-T forms. It clears the temp table, recalculates
    ''' it for CurrFilerId, and then checks the per-recipient view. If the filer has no 1098-T rows
    ''' left, its 1096 record flagged for 1098-T is deleted. Otherwise, the record is updated if one
    ''' already exists, or created if it doesn't.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim dbParams(0) As SQLiteParameter
            dbParams(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961098T, dbParams)
            Dim sqlString = "Select * From viewForm1098TPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId

            If DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlString).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1098T"))
            Else
                ' An existing 1096 row with IsFiled1098T = 1 decides between updating it and
                ' creating a new one.
                sqlString = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1098T = 1;"
                If DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlString).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled1098T"))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled1098T"))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "1098-T")
        End Try

    End Sub
End Class
