' View model for one recipient's W-2 form: it holds the form's boxes as properties and moves them
' to and from the IrsFormDataW2 table, through stored procedures called via DBUtils and two
' lookups through the entity context _Context. The retrieve methods load filer, recipient and
' stored form rows into the inherited DtFiler and DtTax tables and return them, and
' RetrievePayerData also fills the first state code and state id. UpdateTaxData chooses between
' the UpdateFormW2 and CreateFormW2 procedures by whether TransId is set. Delete targets the row
' keyed by TransId and RecipientId, so both must be set before it is called. Failures are reported
' as a message box plus Nothing in the retrieve methods, as a returned message in Delete, and as a
' dictionary entry in UpdateTaxData.
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports LanraNix.Utilities
Imports System.Text

Public Class IrsFormW2VM
    Inherits _BaseIrsFormVM
    Protected Property strSQL As New StringBuilder

#Region "Properties"

    'Properties to hold the IrsFormDataW2 table
    Public Property RecipientId As Integer
    Public Property TransId As String
    ''' <summary>
    ''' Sent on both update and create. On update, a voided form is saved without showing the
    ''' confirmation message.
    ''' </summary>
    Public Property IsVoid As Boolean
    Public Property ControlNo As String
    ''' <summary>
    ''' Amount boxes are held as strings and passed to SqlParameter without parsing here, so their
    ''' text reaches the stored procedures exactly as entered.
    ''' </summary>
    Public Property Wages As String
    Public Property FedIncomeTWH As String
    Public Property SSWages As String
    Public Property SSTWH As String
    Public Property MedicareWagesTips As String
    Public Property MedicareTWH As String
    Public Property SSTips As String
    Public Property AllocatedTips As String
    Public Property VerificationCode As String
    Public Property DependentCareBenefits As String
    Public Property NonqualifiedPlans As String
    ''' <summary>
    ''' Code letters are trimmed before saving, while their paired AmtA to AmtD amounts are sent
    ''' untrimmed.
    ''' </summary>
    Public Property CodeA As String
    Public Property CodeB As String
    Public Property CodeC As String
    Public Property CodeD As String
    Public Property AmtA As String
    Public Property AmtB As String
    Public Property AmtC As String
    Public Property AmtD As String
    Public Property IsStatutoryEmployee As Boolean
    Public Property IsRetirementPlan As Boolean
    Public Property IsThirdPartySickPay As Boolean
    Public Property OtherLine1 As String
    Public Property OtherLine2 As String
    Public Property OtherLine3 As String
    Public Property OtherLine4 As String
    ''' <summary>
    ''' RetrievePayerData overwrites StateCode1 and StateId1 from the filer's state record, or
    ''' blanks them when there is none. This class never assigns the second state slots.
    ''' </summary>
    Public Property StateCode1 As String
    Public Property StateCode2 As String
    Public Property StateId1 As String
    Public Property StateId2 As String
    Public Property StateWages1 As String
    Public Property StateWages2 As String
    Public Property StateIncome1 As String
    Public Property StateIncome2 As String
    Public Property LocalWages1 As String
    Public Property LocalWages2 As String
    Public Property LocalIncome1 As String
    Public Property LocalIncome2 As String
    Public Property LocalityName1 As String
    Public Property LocalityName2 As String
    Private Property FormTableName As String = "IrsFormDataW2"

