' Holds the fields of one 1099-S form and moves them between its properties and the SQLite
' database through DbUtils and QueryBuilder. The retrieval methods fill the inherited DtFiler and
' DtTax tables. RetrieveTaxData also records the filer id that saving and the 1096 refresh depend
' on. Saving and deleting both end by rebuilding the filer's 1096 summary through UpdateTax1096.
' Errors appear as modal message boxes, except in UpdateTaxData, which returns them in a
' dictionary.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class IrsForm1099Svm
    Inherits BaseIrsFormVm

#Region "Properties"
    Public Property RecipientId() As Integer
    Public Property TransId() As String
    Public Property CurrFilerId() As Integer

    Private Property FormTableName As String
    Public Property IsVoid() As Boolean
    Public Property IsFinished() As Boolean
    Public Property IsCorrected() As Boolean
    Public Property AccountNumber() As String
    Public Property ClosingDate() As String
    Public Property AmtGrossProceeds() As String
    Public Property AmtCashProceeds() As String
    Public Property AmtDigitalProceeds() As String
    Public Property AmtRealEstateTax() As String
    Public Property Description1() As String
    Public Property Description2() As String
    Public Property Description3() As String
    Public Property IsServices() As String
    Public Property IsForeigner() As String

    ' Digital Asset
    Public Property DigitalAssetCode() As String
    Public Property DigitalAssetName() As String
    Public Property DigitalAssetNumber() As String
    Public Property DigitalAssetDate() As String
#End Region

