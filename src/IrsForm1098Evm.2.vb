' Keeps one IRS 1098-E record for a single recipient and reads and writes it in SQLite through
' DbUtils, using query text from QueryBuilder and the connection string on Base. The retrieve
' methods load rows into the DtFiler and DtTax tables, which are shared and overwritten by later
' calls. RetrieveTaxData also records the filer in CurrFilerId, and saving and the 1096 refresh
' bind that value as @FilerId, so it must be set before either runs. UpdateTaxData inserts or
' updates the row, and it and Delete then rebuild the filer's 1096 summary through UpdateTax1096.
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class IrsForm1098Evm
    Inherits BaseIrsFormVm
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

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub
    ''' <summary>
    ''' Deletes the row that matches TransId and RecipientId. Only when at least one row is affected
    ''' does it show a confirmation and rebuild the 1096 summary. It returns an empty string on
    ''' every path, and exceptions are shown in a message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim args(3) As SqLiteParameter
            args(1) = New SqLiteParameter("@ClientId", TransId)
            args(2) = New SqLiteParameter("@RecipientId", RecipientId)
            If DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1098E, args) > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, , "1098-E")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "1098-E")
        End Try
        Return String.Empty
    End Function
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clears the shared table first, so if the query throws, the caller gets an empty
            ' table.
            DtFiler.Clear()
            Dim args(1) As SqLiteParameter
            args(0) = New SqLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, args).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1098-E")
        End Try
        Return DtFiler
    End Function
    Public Function RetrieveTaxData(ByRef reciptId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            ' A new table means a failed query returns an empty table. CurrFilerId is assigned
            ' before the query runs, so it is set even when the query fails.
            DtTax = New DataTable()
            CurrFilerId = filerId
            Dim args(3) As SqLiteParameter
            args(0) = New SqLiteParameter("@RecipientId", reciptId)
            args(1) = New SqLiteParameter("@FilerId", filerId)
            args(2) = New SqLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1098E, args).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1098-E")
        End Try
        Return DtTax
    End Function
    Public Function RetrieveRecipientData(ByRef reciptId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' Reuses DtTax, so the rows loaded by RetrieveTaxData are discarded.
            DtTax.Clear()
            Dim args(2) As SqLiteParameter
            args(0) = New SqLiteParameter("@FilerId", filerId)
            args(1) = New SqLiteParameter("@RecipientId", reciptId)
            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, args).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1098-E")
        End Try
        Return DtTax
    End Function

    Public Function IsPrinted1098E(ByRef form As String) As String
        Try
            DtFiler.Clear()
            Dim args(2) As SqLiteParameter
            args(0) = New SqLiteParameter("@ClientId", TransId)
            args(1) = New SqLiteParameter("@RecipientId", RecipientId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1098E, args).Tables(0)
            ' If no row matches, Rows(0) throws and the handler returns "False". The form argument
            ' is used only as the message box title.
            Return DtFiler.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            Return "False"
        End Try
    End Function
    Public Function IsEfiled1098E(ByRef form As String) As String
        Try
            DtFiler.Clear()
            Dim args(2) As SqLiteParameter
            args(0) = New SqLiteParameter("@ClientId", TransId)
            args(1) = New SqLiteParameter("@RecipientId", RecipientId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1098E, args).Tables(0)
            ' Same pattern as IsPrinted1098E: a missing row or an error yields "False".
            Return DtFiler.Rows(0)("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            Return "False"
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)
        Dim result As Integer
        ' The next transaction number is the current maximum plus one. For example, a maximum of
        ' "4" gives "5", and no existing rows gives "1".
        Dim trans As String = DataAccess.GetMaxTransaction("IrsFormData1098E", RecipientId)
        If (String.IsNullOrWhiteSpace(trans)) Then
            trans = CStr(1)
        Else
            trans = CStr(Int32.Parse(trans) + 1)
        End If
        Dim bIsUpdate As Boolean = False
        Try
            ' An existing TransId makes this an update, and the computed number is discarded.
            If (Not String.IsNullOrWhiteSpace(Me.TransId)) Then
                bIsUpdate = True
                trans = Me.TransId
            End If
            Dim args(17) As SqLiteParameter
            args(0) = New SqLiteParameter("@AccountNumber", Me.AccountNumber)
            args(1) = New SqLiteParameter("@AmtLoanInterest", Me.AmtLoanInterest)
            args(2) = New SqLiteParameter("@IsFeeIncluded", Me.IsFeeIncluded)
            ' Every save stores the form as finished, not e-filed and not printed, whatever its
            ' earlier state.
            args(8) = New SqLiteParameter("@IsEFile", 0)
            args(9) = New SqLiteParameter("@IsCorrected", Me.IsCorrected)
            args(10) = New SqLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            args(11) = New SqLiteParameter("@IsFinished", 1)
            args(12) = New SqLiteParameter("@ClientId", trans)
            args(13) = New SqLiteParameter("@RecipientId", Me.RecipientId)
            args(14) = New SqLiteParameter("@IsVoid", Me.IsVoid)
            args(15) = New SqLiteParameter("@IsPrinted", 0)
            args(16) = New SqLiteParameter("@FilerId", Me.CurrFilerId)
            If (Not bIsUpdate) Then
                result = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1098E, args)
            Else
                result = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1098E, args)
            End If

            ' The confirmation and the 1096 refresh happen only when a row changed and the form is
            ' not void.
            If result > 0 Then
                If Not IsVoid Then
                    MsgBox(QueryBuilder.TaxformSaved, , "1098-E")
                    UpdateTax1096()
                End If
            End If
        Catch ex As Exception
            ' An empty dictionary tells the caller the save succeeded.
            errors.Add("Database Update Exception", ex.Message)
        End Try
        Return errors
    End Function

    ''' <summary>
    ''' Recomputes the filer's 1096 totals in a temp table. If the per-recipient view has no 1098-E
    ''' rows for the filer, it deletes the 1096 entry flagged for 1098-E. Otherwise it updates an
    ''' existing flagged 1096 row or creates one.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim args(0) As SqLiteParameter
            args(0) = New SqLiteParameter("@FilerId", Me.CurrFilerId)
            ' Emptying the temp table first keeps totals from an earlier calculation out of this
            ' one.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961098E, args)
            Dim strQuery As String = "Select * From viewForm1098ePerRecipientPerFiler WHERE CompFedId = " & Me.CurrFilerId


            Dim irsFormDataRecepient As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, strQuery).Tables(0)

            If irsFormDataRecepient.Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(Me.CurrFilerId, "IsFiled1098E"))
            Else
                Dim Query As String = "Select * From IrsFormData1096 WHERE FilerId = " & Me.CurrFilerId & " AND IsFiled1098E = 1"
                Dim IsFiledForm1096OnDb As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Query).Tables(0)
                If IsFiledForm1096OnDb.Rows.Count > 0 Then
                    ' Update1096 and Create1096 take no filer argument, so they rely on the temp
                    ' table that was just recalculated for this filer.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled1098E"))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled1098E"))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "1098-E")
        End Try
    End Sub


End Class
