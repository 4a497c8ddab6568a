' Holds the values of one 1099-INT form and moves them between the screen and the database through
' stored procedures. RetrievePayerData loads the filer into DtFiler and presets the first state
' line from the filer's state code. RetrieveTaxData and RetrieveRecipientData both load into the
' shared DtTax table. UpdateTaxData sends every box to SaveForm1099INT and keeps the resulting
' ClientId in TransId, which later saves and Delete use to target the same form. Most methods
' report exceptions with MsgBox; UpdateTaxData returns them in a dictionary instead, and
' GetCountry falls back to the code passed in.
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports System.Data.Entity

Public Class IrsForm1099intVM
    Inherits _BaseIrsFormVM

    Private _CurrentRecipientVM As RecipientVM
    Private _strSQL As New Text.StringBuilder
    Private _RecipientId As Integer
    Private _TransId As String
    Private _FormTableName As String = "IrsFormData1099INT"

    Private _IsVoid As Boolean
    Private _IsFinished As Boolean
    Private _IsCorrected As Boolean

    Private _AccountNumber As String
    Private _IsFatcaFilingRequirement As String
    Private _IsSecondTaxIdNotice As String
    Private _PayerRTN As String
    ''' <summary>
    ''' Most amount boxes start as the text "Null" rather than Nothing, and UpdateTaxData passes
    ''' each one unchanged as its parameter value, so a box that is never set reaches
    ''' SaveForm1099INT as that text. _USSavingsAndTreas and _TaxExemptAndCUSIPNo start as Nothing
    ''' instead.
    ''' </summary>
    Private _InterestIncome As String = "Null"
    Private _EarlyWithdrawal As String = "Null"
    Private _USSavingsAndTreas As String
    Private _FederalIncome As String = "Null"
    Private _Investment As String = "Null"
    Private _ForeignTax As String = "Null"
    Private _ForeignOrUSpossession As String = "Null"
    Private _TaxExempt As String = "Null"
    Private _SpecifiedPrivate As String = "Null"
    Private _MarketDiscount As String = "Null"
    Private _BondPremium As String = "Null"
    Private _BondPremiumOnTreasury As String = "Null"
    Private _BondPremiumOnTaxExempt As String = "Null"
    Private _TaxExemptAndCUSIPNo As String

    ''' <summary>
    ''' Only the first state line is filled in by code (RetrievePayerData); the second is set only
    ''' through its properties.
    ''' </summary>
    Private _State1, _State2 As String
    Private _StateIDNo1, _StateIDNo2 As String
    Private _StateTaxWithheld1 As String = "Null"
    Private _StateTaxWithheld2 As String = "Null"

    Protected Property strSQL As Text.StringBuilder
        Get
            Return _strSQL
        End Get
        Set(ByVal value As Text.StringBuilder)
            _strSQL = value
        End Set
    End Property

    ''' <summary>
    ''' Read by Delete and UpdateTaxData, where it also limits the ClientId search to this payee.
    ''' RetrieveTaxData and RetrieveRecipientData take their own RecipientId argument, which hides
    ''' this property inside them.
    ''' </summary>
    Public Property RecipientId As Integer
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Integer)
            _RecipientId = value
        End Set
    End Property

    ''' <summary>
    ''' A blank value means a new form. Once a save succeeds it holds that form's ClientId, so the
    ''' next UpdateTaxData edits that form instead of adding one, and Delete removes it.
    ''' </summary>
    Public Property TransId As String
        Get
            Return _TransId
        End Get
        Set(ByVal value As String)
            _TransId = value
        End Set
    End Property

    Private Property FormTableName As String
        Get
            Return _FormTableName
        End Get
        Set(ByVal value As String)
            _FormTableName = value
        End Set
    End Property

    Public Property IsVoid As Boolean
        Get
            Return _IsVoid
        End Get
        Set(ByVal value As Boolean)
            _IsVoid = value
        End Set
    End Property

    Public Property IsFinished As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Public Property IsCorrected As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(ByVal value As Boolean)
            _IsCorrected = value
        End Set
    End Property

    Public Property AccountNumber As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal value As String)
            _AccountNumber = value
        End Set
    End Property

    Public Property IsFatcaFilingRequirement As String
        Get
            Return _IsFatcaFilingRequirement
        End Get
        Set(ByVal value As String)
            _IsFatcaFilingRequirement = value
        End Set
    End Property

    Public Property IsSecondTaxIdNotice As String
        Get
            Return _IsSecondTaxIdNotice
        End Get
        Set(ByVal value As String)
            _IsSecondTaxIdNotice = value
        End Set
    End Property

    Public Property PayerRTN As String
        Get
            Return _PayerRTN
        End Get
        Set(ByVal value As String)
            _PayerRTN = value
        End Set
    End Property

    Public Property InterestIncome As String
        Get
            Return _InterestIncome
        End Get
        Set(ByVal value As String)
            _InterestIncome = value
        End Set
    End Property

    Public Property EarlyWithdrawal As String
        Get
            Return _EarlyWithdrawal
        End Get
        Set(ByVal value As String)
            _EarlyWithdrawal = value
        End Set
    End Property

    Public Property USSavingsAndTreas As String
        Get
            Return _USSavingsAndTreas
        End Get
        Set(ByVal value As String)
            _USSavingsAndTreas = value
        End Set
    End Property

    Public Property FederalIncome As String
        Get
            Return _FederalIncome
        End Get
        Set(ByVal value As String)
            _FederalIncome = value
        End Set
    End Property

    Public Property Investment As String
        Get
            Return _Investment
        End Get
        Set(ByVal value As String)
            _Investment = value
        End Set
    End Property

    Public Property ForeignTax As String
        Get
            Return _ForeignTax
        End Get
        Set(ByVal value As String)
            _ForeignTax = value
        End Set
    End Property

    Public Property ForeignOrUSpossession As String
        Get
            Return _ForeignOrUSpossession
        End Get
        Set(ByVal value As String)
            _ForeignOrUSpossession = value
        End Set
    End Property

    Public Property TaxExempt As String
        Get
            Return _TaxExempt
        End Get
        Set(ByVal value As String)
            _TaxExempt = value
        End Set
    End Property

    Public Property SpecifiedPrivate As String
        Get
            Return _SpecifiedPrivate
        End Get
        Set(ByVal value As String)
            _SpecifiedPrivate = value
        End Set
    End Property

    Public Property MarketDiscount As String
        Get
            Return _MarketDiscount
        End Get
        Set(ByVal value As String)
            _MarketDiscount = value
        End Set
    End Property

    Public Property BondPremium As String
        Get
            Return _BondPremium
        End Get
        Set(ByVal value As String)
            _BondPremium = value
        End Set
    End Property

    Public Property BondPremiumOnTreasury As String
        Get
            Return _BondPremiumOnTreasury
        End Get
        Set(ByVal value As String)
            _BondPremiumOnTreasury = value
        End Set
    End Property

    Public Property BondPremiumOnTaxExempt As String
        Get
            Return _BondPremiumOnTaxExempt
        End Get
        Set(ByVal value As String)
            _BondPremiumOnTaxExempt = value
        End Set
    End Property

    Public Property TaxExemptAndCUSIPNo As String
        Get
            Return _TaxExemptAndCUSIPNo
        End Get
        Set(ByVal value As String)
            _TaxExemptAndCUSIPNo = value
        End Set
    End Property

    Public Property State1 As String
        Get
            Return _State1
        End Get
        Set(ByVal value As String)
            _State1 = value
        End Set
    End Property

    Public Property State2 As String
        Get
            Return _State2
        End Get
        Set(ByVal value As String)
            _State2 = value
        End Set
    End Property

    Public Property StateIDNo1 As String
        Get
            Return _StateIDNo1
        End Get
        Set(ByVal value As String)
            _StateIDNo1 = value
        End Set
    End Property

    Public Property StateIDNo2 As String
        Get
            Return _StateIDNo2
        End Get
        Set(ByVal value As String)
            _StateIDNo2 = value
        End Set
    End Property

    Public Property StateTaxWithheld1 As String
        Get
            Return _StateTaxWithheld1
        End Get
        Set(ByVal value As String)
            _StateTaxWithheld1 = value
        End Set
    End Property

    Public Property StateTaxWithheld2 As String
        Get
            Return _StateTaxWithheld2
        End Get
        Set(ByVal value As String)
            _StateTaxWithheld2 = value
        End Set
    End Property

    ''' <summary>
    ''' Passes the recipient view model to _BaseIrsFormVM; every box field keeps its declared
    ''' default until set.
    ''' </summary>
    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

    ''' <summary>
    ''' Deletes the row that matches FormTableName, TransId and RecipientId. When an exception
    ''' occurs it shows the message and returns it. Otherwise it reaches the end without a Return,
    ''' so the result is Nothing whether or not a row was removed.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim RetMessage As String
            Dim paramSp(3) As SqlParameter

            paramSp(0) = New SqlParameter("@FormTable", FormTableName)
            paramSp(1) = New SqlParameter("@ClientId", TransId)
            paramSp(2) = New SqlParameter("@RecipientId", RecipientId)
            ' The confirmation box appears only when the call reports more than zero affected
            ' rows; a call that matches nothing ends silently.
            If Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", paramSp) > 0 Then
                RetMessage = "Tax form deleted."
                Utilities.StringUtil.RetVar = Utilities.MyMsg.xMsgBox(RetMessage, "1099-INT", LanraNix.Utilities.MyMsg.FlagType.OKOnly, LanraNix.Utilities.MyMsg.DefaultButton.Button1, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Loads the filer row into DtFiler and returns it, then copies the filer's first state code
    ''' and state ID, trimmed, into State1 and StateIDNo1. If no state row exists, both are set to
    ''' empty strings. On an exception it shows the message and returns Nothing, and the state
    ''' fields may already have changed. filerId is passed ByRef but is not written.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim paramSql(1) As SqlParameter
            paramSql(0) = New SqlParameter("@FilerId", filerId)

            DtFiler = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", paramSql).Tables(0)

            Dim stateObj As StateCodeVM = New StateCodeVM
            stateObj.Filerld = filerId

            ' GetStateCode is called again for the count and for each value, and each result is
            ' read from row 0 only.
            If (stateObj.GetStateCode.Rows.Count > 0) Then
                Me.State1 = stateObj.GetStateCode.Rows(0).Item("StateCode").ToString.Trim()
                Me.StateIDNo1 = stateObj.GetStateCode.Rows(0).Item("StateID").ToString.Trim()
            Else
                Me.State1 = String.Empty
                Me.StateIDNo1 = String.Empty

            End If

            Return DtFiler

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a country name by its code in lkupCountries and returns the first match.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String

        Try
            ' With no matching code, FirstOrDefault gives Nothing and ToString throws. The Catch
            ' then returns the input, so an unknown "XX" comes back as "XX". A database failure
            ' falls back the same way.
            Dim retval As String = _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString()
            Return retval
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim paramSql(3) As SqlParameter

            paramSql(0) = New SqlParameter("@RecipientId", RecipientId)
            paramSql(1) = New SqlParameter("@FilerId", FilerId)
            paramSql(2) = New SqlParameter("@ClientId", Transaction)
            paramSql(3) = New SqlParameter("@FormTable", FormTableName)

            DtTax = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", paramSql).Tables(0)

            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same DtTax as RetrieveTaxData, so after this call DtTax holds recipient data rather
    ''' than tax data. Only the filer and recipient IDs are sent. Errors are shown and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim paramSql(2) As SqlParameter

            paramSql(0) = New SqlParameter("@FilerId", FilerId)
            paramSql(1) = New SqlParameter("@RecipientId", RecipientId)

            DtTax = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", paramSql).Tables(0)

            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


    Public Function UpdateTaxData() As Dictionary(Of String, String)

        Dim outcome As New Dictionary(Of String, String)()

        Try
            ' The next ClientId is one past the highest stored for this payee, for example "3"
            ' becomes 4. With no stored form it starts at 1.
            Dim NewClientId As String = _Context.IrsFormData1099Int.Where(Function(form) form.RecipientId = Me.RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault

            ' The query above sorts by length first so that it picks the numeric maximum of
            ' digit-only ids: between "9" and "10", "10" is longer and wins, while a plain text
            ' sort would pick "9". Setting 1 stores the string "1".
            If String.IsNullOrWhiteSpace(NewClientId) Then
                NewClientId = 1
            Else
                ' If the stored id is not a whole number, Integer.Parse throws, and the error ends
                ' up in the outcome dictionary with nothing saved.
                NewClientId = Integer.Parse(NewClientId) + 1
            End If

            Dim IsEdit As Boolean = False

            ' A nonblank TransId turns this into an edit of that form, and the id computed above
            ' is discarded.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsEdit = True
                NewClientId = TransId
            End If

            Dim paramTax(33) As SqlParameter

            paramTax(1) = New SqlParameter("@AccountNumber", AccountNumber)
            paramTax(2) = New SqlParameter("@IsFATCA", IsFatcaFilingRequirement)
            paramTax(3) = New SqlParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNotice)
            paramTax(4) = New SqlParameter("@PayerRTN", PayerRTN)
            paramTax(5) = New SqlParameter("@InterestIncome", InterestIncome)
            paramTax(6) = New SqlParameter("@EarlyWithdrawal", EarlyWithdrawal)

            paramTax(7) = New SqlParameter("@USSavingsAndTreas", USSavingsAndTreas)
            paramTax(8) = New SqlParameter("@FederalIncome", FederalIncome)
            paramTax(9) = New SqlParameter("@Investment", Investment)
            paramTax(10) = New SqlParameter("@ForeignTax", ForeignTax)
            paramTax(11) = New SqlParameter("@ForeignOrUSpossession", ForeignOrUSpossession)
            paramTax(12) = New SqlParameter("@TaxExempt", TaxExempt)
            paramTax(13) = New SqlParameter("@SpecifiedPrivate", SpecifiedPrivate)
            paramTax(14) = New SqlParameter("@MarketDiscount", MarketDiscount)
            paramTax(15) = New SqlParameter("@BondPremium", BondPremium)
            paramTax(16) = New SqlParameter("@BondPremiumOnTreasury", BondPremiumOnTreasury)
            paramTax(17) = New SqlParameter("@BondPremiumOnTaxExempt", BondPremiumOnTaxExempt)
            paramTax(18) = New SqlParameter("@TaxExemptAndCUSIPNo", TaxExemptAndCUSIPNo)
            paramTax(19) = New SqlParameter("@State1", State1)
            paramTax(20) = New SqlParameter("@State2", State2)
            paramTax(21) = New SqlParameter("@StateIDNo1", StateIDNo1)
            paramTax(22) = New SqlParameter("@StateIDNo2", StateIDNo2)
            paramTax(23) = New SqlParameter("@StateTaxWithheld1", StateTaxWithheld1)
            paramTax(24) = New SqlParameter("@StateTaxWithheld2", StateTaxWithheld2)
            paramTax(25) = New SqlParameter("@IsEFIle", False)
            paramTax(26) = New SqlParameter("@IsCorrected", IsCorrected)

            paramTax(27) = New SqlParameter("@TaxYear", SoftwareTaxYear)

            ' These values are fixed in every save: @IsFinished is always "True", @IsPrinted is
            ' always "False" and @IsEFIle is always False, whatever the IsFinished property holds.
            paramTax(28) = New SqlParameter("@IsFinished", "True")
            paramTax(29) = New SqlParameter("@ClientId", NewClientId)
            paramTax(30) = New SqlParameter("@RecipientId", RecipientId)
            paramTax(31) = New SqlParameter("@IsVoid", IsVoid)
            paramTax(32) = New SqlParameter("@IsPrinted", "False")
            paramTax(33) = New SqlParameter("@IsEdit", IsEdit)


            ' TransId is updated only after a reported write, so a failed save leaves the object
            ' still pointing at its previous form. Voided forms are saved without the confirmation
            ' box.
            If Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099INT", paramTax) > 0 Then
                TransId = NewClientId
                If Not IsVoid Then
                    MsgBox("Tax form saved.", , "1099-INT")
                End If
            End If
        Catch ex As Exception
            ' Exceptions from the id query, the parse and the procedure call all arrive here under
            ' this one key.
            outcome.Add("Database Update Exception", ex.Message)
        End Try

        Return outcome

    End Function

    ''' <summary>
    ''' Returns the base class's SecondSateInfoMessage unchanged.
    ''' </summary>
    Public Function SecondStateDataMessage() As String
        Dim message As String
        message = SecondSateInfoMessage
        Return message
    End Function

End Class