#Region "Constructor"

    Sub New(ByVal currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
        FormTableName = "IrsFormData1099S"
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Removes the stored form matching TransId and RecipientId. Only when a row was actually
    ''' removed does it report this and refresh the 1096 totals. The return value is an empty string
    ''' in every case.
    ''' </summary>
    Public Overrides Function Delete() As String

        Try
            Dim sqlParameters(3) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FormTable", FormTableName)
            sqlParameters(1) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(2) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim nRecs = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1099S, sqlParameters)
            If nRecs > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")
                UpdateTax1096()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Replaces DtFiler with the first table of the filer query. If the query throws, the already
    ''' cleared table is returned, so callers get zero rows instead of an exception. filerId is
    ''' passed ByRef but never changed.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            DtFiler.Clear()
            Dim sqlParameters(1) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, sqlParameters).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")

        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' Besides loading the stored 1099-S row for this recipient, filer and transaction into DtTax,
    ''' it stores filerId in CurrFilerId, which UpdateTaxData and UpdateTax1096 need, so call it
    ''' before saving.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable

        Try
            DtTax.Clear()
            Me.CurrFilerId = filerId
            Dim sqlParameters(3) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@RecipientId", recipId)

            sqlParameters(1) = New SQLiteParameter("@FilerId", filerId)

            sqlParameters(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1099S, sqlParameters).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")
        End Try
        Return DtTax
    End Function
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable

        Try
            ' Clear empties the table object DtTax currently refers to, which may be the one
            ' RetrieveTaxData returned earlier, before DtTax is replaced with the recipient rows.
            DtTax.Clear()

            Dim sqlParameters(2) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)

            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameters).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text. With no matching row,
    ''' Rows(0) throws, a message box appears with form as its caption, and "False" is returned.
    ''' </summary>
    Public Function IsPrinted1099S(ByRef form As String) As String

        Try
            Dim dtFlag As DataTable
            Dim sqlParameters(2) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)

            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1099S, sqlParameters).Tables(0)
            Return dtFlag.Rows(0)("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, form)

        End Try
        Return Boolean.FalseString
    End Function
    ''' <summary>
    ''' Follows the same pattern as IsPrinted1099S, reading the IsEFile column instead.
    ''' </summary>
    Public Function IsEfiled1099S(ByRef form As String) As String

        Try
            Dim dtFlag As DataTable
            Dim sqlParameters(2) As SQLiteParameter

            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)

            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1099S, sqlParameters).Tables(0)

            Return dtFlag.Rows(0)("IsEFile").ToString

        Catch ex As Exception
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, form)
        End Try
        Return Boolean.FalseString

    End Function
    ''' <summary>
    ''' An empty returned dictionary only means no exception was raised; a save that affected no
    ''' rows also returns it empty.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        ' Messaging queue. This dictionary returns messages to the UI.
        Dim dct As New Dictionary(Of String, String)

        Try
            Dim rowsaffected As Integer
            ' The next number is computed even for an existing form but only used for a new one. A
            ' stored maximum of "7" gives "8", and no stored row gives "1".
            Dim transactionId As String = DataAccess.GetMaxTransaction("IrsFormData1099S", Me.RecipientId)
            If String.IsNullOrWhiteSpace(transactionId) Then
                transactionId = 1
            Else
                transactionId = Integer.Parse(transactionId) + 1
            End If

            Dim boolUpdateForm As Boolean = False
            ' A known TransId turns this into an update of that row, and the computed next number
            ' is discarded.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                boolUpdateForm = True
                transactionId = Me.TransId
            End If

            Dim sqlParameters(24) As SQLiteParameter
            ' The same array feeds either CreateForm1099S or UpdateForm1099S, so these names must
            ' match the placeholders in both queries.
            sqlParameters(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            sqlParameters(1) = New SQLiteParameter("@ClosingDate", ClosingDate)
            sqlParameters(2) = New SQLiteParameter("@AmtGrossProceeds", AmtGrossProceeds)
            sqlParameters(3) = New SQLiteParameter("@Description1", Description1)
            sqlParameters(4) = New SQLiteParameter("@Description2", Description2)
            sqlParameters(5) = New SQLiteParameter("@Description3", Description3)
            sqlParameters(6) = New SQLiteParameter("@IsServices", IsServices)
            sqlParameters(7) = New SQLiteParameter("@IsForeigner", IsForeigner)
            sqlParameters(8) = New SQLiteParameter("@AmtRealEstateTax", AmtRealEstateTax)
            sqlParameters(9) = New SQLiteParameter("@IsEFile", 0) 'IsEFile False should = 0
            sqlParameters(10) = New SQLiteParameter("@IsCorrected", Me.IsCorrected)
            sqlParameters(11) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            ' Every save sends the fixed flags IsFinished = 1, IsEFile = 0 and IsPrinted = 0.
            sqlParameters(12) = New SQLiteParameter("@IsFinished", 1)
            sqlParameters(13) = New SQLiteParameter("@ClientId", transactionId)
            sqlParameters(14) = New SQLiteParameter("@RecipientId", RecipientId)
            sqlParameters(15) = New SQLiteParameter("@IsVoid", Me.IsVoid)
            sqlParameters(16) = New SQLiteParameter("@IsPrinted", 0)
            sqlParameters(17) = New SQLiteParameter("@FilerId", Me.CurrFilerId)
            sqlParameters(18) = New SQLiteParameter("@AmtCashProceeds", AmtCashProceeds)
            sqlParameters(19) = New SQLiteParameter("@AmtDigitalProceeds", AmtDigitalProceeds)

            ' Digital Asset
            sqlParameters(20) = New SQLiteParameter("@DigitalAssetCode", DigitalAssetCode)
            sqlParameters(21) = New SQLiteParameter("@DigitalAssetName", DigitalAssetName)
            sqlParameters(22) = New SQLiteParameter("@DigitalAssetNumber", DigitalAssetNumber)
            sqlParameters(23) = New SQLiteParameter("@DigitalAssetDate", DigitalAssetDate)

            If boolUpdateForm = False Then
                rowsaffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099S, sqlParameters)
                ' Storing the new number here makes the next call on this object take the update
                ' branch instead of inserting again.
                If rowsaffected > 0 Then TransId = transactionId.ToString()
            Else
                rowsaffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1099S, sqlParameters)
            End If

            ' A voided form is saved without a message and leaves the 1096 untouched. Any other
            ' successful write runs the flag query and then refreshes the 1096.
            If rowsaffected > 0 AndAlso Me.IsVoid = False Then
                MsgBox(QueryBuilder.TaxformSaved, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099S, Nothing)
                UpdateTax1096()
            End If

        Catch ex As Exception
            ' Only one exception can be caught per call, so this fixed key never collides within
            ' one dictionary.
            dct.Add("Database Update Exception", ex.Message)
        End Try
        Return dct
    End Function
    ''' <summary>
    ''' Rebuilds the filer's 1096 from its 1099-S rows. First the temp table is emptied and refilled
    ''' for CurrFilerId. The 1096 row is then deleted when the filer has no 1099-S rows left,
    ''' updated when a row flagged IsFiled1099S exists, and created otherwise. For example, deleting
    ''' filer 5's last 1099-S gives a count of 0 and removes its 1096.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try

            Dim sqlParameters(0) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961099S, sqlParameters)
            Dim sqlstr As String
            sqlstr = "Select * From viewForm1099SPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId

            Dim nIrsDatacount As Integer = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlstr, Nothing).Tables(0).Rows.Count
            If nIrsDatacount = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099S"), sqlParameters)
            Else

                ' Because of the IsFiled1099S = 1 filter, a 1096 row for this filer without that
                ' flag does not count, so Create1096 runs in that case.
                sqlstr = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099S = 1"
                Dim dtResult1096 As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlstr, Nothing).Tables(0)
                If dtResult1096.Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled1099S"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled1099S"), Nothing)
                End If

            End If

        Catch ex As Exception
            ' Errors are shown here and not rethrown, so Delete and UpdateTaxData carry on as if
            ' the refresh succeeded.
            MsgBox(ex.Message, Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "1099-S")
        End Try
    End Sub

#End Region

End Class
