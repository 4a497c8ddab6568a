' A view model for one recipient's 1099-G form that loads payer, recipient and form rows from
' SQLite, saves the form's boxes as a new or existing record, deletes it, and keeps the filer's
' 1096 summary in step. The retrieval methods fill the inherited DtFiler and DtTax tables.
' RetrieveTaxData also records CurrFilerId, which saving and the 1096 refresh read later, so it
' must run first. TransId and RecipientId pick the form row for delete, save and flag lookups, and
' an empty TransId makes a save insert a row and then keep its number. Errors appear in a message
' box, except in UpdateTaxData, which returns them.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm1099GVm
    Inherits BaseIrsFormVm
    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer
#Region "For 1099GM Form"
    Public Property RecipientId As Integer
    Public Property TransId As String
    ''' <summary>
    ''' Set only by RetrieveTaxData in this class, and read by UpdateTaxData and UpdateTax1096 to
    ''' tie the form and the 1096 summary to a filer.
    ''' </summary>
    Public Property CurrFilerId As Integer
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    Public Property IsSecondTaxIdNotice As String
    ''' <summary>
    ''' Amounts stay as strings and are bound unparsed, so no numeric check happens here.
    ''' </summary>
    Public Property AmtUnemployment As String
    Public Property AmtStateRefunds As String
    Public Property Box2TaxYear As String
    Public Property AmtFederalTax As String
    Public Property AmtRtaa As String
    Public Property AmtGrants As String
    Public Property AmtAgriculture As String
    Public Property IsTradeIncome As Boolean
    Public Property AmtMarketGain As String
    Public Property AmtFamilyLeave As String
    Public IsStateFiling1, IsStateFiling2 As Boolean
    Public Property State1 As String
    Public Property State2 As String
    Public Property StateIdNo1 As String
    Public Property StateIdNo2 As String
    Public Property StateTaxWithheld1 As String
    Public Property StateTaxWithheld2 As String
#End Region
    Public Sub New(ByVal currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub
    ''' <summary>
    ''' Deletes the row matching TransId and RecipientId. The 1096 summary is refreshed only when at
    ''' least one row was removed. Every path returns an empty string, and failures appear only as a
    ''' message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim parameters(3) As SQLiteParameter
            parameters(1) = New SQLiteParameter("@ClientId", TransId)
            parameters(2) = New SQLiteParameter("@RecipientId", RecipientId)

            Dim retval = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1099G, parameters)
            If retval > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1099-G")
                UpdateTax1096()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-G")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' filerId is passed ByRef but never changed. A failure shows a message and still returns
    ''' DtFiler, which may then be the cleared table.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim parameters(1) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@FilerId", filerId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, parameters).Tables(0)

            Dim state = New StateCodeVm() With {
                .Filerld = filerId
            }

            ' The first state row for the filer prefills the first state slot. With no rows, both
            ' fields are blanked, and the second state slot is never touched here.
            If state.GetStateCode.Rows.Count > 0 Then
                State1 = state.GetStateCode.Rows(0)("StateCode").ToString.Trim
                StateIdNo1 = state.GetStateCode.Rows(0)("StateID").ToString.Trim
            Else
                State1 = String.Empty
                StateIdNo1 = String.Empty
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-G")
        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' CurrFilerId is stored before the query runs, so it changes even if the query then fails.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            CurrFilerId = filerId
            Dim parameters(3) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@RecipientId", recipId)
            parameters(1) = New SQLiteParameter("@FilerId", filerId)
            parameters(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1099G, parameters).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-G")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Returns the IsPrinted text of the first matching row. If no row matches, the row lookup
    ''' throws, so the caller gets "False" after a message titled with form.
    ''' </summary>
    Public Function IsPrinted1099G(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim parameters(2) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@ClientId", TransId)
            parameters(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1099G, parameters).Tables(0)
            Return dtFlag.Rows(0)("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Works like IsPrinted1099G but reads IsEFile, and likewise returns "False" when no row exists
    ''' or any error occurs.
    ''' </summary>
    Public Function IsEfiled1099G(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim parameters(2) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@ClientId", TransId)
            parameters(1) = New SQLiteParameter("@RecipientId", RecipientId)

            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1099G, parameters).Tables(0)
            Return dtFlag.Rows(0)("IsEFile").ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Writes into the same DtTax that RetrieveTaxData fills, replacing any form data loaded
    ''' before.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim parameters(2) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@FilerId", filerId)
            parameters(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, parameters).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-G")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Inserts or updates the form from the current properties. An empty dictionary means success;
    ''' on any exception it holds one entry keyed "Database Update Exception" with the message.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim exceptions As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Try
            ' The next ClientId is the recipient's highest transaction plus one. For example, a
            ' max of "4" gives 5, and no forms gives 1.
            Dim transaction = DataAccess.GetMaxTransaction(NameOf(LanraNix.TaxSoftware.Model.IrsFormData1099G), RecipientId)
            ' transaction holds a string, so assigning the Integer results converts them back to
            ' text implicitly.
            If String.IsNullOrWhiteSpace(transaction) Then
                transaction = 1
            Else
                transaction = Integer.Parse(transaction) + 1
            End If
            Dim updateForm = False
            ' A non-empty TransId marks an existing form, so the computed number is discarded. For
            ' example, TransId "3" updates row 3 even when the recipient's highest number is 7.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                updateForm = True
                transaction = TransId
            End If
            Dim parameters(30) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            parameters(1) = New SQLiteParameter("@AmtUnemployment", AmtUnemployment)
            parameters(2) = New SQLiteParameter("@AmtStateRefunds", AmtStateRefunds)
            parameters(3) = New SQLiteParameter("@Box2TaxYear", Box2TaxYear)
            parameters(4) = New SQLiteParameter("@AmtFederalTax", AmtFederalTax)
            parameters(5) = New SQLiteParameter("@AmtRTAA", AmtRtaa)
            parameters(6) = New SQLiteParameter("@AmtGrants", AmtGrants)
            parameters(7) = New SQLiteParameter("@AmtAgriculture", AmtAgriculture)
            parameters(8) = New SQLiteParameter("@IsTradeIncome", IsTradeIncome)
            parameters(9) = New SQLiteParameter("@AmtMarketGain", AmtMarketGain)
            parameters(10) = New SQLiteParameter("@State1", State1)
            parameters(11) = New SQLiteParameter("@State2", State2)
            parameters(12) = New SQLiteParameter("@StateIDNo1", StateIdNo1)
            parameters(13) = New SQLiteParameter("@StateIDNo2", StateIdNo2)
            parameters(14) = New SQLiteParameter("@StateTaxWithheld1", StateTaxWithheld1)
            parameters(15) = New SQLiteParameter("@StateTaxWithheld2", StateTaxWithheld2)
            ' Every save binds IsEFile and IsPrinted as 0 and IsFinished as 1, whatever the
            ' current values are.
            parameters(16) = New SQLiteParameter("@IsEFile", 0)
            parameters(17) = New SQLiteParameter("@IsCorrected", IsCorrected)
            parameters(18) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            parameters(19) = New SQLiteParameter("@IsFinished", 1)
            parameters(20) = New SQLiteParameter("@ClientId", transaction)
            parameters(21) = New SQLiteParameter("@RecipientId", RecipientId)
            parameters(22) = New SQLiteParameter("@IsVoid", IsVoid)
            parameters(23) = New SQLiteParameter("@IsPrinted", 0)
            parameters(24) = New SQLiteParameter("@FilerId", CurrFilerId)
            parameters(25) = New SQLiteParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNotice)
            parameters(26) = New SQLiteParameter("@IsStateFiling1", IsStateFiling1)
            parameters(27) = New SQLiteParameter("@IsStateFiling2", IsStateFiling2)
            parameters(28) = New SQLiteParameter("@AmtFamilyLeave", AmtFamilyLeave)
            Dim retval As Integer
            If Not updateForm Then
                retval = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099G, parameters)
                ' Storing the new number in TransId sends the next save down the update path
                ' instead of inserting a second row.
                If retval > 0 Then TransId = transaction.ToString()
            Else
                retval = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1099G, parameters)
            End If
            If retval > 0 Then
                ' A voided form is still written, but it shows no confirmation and skips the flag
                ' query and the 1096 refresh.
                If Not IsVoid Then
                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1099-G")
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099G)
                    UpdateTax1096()
                End If
            End If
        Catch ex As Exception
            exceptions.Add("Database Update Exception", ex.Message)
        End Try
        Return exceptions
    End Function
    ''' <summary>
    ''' Rebuilds the filer's 1096 summary for 1099-G. It runs after a delete and after a non-void
    ''' save, and it reports its own errors so the caller's result is unaffected. The temporary
    ''' table is cleared and recalculated for CurrFilerId before the summary row is touched.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim parameters(0) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961099G, parameters)

            ' Check if there are more 1099gs after deleting this one.
            Dim sqlQuery As String = "Select * From viewForm1099gPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            ' When the filer has no 1099-G rows left, the filer's 1096 entry flagged for 1099-G is
            ' deleted rather than updated.
            If DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlQuery).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, NameOf(DoNotUseIsFiled.IsFiled1099G)))
            Else
                sqlQuery = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099G = 1"
                ' If the filer already has a 1096 row marked IsFiled1099G = 1, it is updated;
                ' otherwise a new one is created.
                If DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlQuery).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096(NameOf(DoNotUseIsFiled.IsFiled1099G)))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096(NameOf(DoNotUseIsFiled.IsFiled1099G)))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-G")
        End Try
    End Sub
End Class
