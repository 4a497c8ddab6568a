' Holds the entry fields of one 1099-R record and moves them between the caller and the SQLite
' tables through DbUtils calls that run QueryBuilder queries. TransId, RecipientId and CurrFilerId
' together key each record, and the save, delete and flag lookups read them, so the caller must
' set them first. CurrFilerId is set only by RetrieveTaxData or directly by the caller, and both
' the save and the 1096 rebuild use it. UpdateTaxData inserts when TransId is blank and updates
' otherwise. After a successful delete or a successful non-void save, UpdateTax1096 rebuilds the
' filer's 1096 summary row. Most methods show errors in a message box and return a fallback value,
' while UpdateTaxData returns its own error in a dictionary.
Imports System.Data.SQLite
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Models

Public Class IrsForm1099Rvm
    Inherits BaseIrsFormVm
#Region "Property Declaration"
    Private _RecipientId As Integer
    Public Property RecipientId As Integer
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Integer)
            _RecipientId = value
        End Set
    End Property

    Private _TransId As String
    Public Property TransId As String
        Get
            Return _TransId
        End Get
        Set(ByVal value As String)
            _TransId = value
        End Set
    End Property
    ''' <summary>
    ''' Filer key for the save and the 1096 rebuild. It stays 0 until RetrieveTaxData or the caller
    ''' sets it, and Delete rebuilds the 1096 data for whatever value it holds.
    ''' </summary>
    Private _CurrFilerId As Integer
    Public Property CurrFilerId As Integer
        Get
            Return _CurrFilerId
        End Get
        Set(ByVal value As Integer)
            _CurrFilerId = value
        End Set
    End Property

    Private Property FormTableName As String

    ''' <summary>
    ''' When true, UpdateTaxData still writes the record but shows no saved message and skips the
    ''' 1096 rebuild.
    ''' </summary>
    Private _IsVoid As Boolean
    Public Property IsVoid As Boolean
        Get
            Return _IsVoid
        End Get
        Set(ByVal value As Boolean)
            _IsVoid = value
        End Set
    End Property

    Private _IsFinished As Boolean
    Public Property IsFinished As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Private _IsCorrected As Boolean
    Public Property IsCorrected As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(ByVal value As Boolean)
            _IsCorrected = value
        End Set
    End Property

    Private _IsStateFiling1 As Boolean
    Public Property IsStateFiling1() As Boolean
        Get
            Return _IsStateFiling1
        End Get
        Set(ByVal Value As Boolean)
            _IsStateFiling1 = Value
        End Set
    End Property

    Private _IsStateFiling2 As Boolean
    Public Property IsStateFiling2() As Boolean
        Get
            Return _IsStateFiling2
        End Get
        Set(ByVal Value As Boolean)
            _IsStateFiling2 = Value
        End Set
    End Property

    Private _AccountNumber As String
    Public Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal Value As String)
            _AccountNumber = Value
        End Set
    End Property

    Private _IsFatca As String
    Public Property IsFatca() As String
        Get
            Return _IsFatca
        End Get
        Set(ByVal Value As String)
            _IsFatca = Value
        End Set
    End Property

    Private _PaymentDate As String
    Public Property PaymentDate() As String
        Get
            Return _PaymentDate
        End Get
        Set(ByVal Value As String)
            _PaymentDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Amounts are kept as text and passed to the queries exactly as entered. Nothing here parses
    ''' them or checks their range, so a blank amount is stored as an empty string, not as zero.
    ''' </summary>
    Private _AmtGrossDistribution As String
    Public Property AmtGrossDistribution() As String
        Get
            Return _AmtGrossDistribution
        End Get
        Set(ByVal Value As String)
            _AmtGrossDistribution = Value
        End Set
    End Property

    Private _AmtTaxable As String
    Public Property AmtTaxable() As String
        Get
            Return _AmtTaxable
        End Get
        Set(ByVal Value As String)
            _AmtTaxable = Value
        End Set
    End Property

    Private _IsNotDetermined As String
    Public Property IsNotDetermined() As String
        Get
            Return _IsNotDetermined
        End Get
        Set(ByVal Value As String)
            _IsNotDetermined = Value
        End Set
    End Property

    Private _IsTotalDistribution As String
    Public Property IsTotalDistribution() As String
        Get
            Return _IsTotalDistribution
        End Get
        Set(ByVal Value As String)
            _IsTotalDistribution = Value
        End Set
    End Property

    Private _AmtCapitalGain As String
    Public Property AmtCapitalGain() As String
        Get
            Return _AmtCapitalGain
        End Get
        Set(ByVal Value As String)
            _AmtCapitalGain = Value
        End Set
    End Property

    Private _AmtFederalTax As String
    Public Property AmtFederalTax() As String
        Get
            Return _AmtFederalTax
        End Get
        Set(ByVal Value As String)
            _AmtFederalTax = Value
        End Set
    End Property

    Private _AmtInsurance As String
    Public Property AmtInsurance() As String
        Get
            Return _AmtInsurance
        End Get
        Set(ByVal Value As String)
            _AmtInsurance = Value
        End Set
    End Property

    Private _AmtSecurities As String
    Public Property AmtSecurities() As String
        Get
            Return _AmtSecurities
        End Get
        Set(ByVal Value As String)
            _AmtSecurities = Value
        End Set
    End Property

    Private _DistributionCode As String
    Public Property DistributionCode() As String
        Get
            Return _DistributionCode
        End Get
        Set(ByVal Value As String)
            _DistributionCode = Value
        End Set
    End Property

    Private _IsIraSepSimple As Boolean
    Public Property IsIraSepSimple() As Boolean
        Get
            Return _IsIraSepSimple
        End Get
        Set(ByVal Value As Boolean)
            _IsIraSepSimple = Value
        End Set
    End Property

    Private _IsTrumpAccount As Boolean
    Public Property IsTrumpAccount() As Boolean
        Get
            Return _IsTrumpAccount
        End Get
        Set(ByVal Value As Boolean)
            _IsTrumpAccount = Value
        End Set
    End Property

    Private _AmtEarningsExcess As String
    Public Property AmtEarningsExcess() As String
        Get
            Return _AmtEarningsExcess
        End Get
        Set(ByVal Value As String)
            _AmtEarningsExcess = Value
        End Set
    End Property

    Private _AmtOther As String
    Public Property AmtOther() As String
        Get
            Return _AmtOther
        End Get
        Set(ByVal Value As String)
            _AmtOther = Value
        End Set
    End Property

    Private _PercentOther As String
    Public Property PercentOther() As String
        Get
            Return _PercentOther
        End Get
        Set(ByVal Value As String)
            _PercentOther = Value
        End Set
    End Property

    Private _YourPercentage As String
    Public Property YourPercentage() As String
        Get
            Return _YourPercentage
        End Get
        Set(ByVal Value As String)
            _YourPercentage = Value
        End Set
    End Property

    Private _AmtTotalContribution As String
    Public Property AmtTotalContribution() As String
        Get
            Return _AmtTotalContribution
        End Get
        Set(ByVal Value As String)
            _AmtTotalContribution = Value
        End Set
    End Property

    Private _AmtToIrr As String
    Public Property AmtToIrr() As String
        Get
            Return _AmtToIrr
        End Get
        Set(ByVal Value As String)
            _AmtToIrr = Value
        End Set
    End Property

    Private _FirstYearOfRoth As String
    Public Property FirstYearOfRoth() As String
        Get
            Return _FirstYearOfRoth
        End Get
        Set(ByVal Value As String)
            _FirstYearOfRoth = Value
        End Set
    End Property

    Private _StateTaxWithheld1 As String
    Public Property StateTaxWithheld1() As String
        Get
            Return _StateTaxWithheld1
        End Get
        Set(ByVal Value As String)
            _StateTaxWithheld1 = Value
        End Set
    End Property

    Private _StateTaxWithheld2 As String
    Public Property StateTaxWithheld2() As String
        Get
            Return _StateTaxWithheld2
        End Get
        Set(ByVal Value As String)
            _StateTaxWithheld2 = Value
        End Set
    End Property

    ''' <summary>
    ''' RetrievePayerData overwrites State1 and StateIdNo1 from the filer's first state code row.
    ''' Loading payer data after the user has typed these values replaces them.
    ''' </summary>
    Private _State1 As String
    Public Property State1() As String
        Get
            Return _State1
        End Get
        Set(ByVal Value As String)
            _State1 = Value
        End Set
    End Property

    Private _State2 As String
    Public Property State2() As String
        Get
            Return _State2
        End Get
        Set(ByVal Value As String)
            _State2 = Value
        End Set
    End Property

    Private _StateIdNo1 As String
    Public Property StateIdNo1() As String
        Get
            Return _StateIdNo1
        End Get
        Set(ByVal Value As String)
            _StateIdNo1 = Value
        End Set
    End Property

    Private _StateIdNo2 As String
    Public Property StateIdNo2() As String
        Get
            Return _StateIdNo2
        End Get
        Set(ByVal Value As String)
            _StateIdNo2 = Value
        End Set
    End Property

    Private _StateDistribution1 As String
    Public Property StateDistribution1() As String
        Get
            Return _StateDistribution1
        End Get
        Set(ByVal Value As String)
            _StateDistribution1 = Value
        End Set
    End Property

    Private _StateDistribution2 As String
    Public Property StateDistribution2() As String
        Get
            Return _StateDistribution2
        End Get
        Set(ByVal Value As String)
            _StateDistribution2 = Value
        End Set
    End Property

    Private _LocalTaxWithheld1 As String
    Public Property LocalTaxWithheld1() As String
        Get
            Return _LocalTaxWithheld1
        End Get
        Set(ByVal Value As String)
            _LocalTaxWithheld1 = Value
        End Set
    End Property

    Private _LocalTaxWithheld2 As String
    Public Property LocalTaxWithheld2() As String
        Get
            Return _LocalTaxWithheld2
        End Get
        Set(ByVal Value As String)
            _LocalTaxWithheld2 = Value
        End Set
    End Property

    Private _Local1 As String
    Public Property Local1() As String
        Get
            Return _Local1
        End Get
        Set(ByVal Value As String)
            _Local1 = Value
        End Set
    End Property

    Private _Local2 As String
    Public Property Local2() As String
        Get
            Return _Local2
        End Get
        Set(ByVal Value As String)
            _Local2 = Value
        End Set
    End Property

    Private _LocalDistribution1 As String
    Public Property LocalDistribution1() As String
        Get
            Return _LocalDistribution1
        End Get
        Set(ByVal Value As String)
            _LocalDistribution1 = Value
        End Set
    End Property

    Private _LocalDistribution2 As String
    Public Property LocalDistribution2() As String
        Get
            Return _LocalDistribution2
        End Get
        Set(ByVal Value As String)
            _LocalDistribution2 = Value
        End Set
    End Property

