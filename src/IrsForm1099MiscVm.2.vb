' Holds the data of one 1099-MISC form for a recipient and moves it to and from a SQLite database.
' A form row is keyed by RecipientId and a ClientId held in TransId. RetrieveTaxData records the
' filer id that later saves and the 1096 rebuild depend on, so it must run before UpdateTaxData.
' UpdateTaxData inserts a row when TransId is empty and updates it otherwise. Delete and every
' non-void save rebuild the filer's 1096 summary through UpdateTax1096.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class IrsForm1099MiscVm
    Inherits BaseIrsFormVm
    '1099-MISC Tax Form

    'dimensions
    Public CurrFilerId As Integer
    ''' <summary>
    ''' RecipientId and TransId together pick the form row in Delete and in the printed and e-filed
    ''' lookups. RecipientId also scopes the highest-transaction lookup when a new ClientId is made.
    ''' </summary>
    Public RecipientId As Integer
    ''' <summary>
    ''' An empty TransId means the form is not stored yet, so a save inserts it. After a successful
    ''' insert it holds the new ClientId, so later saves update that row.
    ''' </summary>
    Public TransId As String
    ''' <summary>
    ''' A void form is still written on save, but it gets no confirmation, no flag update and no
    ''' 1096 rebuild.
    ''' </summary>
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean = True
    Public AccountNumber As String
    Public IsCorrected As Boolean
    Public IsFatcaFilingRequirement As Boolean
    Public IsSecondTaxIdNotice As Boolean
    Public IsStateFiling1 As Boolean
    Public IsStateFiling2 As Boolean

    'MONEY fields
    Public Rents As String = "Null" 'Amount Field Box 1
    Public Royalties As String = "Null" 'Amount Field Box 2
    Public OtherIncome As String = "Null" 'Amount Field Box 3
    Public FederalTaxWithheld As String = "Null" 'Amount Field Box 4
    Public FishingBoatProceeds As String = "Null" 'Amount Field Box 5
    Public PmtMedicalAndHealthCare As String = "Null" 'Amount Field Box 6
    Public PmtSubstituteInLieuOfDivOrInt As String = "Null" 'Amount Field Box 8
    Public HasPayerMadeDirectSalesGt5000 As Boolean
    Public CropInsuranceProceeds As String = "Null" 'Amount Field Box 9
    Public PmtGrossProceedsToAttorney As String = "Null" 'Amount Field Box 10
    Public FishPurchased As String = "Null" 'Amount Field Box 11
    Public Section409ADeferrals As String = "Null" 'Amount Field Box 12
    Public Section409AIncome As String = "Null" 'Amount Field Box 13
    Public CashTips As String = "Null"
    Public TTOC1 As String = "Null"
    Public TTOC2 As String = "Null"
    Public Overtime As String = "Null"
    Public StateCode1 As String
    Public StateCode2 As String
    Public StateId1 As String
    Public StateId2 As String

    'Amount Fields Box 15 & 16
    Public StateIncome1 As String = "Null"
    Public StateIncome2 As String = "Null"
    Public StateTaxWithheld1 As String = "Null"
    Public StateTaxWithheld2 As String = "Null"


    Private _TaxYear As Integer
    ''' <summary>
    ''' The constructor sets this from BaseVm.SoftwareTaxYear. The save writes
    ''' BaseVm.SoftwareTaxYear directly, not this property.
    ''' </summary>
    Public Property TaxYear() As Integer
        Get
            Return _TaxYear
        End Get
        Set(value As Integer)
            _TaxYear = value
        End Set
    End Property

    'Instructions for print view
    Private _Instructions As String
    Public Property Instructions() As String
        Get
            Return _Instructions
        End Get
        Set(value As String)
            _Instructions = value
        End Set
    End Property

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

        TaxYear = BaseVm.SoftwareTaxYear
    End Sub

    Public Overrides Function Delete() As String
        Try
            Dim parameter(2) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@ClientId", TransId)
            parameter(1) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim res = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTaxForm1099Misc, parameter)
            ' Only when a row was actually removed does it confirm and rebuild the 1096. If
            ' nothing matched, nothing is shown.
            If res > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1099-MISC")

                'update 1096 form
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-MISC")
        End Try
        Return String.Empty
    End Function

    ' Forms 1099 Misc
    Public Function IsPrinted1099Misc(ByRef form As String) As String
        ' The method returns the IsPrinted column of the first result row as text. If there is no
        ' row, the indexing throws, the message box appears with the form argument as its caption,
        ' and "False" is returned.
        Try
            Dim dtFlag As DataTable
            Dim parameter(2) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@ClientId", TransId)
            parameter(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrintedMISC, parameter).Tables(0)
            Return dtFlag.Rows(0).Item("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function
    Public Function IsEfiled1099Misc(ByRef form As String) As String
        ' This works the same way as IsPrinted1099Misc, but reads the IsEFile column.
        Try
            Dim dtFlag As DataTable
            Dim parameter(2) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@ClientId", TransId)
            parameter(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IseFiledMISC, parameter).Tables(0)
            Return dtFlag.Rows(0).Item("IsEFile").ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            Return "False"
        End Try
    End Function
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        ' The method returns the filer's row set and also sets StateCode1 and StateId1 as a side
        ' effect. On an exception it returns DtFiler in whatever state it reached, possibly
        ' cleared.
        Try
            DtFiler.Clear()
            Dim parameter(1) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, parameter).Tables(0)

            Dim state = New StateCodeVm With {.Filerld = filerId}

            ' GetStateCode is called once for the count and once for each value read. Only the
            ' first row is used.
            If (state.GetStateCode().Rows.Count > 0) Then
                StateCode1 = state.GetStateCode().Rows(0).Item("StateCode").ToString
                StateId1 = state.GetStateCode().Rows(0).Item("StateID").ToString
            Else
                ' A filer with no state row leaves the first state code and id as empty strings
                ' rather than keeping values from an earlier filer.
                StateCode1 = String.Empty
                StateId1 = String.Empty
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-MISC")
        End Try
        Return DtFiler
    End Function
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        ' This shares DtTax with RetrieveTaxData, so whichever of the two runs last decides what
        ' DtTax holds.
        Try
            DtTax.Clear()
            Dim parameter(2) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@FilerId", filerId)
            parameter(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, parameter).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-MISC")
        End Try
        Return DtTax
    End Function
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        ' The method loads the stored form for this recipient, filer and ClientId into DtTax.
        Try
            DtTax.Clear()
            ' CurrFilerId is read later by UpdateTaxData as @FilerId and by UpdateTax1096.
            ' Skipping this call before a save leaves it at its previous value or 0.
            CurrFilerId = filerId

            Dim parameter(4) As SQLiteParameter
            parameter(1) = New SQLiteParameter("@RecipientId", recipId)
            parameter(2) = New SQLiteParameter("@FilerId", filerId)
            parameter(3) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Retrieve1099Misc, parameter).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-MISC")
        End Try
        Return DtTax
    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        ' The dictionary stays empty unless an exception occurs. In that case it holds one entry
        ' keyed "Database Update Exception" with the message.
        Dim dict As New Dictionary(Of String, String)

        Try
            Dim retUpdate As Integer

            ' The next ClientId is this recipient's highest transaction plus one, with 1 when
            ' there is none. For example, a maximum of "4" gives "5".
            Dim trnsIndex As String = DataAccess.GetMaxTransaction("IrsFormData1099Misc", RecipientId)
            ' trnsIndex is a String, so the numbers assigned here are stored as their text.
            If String.IsNullOrWhiteSpace(trnsIndex) Then
                trnsIndex = 1
            Else
                trnsIndex = Integer.Parse(trnsIndex) + 1
            End If
            Dim isUpdate = False

            ' An existing TransId replaces the computed index. For example, TransId "3" gives an
            ' update with ClientId "3", whatever the maximum is.
            If (Not String.IsNullOrWhiteSpace(TransId)) Then
                isUpdate = True
                trnsIndex = TransId
            End If
            Dim parameter(40) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            parameter(1) = New SQLiteParameter("@IsFATCA", IsFatcaFilingRequirement)
            parameter(2) = New SQLiteParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNotice)
            parameter(3) = New SQLiteParameter("@AmtRent", Rents)
            parameter(4) = New SQLiteParameter("@AmtRoyalties", Royalties)
            parameter(5) = New SQLiteParameter("@AmtOtherIncome", OtherIncome)
            parameter(6) = New SQLiteParameter("@AmtFederalIncomeTaxWithheld", FederalTaxWithheld)
            parameter(7) = New SQLiteParameter("@AmtFishingBoatProceeds", FishingBoatProceeds)
            parameter(8) = New SQLiteParameter("@AmtMedicalPayments", PmtMedicalAndHealthCare)
            parameter(9) = New SQLiteParameter("@AmtFishPurchased", FishPurchased)
            parameter(10) = New SQLiteParameter("@AmtSubstitutePayInLieuDivOrInt", PmtSubstituteInLieuOfDivOrInt)
            parameter(11) = New SQLiteParameter("@IsSoldResaleProducts5000Plus", HasPayerMadeDirectSalesGt5000)
            parameter(12) = New SQLiteParameter("@AmtCropInsuranceProceeds", CropInsuranceProceeds)
            parameter(14) = New SQLiteParameter("@AmtGrossProceedsPaidAttorney", PmtGrossProceedsToAttorney)
            parameter(15) = New SQLiteParameter("@AmtSection409ADeferrals", Section409ADeferrals)
            parameter(16) = New SQLiteParameter("@AmtSection409AIncome", Section409AIncome)
            parameter(17) = New SQLiteParameter("@AmtTaxWithheldState01", StateTaxWithheld1)
            parameter(18) = New SQLiteParameter("@AmtTaxWithheldState02", StateTaxWithheld2)
            parameter(19) = New SQLiteParameter("@StateCode01", StateCode1)
            parameter(20) = New SQLiteParameter("@StateCode02", StateCode2)
            parameter(21) = New SQLiteParameter("@PayerStateCode01", StateId1)
            parameter(22) = New SQLiteParameter("@PayerStateCode02", StateId2)
            parameter(23) = New SQLiteParameter("@AmtIncomeState01", StateIncome1)
            parameter(24) = New SQLiteParameter("@AmtIncomeState02", StateIncome2)
            parameter(25) = New SQLiteParameter("@IsCorrected", IsCorrected)
            ' The tax year comes from the software setting, not from the TaxYear property.
            parameter(26) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            parameter(27) = New SQLiteParameter("@IsFinished", IsFinished)
            parameter(28) = New SQLiteParameter("@ClientId", trnsIndex)
            parameter(29) = New SQLiteParameter("@RecipientId", RecipientId)
            parameter(30) = New SQLiteParameter("@IsVoid", IsVoid)
            ' Every save writes the printed and e-filed flags back to 0.
            parameter(31) = New SQLiteParameter("@IsPrinted", 0)
            parameter(32) = New SQLiteParameter("@IsEFile", 0)
            parameter(33) = New SQLiteParameter("@IsStateFiling1", IsStateFiling1)
            parameter(34) = New SQLiteParameter("@IsStateFiling2", IsStateFiling2)
            parameter(35) = New SQLiteParameter("@FilerId", CurrFilerId)
            parameter(36) = New SQLiteParameter("@AmtCashTips", CashTips)
            parameter(37) = New SQLiteParameter("@TTOC1", TTOC1)
            parameter(38) = New SQLiteParameter("@TTOC2", TTOC2)
            parameter(39) = New SQLiteParameter("@AmtOverTime", Overtime)

            If (Not isUpdate) Then
                ' TransId is only adopted when the insert reports affected rows. A failed insert
                ' keeps the form in insert mode.
                retUpdate = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1099Misc, parameter)
                If retUpdate > 0 Then TransId = trnsIndex.ToString()
            Else
                retUpdate = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1099Misc, parameter)
            End If

            ' This branch runs only for non-void saves that changed a row. It shows the
            ' confirmation, runs UpdateBoolean1099Misc with no parameters, and then rebuilds the
            ' 1096.
            If (retUpdate > 0 AndAlso Not IsVoid) Then
                MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1099-MISC")
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean1099Misc, Nothing)
                UpdateTax1096()
            End If
        Catch ex As Exception
            dict.Add("Database Update Exception", ex.Message)
        End Try

        Return dict
    End Function

    ''' <summary>
    ''' The method rebuilds the 1096 summary for CurrFilerId after the filer's 1099-MISC forms
    ''' change. Errors are shown in a message box and not passed to the caller.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim parameter(0) As SQLiteParameter
            parameter(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            ' The temp 1096 data is cleared before it is recalculated for this filer, so totals
            ' from a previous run are not carried over.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CalculateTemp10961099Misc, parameter)

            Dim sql As String
            Dim sql2 As String

            ' CurrFilerId is an Integer, so the concatenation yields a numeric literal in the
            ' WHERE clause.
            sql = "Select * From viewForm1099miscPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            If (DbUtils.ExecuteSqLiteDataset(DataConnString, sql, Nothing).Tables(0).Rows.Count = 0) Then
                ' When the filer has no 1099-MISC forms left, the 1096 entry for IsFiled1099Misc
                ' is deleted.
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Misc"), Nothing)
            Else
                sql2 = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Misc = 1;"
                ' An existing 1096 row flagged IsFiled1099Misc = 1 is updated. When there is none,
                ' a new one is created.
                If (DbUtils.ExecuteSqLiteDataset(DataConnString, sql2, Nothing).Tables(0).Rows.Count > 0) Then
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Update1096("IsFiled1099Misc"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Create1096("IsFiled1099Misc"), Nothing)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1099-MISC")
        End Try
    End Sub

End Class
