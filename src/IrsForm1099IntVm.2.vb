' Holds the entered values of one 1099-INT form for a recipient, and saves, loads, deletes and
' checks that form in the SQLite data store through DbUtils and QueryBuilder queries.
' RetrieveTaxData records the filer id in CurrFilerId. Saves, deletes and the 1096 summary refresh
' all use that value, so a caller runs RetrieveTaxData first; otherwise they use 0. UpdateTaxData
' inserts when TransId is blank and updates otherwise. After a successful delete, or a successful
' save of a non-void form, UpdateTax1096 recomputes the filer's 1096 row. Errors appear in modal
' message boxes, except in UpdateTaxData, which returns them in a dictionary.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports LanraNix.TaxSoftware.ViewModel.CoSoftware
Imports LanraNix.Utilities

Public Class IrsForm1099IntVm
    Inherits BaseIrsFormVm
    ''' <summary>
    ''' Recipient key that, together with TransId, finds this form's row in the delete, printed and
    ''' e-filed queries, and is stored with the row on save.
    ''' </summary>
    Public Property RecipientId As Integer

    Public Property TransId As String

    Public Property CurrFilerId As Integer

    Private Property FormTableName As String = "IrsFormData1099INT"


    Public Property IsVoid As Boolean

    Public Property IsFinished As Boolean

    Public Property IsCorrected As Boolean

    Public Property IsStateFiling1 As Boolean
    Public Property IsStateFiling2 As Boolean

    Public Property AccountNumber As String

    Public Property IsFatcaFilingRequirement As String

    Public Property IsSecondTaxIdNotice As String

    Public Property PayerRtn As String

    ''' <summary>
    ''' The amount fields start as the text "Null" rather than Nothing, and unless set they reach
    ''' the save query as that text. UsSavingsAndTreas and TaxExemptAndCusipNo have no default and
    ''' start as Nothing.
    ''' </summary>
    Public Property InterestIncome As String = "Null"

    Public Property EarlyWithdrawal As String = "Null"

    Public Property UsSavingsAndTreas As String

    Public Property FederalIncome As String = "Null"

    Public Property Investment As String = "Null"

    Public Property ForeignTax As String = "Null"

    Public Property ForeignOrUSpossession As String = "Null"

    Public Property TaxExempt As String = "Null"

    Public Property SpecifiedPrivate As String = "Null"

    Public Property MarketDiscount As String = "Null"

    Public Property BondPremium As String = "Null"

    Public Property BondPremiumOnTreasury As String = "Null"

    Public Property BondPremiumOnTaxExempt As String = "Null"

    Public Property TaxExemptAndCusipNo As String

    Public Property State1 As String

    Public Property State2 As String

    Public Property StateIdNo1 As String

    Public Property StateIdNo2 As String

    Public Property StateTaxWithheld1 As String = "Null"
    Public Property StateTaxWithheld2 As String = "Null"

    ''' <summary>
    ''' Only hands the recipient to BaseIrsFormVm. No ids are set here, so TransId starts empty and
    ''' the first save inserts.
    ''' </summary>
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub

    ''' <summary>
    ''' Deletes this recipient's form by TransId and RecipientId, and refreshes the filer's 1096
    ''' only when at least one row was removed. It always returns an empty string, so a caller
    ''' cannot tell success from failure by the result.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            'Delete this form For the recipient
            Dim paramList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(3) {}
            paramList(0) = New SQLite.SQLiteParameter("@FormTable", FormTableName)
            paramList(1) = New SQLite.SQLiteParameter("@ClientId", TransId)
            paramList(2) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)

            Dim result As Integer = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1099Int, paramList)
            If result > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1099-INT")
                ' UpdateTax1096 uses CurrFilerId, so a form deleted without RetrieveTaxData having
                ' run refreshes filer 0.
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-INT")

        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Loads the filer's row into DtFiler, then copies the first state code and state id stored for
    ''' that filer into State1 and StateIdNo1, or empties both when there are none. On error it
    ''' returns DtFiler as it stands, which may be the previous table just cleared.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clearing empties the DataTable object last returned from DtFiler. A caller still
            ' holding that table sees it emptied.
            DtFiler.Clear()

            Dim paramList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(1) {}
            paramList(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, paramList)

            DtFiler = ds.Tables(0)

            Dim sv As StateCodeVm = New StateCodeVm()
            sv.Filerld = filerId

            ' Only the first row is used. Further rows are ignored, and State2 and StateIdNo2 are
            ' left as they were.
            If (sv.GetStateCode().Rows.Count > 0) Then
                State1 = sv.GetStateCode().Rows(0)("StateCode").ToString().Trim()
                StateIdNo1 = sv.GetStateCode().Rows(0)("StateID").ToString().Trim()

            Else
                State1 = String.Empty
                StateIdNo1 = String.Empty

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-INT")
        End Try

        Return DtFiler

    End Function


    ''' <summary>
    ''' Returns the IsPrinted value of the first matching row as text. If the query fails or matches
    ''' no row, reading Rows(0) throws, so the caller gets "False" after a message captioned with
    ''' form.
    ''' </summary>
    Public Function IsPrinted1099Int(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim pList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(2) {}
            pList(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
            pList(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1099Int, pList)
            dtFlag = ds.Tables(0)
            Return dtFlag.Rows(0).Item("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try

    End Function
    ''' <summary>
    ''' Works like IsPrinted1099Int but reads the IsEFile column, with the same "False" result on a
    ''' failure or on no matching row.
    ''' </summary>
    Public Function IsEfiled1099Int(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim pList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(2) {}
            pList(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
            pList(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1099Int, pList)
            dtFlag = ds.Tables(0)
            Return dtFlag.Rows(0).Item("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try

    End Function

    ''' <summary>
    ''' Loads the 1099-INT row for the recipient, filer and client id into DtTax. CurrFilerId is set
    ''' before the query, so it holds filerId even if the query fails.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            ' RetrieveRecipientData fills this same table, so a table returned earlier by either
            ' method is emptied here.
            DtTax.Clear()
            CurrFilerId = filerId
            Dim paramList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(3) {}
            paramList(0) = New SQLite.SQLiteParameter("@RecipientId", recipId)
            paramList(1) = New SQLite.SQLiteParameter("@FilerId", filerId)
            paramList(2) = New SQLite.SQLiteParameter("@ClientId", transaction)
            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1099Int, paramList)

            DtTax = ds.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-INT")
        End Try

        Return DtTax

    End Function

    ''' <summary>
    ''' Puts recipient data into DtTax, replacing any form data that RetrieveTaxData left there.
    ''' Unlike RetrieveTaxData, it does not set CurrFilerId.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim paramList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(2) {}
            paramList(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
            paramList(1) = New SQLite.SQLiteParameter("@RecipientId", recipId)

            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, paramList)
            DtTax = ds.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-INT")
        End Try


        Return DtTax

    End Function

    ''' <summary>
    ''' Saves the form. The dictionary is empty unless an exception occurs; then it holds one entry
    ''' keyed "Database Update Exception" with the message. A save that affects no rows also returns
    ''' an empty dictionary and shows no message.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errList As New Dictionary(Of String, String)
        Try
            Dim qresult As Integer

            Dim transauto As String
            ' The next number is one more than the highest stored for this recipient, or 1 when there
            ' is none. For example, a max of "4" gives "5".
            transauto = DataAccess.GetMaxTransaction("IrsFormData1099Int", RecipientId)
            ' A stored maximum that is not numeric makes Integer.Parse throw, which ends the save
            ' with the error entry.
            If String.IsNullOrWhiteSpace(transauto) Then
                transauto = 1
            Else
                transauto = (Integer.Parse(transauto) + 1)
            End If

            Dim IsExistingRecord As Boolean = False

            ' A stored TransId overrides the computed number, so an existing form is updated under
            ' its own key. For example, TransId "3" with a max of "4" updates client id 3.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsExistingRecord = True
                transauto = TransId
            End If

            Dim paramList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(36) {}
            paramList(0) = New SQLite.SQLiteParameter("@AccountNumber", AccountNumber)
            paramList(1) = New SQLite.SQLiteParameter("@IsFATCA", IsFatcaFilingRequirement)
            paramList(2) = New SQLite.SQLiteParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNotice)
            paramList(3) = New SQLite.SQLiteParameter("@PayerRTN", PayerRtn)
            paramList(4) = New SQLite.SQLiteParameter("@InterestIncome", InterestIncome)
            paramList(5) = New SQLite.SQLiteParameter("@EarlyWithdrawal", EarlyWithdrawal)
            paramList(6) = New SQLite.SQLiteParameter("@USSavingsAndTreas", UsSavingsAndTreas)
            paramList(7) = New SQLite.SQLiteParameter("@FederalIncome", FederalIncome)
            paramList(8) = New SQLite.SQLiteParameter("@Investment", Investment)
            paramList(9) = New SQLite.SQLiteParameter("@ForeignTax", ForeignTax)
            paramList(10) = New SQLite.SQLiteParameter("@ForeignOrUSpossession", ForeignOrUSpossession)
            paramList(11) = New SQLite.SQLiteParameter("@TaxExempt", TaxExempt)
            paramList(12) = New SQLite.SQLiteParameter("@SpecifiedPrivate", SpecifiedPrivate)
            paramList(13) = New SQLite.SQLiteParameter("@MarketDiscount", MarketDiscount)
            paramList(14) = New SQLite.SQLiteParameter("@BondPremium", BondPremium)
            paramList(15) = New SQLite.SQLiteParameter("@BondPremiumOnTreasury", BondPremiumOnTreasury)
            paramList(16) = New SQLite.SQLiteParameter("@BondPremiumOnTaxExempt", BondPremiumOnTaxExempt)
            paramList(17) = New SQLite.SQLiteParameter("@TaxExemptAndCUSIPNo", TaxExemptAndCusipNo)
            paramList(18) = New SQLite.SQLiteParameter("@State1", State1)
            paramList(19) = New SQLite.SQLiteParameter("@State2", State2)
            paramList(20) = New SQLite.SQLiteParameter("@StateIDNo1", StateIdNo1)
            paramList(21) = New SQLite.SQLiteParameter("@StateIDNo2", StateIdNo2)
            paramList(22) = New SQLite.SQLiteParameter("@StateTaxWithheld1", StateTaxWithheld1)
            paramList(23) = New SQLite.SQLiteParameter("@StateTaxWithheld2", StateTaxWithheld2)

            ' Every save passes 0 for IsEFile and IsPrinted and 1 for IsFinished, whatever the
            ' properties currently hold.
            paramList(24) = New SQLite.SQLiteParameter("@IsEFile", 0)
            paramList(25) = New SQLite.SQLiteParameter("@IsCorrected", IsCorrected)
            paramList(26) = New SQLite.SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            paramList(27) = New SQLite.SQLiteParameter("@IsFinished", 1)
            paramList(28) = New SQLite.SQLiteParameter("@ClientId", transauto)
            paramList(29) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
            paramList(30) = New SQLite.SQLiteParameter("@IsVoid", IsVoid)

            paramList(31) = New SQLite.SQLiteParameter("@IsPrinted", 0)
            paramList(32) = New SQLite.SQLiteParameter("@IsStateFiling1", IsStateFiling1)
            paramList(33) = New SQLite.SQLiteParameter("@IsStateFiling2", IsStateFiling2)
            paramList(34) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)


            If Not IsExistingRecord Then
                qresult = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099Int, paramList)
                ' Recording the key sends the next save of this object down the update path
                ' instead of inserting another row.
                If qresult > 0 Then TransId = transauto.ToString()
            Else
                qresult = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1099Int, paramList)
            End If

            If qresult > 0 Then
                ' A void form is saved with no message, and it skips both the flag query and the
                ' 1096 refresh.
                If IsVoid = False Then

                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1099-INT")

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099Int, Nothing)
                    UpdateTax1096()
                End If
            End If
        Catch ex As Exception
            errList.Add("Database Update Exception", ex.Message)
        End Try
        Return errList
    End Function

    ''' <summary>
    ''' Recomputes the filer's 1096 data for 1099-INT. The temporary 1096 data is cleared, then
    ''' calculated for CurrFilerId. The filer's 1096 row is then deleted if the view has no 1099-INT
    ''' rows for that filer, updated if a row flagged IsFiled1099Int = 1 exists, and created
    ''' otherwise. Errors only show a message, so Delete and UpdateTaxData carry on as if the
    ''' refresh had worked.
    ''' </summary>
    Private Sub UpdateTax1096()

        Try

            Dim pList As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(0) {}
            pList(0) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)


            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961099Int, pList)

            Dim query As String = "Select * From viewForm1099IntPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, query, Nothing)

            If ds.Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Int"), Nothing)
            Else
                query = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Int = 1"
                ds = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, query, Nothing)
                If ds.Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled1099Int"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled1099Int"), Nothing)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-INT")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the QueryBuilder message text about second-state data for the caller to show.
    ''' Nothing is read or saved.
    ''' </summary>
    Public Function SecondStateDataMessage() As String
        Return QueryBuilder.SecondSateInfoMessage
    End Function
End Class
