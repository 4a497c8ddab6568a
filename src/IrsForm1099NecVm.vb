' Loads, saves and deletes one recipient's 1099-NEC record in a SQLite database, and keeps the
' filer's 1096 summary row in step with those changes. The write paths are keyed by the fields
' RecipientId, TransId and CurrFilerId, so callers set these first; RetrieveTaxData fills
' CurrFilerId from its filerId argument. UpdateTaxData inserts when TransId is blank and updates
' otherwise. A successful delete, or a successful save of a form that is not void, then runs
' UpdateTax1096, which rebuilds the temporary 1096 totals and creates, updates or removes the 1096
' row. Errors appear as message boxes, except in UpdateTaxData, which returns them in a
' dictionary.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm1099NecVm
    Inherits BaseIrsFormVm
    ''' <summary>
    ''' Filer key used by UpdateTaxData and UpdateTax1096. Only RetrieveTaxData assigns it here, so
    ''' a save or delete made before that call uses whatever value the caller set, or 0.
    ''' </summary>
    Public CurrFilerId As Integer
    Public RecipientId As Integer
    Public TransId As String
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean = True
    Public AccountNumber As String
    Public IsCorrected As Boolean
    Public IsFatcaFilingRequirement As Boolean
    Public IsSecondTaxIdNotice As Boolean
    Public HasPayerMadeDirectSalesGt5000 As Boolean
    Public IsStateFiling1 As Boolean
    Public IsStateFiling2 As Boolean
    ''' <summary>
    ''' Amounts are kept as text and bound to the SQL parameters as they stand, so a field that is
    ''' never set is written as the text "Null".
    ''' </summary>
    Public NonEmployeeCompensation As String = "Null"
    Public CashTips As String = "Null"
    Public TTOC1 As String = "Null"
    Public TTOC2 As String = "Null"
    Public Overtime As String = "Null"
    Public PmtExcessGoldenParachute As String = "Null"
    Public FederalTaxWithheld As String = "Null"
    Public StateCode1 As String
    Public StateCode2 As String
    Public StateId1 As String
    Public StateId2 As String
    Public StateIncome1 As String = "Null"
    Public StateIncome2 As String = "Null"
    Public StateTaxWithheld1 As String = "Null"
    Public StateTaxWithheld2 As String = "Null"
    ''' <summary>
    ''' UpdateTaxData binds BaseVm.SoftwareTaxYear directly, so changing this property does not
    ''' change the stored year.
    ''' </summary>
    Public Property TaxYear As Integer = BaseVm.SoftwareTaxYear

    Public Property Instructions As String

    Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub
    ''' <summary>
    ''' Removes the row matching TransId and RecipientId. Only when at least one row was affected
    ''' does it report success and rebuild the 1096 summary. It returns an empty string in every
    ''' case, so failures show only in the message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim p(2) As SQLiteParameter
            p(0) = New SQLiteParameter("@ClientId", TransId)
            p(1) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim result As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTaxForm1099Nec, p)
            If result > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, , "1099-NEC")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-NEC")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the matching row as text. When the query fails or finds no
    ''' row (Rows(0) throws on an empty table), the error is shown and "False" is returned. The form
    ''' argument is used only as the message-box title.
    ''' </summary>
    Public Function IsPrinted1099Nec(ByRef form As String) As String
        Dim printedValue As String
        Try
            Dim dtFlag As DataTable
            Dim p(2) As SQLiteParameter
            p(0) = New SQLiteParameter("@ClientId", Me.TransId)
            p(1) = New SQLiteParameter("@RecipientId", Me.RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrintedNEC, p).Tables(0)
            printedValue = dtFlag.Rows(0)("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            printedValue = "False"
        End Try
        Return printedValue
    End Function
    ''' <summary>
    ''' Same pattern as IsPrinted1099Nec, but it reads the IsEFile column. Any error or a missing
    ''' row gives "False".
    ''' </summary>
    Public Function IsEfiled1099Nec(ByRef form As String) As String
        Dim efiledValue As String
        Try
            Dim dtFlag As DataTable
            Dim p(2) As SQLiteParameter
            p(0) = New SQLiteParameter("@ClientId", Me.TransId)
            p(1) = New SQLiteParameter("@RecipientId", Me.RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IseFiledNEC, p).Tables(0)
            efiledValue = dtFlag.Rows(0)("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            efiledValue = "False"
        End Try
        Return efiledValue
    End Function
    ''' <summary>
    ''' Reloads DtFiler for filerId and takes the payer's first state code and state ID into
    ''' StateCode1 and StateId1. When the query fails, the error is shown and the returned DtFiler
    ''' holds only what was left after Clear.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim p(1) As SQLiteParameter 'SQLite
            p(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, p).Tables(0)
            Dim stateLookUp As StateCodeVm
            stateLookUp = New StateCodeVm()
            stateLookUp.Filerld = filerId
            ' Only the first row is used, so a filer with several state codes gets the first one.
            ' When there are none, both fields are set to empty strings rather than left as they
            ' were.
            If stateLookUp.GetStateCode().Rows.Count > 0 Then
                StateCode1 = stateLookUp.GetStateCode().Rows(0)("StateCode").ToString()
                StateId1 = stateLookUp.GetStateCode().Rows(0)("StateID").ToString()
            Else
                StateCode1 = String.Empty
                StateId1 = String.Empty
            End If


        Catch ex As Exception
            MsgBox(ex.Message, , "1099-NEC")
        End Try
        Return DtFiler
    End Function
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable

        Try
            ' Clearing first means a failed query returns an emptied table instead of the previous
            ' recipient's rows.
            DtTax.Clear()
            Dim p(2) As SQLiteParameter
            p(0) = New SQLiteParameter("@FilerId", filerId)
            p(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, p).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-NEC")
        End Try
        Return DtTax
    End Function
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' Captured here so that later saves and the 1096 rebuild apply to the filer whose data
            ' was last loaded.
            CurrFilerId = filerId
            Dim p(4) As SQLiteParameter
            p(1) = New SQLiteParameter("@RecipientId", recipId)
            p(2) = New SQLiteParameter("@FilerId", filerId)
            p(3) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Retrieve1099Nec, p).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-NEC")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Writes every form field in one insert or update. It returns an empty dictionary on success,
    ''' or a single "Database Update Exception" entry holding the error message. A write that
    ''' affects zero rows adds nothing to the dictionary.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim resultDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Try
            Dim ret As Integer
            ' Example: if the highest stored key for this recipient is "4", the new key is 5; if
            ' there is none, it is 1. A non-numeric stored key makes Int32.Parse throw, and that
            ' error ends up in the dictionary.
            Dim maxTransKey As String = DataAccess.GetMaxTransaction("IrsFormData1099Nec", RecipientId)
            If String.IsNullOrWhiteSpace(maxTransKey) Then
                maxTransKey = 1
            Else
                maxTransKey = Int32.Parse(maxTransKey) + 1
            End If
            Dim IsUpdate As Boolean = False
            ' An existing TransId always wins, so the computed key is used only for inserts.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsUpdate = True
                maxTransKey = TransId
            End If
            Dim p(32) As SQLiteParameter
            p(0) = New SQLiteParameter("@AccountNumber", Me.AccountNumber)
            p(1) = New SQLiteParameter("@IsSoldResaleProducts5000Plus", Me.HasPayerMadeDirectSalesGt5000)
            p(2) = New SQLiteParameter("@IsSecondTaxIdNoted", Me.IsSecondTaxIdNotice)
            p(3) = New SQLiteParameter("@AmtNonECompensation", Me.NonEmployeeCompensation)
            p(4) = New SQLiteParameter("@AmtExcessGoldParachutePmt", Me.PmtExcessGoldenParachute)
            p(5) = New SQLiteParameter("@AmtFederalIncomeTaxWithheld", Me.FederalTaxWithheld)
            p(6) = New SQLiteParameter("@AmtTaxWithheldState01", Me.StateTaxWithheld1)
            p(7) = New SQLiteParameter("@AmtTaxWithheldState02", Me.StateTaxWithheld2)
            p(8) = New SQLiteParameter("@StateCode01", Me.StateCode1)
            p(9) = New SQLiteParameter("@StateCode02", Me.StateCode2)
            p(10) = New SQLiteParameter("@PayerStateCode01", Me.StateId1)
            p(11) = New SQLiteParameter("@PayerStateCode02", Me.StateId2)
            p(12) = New SQLiteParameter("@AmtIncomeState01", Me.StateIncome1)
            p(13) = New SQLiteParameter("@AmtIncomeState02", Me.StateIncome2)
            p(14) = New SQLiteParameter("@IsCorrected", Me.IsCorrected)
            p(15) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            p(16) = New SQLiteParameter("@IsFinished", Me.IsFinished)
            p(17) = New SQLiteParameter("@ClientId", maxTransKey)
            p(18) = New SQLiteParameter("@RecipientId", Me.RecipientId)
            p(19) = New SQLiteParameter("@IsVoid", Me.IsVoid)
            ' IsPrinted and IsEFile are bound as 0 on both insert and update.
            p(20) = New SQLiteParameter("@IsPrinted", 0)
            p(21) = New SQLiteParameter("@IsEFile", 0)
            p(22) = New SQLiteParameter("@IsStateFiling1", Me.IsStateFiling1)
            p(23) = New SQLiteParameter("@IsStateFiling2", Me.IsStateFiling2)
            p(24) = New SQLiteParameter("@FilerId", CurrFilerId)
            p(25) = New SQLiteParameter("@FilerId", CurrFilerId)
            p(26) = New SQLiteParameter("@IsFATCA", Me.IsFatcaFilingRequirement)
            p(27) = New SQLiteParameter("@AmtCashTips", Me.CashTips)
            p(28) = New SQLiteParameter("@TTOC1", Me.TTOC1)
            p(29) = New SQLiteParameter("@TTOC2", Me.TTOC2)
            p(30) = New SQLiteParameter("@AmtOverTime", Me.Overtime)

            If Not IsUpdate Then
                ret = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1099Nec, p)
                ' TransId is set only when the insert changed a row, so the next call updates that
                ' row instead of inserting again.
                If ret > 0 Then TransId = maxTransKey.ToString()
            Else
                ret = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1099Nec, p)
            End If


            ' A voided form is saved without the confirmation, the UpdateBoolean1099Nec query or
            ' the 1096 rebuild.
            If ret > 0 AndAlso Not IsVoid Then
                MsgBox(QueryBuilder.TaxformSaved, , "1099-NEC")
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean1099Nec)
                UpdateTax1096()
            End If
        Catch ex As Exception
            resultDictionary.Add("Database Update Exception", ex.Message)
        End Try

        Return resultDictionary
    End Function

    ''' <summary>
    ''' Empties the temporary 1096 table, recalculates the NEC totals for CurrFilerId, and then
    ''' checks the per-recipient view. With no NEC forms left for the filer, the 1096 row flagged
    ''' IsFiled1099Nec is deleted. Otherwise the existing flagged row is updated, or one is created.
    ''' Update1096 and Create1096 run without parameters, after the temporary totals have been
    ''' rebuilt, so the order of these steps matters.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim query As String
            Dim p(0) As SQLiteParameter
            p(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CalculateTemp10961099Nec, p)
            ' In this view the filer is matched on CompFedId, while IrsFormData1096 uses FilerId.
            query = "Select * From viewForm1099NecPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            Dim DtNec As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, query).Tables(0)
            If DtNec.Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Nec"))
            Else
                Dim query1 As String
                query1 = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Nec = 1;"
                Dim DtNec96 As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, query1).Tables(0)
                ' A flagged 1096 row that already exists is updated, so repeated saves never add a
                ' second row through this path.
                If DtNec96.Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Update1096("IsFiled1099Nec"))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Create1096("IsFiled1099Nec"))
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, , "1099-NEC")
        End Try
    End Sub
End Class
