' Keeps one W-2 wage form record for a recipient and saves it to a SQLite database through
' parameterized queries taken from QueryBuilder. UpdateTaxData inserts a new row when TransId is
' blank and updates the existing row otherwise. Delete removes the row. After a save, or after a
' delete that removes rows, both rebuild the filer's W-3 summary with SaveFormW3ForAll and then
' rewrite its box 12 total with CalculateBox12Amount. TransId, RecipientId and CurrFilerId select
' the rows every query touches, so the caller must set them first. Most failures are shown in a
' message box; UpdateTaxData also returns its failure in a dictionary.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Amounts are kept as strings and passed to the queries without parsing. Codes, other-line text,
''' state codes, state IDs and locality names are trimmed before they are stored.
''' </summary>
Public Class IrsFormW2Vm
    Inherits BaseIrsFormVm

    Public Property CurrFilerId As Integer

    ''' <summary>
    ''' Together with TransId it identifies the stored form. It is also the key for finding the
    ''' highest existing transaction number when a new form is inserted.
    ''' </summary>
    Public Property RecipientId As Integer

    Public Property TransId As String

    ''' <summary>
    ''' Stored with the form. On the update path, a True value also suppresses the saved message.
    ''' </summary>
    Public Property IsVoid As Boolean

    Public Property ControlNo As String
    ''' <summary>
    ''' Like the other amount properties, this value reaches its SQLite parameter unchanged, so no
    ''' number format is enforced here.
    ''' </summary>
    Public Property Wages As String
    Public Property FedTax As String
    Public Property SsWages As String
    Public Property SsTax As String
    Public Property MedicareWagesTips As String
    Public Property MedicareTax As String
    Public Property SsTips As String
    Public Property AllocatedTips As String
    Public Property VerificationCode As String
    Public Property DependentCareBenefits As String
    Public Property NonqualifiedPlans As String

    ''' <summary>
    ''' Box 12 code letters, each paired with the amount of the same suffix (CodeA with AmtA, and so
    ''' on). They are trimmed before storage.
    ''' </summary>
    Public Property CodeA As String
    Public Property CodeB As String
    Public Property CodeC As String
    Public Property CodeD As String

    ''' <summary>
    ''' These amounts are stored untrimmed. CalculateBox12Amount totals the stored AmtA to AmtD
    ''' columns of all the filer's rows, not these properties.
    ''' </summary>
    Public Property AmtA As String
    Public Property AmtB As String
    Public Property AmtC As String
    Public Property AmtD As String

    Public Property IsStatutoryEmployee As Boolean
    Public Property IsRetirementPlan As Boolean
    Public Property IsThirdPartySickPay As Boolean

    ''' <summary>
    ''' Both the text and the amount of each other line are trimmed before storage.
    ''' </summary>
    Public Property OtherLine1 As String
    Public Property OtherAmtLine1 As String
    Public Property OtherLine2 As String
    Public Property OtherAmtLine2 As String
    Public Property OtherLine3 As String
    Public Property OtherAmtLine3 As String

    Public Property TTOC1 As String
    Public Property TTOC2 As String

    ''' <summary>
    ''' RetrievePayerData fills StateCode1 and StateId1 from the filer's state record. StateCode2
    ''' and StateId2 are only ever set by the caller.
    ''' </summary>
    Public Property StateCode1 As String
    Public Property StateCode2 As String
    Public Property StateId1 As String
    Public Property StateId2 As String

    Public Property IsStateFiling1 As Boolean
    Public Property IsStateFiling2 As Boolean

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

    ''' <summary>
    ''' Display text for the wage cap and its tax, set by the constructor. It is typed Object and
    ''' holds formatted strings rather than numbers.
    ''' </summary>
    Public Property SocialWages As Object

    Public Property SocialTax As Object

    ''' <summary>
    ''' Numeric counterparts of SocialWages and SocialTax, plus the two withholding rates.
    ''' </summary>
    Public Property SocialWagesAmount As Double
    Public Property SocialTaxAmount As Double
    Public Property SocialTaxPercent As Double
    Public Property MedicareTaxPercent As Double

    ''' <summary>
    ''' Sets matching display and numeric values. For example, 184500 × 0.062 = 11439, the same
    ''' figure shown as "$11,439.00". The Medicare rate 0.0145 is set without a wage cap.
    ''' </summary>
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

        SocialWages = "184,500.00"
        SocialTax = "$11,439.00"

        SocialWagesAmount = 184500
        SocialTaxAmount = 11439
        SocialTaxPercent = 0.062
        MedicareTaxPercent = 0.0145

    End Sub

    ''' <summary>
    ''' Deletes the form keyed by TransId and RecipientId. It always returns an empty string, and
    ''' errors appear only in a message box.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqlParameters(2) As SQLiteParameter

            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)

            ' The message and the W-3 and box 12 rebuild run only when at least one row was
            ' deleted. They follow the delete, so the rebuilt totals no longer include this form.
            If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DelelteTaxFormW2, sqlParameters) > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "W-2")
                ' save filer information
                SaveFormW3ForAll(CurrFilerId)
                CalculateBox12Amount(CurrFilerId)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text. Any exception, including one
    ''' caused by an empty result where Rows(0) fails, yields "False". form is used only as the
    ''' message-box title and is not changed.
    ''' </summary>
    Public Function IsPrintedW2(ByRef form As String) As String
        Dim isPrinted As String
        Try
            Dim dtFlag As DataTable
            Dim sqlParameters(2) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrintedW2, sqlParameters).Tables(0)
            ' Only the first row is read, even if the query returns more than one.
            isPrinted = dtFlag.Rows(0).Item("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            isPrinted = "False"
        End Try
        Return isPrinted
    End Function

    ''' <summary>
    ''' Same pattern as IsPrintedW2, but it reads the IsEFile column. On any exception it returns
    ''' "False" and uses form as the message-box title.
    ''' </summary>
    Public Function IsEfiledW2(ByRef form As String) As String
        Dim isEfiled As String
        Try
            Dim dtFlag As DataTable
            Dim sqlParameters(2) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IseFiledW2, sqlParameters).Tables(0)
            isEfiled = dtFlag.Rows(0).Item("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            isEfiled = "False"
        End Try
        Return isEfiled
    End Function

    ''' <summary>
    ''' Returns the table held in dtFiler, which later calls clear. Copy it if it must outlive
    ''' them. If the filer query fails, the cleared table is returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' The clear runs before the query. If the query throws, the emptied table is what gets
            ' returned.
            dtFiler.Clear()

            Dim sqlParameters(1) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            dtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, sqlParameters).Tables(0)


            ' Takes StateCode and StateID from the first row GetStateCode returns. GetStateCode is
            ' called once for the count and once for each value read.
            Dim statecode As New StateCodeVm
            statecode.Filerld = filerId
            If statecode.GetStateCode().Rows.Count > 0 Then
                StateCode1 = statecode.GetStateCode().Rows(0)("StateCode").ToString().Trim()
                StateId1 = statecode.GetStateCode().Rows(0)("StateID").ToString().Trim()
            Else
                ' With no state row, both values are blanked so a previous filer's state is not
                ' kept and saved with this form.
                StateCode1 = String.Empty
                StateId1 = String.Empty
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2")
        End Try
        Return dtFiler
    End Function

    ''' <summary>
    ''' Clears dtTax and then replaces it with the recipient row matching both ids. A table returned
    ''' by an earlier RetrieveRecipientData or RetrieveTaxData call is emptied by this Clear if
    ''' dtTax still points to it.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable

        Try
            dtTax.Clear()

            Dim sqlParameters(1) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)
            dtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2")
        End Try

        Return dtTax
    End Function

    ''' <summary>
    ''' Loads the W-2 row selected by filer, recipient and transaction. Unlike
    ''' RetrieveRecipientData, it does not clear dtTax first, so on failure it returns whatever
    ''' dtTax held before.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable

        Try
            Dim sqlParameters(3) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)
            sqlParameters(2) = New SQLiteParameter("@ClientId", transaction)

            dtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.RetrieveW2, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2")
        End Try
        Return dtTax
    End Function

    ''' <summary>
    ''' Saves the form and returns an empty dictionary on success, or one entry keyed "Database
    ''' Update Exception" on failure. Errors inside SaveFormW3ForAll and CalculateBox12Amount are
    ''' shown by those methods and never reach this dictionary.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim result = New Dictionary(Of String, String)
        Dim newTransId = DataAccess.GetMaxTransaction("IrsFormDataW2", RecipientId)

        ' The next transaction number is the recipient's highest stored number plus one, or 1 when
        ' none exists. For example, a stored maximum of "7" gives 8. The insert path is the only
        ' one that uses it.
        If String.IsNullOrWhiteSpace(newTransId) Then
            newTransId = 1
        Else
            newTransId = Integer.Parse(newTransId) + 1
        End If

        Try
            ' A non-blank TransId means the form already exists, so it is updated in place under
            ' its own id.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                Dim sqlParameters(52) As SQLiteParameter

                sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
                sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
                sqlParameters(2) = New SQLiteParameter("@ControlNo", ControlNo)
                sqlParameters(3) = New SQLiteParameter("@AmtWages", Wages)
                sqlParameters(4) = New SQLiteParameter("@AmtFedIncomeTWH", FedTax)
                sqlParameters(5) = New SQLiteParameter("@AmtSSWages", SsWages)
                sqlParameters(6) = New SQLiteParameter("@AmtSSTWH", SsTax)
                sqlParameters(7) = New SQLiteParameter("@AmtMedicareWagesTips", MedicareWagesTips)
                sqlParameters(8) = New SQLiteParameter("@AmtMedicareTWH", MedicareTax)
                sqlParameters(9) = New SQLiteParameter("@AmtSSTips", SsTips)
                sqlParameters(10) = New SQLiteParameter("@AmtAllocatedTips", AllocatedTips)
                sqlParameters(12) = New SQLiteParameter("@AmtDependentCareBenefits", DependentCareBenefits)
                sqlParameters(13) = New SQLiteParameter("@AmtNonqualifiedPlans", NonqualifiedPlans)
                sqlParameters(14) = New SQLiteParameter("@CodeA", Trim(CodeA))
                sqlParameters(15) = New SQLiteParameter("@CodeB", Trim(CodeB))
                sqlParameters(16) = New SQLiteParameter("@CodeC", Trim(CodeC))
                sqlParameters(17) = New SQLiteParameter("@CodeD", Trim(CodeD))
                sqlParameters(18) = New SQLiteParameter("@AmtA", AmtA)
                sqlParameters(19) = New SQLiteParameter("@AmtB", AmtB)
                sqlParameters(20) = New SQLiteParameter("@AmtC", AmtC)
                sqlParameters(21) = New SQLiteParameter("@AmtD", AmtD)
                sqlParameters(22) = New SQLiteParameter("@IsStatutoryEmployee", IsStatutoryEmployee)
                sqlParameters(23) = New SQLiteParameter("@IsRetirementPlan", IsRetirementPlan)
                sqlParameters(24) = New SQLiteParameter("@IsThirdPartySickPay", IsThirdPartySickPay)
                sqlParameters(25) = New SQLiteParameter("@OtherLine1", Trim(OtherLine1))
                sqlParameters(26) = New SQLiteParameter("@OtherAmtLine1", Trim(OtherAmtLine1))
                sqlParameters(27) = New SQLiteParameter("@OtherLine2", Trim(OtherLine2))
                sqlParameters(28) = New SQLiteParameter("@OtherAmtLine2", Trim(OtherAmtLine2))
                sqlParameters(29) = New SQLiteParameter("@OtherLine3", Trim(OtherLine3))
                sqlParameters(30) = New SQLiteParameter("@OtherAmtLine3", Trim(OtherAmtLine3))
                sqlParameters(31) = New SQLiteParameter("@StateCode1", Trim(StateCode1))
                sqlParameters(32) = New SQLiteParameter("@StateCode2", Trim(StateCode2))
                sqlParameters(33) = New SQLiteParameter("@StateId1", Trim(StateId1))
                sqlParameters(34) = New SQLiteParameter("@StateId2", Trim(StateId2))
                sqlParameters(35) = New SQLiteParameter("@AmtStateWages1", StateWages1)
                sqlParameters(36) = New SQLiteParameter("@AmtStateWages2", StateWages2)
                sqlParameters(37) = New SQLiteParameter("@AmtStateIncome1", StateIncome1)
                sqlParameters(38) = New SQLiteParameter("@AmtStateIncome2", StateIncome2)
                sqlParameters(39) = New SQLiteParameter("@AmtLocalWages1", LocalWages1)
                sqlParameters(40) = New SQLiteParameter("@AmtLocalWages2", LocalWages2)
                sqlParameters(41) = New SQLiteParameter("@AmtLocalIncome1", LocalIncome1)
                sqlParameters(42) = New SQLiteParameter("@AmtLocalIncome2", LocalIncome2)
                sqlParameters(43) = New SQLiteParameter("@LocalityName1", Trim(LocalityName1))
                sqlParameters(44) = New SQLiteParameter("@LocalityName2", Trim(LocalityName2))
                sqlParameters(45) = New SQLiteParameter("@IsVoid", IsVoid)
                ' Every update resets IsPrinted to 0, so IsPrintedW2 reports the edited form as
                ' not printed.
                sqlParameters(46) = New SQLiteParameter("@IsPrinted", 0)
                sqlParameters(47) = New SQLiteParameter("@IsStateFiling1", IsStateFiling1)
                sqlParameters(48) = New SQLiteParameter("@IsStateFiling2", IsStateFiling2)
                sqlParameters(49) = New SQLiteParameter("@FilerId", CurrFilerId)
                sqlParameters(50) = New SQLiteParameter("@TTOC1", TTOC1)
                sqlParameters(51) = New SQLiteParameter("@TTOC2", TTOC2)

                ' The saved message appears only when a row was changed and the form is not void.
                If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateFormW2, sqlParameters) > 0 Then
                    If Not IsVoid Then
                        MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "W-2")
                    End If
                End If
            Else
                ' The insert path stores the same fields as the update, plus the tax year,
                ' IsFinished = 1, IsPrinted = 0, IsEFile = 0 and empty code-year values.
                Dim sqlParameters(60) As SQLiteParameter

                sqlParameters(0) = New SQLiteParameter("@ClientId", newTransId)
                sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
                sqlParameters(2) = New SQLiteParameter("@ControlNo", ControlNo)
                sqlParameters(3) = New SQLiteParameter("@AmtWages", Wages)
                sqlParameters(4) = New SQLiteParameter("@AmtFedIncomeTWH", FedTax)
                sqlParameters(5) = New SQLiteParameter("@AmtSSWages", SsWages)
                sqlParameters(6) = New SQLiteParameter("@AmtSSTWH", SsTax)
                sqlParameters(7) = New SQLiteParameter("@AmtMedicareWagesTips", MedicareWagesTips)
                sqlParameters(8) = New SQLiteParameter("@AmtMedicareTWH", MedicareTax)
                sqlParameters(9) = New SQLiteParameter("@AmtSSTips", SsTips)
                sqlParameters(10) = New SQLiteParameter("@AmtAllocatedTips", AllocatedTips)
                sqlParameters(12) = New SQLiteParameter("@AmtDependentCareBenefits", DependentCareBenefits)
                sqlParameters(13) = New SQLiteParameter("@AmtNonqualifiedPlans", NonqualifiedPlans)
                sqlParameters(14) = New SQLiteParameter("@CodeA", Trim(CodeA))
                sqlParameters(15) = New SQLiteParameter("@CodeB", Trim(CodeB))
                sqlParameters(16) = New SQLiteParameter("@CodeC", Trim(CodeC))
                sqlParameters(17) = New SQLiteParameter("@CodeD", Trim(CodeD))
                sqlParameters(18) = New SQLiteParameter("@AmtA", AmtA)
                sqlParameters(19) = New SQLiteParameter("@AmtB", AmtB)
                sqlParameters(20) = New SQLiteParameter("@AmtC", AmtC)
                sqlParameters(21) = New SQLiteParameter("@AmtD", AmtD)
                sqlParameters(22) = New SQLiteParameter("@IsStatutoryEmployee", IsStatutoryEmployee)
                sqlParameters(23) = New SQLiteParameter("@IsRetirementPlan", IsRetirementPlan)
                sqlParameters(24) = New SQLiteParameter("@IsThirdPartySickPay", IsThirdPartySickPay)
                sqlParameters(25) = New SQLiteParameter("@OtherLine1", Trim(OtherLine1))
                sqlParameters(26) = New SQLiteParameter("@OtherAmtLine1", Trim(OtherAmtLine1))
                sqlParameters(27) = New SQLiteParameter("@OtherLine2", Trim(OtherLine2))
                sqlParameters(28) = New SQLiteParameter("@OtherAmtLine2", Trim(OtherAmtLine2))
                sqlParameters(29) = New SQLiteParameter("@OtherLine3", Trim(OtherLine3))
                sqlParameters(30) = New SQLiteParameter("@OtherAmtLine3", Trim(OtherAmtLine3))
                sqlParameters(31) = New SQLiteParameter("@StateCode1", Trim(StateCode1))
                sqlParameters(32) = New SQLiteParameter("@StateCode2", Trim(StateCode2))
                sqlParameters(33) = New SQLiteParameter("@StateId1", Trim(StateId1))
                sqlParameters(34) = New SQLiteParameter("@StateId2", Trim(StateId2))
                sqlParameters(35) = New SQLiteParameter("@AmtStateWages1", StateWages1)
                sqlParameters(36) = New SQLiteParameter("@AmtStateWages2", StateWages2)
                sqlParameters(37) = New SQLiteParameter("@AmtStateIncome1", StateIncome1)
                sqlParameters(38) = New SQLiteParameter("@AmtStateIncome2", StateIncome2)
                sqlParameters(39) = New SQLiteParameter("@AmtLocalWages1", LocalWages1)
                sqlParameters(40) = New SQLiteParameter("@AmtLocalWages2", LocalWages2)
                sqlParameters(41) = New SQLiteParameter("@AmtLocalIncome1", LocalIncome1)
                sqlParameters(42) = New SQLiteParameter("@AmtLocalIncome2", LocalIncome2)
                sqlParameters(43) = New SQLiteParameter("@LocalityName1", Trim(LocalityName1))
                sqlParameters(44) = New SQLiteParameter("@LocalityName2", Trim(LocalityName2))
                sqlParameters(45) = New SQLiteParameter("@IsVoid", IsVoid)
                sqlParameters(46) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                sqlParameters(47) = New SQLiteParameter("@IsFinished", 1)
                sqlParameters(48) = New SQLiteParameter("@IsPrinted", 0)
                sqlParameters(49) = New SQLiteParameter("@IsEFile", 0)
                sqlParameters(50) = New SQLiteParameter("@CodeAyear", "")
                sqlParameters(51) = New SQLiteParameter("@CodeBYear", "")
                sqlParameters(52) = New SQLiteParameter("@CodeCYear", "")
                sqlParameters(53) = New SQLiteParameter("@CodeDYear", "")
                sqlParameters(54) = New SQLiteParameter("@IsStateFiling1", IsStateFiling1)
                sqlParameters(55) = New SQLiteParameter("@IsStateFiling2", IsStateFiling2)
                sqlParameters(56) = New SQLiteParameter("@FilerId", CurrFilerId)
                sqlParameters(57) = New SQLiteParameter("@TTOC1", TTOC1)
                sqlParameters(58) = New SQLiteParameter("@TTOC2", TTOC2)

                ' A void form still gets the saved message on insert, unlike on update.
                If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateFormW2, sqlParameters) > 0 Then
                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "W-2")
                End If
            End If

            ' save filer information
            SaveFormW3ForAll(CurrFilerId)
            CalculateBox12Amount(CurrFilerId)
        Catch ex As Exception
            ' Only the message is kept. The key is fixed, so at most one entry is ever added.
            result.Add("Database Update Exception", ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the filer's W-3 summary, then rewrites the payer and employer kind flags from
    ''' the stored payer record. Any failure is shown in a message box and is not passed to
    ''' the caller.
    ''' </summary>
    Public Sub SaveFormW3ForAll(ByRef filerId As Integer)
        Try
            ' The same single-parameter array serves both the W-3 rebuild and the payer-kind read.
            Dim sqlParameters(1) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateFormW3ForAll, sqlParameters)
            Dim dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.RetrievePayerKind, sqlParameters).Tables(0)
            ' Only the first payer row is read. If there is no row, Rows(0) throws, the message
            ' box appears and the kind flags are not rewritten.
            Dim payerType = dt.Rows(0).Item("PayerType").ToString()

            Dim employerKind = dt.Rows(0).Item("EmployerKind").ToString()

            Dim fax = dt.Rows(0).Item("EmployerFaxNum").ToString()

            ' control payer kind type
            Dim b941 As Boolean = False
            ' Every flag starts as False. Each Select Case below sets at most one flag in its
            ' group, and text that matches no case leaves the whole group False. For example, a
            ' payerType of "944 (Annual)" sets only b944.
            Dim bMilitary As Boolean = False
            Dim b943 As Boolean = False
            Dim b944 As Boolean = False
            Dim bCT1 As Boolean = False
            Dim bHousehold As Boolean = False
            Dim bMedicare As Boolean = False
            Dim bNoneApply As Boolean = False
            Dim b501c As Boolean = False
            Dim bNon501c As Boolean = False
            Dim bStateLocal As Boolean = False
            Dim bFederal As Boolean = False

            Select Case payerType
                Case "941 (Regular)"
                    b941 = True
                Case "943 (Agricultural)"
                    b943 = True
                Case "944 (Annual)"
                    b944 = True
                Case "Military"
                    bMilitary = True
                Case "Railroad (CT-1)"
                    bCT1 = True
                Case "Medicare Govt. Emp."
                    bMedicare = True
                Case "Household Employer"
                    bHousehold = True


            End Select

            ' "State/local 501c" sets bStateLocal and "State/local non-501c" sets bNon501c. No
            ' case matches "None Apply" mixed with another kind.
            Select Case employerKind
                Case "None Apply"
                    bNoneApply = True
                Case "501c non-govt."
                    b501c = True
                Case "State/local 501c"
                    bStateLocal = True
                Case "State/local non-501c"
                    bNon501c = True

                Case "Federal govt."
                    bFederal = True

            End Select

            Dim sqlParameters1(14) As SQLiteParameter
            ' The employer fax number read from the payer row is written back unchanged with the
            ' flags.
            sqlParameters1(0) = New SQLiteParameter("@FaxNum", fax)
            sqlParameters1(1) = New SQLiteParameter("@b941", b941)
            sqlParameters1(2) = New SQLiteParameter("@b943", b943)
            sqlParameters1(3) = New SQLiteParameter("@b944", b944)
            sqlParameters1(4) = New SQLiteParameter("@bMilitary", bMilitary)
            sqlParameters1(5) = New SQLiteParameter("@bCT1", bCT1)
            sqlParameters1(6) = New SQLiteParameter("@bMedicare", bMedicare)
            sqlParameters1(7) = New SQLiteParameter("@bHousehold", bHousehold)
            sqlParameters1(8) = New SQLiteParameter("@bNoneApply", bNoneApply)
            sqlParameters1(9) = New SQLiteParameter("@b501c", b501c)
            sqlParameters1(10) = New SQLiteParameter("@bStateLocal", bStateLocal)
            sqlParameters1(11) = New SQLiteParameter("@bNon501c", bNon501c)
            sqlParameters1(12) = New SQLiteParameter("@bFederal", bFederal)
            sqlParameters1(13) = New SQLiteParameter("@FilerId", filerId)
            ' Writes all twelve flags together, so the stored kind of payer always matches the
            ' latest payer and employer text.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateKindOfPayer, sqlParameters1)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2")
        End Try
    End Sub

    ''' <summary>
    ''' Sums AmtA through AmtD over every row the query returns for the filer and writes the total
    ''' as the W-3 box 12 amount. For example, rows with A=100, B=0, C=50, D=0 and A=25, B=0, C=0,
    ''' D=0 give 175. With no rows the total is 0.
    ''' </summary>
    Private Sub CalculateBox12Amount(ByRef filerId As Integer)

        Try

            Dim sqlParameters(1) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            Dim dt As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CalculateCode12Amount, sqlParameters).Tables(0)
            ' Convert.ToDecimal throws on a DBNull or non-numeric cell. That exception skips the
            ' update and leaves the previous box 12 value in place.
            Dim sumA As Decimal = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x.Item("AmtA")))
            Dim sumB As Decimal = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x.Item("AmtB")))
            Dim sumC As Decimal = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x.Item("AmtC")))
            Dim sumD As Decimal = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x.Item("AmtD")))
            Dim box12Amount As Decimal = sumA + sumB + sumC + sumD

            Dim sqlParameters1(1) As SQLiteParameter
            sqlParameters1(0) = New SQLiteParameter("@Box12Amt", box12Amount)
            sqlParameters1(1) = New SQLiteParameter("@FilerId", filerId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateW3Box12, sqlParameters1)


        Catch ex As Exception
            ' Unlike the other handlers, this message box has no title or modal style.
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