#Region "Constructor"
    ''' <summary>
    ''' Constructor : Recieveing currentReceipient VM  as an argument and initializing Database Table, Connection, Adapters and other variables
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(currentRecipientVm As RecipientVm)
        ' The base constructor runs first. Then the table name is set and every string field is
        ' set to an empty string, so that no query parameter is bound to Nothing. The integer and
        ' boolean fields, and TransId, keep their defaults of 0, False and Nothing.
        MyBase.New(currentRecipientVm)
        FormTableName = "IrsFormData1099R"
        AccountNumber = String.Empty
        IsFatca = String.Empty
        PaymentDate = String.Empty
        AmtGrossDistribution = String.Empty
        AmtTaxable = String.Empty
        IsNotDetermined = String.Empty
        IsTotalDistribution = String.Empty
        AmtCapitalGain = String.Empty
        AmtFederalTax = String.Empty
        AmtInsurance = String.Empty
        AmtSecurities = String.Empty
        DistributionCode = String.Empty
        AmtEarningsExcess = String.Empty
        AmtOther = String.Empty
        PercentOther = String.Empty
        YourPercentage = String.Empty
        AmtTotalContribution = String.Empty
        AmtToIrr = String.Empty
        FirstYearOfRoth = String.Empty
        StateTaxWithheld1 = String.Empty
        StateTaxWithheld2 = String.Empty
        State1 = String.Empty
        State2 = String.Empty
        StateIdNo1 = String.Empty
        StateIdNo2 = String.Empty
        StateDistribution1 = String.Empty
        StateDistribution2 = String.Empty
        LocalTaxWithheld1 = String.Empty
        LocalTaxWithheld2 = String.Empty
        Local1 = String.Empty
        Local2 = String.Empty
        LocalDistribution1 = String.Empty
        LocalDistribution2 = String.Empty
    End Sub