#End Region

    ''' <summary>
    ''' Only forwards the recipient view model to the base class; nothing else is set up here.
    ''' </summary>
    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)

        MyBase.New(CurrentRecipientVM)

    End Sub


    ''' <summary>
    ''' On failure it shows the error and returns its message. On success it reaches End Function
    ''' with no Return, so the caller gets Nothing; a non-Nothing result therefore means failure.
    ''' </summary>
    Public Overrides Function Delete() As String

        Try

            Dim objRows As Integer
            Dim strMessage As String


            Dim paramList(3) As SqlParameter
            paramList(0) = New SqlParameter("@FormTable", FormTableName)
            paramList(1) = New SqlParameter("@ClientId", TransId)
            paramList(2) = New SqlParameter("@RecipientId", RecipientId)

            ' The row is chosen by the table name, TransId as the client id, and RecipientId.
            objRows = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", paramList)
            ' Zero affected rows is not treated as an error: no message is shown and the function
            ' still returns Nothing.
            If objRows > 0 Then
                strMessage = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(strMessage, "W2", MyMsg.FlagType.Information, MyMsg.DefaultButton.Defaultbutton3)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' filerId is ByRef but is never reassigned. The state fields are set as a side effect in
    ''' addition to the returned table.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' DtFiler must already be a table for Clear to work. If it is Nothing, the exception
            ' is caught, shown, and the function returns Nothing.
            DtFiler.Clear()

            Dim paramlist(1) As SqlParameter
            paramlist(0) = New SqlParameter("@FilerId", filerId)

            ' Only the first result table of GetFilerInfo is kept; it replaces the cleared table
            ' rather than filling it.
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", paramlist).Tables(0)

            Dim obj_StateCodeVM As New StateCodeVM

            obj_StateCodeVM.Filerld = filerId

            ' GetStateCode is invoked three times here, once for the count and once for each
            ' column. Only row 0 is used, so when several states exist the first one returned
            ' wins.
            If obj_StateCodeVM.GetStateCode.Rows.Count > 0 Then
                StateCode1 = obj_StateCodeVM.GetStateCode().Rows(0)("StateCode").ToString().Trim
                StateId1 = obj_StateCodeVM.GetStateCode().Rows(0)("StateID").ToString().Trim
            Else
                StateCode1 = String.Empty
                StateId1 = String.Empty
            End If

            Return DtFiler

        Catch ex As Exception
            ' The Catch has no Return, so after the message box the function returns Nothing.
            MsgBox(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Maps a country code to its display name and falls back to the code itself.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String

        Try

            ' When no lookup row matches, FirstOrDefault yields Nothing and reading .Name throws.
            ' The bare Catch then returns the input, so an unknown code such as "XX" comes back as
            ' "XX".
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode).FirstOrDefault.Name.ToString

        Catch

            Return CountryCode

        End Try

    End Function

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable

        Try

            ' DtTax must already be a table here. A Nothing table makes Clear throw, and the error
            ' goes to the message box with Nothing returned.
            DtTax.Clear()

            Dim paramlist(1) As SqlParameter
            paramlist(0) = New SqlParameter("@FilerId", FilerId)
            paramlist(1) = New SqlParameter("@RecipientId", RecipientId)

            ' Only the first result table is kept and stored back into DtTax, so later readers of
            ' DtTax see this recipient row.
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", paramlist).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Unlike RetrieveRecipientData, this does not clear DtTax first; it simply replaces it with
    ''' the stored form rows for this filer, recipient and client id.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable

        Try

            Dim paramlist(3) As SqlParameter
            paramlist(0) = New SqlParameter("@FormTable", FormTableName)
            paramlist(1) = New SqlParameter("@FilerId", FilerId)
            paramlist(2) = New SqlParameter("@RecipientId", RecipientId)
            paramlist(3) = New SqlParameter("@ClientId", Transaction)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", paramlist).Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty dictionary on success. Any exception inside the Try becomes a single entry
    ''' keyed "Database Update Exception", so callers test Count rather than catching.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        Dim retVal As Dictionary(Of String, String)
        Dim strMessage As String
        retVal = New Dictionary(Of String, String)

        ' Finds this recipient's highest ClientId. Sorting by length first and then by value makes
        ' digit strings order numerically, so among "9" and "10" the length sort picks "10". This
        ' runs before the Try, so an exception here reaches the caller instead of the dictionary.
        Dim strTransToCreate As String = _Context.IrsFormDataW2.Where(Function(form) form.RecipientId = Me.RecipientId) _
            .OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Select(Function(form) form.ClientId).Take(1).
            FirstOrDefault

        ' Assigning the integer 1 to this String stores "1", the first ClientId for a recipient
        ' with no W-2 rows yet.
        If String.IsNullOrWhiteSpace(strTransToCreate) Then
            strTransToCreate = 1
        Else
            ' For example, a top ClientId of "10" gives "11". A non-numeric ClientId makes
            ' Integer.Parse throw, and because this is outside the Try, that exception propagates
            ' to the caller.
            strTransToCreate = (Integer.Parse(strTransToCreate) + 1).ToString()
        End If

        Try
            ' The branch is chosen by TransId alone. The computed next ClientId is used only by
            ' the create branch.
            If Not String.IsNullOrWhiteSpace(TransId) Then

                'Update End Point -------------------------------------------------------------------------------------


                Dim paramList(45) As SqlParameter

                ' Update keys the row by the existing TransId, never by the computed ClientId.
                paramList(1) = New SqlParameter("@ClientId", TransId)
                paramList(2) = New SqlParameter("@RecipientId", RecipientId)
                paramList(3) = New SqlParameter("@ControlNo", ControlNo)
                paramList(4) = New SqlParameter("@AmtWages", Wages)
                paramList(5) = New SqlParameter("@AmtFedIncomeTWH", FedIncomeTWH)
                paramList(6) = New SqlParameter("@AmtSSWages", SSWages)
                paramList(7) = New SqlParameter("@AmtSSTWH", SSTWH)
                paramList(8) = New SqlParameter("@AmtMedicareWagesTips", MedicareWagesTips)
                paramList(9) = New SqlParameter("@AmtMedicareTWH", MedicareTWH)
                paramList(10) = New SqlParameter("@AmtSSTips", SSTips)
                paramList(11) = New SqlParameter("@AmtAllocatedTips", AllocatedTips)
                paramList(12) = New SqlParameter("@VerificationCode", Trim(VerificationCode))
                paramList(13) = New SqlParameter("@AmtDependentCareBenefits", DependentCareBenefits)
                paramList(14) = New SqlParameter("@AmtNonqualifiedPlans", NonqualifiedPlans)
                paramList(15) = New SqlParameter("@CodeA", Trim(CodeA))
                paramList(16) = New SqlParameter("@CodeB", Trim(CodeB))
                paramList(17) = New SqlParameter("@CodeC", Trim(CodeC))
                paramList(18) = New SqlParameter("@CodeD", Trim(CodeD))
                paramList(19) = New SqlParameter("@AmtA", AmtA)
                paramList(20) = New SqlParameter("@AmtB", AmtB)
                paramList(21) = New SqlParameter("@AmtC", AmtC)
                paramList(22) = New SqlParameter("@AmtD", AmtD)
                paramList(23) = New SqlParameter("@IsStatutoryEmployee", IsStatutoryEmployee)
                paramList(24) = New SqlParameter("@IsRetirementPlan", IsRetirementPlan)
                paramList(25) = New SqlParameter("@IsThirdPartySickPay", IsThirdPartySickPay)
                paramList(26) = New SqlParameter("@OtherLine1", Trim(OtherLine1))
                paramList(27) = New SqlParameter("@OtherLine2", Trim(OtherLine2))
                paramList(28) = New SqlParameter("@OtherLine3", Trim(OtherLine3))
                paramList(29) = New SqlParameter("@OtherLine4", Trim(OtherLine4))
                paramList(30) = New SqlParameter("@StateCode1", Trim(StateCode1))
                paramList(31) = New SqlParameter("@StateCode2", Trim(StateCode2))
                paramList(32) = New SqlParameter("@StateId1", Trim(StateId1))
                paramList(33) = New SqlParameter("@StateId2", Trim(StateId2))
                paramList(34) = New SqlParameter("@AmtStateWages1", StateWages1)
                paramList(35) = New SqlParameter("@AmtStateWages2", StateWages2)
                paramList(36) = New SqlParameter("@AmtStateIncome1", StateIncome1)
                paramList(37) = New SqlParameter("@AmtStateIncome2", StateIncome2)
                paramList(38) = New SqlParameter("@AmtLocalWages1", LocalWages1)
                paramList(39) = New SqlParameter("@AmtLocalWages2", LocalWages2)
                paramList(40) = New SqlParameter("@AmtLocalIncome1", LocalIncome1)
                paramList(41) = New SqlParameter("@AmtLocalIncome2", LocalIncome2)
                paramList(42) = New SqlParameter("@LocalityName1", Trim(LocalityName1))
                paramList(43) = New SqlParameter("@LocalityName2", Trim(LocalityName2))
                paramList(44) = New SqlParameter("@IsVoid", IsVoid)
                ' Every update sends IsPrinted as the string "False".
                paramList(45) = New SqlParameter("@IsPrinted", "False")


                ' Execute Update
                Dim objRows As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "UpdateFormW2", paramList)

                ' On an update of a voided form no message is shown even when rows change, and
                ' zero affected rows gives no message in either case.
                If objRows > 0 Then
                    If Not IsVoid Then
                        strMessage = "Tax form saved."
                        StringUtil.RetVar = MyMsg.xMsgBox(strMessage, "W-2", MyMsg.FlagType.Information, MyMsg.DefaultButton.Defaultbutton3)
                    End If
                End If

            Else

                'Create End Point ---------------------------------------------------------------------------------------


                Dim paramList(52) As SqlParameter

                ' The new row is stamped with the computed next ClientId; TransId is not assigned
                ' afterwards.
                paramList(1) = New SqlParameter("@ClientId", strTransToCreate)
                paramList(2) = New SqlParameter("@RecipientId", RecipientId)
                paramList(3) = New SqlParameter("@ControlNo", ControlNo)
                paramList(4) = New SqlParameter("@AmtWages", Wages)
                paramList(5) = New SqlParameter("@AmtFedIncomeTWH", FedIncomeTWH)
                paramList(6) = New SqlParameter("@AmtSSWages", SSWages)
                paramList(7) = New SqlParameter("@AmtSSTWH", SSTWH)
                paramList(8) = New SqlParameter("@AmtMedicareWagesTips", MedicareWagesTips)
                paramList(9) = New SqlParameter("@AmtMedicareTWH", MedicareTWH)
                paramList(10) = New SqlParameter("@AmtSSTips", SSTips)
                paramList(11) = New SqlParameter("@AmtAllocatedTips", AllocatedTips)
                paramList(12) = New SqlParameter("@VerificationCode", Trim(VerificationCode))
                paramList(13) = New SqlParameter("@AmtDependentCareBenefits", DependentCareBenefits)
                paramList(14) = New SqlParameter("@AmtNonqualifiedPlans", NonqualifiedPlans)
                paramList(15) = New SqlParameter("@CodeA", Trim(CodeA))
                paramList(16) = New SqlParameter("@CodeB", Trim(CodeB))
                paramList(17) = New SqlParameter("@CodeC", Trim(CodeC))
                paramList(18) = New SqlParameter("@CodeD", Trim(CodeD))
                paramList(19) = New SqlParameter("@AmtA", AmtA)
                paramList(20) = New SqlParameter("@AmtB", AmtB)
                paramList(21) = New SqlParameter("@AmtC", AmtC)
                paramList(22) = New SqlParameter("@AmtD", AmtD)
                paramList(23) = New SqlParameter("@IsStatutoryEmployee", IsStatutoryEmployee)
                paramList(24) = New SqlParameter("@IsRetirementPlan", IsRetirementPlan)
                paramList(25) = New SqlParameter("@IsThirdPartySickPay", IsThirdPartySickPay)
                paramList(26) = New SqlParameter("@OtherLine1", Trim(OtherLine1))
                paramList(27) = New SqlParameter("@OtherLine2", Trim(OtherLine2))
                paramList(28) = New SqlParameter("@OtherLine3", Trim(OtherLine3))
                paramList(29) = New SqlParameter("@OtherLine4", Trim(OtherLine4))
                paramList(30) = New SqlParameter("@StateCode1", Trim(StateCode1))
                paramList(31) = New SqlParameter("@StateCode2", Trim(StateCode2))
                paramList(32) = New SqlParameter("@StateId1", Trim(StateId1))
                paramList(33) = New SqlParameter("@StateId2", Trim(StateId2))
                paramList(34) = New SqlParameter("@AmtStateWages1", StateWages1)
                paramList(35) = New SqlParameter("@AmtStateWages2", StateWages2)
                paramList(36) = New SqlParameter("@AmtStateIncome1", StateIncome1)
                paramList(37) = New SqlParameter("@AmtStateIncome2", StateIncome2)
                paramList(38) = New SqlParameter("@AmtLocalWages1", LocalWages1)
                paramList(39) = New SqlParameter("@AmtLocalWages2", LocalWages2)
                paramList(40) = New SqlParameter("@AmtLocalIncome1", LocalIncome1)
                paramList(41) = New SqlParameter("@AmtLocalIncome2", LocalIncome2)
                paramList(42) = New SqlParameter("@LocalityName1", Trim(LocalityName1))
                paramList(43) = New SqlParameter("@LocalityName2", Trim(LocalityName2))
                paramList(44) = New SqlParameter("@IsVoid", IsVoid)
                ' Create alone sends the tax year, from the inherited SoftwareTaxYear, together
                ' with fixed flags: finished True, printed False and e-file False.
                paramList(45) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                paramList(46) = New SqlParameter("@IsFinished", "True")
                paramList(47) = New SqlParameter("@IsPrinted", "False")
                paramList(48) = New SqlParameter("@IsEFIle", "False")
                paramList(49) = New SqlParameter("@CodeAyear", "")
                paramList(50) = New SqlParameter("@CodeBYear", "")
                paramList(51) = New SqlParameter("@CodeCYear", "")
                paramList(52) = New SqlParameter("@CodeDYear", "")

                ' Execute Create
                Dim objRows As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "CreateFormW2", paramList)

                If objRows > 0 Then
                    strMessage = "Tax form saved."
                    StringUtil.RetVar = MyMsg.xMsgBox(strMessage, "W2", MyMsg.FlagType.Information, MyMsg.DefaultButton.Defaultbutton3)
                End If


            End If

        Catch ex As Exception
            ' Message boxes are not shown here; the error text is returned to the caller through
            ' the dictionary.
            retVal.Add("Database Update Exception", ex.Message)
        End Try

        Return retVal

    End Function

End Class
