' Holds the entry values for one 1099-B record and moves them to and from a SQLite database, using
' parameterized queries from QueryBuilder that DbUtils runs. Records are loaded through
' RetrieveTaxData, which also stores the filer in CurrFilerId. UpdateTaxData saves a record: it
' inserts under a new transaction number, or updates the one already named in TransId. After a
' successful save or delete, UpdateTax1096 rebuilds the filer's 1096 summary rows keyed by
' CurrFilerId, so a filer must be loaded before records are saved or deleted. Errors appear in
' message boxes, except in UpdateTaxData, which returns them in a dictionary.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm1099BVm
    Inherits BaseIrsFormVm

#Region "Properties Specific to Form 1099B"
    Public Property RecipientId As Integer
    Public Property TransId As String
    ''' <summary>
    ''' Filer used by saves and by the 1096 rebuild; in this class only RetrieveTaxData sets it.
    ''' </summary>
    Public Property CurrFilerId As Integer

    ''' <summary>
    ''' When True, a successful save skips the confirmation message, the flag update query and the
    ''' 1096 rebuild.
    ''' </summary>
    Public Property IsVoid As Boolean

    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    ''' <summary>
    ''' Text fields default to the literal word "Null", so that exact text is written for any field
    ''' the caller leaves unset.
    ''' </summary>
    Public Property AccountNumber As String = "Null"
    Public Property Cusip As String = "Null"
    Public Property IsFatca As String = "Null"
    Public Property IsSecondTaxIdNoted As String = "Null"
    Public Property Form8949Code As String = "Null"
    Public Property Form8949CodeDescription As String = "Null"
    Public Property PropertyDescription As String = "Null"
    Public Property DateAcquired As String = "Null"
    Public Property DateSold As String = "Null"
    Public Property AmtProceeds As String = "Null"
    Public Property AmtCost As String = "Null"
    Public Property AmtMarketDiscount As String = "Null"
    Public Property AmtWashSales As String = "Null"
    Public Property IsShortTerm As String = "Null"
    Public Property IsLongTerm As String = "Null"
    Public Property IsOrdinary As String = "Null"
    Public Property IsIrsReported As String = "Null"
    Public Property AmtFederalTax As String = "Null"

    Public Property IsNoncovered As String = "Null"
    Public Property IsGrossProceeds As String = "Null"
    Public Property IsNetProceeds As String = "Null"
    Public Property IsLossNotAllowed As String = "Null"
    Public Property AmtCurrentClosedContract As String = "Null"
    Public Property AmtPriorOpenContract As String = "Null"
    Public Property AmtCurrentOpenContract As String = "Null"
    Public Property AmtAggregateProfit As String = "Null"
    Public Property IsCollectibles As String = "Null"
    Public Property IsQof As String = "Null"
    Public Property AmtBartering As String = "Null"

    Public Property State1 As String = "Null"
    Public Property State2 As String = "Null"
    Public Property StateIdNo1 As String = "Null"
    Public Property StateIdNo2 As String = "Null"
    Public Property StateTaxWithheld1 As String = "Null"
    Public Property StateTaxWithheld2 As String = "Null"
    ''' <summary>
    ''' Description texts for Form 8949 code letters, kept as settable properties next to the box
    ''' values.
    ''' </summary>
    Public Property CodeA As String = "Short-term transaction for which the cost or other basis is being reported to the IRS"
    Public Property CodeB As String = "Short-term transaction for which the cost or other basis is NOT being reported to the IRS"

    Public Property CodeD As String = "Long-term transaction for which the cost or other basis is being reported to the IRS"
    Public Property CodeE As String = "Long-term transaction for which the cost or other basis is NOT being reported to the IRS"

    Public Property CodeX As String = "to report a transaction if you cannot determine the recipient should check box B or box E"
#End Region

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

#Region "Methods Specific to Form 1099B"
    ''' <summary>
    ''' Removes the record matching TransId and RecipientId. When a row is deleted, it confirms and
    ''' rebuilds the 1096 summary for CurrFilerId.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqlCmdParameters(3) As SQLiteParameter
            sqlCmdParameters(1) = New SQLiteParameter("@ClientId", TransId)
            sqlCmdParameters(2) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim result = DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.DeleteTaxForm1099B, sqlCmdParameters)
            ' The confirmation and 1096 rebuild run only when a row was actually removed; a delete
            ' that matches nothing passes silently.
            If result > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, vbApplicationModal + vbOKOnly, "1099-B")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1099-B")
        End Try

        ' Always returns empty; the outcome reaches the user only through the message boxes above.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Loads the filer row into the shared DtFiler table and returns that table.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' The clear runs before the query, so a failed query returns the emptied table rather
            ' than the previous filer's rows.
            DtFiler.Clear()
            Dim sqlCmdParameters(1) As SQLiteParameter
            sqlCmdParameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, QueryBuilder.GetFilerInfo, sqlCmdParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1099-B")
        End Try
        Return DtFiler
    End Function
    ''' <summary>
    ''' Reads the IsPrinted flag of this record as text; the form argument serves only as the error
    ''' box title.
    ''' </summary>
    Public Function IsPrinted1099B(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim sqlCmdParameters(2) As SQLiteParameter
            sqlCmdParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlCmdParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, QueryBuilder.IsPrinted1099B, sqlCmdParameters).Tables(0)
            ' Only the first row is read. When no row matches, the index error is caught below and
            ' "False" is returned.
            Return dtFlag.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, form)
            ' Any failure, including a missing record, is reported as not printed.
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as IsPrinted1099B, but it reads the IsEFile column.
    ''' </summary>
    Public Function IsEfiled1099B(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim sqlCmdParameters(2) As SQLiteParameter
            sqlCmdParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlCmdParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, QueryBuilder.IseFiled1099B, sqlCmdParameters).Tables(0)
            Return dtFlag.Rows(0)("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, form)
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Loads one 1099-B record into the shared DtTax table and returns it.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable

        Try
            DtTax.Clear()
            ' Stored before the query runs, so later saves and the 1096 rebuild target this filer
            ' even if the query fails.
            CurrFilerId = filerId
            Dim sqlCmdParameters(3) As SQLiteParameter
            sqlCmdParameters(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlCmdParameters(1) = New SQLiteParameter("@FilerId", filerId)
            sqlCmdParameters(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, QueryBuilder.Retrieve1099B, sqlCmdParameters).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1099-B")
        End Try

        Return DtTax
    End Function


    ''' <summary>
    ''' Reuses DtTax for recipient data. The Clear empties the same table object that an earlier
    ''' RetrieveTaxData call returned, so callers must copy that data first if they still need it.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim sqlCmdParameters(2) As SQLiteParameter

            sqlCmdParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlCmdParameters(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlCmdParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1099-B")
        End Try
        Return DtTax
    End Function


    ''' <summary>
    ''' Inserts or updates this record and returns an empty dictionary on success, or one entry
    ''' holding the exception message on failure.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errResult As New Dictionary(Of String, String)
        Try
            ' The next transaction number is one past the highest stored for this recipient: no
            ' prior rows gives "1", and a maximum of "7" gives "8".
            Dim transaction As String = DataAccess.GetMaxTransaction("IrsFormData1099b", RecipientId)
            If String.IsNullOrWhiteSpace(transaction) Then
                transaction = CStr(1)
            Else
                ' A stored value that is not an integer throws here, and that error is returned
                ' through errResult.
                Dim tempTransaction As Integer = Integer.Parse(transaction) + 1
                transaction = CStr(tempTransaction)
            End If

            Dim isUpdate As Boolean = False
            ' An existing TransId turns the save into an update and replaces the computed number,
            ' so a record keeps its transaction number.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isUpdate = True
                transaction = TransId
            End If
            Dim insertCmdParameters(45) As SQLiteParameter
            insertCmdParameters(1) = New SQLiteParameter("@AccountNumber", AccountNumber)
            insertCmdParameters(2) = New SQLiteParameter("@CUSIP", Cusip)
            insertCmdParameters(3) = New SQLiteParameter("@IsFATCA", IsFatca)
            insertCmdParameters(4) = New SQLiteParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNoted)

            insertCmdParameters(5) = New SQLiteParameter("@PropertyDescription", PropertyDescription)
            insertCmdParameters(6) = New SQLiteParameter("@DateAcquired", DateAcquired)
            insertCmdParameters(7) = New SQLiteParameter("@DateSold", DateSold)
            insertCmdParameters(8) = New SQLiteParameter("@AmtProceeds", AmtProceeds)
            insertCmdParameters(9) = New SQLiteParameter("@AmtCost", AmtCost)
            insertCmdParameters(10) = New SQLiteParameter("@AmtMarketDiscount", AmtMarketDiscount)
            insertCmdParameters(11) = New SQLiteParameter("@AmtWashSales", AmtWashSales)
            insertCmdParameters(12) = New SQLiteParameter("@IsShortTerm", IsShortTerm)
            insertCmdParameters(13) = New SQLiteParameter("@IsLongTerm", IsLongTerm)
            insertCmdParameters(14) = New SQLiteParameter("@IsOrdinary", IsOrdinary)
            insertCmdParameters(15) = New SQLiteParameter("@IsIrsReported", IsIrsReported)
            insertCmdParameters(16) = New SQLiteParameter("@AmtFederalTax", AmtFederalTax)
            insertCmdParameters(17) = New SQLiteParameter("@IsNoncovered", IsNoncovered)
            insertCmdParameters(18) = New SQLiteParameter("@IsGrossProceeds", IsGrossProceeds)
            insertCmdParameters(19) = New SQLiteParameter("@IsNetProceeds", IsNetProceeds)
            insertCmdParameters(20) = New SQLiteParameter("@IsLossNotAllowed", IsLossNotAllowed)
            insertCmdParameters(21) = New SQLiteParameter("@AmtCurrentClosedContract", AmtCurrentClosedContract)
            insertCmdParameters(22) = New SQLiteParameter("@AmtPriorOpenContract", AmtPriorOpenContract)
            insertCmdParameters(23) = New SQLiteParameter("@AmtCurrentOpenContract", AmtCurrentOpenContract)
            insertCmdParameters(24) = New SQLiteParameter("@StateTaxWithheld2", StateTaxWithheld2)
            insertCmdParameters(25) = New SQLiteParameter("@AmtAggregateProfit", AmtAggregateProfit)
            insertCmdParameters(26) = New SQLiteParameter("@IsCollectibles", IsCollectibles)
            insertCmdParameters(27) = New SQLiteParameter("@State1", State1)
            insertCmdParameters(28) = New SQLiteParameter("@State2", State2)
            insertCmdParameters(29) = New SQLiteParameter("@AmtBartering", AmtBartering)
            insertCmdParameters(30) = New SQLiteParameter("@StateIdNo1", StateIdNo1)
            insertCmdParameters(31) = New SQLiteParameter("@StateIdNo2", StateIdNo2)
            insertCmdParameters(32) = New SQLiteParameter("@StateTaxWithheld1", StateTaxWithheld1)
            ' Every save resets the e-file and printed flags to 0 and marks the record finished,
            ' so an edited form must be filed or printed again.
            insertCmdParameters(33) = New SQLiteParameter("@IsEFile", 0)
            insertCmdParameters(34) = New SQLiteParameter("@IsCorrected", IsCorrected)
            insertCmdParameters(35) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            insertCmdParameters(36) = New SQLiteParameter("@IsFinished", 1)
            insertCmdParameters(37) = New SQLiteParameter("@ClientId", transaction)
            insertCmdParameters(38) = New SQLiteParameter("@RecipientId", RecipientId)
            insertCmdParameters(39) = New SQLiteParameter("@IsVoid", IsVoid)
            insertCmdParameters(40) = New SQLiteParameter("@IsPrinted", 0)
            insertCmdParameters(41) = New SQLiteParameter("@FORM8949CodeDescription", Form8949CodeDescription)
            ' Surrounding spaces are stripped from the code before storage; the description is
            ' stored as given.
            insertCmdParameters(42) = New SQLiteParameter("@FORM8949Code", Trim(Form8949Code))
            insertCmdParameters(43) = New SQLiteParameter("@FilerId", CurrFilerId)
            insertCmdParameters(44) = New SQLiteParameter("@IsQOF", IsQof)
            Dim result = 0
            If Not isUpdate Then
                result = DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.CreateForm1099B, insertCmdParameters)
                ' TransId is set only after a successful insert, so the next save of this object
                ' becomes an update rather than a second insert.
                If result > 0 Then TransId = transaction.ToString()
            Else
                result = DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.UpdateForm1099B, insertCmdParameters)
            End If
            If result > 0 Then
                ' Void records are saved without the confirmation, the flag update or the 1096
                ' rebuild.
                If Not IsVoid Then
                    MsgBox(QueryBuilder.TaxformSaved, vbApplicationModal + vbOKOnly, "1099-B")
                    ' Runs without parameters, so it acts on whatever rows the query itself
                    ' selects, not just this record.
                    DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.UpdateBoolean1099B, Nothing)
                    UpdateTax1096()
                End If
            End If
        Catch ex As Exception
            errResult.Add("Database Update Exception", ex.Message)
        End Try
        Return errResult
    End Function
    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId from its 1099-B records: the summary row is
    ''' removed when none are left, updated when one already exists, and created otherwise.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim sqlCmdParameters1(0) As SQLiteParameter
            sqlCmdParameters1(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            ' The temporary totals are deleted before being recalculated, so totals from an
            ' earlier run are not counted twice.
            DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.CalculateTemp10961099B, sqlCmdParameters1)
            Dim sql As String = "Select * From viewForm1099BPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            ' No 1099-B rows left for this filer, for example after the last one was deleted,
            ' means the filer's 1099-B entry in the 1096 table is removed.
            If DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, sql, Nothing).Tables(0).Rows.Count() = 0 Then
                sql = QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099B")
                DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, sql, Nothing)
            Else
                ' Checks for an existing 1096 row flagged for 1099-B, so that the filer never gets
                ' a second summary row.
                Dim findSql As String = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099B = 1;"
                If DbUtils.ExecuteSqLiteDataset(BaseVm.DataConnString, findSql, Nothing).Tables(0).Rows.Count() > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.Update1096("IsFiled1099B"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(BaseVm.DataConnString, QueryBuilder.Create1096("IsFiled1099B"), Nothing)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1099-B")
        End Try
    End Sub
    ''' <summary>
    ''' Exposes QueryBuilder's message text about second-state information.
    ''' </summary>
    Public Function SecondStateDataMessage() As String
        Return QueryBuilder.SecondSateInfoMessage
    End Function

#End Region

End Class
