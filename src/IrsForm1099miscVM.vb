' Backs one recipient's 1099-MISC form. Public fields hold the box values. The Retrieve methods
' load payer, recipient and saved form rows through stored procedures into shared tables, and
' UpdateTaxData writes the fields back through a single save procedure. TransId links the calls:
' while it is empty, the next save creates a form with a new client ID. Once a save succeeds,
' TransId holds that ID, so Delete and later saves target the same row.
Option Explicit On
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class IrsForm1099miscVM
    Inherits _BaseIrsFormVM

    Private Property FormTableName As String = "IrsFormData1099Misc"
    Protected Property strSQL As New Text.StringBuilder
    ''' <summary>
    ''' RecipientId and TransId together identify the saved form; TransId is the form's ClientId
    ''' kept as text.
    ''' </summary>
    Public RecipientId As Integer
    Public TransId As String
    Public Property IsSsnRecipient As Boolean
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean = True


    Public AccountNumber As String
    Public IsCorrected As Boolean
    Public IsFatcaFilingRequirement As Boolean
    Public IsSecondTaxIdNotice As Boolean
    ''' <summary>
    ''' Amount fields start as the text "Null" and are sent unchanged as parameter values when the
    ''' caller leaves them unset.
    ''' </summary>
    Public Rents As String = "Null"
    Public Royalties As String = "Null"
    Public OtherIncome As String = "Null"
    Public FederalTaxWithheld As String = "Null"
    Public FishingBoatProceeds As String = "Null"
    Public PmtMedicalAndHealthCare As String = "Null"
    Public NonEmployeeCompensation As String = "Null"
    Public PmtSubstituteInLieuOfDivOrInt As String = "Null"
    Public HasPayerMadeDirectSalesGt5000 As Boolean
    Public CropInsuranceProceeds As String = "Null"
    Public PmtExcessGoldenParachute As String = "Null"
    Public PmtGrossProceedsToAttorney As String = "Null"
    Public Section409ADeferrals As String = "Null"
    Public Section409AIncome As String = "Null"
    ''' <summary>
    ''' RetrievePayerData fills the slot-1 state code and ID from the payer's first state row; slot
    ''' 2 is set only by the caller.
    ''' </summary>
    Public StateCode1 As String
    Public StateCode2 As String
    Public StateId1 As String
    Public StateId2 As String
    Public StateIncome1 As String = "Null"
    Public StateIncome2 As String = "Null"
    Public StateTaxWithheld1 As String = "Null"
    Public StateTaxWithheld2 As String = "Null"
    Public Property StateWithheldData As New StateWithheldInfo
    Public Property TaxYear As Integer = SoftwareTaxYear
    Public Property Instructions As String

    Public Sub New(currentRecipientVm As RecipientVM)
        MyBase.New(currentRecipientVm)
    End Sub

    Public Overrides Function Delete() As String
        Try

            ' Removes the form row that matches the table, client ID and recipient; the
            ' confirmation appears only when the procedure reports affected rows.
            Dim objParam(3) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            objParam(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            objParam(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            If (DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", objParam) > 0) Then

                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-MISC", MyMsg.FlagType.OKOnly, MyMsg.DefaultButton.First, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            ' On failure the message is both shown to the user and returned to the caller.
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    Public Function GetCountry(CountryCode As String) As String
        Try
            ' When no country matches, FirstOrDefault yields Nothing and reading Name throws, so
            ' the catch returns the code unchanged.
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode).FirstOrDefault.Name.ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' DtFiler is replaced by the first table from GetFilerInfo; clearing first empties the
            ' rows held by the previous table.
            DtFiler.Clear()

            Dim objParam(1) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", objParam).Tables(0)

            Dim statecode As New StateCodeVM
            statecode.Filerld = filerId
            ' Only the first state row is used; when there is none, both slot-1 values become
            ' empty strings.
            If statecode.GetStateCode().Rows.Count > 0 Then
                StateCode1 = statecode.GetStateCode().Rows(0)("StateCode").ToString
                StateId1 = statecode.GetStateCode().Rows(0)("StateID").ToString
            Else
                StateCode1 = String.Empty
                StateId1 = String.Empty
            End If

            Return DtFiler

        Catch ex As Exception
            ' On failure the function shows the message and then returns Nothing.
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' DtTax is shared with RetrieveTaxData, so its contents come from whichever of the two
            ' ran last.
            DtTax.Clear()
            Dim objParam(2) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            objParam(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", objParam).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax.Clear()
            Dim objParam(3) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            objParam(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            objParam(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            objParam(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)

            ' Returns the first result table for this recipient, filer, client ID and form table.
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", objParam).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim validationErrors As New Dictionary(Of String, String)
        Try
            ' Picks the highest existing ClientId for the recipient. Sorting by length and then by
            ' text gives numeric order for plain digit strings: "9" and "10" sort with "10" first,
            ' so the next ID is 11. With no rows the ID becomes 1.
            Dim id As String = (From form In _Context.IrsFormData1099Misc Where form.RecipientId = RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault

            If String.IsNullOrWhiteSpace(id) Then
                id = 1
            Else
                ' A non-numeric stored ID makes Integer.Parse throw, and that exception ends up as
                ' the returned error entry.
                id = Integer.Parse(id) + 1
            End If

            Dim IsEdit As Boolean = False


            ' A set TransId means the form already exists: its ID overrides the computed one and
            ' @IsEdit is sent as true.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsEdit = True
                id = TransId
            End If


            Dim objParam(34) As SqlClient.SqlParameter
            objParam(1) = New SqlClient.SqlParameter("@AccountNumber", AccountNumber)
            objParam(2) = New SqlClient.SqlParameter("@IsFATCA", IsFatcaFilingRequirement)
            objParam(3) = New SqlClient.SqlParameter("@IsSecondTaxIdNoted", IsSecondTaxIdNotice)
            objParam(4) = New SqlClient.SqlParameter("@AmtRent", Rents)
            objParam(5) = New SqlClient.SqlParameter("@AmtRoyalties", Royalties)
            objParam(6) = New SqlClient.SqlParameter("@AmtOtherIncome", OtherIncome)
            objParam(7) = New SqlClient.SqlParameter("@AmtFederalIncomeTaxWithheld", FederalTaxWithheld)
            objParam(8) = New SqlClient.SqlParameter("@AmtFishingBoatProceeds", FishingBoatProceeds)
            objParam(9) = New SqlClient.SqlParameter("@AmtMedicalPayments", PmtMedicalAndHealthCare)
            objParam(10) = New SqlClient.SqlParameter("@AmtNonEeCompensation", NonEmployeeCompensation)
            objParam(11) = New SqlClient.SqlParameter("@AmtSubstitutePayInLieuDivOrInt", PmtSubstituteInLieuOfDivOrInt)
            objParam(12) = New SqlClient.SqlParameter("@IsSoldResaleProducts5000Plus", HasPayerMadeDirectSalesGt5000)
            objParam(13) = New SqlClient.SqlParameter("@AmtCropInsuranceProceeds", CropInsuranceProceeds)
            objParam(14) = New SqlClient.SqlParameter("@AmtExcessGoldParachutePmt", PmtExcessGoldenParachute)
            objParam(15) = New SqlClient.SqlParameter("@AmtGrossProceedsPaidAttorney", PmtGrossProceedsToAttorney)
            objParam(16) = New SqlClient.SqlParameter("@AmtSection409ADeferrals", Section409ADeferrals)
            objParam(17) = New SqlClient.SqlParameter("@AmtSection409AIncome", Section409AIncome)
            objParam(18) = New SqlClient.SqlParameter("@AmtTaxWithheldState01", StateTaxWithheld1)
            objParam(19) = New SqlClient.SqlParameter("@AmtTaxWithheldState02", StateTaxWithheld2)
            objParam(20) = New SqlClient.SqlParameter("@StateCode01", StateCode1)
            objParam(21) = New SqlClient.SqlParameter("@StateCode02", StateCode2)
            objParam(22) = New SqlClient.SqlParameter("@PayerStateCode01", StateId1)
            objParam(23) = New SqlClient.SqlParameter("@PayerStateCode02", StateId2)
            objParam(24) = New SqlClient.SqlParameter("@AmtIncomeState01", StateIncome1)
            objParam(25) = New SqlClient.SqlParameter("@AmtIncomeState02", StateIncome2)
            objParam(26) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            objParam(27) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            objParam(28) = New SqlClient.SqlParameter("@IsFinished", IsFinished)
            objParam(29) = New SqlClient.SqlParameter("@ClientId", id)
            objParam(30) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            objParam(31) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            ' Every save sends the printed and e-file flags as the text "False".
            objParam(32) = New SqlClient.SqlParameter("@IsPrinted", "False")
            objParam(33) = New SqlClient.SqlParameter("@IsEFIle", "False")
            objParam(34) = New SqlClient.SqlParameter("@IsEdit", IsEdit)

            Dim saved As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099Misc", objParam)
            ' Storing the ID after a successful save makes the next UpdateTaxData call an edit of
            ' the same form and lets Delete find it.
            If saved > 0 Then TransId = id
            ' Void saves stay silent.
            If saved > 0 AndAlso Not IsVoid Then

                MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1099-Misc")
            End If


        Catch ex As Exception
            ' Errors are returned rather than shown. An empty dictionary means the save raised no
            ' exception, though the save may still have affected no rows.
            validationErrors.Add("Database Update Exception", ex.Message)

        End Try
        Return validationErrors
    End Function

End Class
