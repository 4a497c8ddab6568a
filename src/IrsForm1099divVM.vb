' A view model for one 1099-DIV form that reads payer, recipient and stored form data through
' stored procedures, and saves or deletes the form row for a recipient. RetrievePayerData fills
' DtFiler and presets State1 and StateIDNo1 from the filer's first state code. RetrieveTaxData and
' RetrieveRecipientData both write to DtTax, so the later call replaces the earlier result.
' UpdateTaxData sends every form property to SaveForm1099DIV under a ClientId taken from TransId
' or computed fresh, then stores that ClientId back in TransId. Delete uses TransId and
' RecipientId to pick the row, and read errors are shown in message boxes.
Imports System.Data.SqlClient
Imports System.Text
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports LanraNix.Utilities.StringUtil


Public Class IrsForm1099divVM
    Inherits _BaseIrsFormVM

    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As StringBuilder = New StringBuilder()

    ''' <summary>
    ''' RecipientId and TransId together pick the form row in Delete and UpdateTaxData.
    ''' </summary>
    Property RecipientId As Integer
    Property TransId As String
    Private Property FormTableName As String = "IrsFormData1099Div"
    Property IsVoid As Boolean
    Property IsFinished As Boolean
    Property IsCorrected As Boolean
    Property AccountNumber As String
    Property IsFatcaFilingRequirement As String
    Property IsSecondTaxIdNotice As String
    ''' <summary>
    ''' Amounts are kept as strings and passed unchanged to the save procedure; this class does no
    ''' parsing or range checking on them.
    ''' </summary>
    Property TotalDividends As String
    Property QualifiedDividends As String
    Property TotalCapital As String
    Property Sec1250Gain As String
    Property Sec1202Gain As String
    Property Collectibles As String
    Property NonDividend As String
    Property FederalTax As String
    Property Expenses As String
    Property ForeignTax As String
    Property CountryPossession As String
    Property CashLiquidation As String
    Property NonCashLiquidation As String
    Property ExemptInterest As String
    Property BondInterest As String
    ''' <summary>
    ''' State1 and StateIDNo1 are preset by RetrievePayerData; the second state fields come only
    ''' from the caller.
    ''' </summary>
    Property State1 As String
    Property State2 As String
    Property StateIDNo1 As String
    Property StateIDNo2 As String
    Property StateTaxWithheld1 As String
    Property StateTaxWithheld2 As String



    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub


    ''' <summary>
    ''' Deletes the form matching TransId and RecipientId and shows a notice only when the procedure
    ''' reports at least one affected row.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim strRetval As String
            Dim UserParameters(3) As SqlParameter

            UserParameters(0) = New SqlParameter("@FormTable", FormTableName)
            UserParameters(1) = New SqlParameter("@ClientId", TransId)
            UserParameters(2) = New SqlParameter("@RecipientId", RecipientId)

            Dim RetVal As Integer = LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", UserParameters)
            If RetVal > 0 Then
                strRetval = "Tax form deleted."
                RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-DIV", MyMsg.FlagType.msgInformation)


            End If

        Catch ex As Exception
            ' The exception text is both shown to the user and returned to the caller.
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' filerId is passed ByRef but never changed here.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim UserParameters(1) As SqlParameter
            UserParameters(0) = New SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", UserParameters).Tables(0)

            ' retrieve state
            Dim scVM As StateCodeVM = New StateCodeVM
            scVM.Filerld = filerId
            ' The first row of the filer's state codes fills State1 and StateIDNo1; with no rows
            ' both are blanked, so values from an earlier filer do not carry over.
            If scVM.GetStateCode().Rows.Count > 0 Then
                State1 = scVM.GetStateCode().Rows(0)("StateCode").ToString().Trim()
                StateIDNo1 = scVM.GetStateCode().Rows(0)("StateID").ToString().Trim()
            Else
                State1 = String.Empty
                StateIDNo1 = String.Empty
            End If

            Return DtFiler
        Catch ex As Exception
            ' After an error the function ends without a Return, so the caller gets Nothing.
            MsgBox(ex.Message)
        End Try
    End Function


    Public Function GetCountry(ByVal CountryCode As String) As String
        Try

            ' When no country matches, FirstOrDefault yields Nothing and ToString throws; the
            ' catch then returns the code itself, so an unknown code "XX" comes back as "XX".
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault().ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored 1099-DIV row for this recipient, filer and ClientId into DtTax.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim UserParameters(3) As SqlParameter
            UserParameters(0) = New SqlParameter("@RecipientId", RecipientId)
            UserParameters(1) = New SqlParameter("@FilerId", FilerId)
            UserParameters(2) = New SqlParameter("@ClientId", Transaction)
            UserParameters(3) = New SqlParameter("@FormTable", FormTableName)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", UserParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable

        Try
            DtTax.Clear()
            Dim UserParameters(2) As SqlClient.SqlParameter
            UserParameters(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            UserParameters(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            ' This overwrites DtTax, so any table returned earlier by RetrieveTaxData must be kept
            ' by the caller before this call.
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", UserParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty dictionary on success and one entry on failure, so callers check its count
    ''' rather than catch exceptions.
    ''' </summary>
    Public Function UpdateTaxData() As Collections.Generic.Dictionary(Of String, String)

        Dim errs As Collections.Generic.Dictionary(Of String, String) = New Collections.Generic.Dictionary(Of String, String)
        Try
            ' The next ClientId is the highest stored ClientId for this recipient plus one. For
            ' example, a top value of "4" gives "5", and no stored row gives "1".
            Dim clntRecord = (From form In _Context.IrsFormData1099Div Where form.RecipientId = Me.RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault()
            Dim actualClientId As String
            If String.IsNullOrWhiteSpace(clntRecord) Then
                ' The integer is converted to the string "1" on assignment.
                actualClientId = 1
            Else
                ' A stored ClientId that is not a whole number makes Parse throw; the error is
                ' reported in errs and nothing is saved.
                actualClientId = Integer.Parse(clntRecord) + 1
            End If

            Dim markFinished As Boolean = False

            ' A non-empty TransId means an existing form is being edited: its own ClientId
            ' replaces the computed one and @IsEdit is sent as True.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                markFinished = True
                actualClientId = Me.TransId
            End If
            Dim UserParameters(33) As SqlClient.SqlParameter
            UserParameters(1) = New SqlClient.SqlParameter("@AccountNumber", Me.AccountNumber)
            UserParameters(2) = New SqlClient.SqlParameter("@IsFATCA", Me.IsFatcaFilingRequirement)
            UserParameters(3) = New SqlClient.SqlParameter("@IsSecondTaxIdNoted", Me.IsSecondTaxIdNotice)
            UserParameters(4) = New SqlClient.SqlParameter("@AmtTotalDividends", Me.TotalDividends)
            UserParameters(5) = New SqlClient.SqlParameter("@AmtQualifiedDividends", Me.QualifiedDividends)
            UserParameters(6) = New SqlClient.SqlParameter("@AmtTotalCapital", Me.TotalCapital)
            UserParameters(7) = New SqlClient.SqlParameter("@AmtSec1250Gain", Me.Sec1250Gain)
            UserParameters(8) = New SqlClient.SqlParameter("@AmtSec1202Gain", Me.Sec1202Gain)
            UserParameters(9) = New SqlClient.SqlParameter("@AmtCollectibles", Me.Collectibles)
            UserParameters(10) = New SqlClient.SqlParameter("@AmtNonDividend", Me.NonDividend)
            UserParameters(11) = New SqlClient.SqlParameter("@AmtFederalTax", Me.FederalTax)
            UserParameters(12) = New SqlClient.SqlParameter("@AmtExpenses", Me.Expenses)
            UserParameters(13) = New SqlClient.SqlParameter("@AmtForeignTax", Me.ForeignTax)
            UserParameters(14) = New SqlClient.SqlParameter("@CountryPossession", Me.CountryPossession)
            UserParameters(15) = New SqlClient.SqlParameter("@AmtCashLiquidation", Me.CashLiquidation)
            UserParameters(16) = New SqlClient.SqlParameter("@AmtNonCashLiquidation", Me.NonCashLiquidation)
            UserParameters(17) = New SqlClient.SqlParameter("@AmtExemptInterest", Me.ExemptInterest)
            UserParameters(18) = New SqlClient.SqlParameter("@AmtBondInterest", Me.BondInterest)
            UserParameters(19) = New SqlClient.SqlParameter("@State1", Me.State1)
            UserParameters(20) = New SqlClient.SqlParameter("@State2", Me.State2)
            UserParameters(21) = New SqlClient.SqlParameter("@StateIDNo1", Me.StateIDNo1)
            UserParameters(22) = New SqlClient.SqlParameter("@StateIDNo2", Me.StateIDNo2)
            UserParameters(23) = New SqlClient.SqlParameter("@StateTaxWithheld1", Me.StateTaxWithheld1)
            UserParameters(24) = New SqlClient.SqlParameter("@StateTaxWithheld2", Me.StateTaxWithheld2)
            ' E-file, finished and printed flags are sent as fixed values on every save, whatever
            ' the IsFinished property holds.
            UserParameters(25) = New SqlClient.SqlParameter("@IsEFIle", False)
            UserParameters(26) = New SqlClient.SqlParameter("@IsCorrected", Me.IsCorrected)

            ' Each saved row is tagged with SoftwareTaxYear.
            UserParameters(27) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)



            UserParameters(28) = New SqlClient.SqlParameter("@IsFinished", "True")
            UserParameters(29) = New SqlClient.SqlParameter("@ClientId", actualClientId)
            UserParameters(30) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            UserParameters(31) = New SqlClient.SqlParameter("@IsVoid", Me.IsVoid)
            UserParameters(32) = New SqlClient.SqlParameter("@IsPrinted", "False")
            UserParameters(33) = New SqlClient.SqlParameter("@IsEdit", markFinished)
            Dim RetVal As Integer = LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099DIV", UserParameters)
            ' Keeping the written ClientId in TransId makes a later save on the same instance edit
            ' this row instead of adding another one.
            If RetVal > 0 Then TransId = actualClientId
            If RetVal > 0 Then
                ' Voided forms are saved without the confirmation message.
                If Not IsVoid Then
                    MsgBox("Tax form saved.", MsgBoxStyle.Information, "1099-Div")
                End If
            End If
        Catch ex As Exception
            ' Every failure is stored under one fixed key, so the dictionary never holds more than
            ' one entry.
            errs.Add("Database Update Exception", ex.Message)
        End Try
        Return errs
    End Function
    ''' <summary>
    ''' Hands back SecondSateInfoMessage unchanged, giving callers the second-state notice text
    ''' through a function call.
    ''' </summary>
    Public Function SecondStateDataMessage() As String
        Dim str As String = Me.SecondSateInfoMessage
        Return str
    End Function

End Class
