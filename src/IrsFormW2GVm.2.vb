' Backs a W-2G form screen by holding the box values, loading filer, recipient and saved-form rows
' into the base class's DtFiler and DtTax tables, and saving, deleting or checking the print flag
' through SQLite statements supplied by QueryBuilder. A saved form is keyed by TransId, bound as
' @ClientId, together with RecipientId. After a delete or a non-void save that changes a row,
' UpdateTax1096 rebuilds the filer's 1096 summary for CurrFilerId. RetrieveTaxData is the only
' code in this class that sets CurrFilerId, so it is expected to run before saving or deleting.
' Most failures are shown in a message box rather than thrown.
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class IrsFormW2GVm
    Inherits BaseIrsFormVm

    Public Property RecipientId As Integer
    Public Property TransId As String
    Public Property CurrFilerId As Integer

    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    ''' <summary>
    ''' Amounts, dates and text boxes are kept as strings and bound to the statements exactly as
    ''' entered, with no parsing or range check in this class.
    ''' </summary>
    Public Property AmtReportWinnings As String
    Public Property DateWon As String
    Public Property WagerType As String

    Public Property WindowTaxId As String
    Public Property AmtFederalTax As String
    Public Property TransactionName As String
    Public Property RaceName As String
    Public Property AmtWagerWinnings As String
    Public Property CashierNumber As String
    Public Property WindowNumber As String
    Public Property FirstId As String
    Public Property SecondId As String
    Public Property StateName As String
    Public Property StateId As String
    Public Property StateWinnings As String
    Public Property StateTaxWithheld As String
    Public Property LocalWinnings As String
    Public Property LocalTaxWithheld As String
    Public Property LocalName As String

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    ''' <summary>
    ''' Deletes the form for TransId and RecipientId and refreshes the 1096 summary only when at
    ''' least one row was removed. It always returns an empty string, and errors appear only as a
    ''' message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqlParamsPayer(3) As SQLiteParameter
            sqlParamsPayer(1) = New SQLiteParameter("@ClientId", TransId)
            sqlParamsPayer(2) = New SQLiteParameter("@RecipientId", RecipientId)

            ' A count above zero means the TransId and RecipientId pair matched a stored form.
            If DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxFormW2G, sqlParamsPayer) > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, vbApplicationModal, "W-2G")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "W-2G")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Clears DtFiler and then replaces it with the first table of the filer query. If the query
    ''' throws, the cleared table is returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try

            DtFiler.Clear()

            Dim sqlParam(1) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@FilerId", filerId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, sqlParam).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "W-2G")
        End Try
        Return DtFiler
    End Function
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try

            DtTax.Clear()
            ' Recorded before the query runs, so a later save or 1096 refresh uses this filer even
            ' if the lookup fails.
            CurrFilerId = filerId

            Dim sqlParam(3) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlParam(1) = New SQLiteParameter("@FilerId", filerId)
            sqlParam(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.RetrieveW2G, sqlParam).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "W-2G")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Writes into the same DtTax table as RetrieveTaxData, so calling it replaces any form data
    ''' loaded earlier.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try

            DtTax.Clear()

            Dim sqlParam(2) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParam(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParam).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "W-2G")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text. The form argument is used
    ''' only as the message box title, and any error, including no matching row, yields "False".
    ''' </summary>
    Public Function IsPrintedW2G(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim sqlParam(2) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParam(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrintedW2G, sqlParam).Tables(0)
            Return dtFlag.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, form)
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates the current form. It returns an empty dictionary on success, or a single
    ''' "Database Update Exception" entry holding the error text.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)
        Dim rowsaffected As Integer
        ' A new form id is one more than the recipient's highest stored id, and a blank maximum
        ' starts at 1; for example, a maximum of "4" gives 5. This value is thrown away when
        ' updating.
        Dim transactionid = DataAccess.GetMaxTransaction("IrsFormDataW2g", Me.RecipientId)
        If String.IsNullOrWhiteSpace(transactionid) Then
            transactionid = 1
        Else
            transactionid = Integer.Parse(transactionid) + 1
        End If

        Dim Isupdate As Boolean = False

        Try


            ' A non-blank TransId selects an update and keeps the existing id.
            If TransId IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(TransId) Then
                Isupdate = True
                transactionid = TransId
            End If

            Dim SqlPrams1(27) As SQLiteParameter
            SqlPrams1(0) = New SQLiteParameter("@AmtReportWinnings", AmtReportWinnings)
            SqlPrams1(1) = New SQLiteParameter("@DateWon", DateWon)
            SqlPrams1(2) = New SQLiteParameter("@WagerType", WagerType)
            SqlPrams1(3) = New SQLiteParameter("@AmtFederalTax", AmtFederalTax)
            SqlPrams1(4) = New SQLiteParameter("@TransactionName", TransactionName)
            SqlPrams1(5) = New SQLiteParameter("@RaceName", RaceName)
            SqlPrams1(6) = New SQLiteParameter("@AmtWagerWinnings", AmtWagerWinnings)
            SqlPrams1(7) = New SQLiteParameter("@CashierNumber", CashierNumber)
            SqlPrams1(8) = New SQLiteParameter("@WindowNumber", WindowNumber)
            SqlPrams1(9) = New SQLiteParameter("@FirstId", FirstId)
            SqlPrams1(10) = New SQLiteParameter("@SecondId", SecondId)
            SqlPrams1(11) = New SQLiteParameter("@StateName", StateName)
            SqlPrams1(12) = New SQLiteParameter("@StateId", StateId)
            SqlPrams1(13) = New SQLiteParameter("@StateWinnings", StateWinnings)
            SqlPrams1(14) = New SQLiteParameter("@StateTaxWithheld", StateTaxWithheld)
            SqlPrams1(15) = New SQLiteParameter("@LocalWinnings", LocalWinnings)
            SqlPrams1(16) = New SQLiteParameter("@LocalTaxWithheld", LocalTaxWithheld)
            SqlPrams1(17) = New SQLiteParameter("@LocalName", LocalName)
            ' Inserts and updates share one parameter set, so every save clears the e-file and
            ' printed flags and marks the form finished.
            SqlPrams1(18) = New SQLiteParameter("@IsEFile", 0)
            SqlPrams1(19) = New SQLiteParameter("@IsCorrected", IsCorrected)
            SqlPrams1(20) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            SqlPrams1(21) = New SQLiteParameter("@IsFinished", 1)
            SqlPrams1(22) = New SQLiteParameter("@ClientId", transactionid)
            SqlPrams1(23) = New SQLiteParameter("@RecipientId", RecipientId)
            SqlPrams1(24) = New SQLiteParameter("@IsVoid", IsVoid)
            SqlPrams1(25) = New SQLiteParameter("@IsPrinted", 0)
            SqlPrams1(26) = New SQLiteParameter("@FilerId", CurrFilerId)


            If Not Isupdate Then
                rowsaffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateFormW2G, SqlPrams1)
            Else
                rowsaffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateFormW2G, SqlPrams1)
            End If

            ' Voided forms save silently and do not trigger the 1096 refresh.
            If rowsaffected > 0 AndAlso IsVoid = False Then MsgBox(QueryBuilder.TaxformSaved, vbApplicationModal, "W-2G")

            If rowsaffected > 0 AndAlso IsVoid = False Then UpdateTax1096()

        Catch ex As Exception
            returnValue.Add("Database Update Exception", ex.Message)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Rebuilds the temporary 1096 data for CurrFilerId, then chooses one of three steps for the
    ''' IsFiledW2g summary row: delete it, update it or create it.
    ''' </summary>
    Private Sub UpdateTax1096()

        Try
            Dim sqlparam(0) As SQLiteParameter
            sqlparam(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            ' The temporary table is emptied first, so the recalculation starts from the current
            ' W-2G rows only.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp1096W2G, sqlparam)
            Dim Query = "Select * From viewFormW2gPerRecipientPerFiler WHERE CompFedId = @FilerId"
            Dim dsFormsW2g = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Query, sqlparam)
            Dim sql As String
            ' If no W-2G rows remain for the filer, for example after deleting the filer's last
            ' form, the W-2G 1096 row is deleted.
            If dsFormsW2g.Tables(0).Rows.Count = 0 Then
                sql = QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiledW2g")
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sql, sqlparam)
            Else
                Dim Query1096 = "Select * From IrsFormData1096 WHERE FilerId = @FilerId AND IsFiledW2g = 1"
                Dim dsTax1096Temp = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, Query1096, sqlparam)
                ' If a W-2G 1096 row already exists it is updated; otherwise a new one is created.
                ' Both statements are built from the column name alone and take no parameters.
                If dsTax1096Temp.Tables(0).Rows.Count > 0 Then
                    sql = QueryBuilder.Update1096("IsFiledW2g")
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sql, Nothing)
                Else
                    sql = QueryBuilder.Create1096("IsFiledW2g")
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sql, Nothing)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal, "W-2G")
        End Try


    End Sub

End Class