#End Region 'Constructor

#End Region 'Property Declaration


    ''' <summary>
    ''' Delete the 1099R Form
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Delete() As String
        ' Deletes the row that matches the table name, TransId and RecipientId. Only when at least
        ' one row is removed does it show the confirmation and rebuild the 1096 data.
        Try
            Dim deleteParam(3) As SQLiteParameter
            deleteParam(0) = New SQLiteParameter("@FormTable", FormTableName)
            deleteParam(1) = New SQLiteParameter("@ClientId", TransId)
            deleteParam(2) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim returnValue = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1099R, deleteParam)
            If returnValue > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, , "1099-R")
                ' Update 1096
                UpdateTax1096()
            End If
        Catch ex As Exception
            ' A failed delete is reported but not rethrown, and the method then returns "1"
            ' exactly as it does on success, so callers cannot tell the outcome from the return
            ' value.
            MsgBox(ex.Message, , "1099-R")
        End Try
        Return "1"
    End Function

    ''' <summary>
    ''' Gets the Payer data from the database on recipient ID and Filer ID selection
    ''' </summary>
    ''' <param name="filerId">Int</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        ' Loads the filer row for filerId into DtFiler and then fills State1 and StateIdNo1 from
        ' that filer's state codes.
        Try
            ' Clearing DtFiler empties any table a caller still holds from an earlier call on
            ' this object.
            DtFiler.Clear()
            Dim filerParam(1) As SQLiteParameter
            filerParam(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, filerParam).Tables(0)
            ' The state lookup runs after the filer table has been loaded. If it fails, the filer
            ' table is still returned, but the state fields keep their previous values.
            Dim stateEntity As New StateCodeVm With {.Filerld = filerId}
            If stateEntity.GetStateCode().Rows.Count > 0 Then
                State1 = stateEntity.GetStateCode().Rows(0).Item("StateCode").ToString().Trim()
                StateIdNo1 = stateEntity.GetStateCode().Rows(0).Item("StateID").ToString().Trim()
            Else
                State1 = String.Empty
                StateIdNo1 = String.Empty
            End If
        Catch ex As Exception
            ' After an error, DtFiler is returned as it stands, which may be the table emptied by
            ' the Clear call above.
            MsgBox(ex.Message, , "1099-R")
        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' Retrieve Data from database
    ''' </summary>
    ''' <param name="recipId"></param>
    ''' <param name="transaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        ' Loads the saved 1099-R rows that match the recipient, the filer and the transaction key.
        ' The transaction argument is bound as @ClientId.
        Try
            DtTax.Clear()
            ' CurrFilerId is recorded before the query runs, so it keeps the new filer even if the
            ' query fails. Later saves and 1096 rebuilds use that filer.
            CurrFilerId = filerId

            Dim retrieveParam(3) As SQLiteParameter

            retrieveParam(0) = New SQLiteParameter("@RecipientId", recipId)
            retrieveParam(1) = New SQLiteParameter("@FilerId", filerId)
            retrieveParam(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1099R, retrieveParam).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-R")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Retrieving Recipient Data
    ''' </summary>
    ''' <param name="recipId">int</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        ' Shares DtTax with RetrieveTaxData. Calling either method clears the table that the other
        ' one returned earlier, because both hand out the same field.
        Try
            DtTax.Clear()
            Dim retrieveParam(2) As SQLiteParameter
            retrieveParam(0) = New SQLiteParameter("@FilerId", filerId)
            retrieveParam(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, retrieveParam).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "1099-R")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text. If no row matches, Rows(0)
    ''' throws, the error is shown, and the result is "False". The form argument only titles the
    ''' message box.
    ''' </summary>
    Public Function IsPrinted1099R(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim formKeyParam(2) As SQLiteParameter
            formKeyParam(0) = New SQLiteParameter("@ClientId", TransId)
            formKeyParam(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted1099R, formKeyParam).Tables(0)
            Return dtFlag.Rows(0).Item("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            Return "False"
        End Try
    End Function


    ''' <summary>
    ''' Works like IsPrinted1099R but reads the IsEFile column. A missing row or a query error also
    ''' gives "False".
    ''' </summary>
    Public Function IsEfiled1099R(ByRef form As String) As String
        Try
            Dim dtFlag As DataTable
            Dim formKeyParam(2) As SQLiteParameter
            formKeyParam(0) = New SQLiteParameter("@ClientId", TransId)
            formKeyParam(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled1099R, formKeyParam).Tables(0)
            Return dtFlag.Rows(0).Item("IsEFile").ToString
        Catch ex As Exception
            MsgBox(ex.Message, , form)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Update Data to database
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        ' Comes back empty on success. On failure it holds one entry keyed "Database Update
        ' Exception", which includes a failed Integer.Parse of the stored maximum. Errors inside
        ' UpdateTax1096 are shown in a message box instead and never reach this dictionary.
        Dim errorDictionary As New Dictionary(Of String, String)
        Try
            Dim returnValue As Integer
            ' A new record gets the next transaction number after the highest one stored for this
            ' recipient. A stored maximum of 4 gives 5, and no stored value gives 1.
            Dim newTransId = DataAccess.GetMaxTransaction("IrsFormData1099R", RecipientId)
            If String.IsNullOrWhiteSpace(newTransId) Then
                newTransId = 1
            Else
                newTransId = Integer.Parse(newTransId) + 1
            End If
            ' A non-blank TransId means the record already exists. Its number replaces the
            ' computed one, so the maximum lookup above only matters for inserts.
            Dim isUpdate = False
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isUpdate = True
                newTransId = TransId
            End If
            ' Create and update receive the same parameter array, so each query picks the names it
            ' uses from one shared set.
            Dim updateParam(47) As SQLiteParameter
            updateParam(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            updateParam(1) = New SQLiteParameter("@IsFATCA", IsFatca)
            updateParam(2) = New SQLiteParameter("@AmtGrossDistribution", AmtGrossDistribution)
            updateParam(3) = New SQLiteParameter("@AmtTaxable", AmtTaxable)
            updateParam(4) = New SQLiteParameter("@IsNotDetermined", IsNotDetermined)
            updateParam(5) = New SQLiteParameter("@IsTotalDistribution", IsTotalDistribution)
            updateParam(6) = New SQLiteParameter("@AmtCapitalGain", AmtCapitalGain)
            updateParam(7) = New SQLiteParameter("@AmtFederalTax", AmtFederalTax)
            updateParam(8) = New SQLiteParameter("@AmtInsurance", AmtInsurance)
            updateParam(9) = New SQLiteParameter("@AmtSecurities", AmtSecurities)
            updateParam(10) = New SQLiteParameter("@DistributionCode", DistributionCode)
            updateParam(11) = New SQLiteParameter("@IsIRASEPSIMPLE", IsIraSepSimple)
            updateParam(12) = New SQLiteParameter("@AmtOther", AmtOther)
            updateParam(13) = New SQLiteParameter("@PercentOther", PercentOther)
            updateParam(14) = New SQLiteParameter("@YourPercentage", YourPercentage)
            updateParam(15) = New SQLiteParameter("@AmtTotalContribution", AmtTotalContribution)
            updateParam(16) = New SQLiteParameter("@AmtToIRR", AmtToIrr)
            updateParam(17) = New SQLiteParameter("@FirstYearOfRoth", FirstYearOfRoth)
            updateParam(18) = New SQLiteParameter("@StateTaxWithheld1", StateTaxWithheld1)
            updateParam(19) = New SQLiteParameter("@StateTaxWithheld2", StateTaxWithheld2)
            updateParam(20) = New SQLiteParameter("@StateIdNo1", StateIdNo1)
            updateParam(21) = New SQLiteParameter("@StateIdNo2", StateIdNo2)
            updateParam(22) = New SQLiteParameter("@StateDistribution1", StateDistribution1)
            updateParam(23) = New SQLiteParameter("@StateDistribution2", StateDistribution2)
            updateParam(24) = New SQLiteParameter("@LocalTaxWithheld1", LocalTaxWithheld1)
            updateParam(25) = New SQLiteParameter("@LocalTaxWithheld2", LocalTaxWithheld2)
            updateParam(26) = New SQLiteParameter("@LocalDistribution1", LocalDistribution1)
            updateParam(27) = New SQLiteParameter("@LocalDistribution2", LocalDistribution2)
            ' The e-file and printed flags are bound as 0 and the finished flag as 1 on every
            ' save, no matter what the properties say.
            updateParam(28) = New SQLiteParameter("@IsEFile", 0)
            updateParam(29) = New SQLiteParameter("@IsCorrected", IsCorrected)
            updateParam(30) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            updateParam(31) = New SQLiteParameter("@IsFinished", 1)
            updateParam(32) = New SQLiteParameter("@ClientId", newTransId)
            updateParam(33) = New SQLiteParameter("@RecipientId", RecipientId)
            updateParam(34) = New SQLiteParameter("@IsVoid", IsVoid)
            updateParam(35) = New SQLiteParameter("@IsPrinted", 0)
            updateParam(36) = New SQLiteParameter("@Local1", Local1)
            updateParam(37) = New SQLiteParameter("@Local2", Local2)
            updateParam(38) = New SQLiteParameter("@State1", State1)
            updateParam(39) = New SQLiteParameter("@State2", State2)
            updateParam(40) = New SQLiteParameter("@PaymentDate", PaymentDate)
            updateParam(41) = New SQLiteParameter("@IsStateFiling1", IsStateFiling1)
            updateParam(42) = New SQLiteParameter("@IsStateFiling2", IsStateFiling2)
            updateParam(43) = New SQLiteParameter("@IsTrumpAccount", IsTrumpAccount)
            updateParam(44) = New SQLiteParameter("@AmtEarningsExcess", AmtEarningsExcess)
            ' Comes from CurrFilerId, so a record saved before any filer is set is bound with
            ' filer 0.
            updateParam(45) = New SQLiteParameter("@FilerId", CurrFilerId)

            ' Example: TransId is blank and the stored maximum is 4. The insert uses 5, TransId
            ' becomes "5", and the next save goes down the update path with ClientId 5.
            If Not isUpdate Then
                returnValue = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099R, updateParam)
                ' TransId is set only when the insert reports at least one affected row, so a
                ' failed insert leaves the instance unsaved and the next call tries to insert
                ' again.
                If returnValue > 0 Then TransId = newTransId.ToString()
            Else
                returnValue = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1099R, updateParam)
            End If
            MyMsg.FlushMemory()
            ' A save that affects no rows, or a voided form, skips both the confirmation and the
            ' 1096 rebuild.
            If returnValue > 0 AndAlso Not IsVoid Then
                MsgBox(QueryBuilder.TaxformSaved, , "1099-R")
                ' Update 1096
                UpdateTax1096()
            End If
        Catch ex As Exception
            errorDictionary.Add("Database Update Exception", ex.Message)
        End Try
        Return errorDictionary
    End Function

    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId from its 1099-R records. It clears and recomputes
    ''' the temporary 1096 data before touching any 1096 row, then removes, updates or creates the
    ''' row flagged IsFiled1099R.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim filerParam(0) As SQLiteParameter
            filerParam(0) = New SQLiteParameter("@FilerId", CurrFilerId)
            ' The temporary data is cleared with no parameters and then recalculated for this
            ' filer only.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTemp1096, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CalculateTemp10961099R, filerParam)
            ' The filer id is concatenated into the text. For example, CurrFilerId 7 gives "...
            ' WHERE CompFedId = 7".
            Dim sqlQuery = "Select * From viewForm1099RPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            ' When the filer has no 1099-R rows left in the view, for example after deleting its
            ' last form, its 1099-R 1096 entry is deleted rather than updated.
            If DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlQuery, Nothing).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099R"), filerParam)
            Else
                ' An existing 1096 row flagged IsFiled1099R for this filer is updated. Otherwise a
                ' new one is created, so repeated saves do not add duplicate rows.
                sqlQuery = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099R = 1"
                Dim dtTax1096 = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sqlQuery, Nothing).Tables(0)
                If dtTax1096.Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1096("IsFiled1099R"), Nothing)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Create1096("IsFiled1099R"), Nothing)
                End If
            End If
        Catch ex As Exception
            ' Errors here are shown in a message box and swallowed. The save or delete that called
            ' this method has already committed and is not undone.
            MsgBox(ex.Message, , "1099-R")
        End Try
    End Sub

End Class
