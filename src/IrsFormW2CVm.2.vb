' Backs a W-2C correction form by loading filer, recipient and saved-form rows from a SQLite
' database, saving the form's reported and corrected values by update or insert, deleting it, and
' keeping the matching W-3C totals in step. Values flow from the public properties into named
' SQLite parameters in UpdateTaxData. After a save or a delete, SaveFormW3C runs the W-3C query
' for the corrected year, and CalculateBox12CAmount then re-sums the four box 12 code amounts
' across that filer's rows. RetrieveTaxData should run before a save because it sets CurrFilerId,
' the filer key that the save and W-3C steps bind. Most methods show caught errors in a message
' box, while UpdateTaxData returns its own in a dictionary.
Imports LanraNix.Utilities

''' <summary>
''' Holds one W-2C form as paired Reported and Correct properties, nearly all strings, which are
''' bound to SQL parameters as they stand with no parsing or validation in this class.
''' </summary>
Public Class IrsFormW2CVm
    Inherits BaseIrsFormVm


    Public Property CurrFilerId As Integer
    Public Property RecipientId As Integer
    Public Property TransId As String
    Public Property IsCorrectedNameOrSsn As Boolean
    ''' <summary>
    ''' Stored encrypted, because UpdateTaxData passes it through DataEncryption.Encrypt before
    ''' binding it; CorrSsn is handled the same way.
    ''' </summary>
    Public Property ReportedSsn As String
    Public Property ReportedName As String
    ''' <summary>
    ''' Money amounts are kept as text and handed to SQLite in the form they were entered, so
    ''' formatting such as commas or currency signs reaches the database unchanged.
    ''' </summary>
    Public Property WagesReported As String
    Public Property WagesCorrect As String
    Public Property FederalTaxReported As String
    Public Property FederalTaxCorrect As String
    Public Property SSwagesReported As String
    Public Property SSwagesCorrect As String
    Public Property SStaxReported As String
    Public Property SStaxCorrect As String
    Public Property MedicareWagesReported As String
    Public Property MedicareWagesCorrect As String
    Public Property MedicareTaxReported As String
    Public Property MedicareTaxCorrect As String
    Public Property SStipsReported As String
    Public Property SStipsCorrect As String
    Public Property AllocatedTipsReported As String
    Public Property AllocatedTipsCorrect As String
    Public Property DependentCareReported As String
    Public Property DependentCareCorrect As String
    Public Property NonqualifiedPlansReported As String
    Public Property NonqualifiedPlansCorrect As String
    ''' <summary>
    ''' Box 12 codes A to D. Their amounts below are the values that CalculateBox12CAmount later
    ''' totals, through the query's per-code amount columns, for the W-3C.
    ''' </summary>
    Public Property ReportedCodeA As String
    Public Property CorrectCodeA As String
    Public Property ReportedCodeB As String
    Public Property CorrectCodeB As String
    Public Property ReportedCodeC As String
    Public Property CorrectCodeC As String
    Public Property ReportedCodeD As String
    Public Property CorrectCodeD As String
    Public Property ReportedAmtA As String
    Public Property CorrectAmtA As String
    Public Property ReportedAmtB As String
    Public Property CorrectAmtB As String
    Public Property ReportedAmtC As String
    Public Property CorrectAmtC As String
    Public Property ReportedAmtD As String
    Public Property CorrectAmtD As String
    Public Property ReportedCodeAyear As String
    Public Property CorrectCodeAyear As String
    Public Property ReportedCodeBYear As String
    Public Property CorrectCodeBYear As String
    Public Property ReportedCodeCYear As String
    Public Property CorrectCodeCYear As String
    Public Property ReportedCodeDYear As String
    Public Property CorrectCodeDYear As String
    ''' <summary>
    ''' These flags go to SQLite as Boolean parameter values in both save branches.
    ''' </summary>
    Public Property IsStatutoryEmployeeReported As Boolean
    Public Property IsStatutoryEmployeeCorrect As Boolean
    Public Property IsRetirementPlanReported As Boolean
    Public Property IsRetirementPlanCorrect As Boolean
    Public Property IsThirdPartySickPayReported As Boolean
    Public Property IsThirdPartySickPayCorrect As Boolean
    Public Property OtherLine1Reported As String
    Public Property OtherAmt1Reported As String
    Public Property OtherLine1Correct As String
    Public Property OtherAmt1Correct As String
    Public Property OtherLine2Reported As String
    Public Property OtherAmt2Reported As String
    Public Property OtherLine2Correct As String
    Public Property OtherAmt2Correct As String
    Public Property OtherLine3Reported As String
    Public Property OtherAmt3Reported As String
    Public Property OtherLine3Correct As String
    Public Property OtherAmt3Correct As String
    Public Property TTOC1Reported As String
    Public Property TTOC1Correct As String
    Public Property TTOC2Reported As String
    Public Property TTOC2Correct As String
    Public Property StateCode1Reported As String
    Public Property StateCode1Correct As String
    Public Property StateId1Reported As String
    Public Property StateId1Correct As String
    Public Property AmtStateWages1Reported As String
    Public Property AmtStateWages1Correct As String
    Public Property AmtStateTax1Reported As String
    Public Property AmtStateTax1Correct As String
    Public Property AmtLocalWages1Reported As String
    Public Property AmtLocalWages1Correct As String
    Public Property AmtLocalTax1Reported As String
    Public Property AmtLocalTax1Correct As String
    Public Property LocalityName1Reported As String
    Public Property LocalityName1Correct As String
    Public Property StateCode2Reported As String
    Public Property StateCode2Correct As String
    Public Property StateId2Reported As String
    Public Property StateId2Correct As String
    Public Property AmtStateWages2Reported As String
    Public Property AmtStateWages2Correct As String
    Public Property AmtStateTax2Reported As String
    Public Property AmtStateTax2Correct As String
    Public Property AmtLocalWages2Reported As String
    Public Property AmtLocalWages2Correct As String
    Public Property AmtLocalTax2Reported As String
    Public Property AmtLocalTax2Correct As String
    Public Property LocalityName2Reported As String
    ''' <summary>
    ''' Held as a string but passed to SaveFormW3C, which takes an Integer, so VB converts it
    ''' implicitly; for example "2021" becomes 2021. A non-numeric value throws during that
    ''' conversion, and the enclosing Try of the caller catches it.
    ''' </summary>
    Public Property YearCorrected As String
    Public Property LocalityName2Correct As String
    Public Property IsPrinted As Boolean
    Public Property ClientId As String
    Public Property IsFinished As Boolean
    Public Property IsEFile As Boolean
    Public Property CorrSsn As String
    Public Property CorrFirstName As String
    Public Property CorrMi As String
    Public Property CorrLastName As String
    Public Property CorrSuffix As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property AddressCity As String
    Public Property AddressStateOrProvince As String
    Public Property AddressCountryCode As String
    Public Property AddressPostalCode As String

    ''' <summary>
    ''' Passes the recipient view model to the base class; the W-2C fields themselves start empty
    ''' until the caller fills them.
    ''' </summary>
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    Public Overrides Function Delete() As String
        Try
            Dim sqlParams(3) As SQLite.SQLiteParameter
            sqlParams(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
            sqlParams(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
            sqlParams(2) = New SQLite.SQLiteParameter("@YearCorrected", YearCorrected)
            Dim rowAffected As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleleteTaxFormW2C, sqlParams)
            If rowAffected > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "W-2C")
                ' The W-3C step must run before the box 12 totals because it may create the row
                ' those totals are written into. Deleting a W-2C changes the filer's sums, so both
                ' steps are needed after a removal.
                SaveFormW3C(YearCorrected)
                ' Runs even when SaveFormW3C affected no row and so skipped its own box 12
                ' recompute; this keeps the totals current after the deleted row drops out of the
                ' sums. It uses CurrFilerId, so it targets whichever filer RetrieveTaxData last
                ' recorded.
                CalculateBox12CAmount(CurrFilerId, YearCorrected)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2C")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Loads the filer row into the shared DtFiler table. It also seeds StateCode1Reported and
    ''' StateId1Reported from the filer's first state code row, or blanks them when there is none.
    ''' filerId is ByRef but is only read here.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clearing first means that if the query throws, the method returns the old table
            ' emptied rather than stale rows from an earlier filer. Any caller still holding that
            ' earlier table reference sees it emptied as well.
            DtFiler.Clear()
            Dim sqlParams(1) As SQLite.SQLiteParameter
            sqlParams(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, sqlParams).Tables(0)
            Dim stateLookUp As StateCodeVm
            stateLookUp = New StateCodeVm
            stateLookUp.Filerld = filerId
            ' Only the first state code row is used. A filer with several state codes gets the
            ' first one as the reported state pair, and the second state pair is left for the user
            ' to fill.
            If stateLookUp.GetStateCode.Rows.Count > 0 Then
                StateCode1Reported = stateLookUp.GetStateCode.Rows(0).Item("StateCode").ToString.Trim
                StateId1Reported = stateLookUp.GetStateCode.Rows(0).Item("StateID").ToString.Trim
            Else
                StateCode1Reported = String.Empty
                StateId1Reported = String.Empty
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2C")
        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' Loads the saved W-2C rows for a recipient, filer and transaction into the shared DtTax
    ''' table. It records filerId in CurrFilerId before querying, so a later UpdateTaxData or Delete
    ''' targets this filer even if the query itself fails.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            ' Empties the current DtTax object before it is replaced. A table returned by an
            ' earlier call is the same object, so it loses its rows too.
            DtTax.Clear()
            CurrFilerId = filerId
            Dim sqlParams(3) As SQLite.SQLiteParameter
            sqlParams(0) = New SQLite.SQLiteParameter("@RecipientId", recipId)
            sqlParams(1) = New SQLite.SQLiteParameter("@FilerId", filerId)
            sqlParams(2) = New SQLite.SQLiteParameter("@ClientId", transaction)
            ' Only the first result table is taken. If the query returns no table, the indexer
            ' throws, the error is shown in a message box, and the method returns the cleared
            ' table.
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.RetrieveW2C, sqlParams).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2C")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Loads the recipient for a filer into the same DtTax field that RetrieveTaxData uses. Calling
    ''' it clears the rows of a table that RetrieveTaxData previously returned, so a caller should
    ''' copy what it needs before switching between the two. Unlike RetrieveTaxData, it leaves
    ''' CurrFilerId unchanged.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try

            DtTax.Clear()
            Dim sqlParams(2) As SQLite.SQLiteParameter
            sqlParams(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
            sqlParams(1) = New SQLite.SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParams).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2C")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Saves the form and returns a dictionary that is empty unless an exception escaped the save.
    ''' An existing form (TransId set) is updated, while a new form is inserted under the next
    ''' transaction number for the recipient. After either path, the W-3C for YearCorrected is
    ''' rebuilt. Confirmation appears in a message box only when the write changed a row.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim feedback As New Dictionary(Of String, String)
        ' Next transaction number: a blank maximum gives 1, and otherwise the maximum plus one, so
        ' "4" gives 5. This runs before the Try, so a non-numeric maximum makes Integer.Parse
        ' throw to the caller instead of landing in the feedback dictionary.
        Dim transactionId As String = DataAccess.GetMaxTransaction("IrsFormDataW2c", RecipientId)
        If String.IsNullOrWhiteSpace(transactionId) Then
            ' The Integer results here and on the Else line are implicitly converted to text, for
            ' example "1" or "5", because transactionId is declared as a String.
            transactionId = 1
        Else
            transactionId = Integer.Parse(transactionId) + 1
        End If
        Try
            ' A non-blank TransId marks a form that already exists. The number computed above is
            ' then discarded and the existing key is reused, so an update never changes the form's
            ' transaction number.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                transactionId = TransId
                ' Each parameter carries its own name, which must match a placeholder in the
                ' UpdateFormW2C query. Because of that, the order of entries here does not have to
                ' match the insert branch, which lists the same values in a different order.
                Dim sqlParams(110) As SQLite.SQLiteParameter
                sqlParams(0) = New SQLite.SQLiteParameter("@IsCorrectedNameOrSSN", IsCorrectedNameOrSsn)
                ' Both SSNs are encrypted before they are written, so the database holds only the
                ' encrypted form of the reported SSN and of CorrSsn.
                sqlParams(1) = New SQLite.SQLiteParameter("@ReportedSSN", DataEncryption.Encrypt(ReportedSsn))
                sqlParams(2) = New SQLite.SQLiteParameter("@ReportedName", ReportedName)
                sqlParams(3) = New SQLite.SQLiteParameter("@WagesReported", WagesReported)
                sqlParams(4) = New SQLite.SQLiteParameter("@WagesCorrect", WagesCorrect)
                sqlParams(5) = New SQLite.SQLiteParameter("@FederalTaxReported", FederalTaxReported)
                sqlParams(6) = New SQLite.SQLiteParameter("@FederalTaxCorrect", FederalTaxCorrect)
                sqlParams(7) = New SQLite.SQLiteParameter("@YearCorrected", YearCorrected)
                sqlParams(8) = New SQLite.SQLiteParameter("@SSwagesReported", SSwagesReported)
                sqlParams(9) = New SQLite.SQLiteParameter("@SSwagesCorrect", SSwagesCorrect)
                sqlParams(10) = New SQLite.SQLiteParameter("@SStaxReported", SStaxReported)
                sqlParams(11) = New SQLite.SQLiteParameter("@SStaxCorrect", SStaxCorrect)
                sqlParams(12) = New SQLite.SQLiteParameter("@MedicareWagesReported", MedicareWagesReported)
                sqlParams(13) = New SQLite.SQLiteParameter("@MedicareWagesCorrect", MedicareWagesCorrect)
                sqlParams(14) = New SQLite.SQLiteParameter("@MedicareTaxReported", MedicareTaxReported)
                sqlParams(15) = New SQLite.SQLiteParameter("@MedicareTaxCorrect", MedicareTaxCorrect)
                sqlParams(16) = New SQLite.SQLiteParameter("@SStipsReported", SStipsReported)
                sqlParams(17) = New SQLite.SQLiteParameter("@SStipsCorrect", SStipsCorrect)
                sqlParams(18) = New SQLite.SQLiteParameter("@AllocatedTipsReported", AllocatedTipsReported)
                sqlParams(19) = New SQLite.SQLiteParameter("@AllocatedTipsCorrect", AllocatedTipsCorrect)
                sqlParams(20) = New SQLite.SQLiteParameter("@DependentCareReported", DependentCareReported)
                sqlParams(21) = New SQLite.SQLiteParameter("@DependentCareCorrect", DependentCareCorrect)
                sqlParams(22) = New SQLite.SQLiteParameter("@NonqualifiedPlansReported", NonqualifiedPlansReported)
                sqlParams(23) = New SQLite.SQLiteParameter("@NonqualifiedPlansCorrect", NonqualifiedPlansCorrect)
                sqlParams(24) = New SQLite.SQLiteParameter("@ReportedCodeA", ReportedCodeA)
                sqlParams(25) = New SQLite.SQLiteParameter("@CorrectCodeA", CorrectCodeA)
                sqlParams(26) = New SQLite.SQLiteParameter("@ReportedCodeB", ReportedCodeB)
                sqlParams(27) = New SQLite.SQLiteParameter("@CorrectCodeB", CorrectCodeB)
                sqlParams(28) = New SQLite.SQLiteParameter("@ReportedCodeC", ReportedCodeC)
                sqlParams(29) = New SQLite.SQLiteParameter("@CorrectCodeC", CorrectCodeC)
                sqlParams(30) = New SQLite.SQLiteParameter("@ReportedCodeD", ReportedCodeD)
                sqlParams(31) = New SQLite.SQLiteParameter("@CorrectCodeD", CorrectCodeD)
                sqlParams(32) = New SQLite.SQLiteParameter("@ReportedAmtA", ReportedAmtA)
                sqlParams(33) = New SQLite.SQLiteParameter("@CorrectAmtA", CorrectAmtA)
                sqlParams(34) = New SQLite.SQLiteParameter("@ReportedAmtB", ReportedAmtB)
                sqlParams(35) = New SQLite.SQLiteParameter("@CorrectAmtB", CorrectAmtB)
                sqlParams(36) = New SQLite.SQLiteParameter("@ReportedAmtC", ReportedAmtC)
                sqlParams(37) = New SQLite.SQLiteParameter("@CorrectAmtC", CorrectAmtC)
                sqlParams(38) = New SQLite.SQLiteParameter("@ReportedAmtD", ReportedAmtD)
                sqlParams(39) = New SQLite.SQLiteParameter("@CorrectAmtD", CorrectAmtD)
                sqlParams(40) = New SQLite.SQLiteParameter("@IsStatutoryEmployeeReported", IsStatutoryEmployeeReported)
                sqlParams(41) = New SQLite.SQLiteParameter("@IsStatutoryEmployeeCorrect", IsStatutoryEmployeeCorrect)
                sqlParams(42) = New SQLite.SQLiteParameter("@IsRetirementPlanReported", IsRetirementPlanReported)
                sqlParams(43) = New SQLite.SQLiteParameter("@IsRetirementPlanCorrect", IsRetirementPlanCorrect)
                sqlParams(44) = New SQLite.SQLiteParameter("@IsThirdPartySickPayReported", IsThirdPartySickPayReported)
                sqlParams(45) = New SQLite.SQLiteParameter("@IsThirdPartySickPayCorrect", IsThirdPartySickPayCorrect)
                sqlParams(46) = New SQLite.SQLiteParameter("@OtherLine1Reported", OtherLine1Reported)
                sqlParams(47) = New SQLite.SQLiteParameter("@OtherLine1Correct", OtherLine1Correct)
                sqlParams(48) = New SQLite.SQLiteParameter("@OtherLine2Reported", OtherLine2Reported)
                sqlParams(49) = New SQLite.SQLiteParameter("@OtherLine2Correct", OtherLine2Correct)
                sqlParams(50) = New SQLite.SQLiteParameter("@OtherLine3Reported", OtherLine3Reported)
                sqlParams(51) = New SQLite.SQLiteParameter("@OtherLine3Correct", OtherLine3Correct)
                sqlParams(52) = New SQLite.SQLiteParameter("@StateCode1Reported", StateCode1Reported)
                sqlParams(53) = New SQLite.SQLiteParameter("@StateCode1Correct", StateCode1Correct)
                sqlParams(54) = New SQLite.SQLiteParameter("@StateId1Reported", StateId1Reported)
                sqlParams(55) = New SQLite.SQLiteParameter("@StateId1Correct", StateId1Correct)
                sqlParams(56) = New SQLite.SQLiteParameter("@AmtStateWages1Reported", AmtStateWages1Reported)
                sqlParams(57) = New SQLite.SQLiteParameter("@AmtStateWages1Correct", AmtStateWages1Correct)
                sqlParams(58) = New SQLite.SQLiteParameter("@AmtStateTax1Reported", AmtStateTax1Reported)
                sqlParams(59) = New SQLite.SQLiteParameter("@AmtStateTax1Correct", AmtStateTax1Correct)
                sqlParams(60) = New SQLite.SQLiteParameter("@AmtLocalWages1Reported", AmtLocalWages1Reported)
                sqlParams(61) = New SQLite.SQLiteParameter("@AmtLocalWages1Correct", AmtLocalWages1Correct)
                sqlParams(62) = New SQLite.SQLiteParameter("@AmtLocalTax1Reported", AmtLocalTax1Reported)
                sqlParams(63) = New SQLite.SQLiteParameter("@AmtLocalTax1Correct", AmtLocalTax1Correct)
                sqlParams(64) = New SQLite.SQLiteParameter("@LocalityName1Reported", LocalityName1Reported)
                sqlParams(65) = New SQLite.SQLiteParameter("@LocalityName1Correct", LocalityName1Correct)
                sqlParams(66) = New SQLite.SQLiteParameter("@StateCode2Reported", StateCode2Reported)
                sqlParams(67) = New SQLite.SQLiteParameter("@StateCode2Correct", StateCode2Correct)
                sqlParams(68) = New SQLite.SQLiteParameter("@StateId2Reported", StateId2Reported)
                sqlParams(69) = New SQLite.SQLiteParameter("@StateId2Correct", StateId2Correct)
                sqlParams(70) = New SQLite.SQLiteParameter("@AmtStateWages2Reported", AmtStateWages2Reported)
                sqlParams(71) = New SQLite.SQLiteParameter("@AmtStateWages2Correct", AmtStateWages2Correct)
                sqlParams(72) = New SQLite.SQLiteParameter("@AmtStateTax2Reported", AmtStateTax2Reported)
                sqlParams(73) = New SQLite.SQLiteParameter("@AmtStateTax2Correct", AmtStateTax2Correct)
                sqlParams(74) = New SQLite.SQLiteParameter("@AmtLocalWages2Reported", AmtLocalWages2Reported)
                sqlParams(75) = New SQLite.SQLiteParameter("@AmtLocalWages2Correct", AmtLocalWages2Correct)
                sqlParams(76) = New SQLite.SQLiteParameter("@AmtLocalTax2Reported", AmtLocalTax2Reported)
                sqlParams(77) = New SQLite.SQLiteParameter("@AmtLocalTax2Correct", AmtLocalTax2Correct)
                sqlParams(78) = New SQLite.SQLiteParameter("@LocalityName2Reported", LocalityName2Reported)
                sqlParams(79) = New SQLite.SQLiteParameter("@LocalityName2Correct", LocalityName2Correct)
                ' Each save writes fixed flags, finished 1, e-file 0 and printed 0, rather than
                ' the IsEFile, IsFinished and IsPrinted properties. Re-saving a form therefore
                ' sets its printed and e-file marks back to 0.
                sqlParams(80) = New SQLite.SQLiteParameter("@IsEFile", 0)
                sqlParams(81) = New SQLite.SQLiteParameter("@IsFinished", 1)
                ' In this branch the value equals TransId, so the WHERE clause of the update finds
                ' the existing row by its transaction key together with the recipient and filer
                ' bound below.
                sqlParams(82) = New SQLite.SQLiteParameter("@ClientId", transactionId)
                sqlParams(83) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
                sqlParams(84) = New SQLite.SQLiteParameter("@IsPrinted", 0)
                sqlParams(85) = New SQLite.SQLiteParameter("@Corr_SSN", DataEncryption.Encrypt(CorrSsn))
                sqlParams(86) = New SQLite.SQLiteParameter("@Corr_FirstName", CorrFirstName)
                sqlParams(87) = New SQLite.SQLiteParameter("@Corr_MI", CorrMi)
                sqlParams(88) = New SQLite.SQLiteParameter("@Corr_LastName", CorrLastName)
                sqlParams(89) = New SQLite.SQLiteParameter("@Corr_Suffix", CorrSuffix)
                sqlParams(90) = New SQLite.SQLiteParameter("@Address1", Address1)
                sqlParams(91) = New SQLite.SQLiteParameter("@Address2", Address2)
                sqlParams(92) = New SQLite.SQLiteParameter("@AddressCity", AddressCity)
                sqlParams(93) = New SQLite.SQLiteParameter("@AddressStateOrProvince", AddressStateOrProvince)
                sqlParams(94) = New SQLite.SQLiteParameter("@AddressCountryCode", AddressCountryCode)
                sqlParams(95) = New SQLite.SQLiteParameter("@AddressPostalCode", AddressPostalCode)
                sqlParams(96) = New SQLite.SQLiteParameter("@OtherAmt1Reported", OtherAmt1Reported)
                sqlParams(97) = New SQLite.SQLiteParameter("@OtherAmt1Correct", OtherAmt1Correct)
                sqlParams(98) = New SQLite.SQLiteParameter("@OtherAmt2Reported", OtherAmt2Reported)
                sqlParams(99) = New SQLite.SQLiteParameter("@OtherAmt2Correct", OtherAmt2Correct)
                sqlParams(100) = New SQLite.SQLiteParameter("@OtherAmt3Reported", OtherAmt3Reported)
                sqlParams(101) = New SQLite.SQLiteParameter("@OtherAmt3Correct", OtherAmt3Correct)
                sqlParams(102) = New SQLite.SQLiteParameter("@TTOC1Reported", TTOC1Reported)
                sqlParams(103) = New SQLite.SQLiteParameter("@TTOC1Correct", TTOC1Correct)
                sqlParams(104) = New SQLite.SQLiteParameter("@TTOC2Reported", TTOC2Reported)
                sqlParams(105) = New SQLite.SQLiteParameter("@TTOC2Correct", TTOC2Correct)
                ' Comes from CurrFilerId. If RetrieveTaxData was never called, this is 0, and the
                ' update matches no filer's row.
                sqlParams(106) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)
                Dim rowAffected As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateFormW2C, sqlParams)
                ' Zero affected rows produce no message and no feedback entry. Execution still
                ' goes on to rebuild the W-3C, and the caller receives an empty dictionary as if
                ' the save had succeeded.
                If rowAffected > 0 Then
                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "W-2C")
                End If
            Else
                ' Insert branch for a form that has no TransId yet. It binds the same property
                ' values as the update, but under the newly computed transaction number, through
                ' the CreateFormW2C query.
                Dim sqlParams(110) As SQLite.SQLiteParameter
                sqlParams(0) = New SQLite.SQLiteParameter("@AmtLocalTax2Reported", AmtLocalTax2Reported)
                sqlParams(1) = New SQLite.SQLiteParameter("@ReportedCodeA", ReportedCodeA)
                sqlParams(2) = New SQLite.SQLiteParameter("@CorrectCodeA", CorrectCodeA)
                sqlParams(3) = New SQLite.SQLiteParameter("@IsCorrectedNameOrSSN", IsCorrectedNameOrSsn)
                sqlParams(4) = New SQLite.SQLiteParameter("@ReportedSSN", DataEncryption.Encrypt(ReportedSsn))
                sqlParams(5) = New SQLite.SQLiteParameter("@ReportedName", ReportedName)
                sqlParams(6) = New SQLite.SQLiteParameter("@WagesReported", WagesReported)
                sqlParams(7) = New SQLite.SQLiteParameter("@WagesCorrect", WagesCorrect)
                sqlParams(8) = New SQLite.SQLiteParameter("@FederalTaxReported", FederalTaxReported)
                sqlParams(9) = New SQLite.SQLiteParameter("@FederalTaxCorrect", FederalTaxCorrect)
                sqlParams(10) = New SQLite.SQLiteParameter("@YearCorrected", YearCorrected)
                sqlParams(11) = New SQLite.SQLiteParameter("@SSwagesReported", SSwagesReported)
                sqlParams(12) = New SQLite.SQLiteParameter("@SSwagesCorrect", SSwagesCorrect)
                sqlParams(13) = New SQLite.SQLiteParameter("@SStaxReported", SStaxReported)
                sqlParams(14) = New SQLite.SQLiteParameter("@SStaxCorrect", SStaxCorrect)
                sqlParams(15) = New SQLite.SQLiteParameter("@MedicareWagesReported", MedicareWagesReported)
                sqlParams(16) = New SQLite.SQLiteParameter("@MedicareWagesCorrect", MedicareWagesCorrect)
                sqlParams(17) = New SQLite.SQLiteParameter("@MedicareTaxReported", MedicareTaxReported)
                sqlParams(18) = New SQLite.SQLiteParameter("@MedicareTaxCorrect", MedicareTaxCorrect)
                sqlParams(19) = New SQLite.SQLiteParameter("@SStipsReported", SStipsReported)
                sqlParams(20) = New SQLite.SQLiteParameter("@SStipsCorrect", SStipsCorrect)
                sqlParams(21) = New SQLite.SQLiteParameter("@AllocatedTipsReported", AllocatedTipsReported)
                sqlParams(22) = New SQLite.SQLiteParameter("@AllocatedTipsCorrect", AllocatedTipsCorrect)
                sqlParams(23) = New SQLite.SQLiteParameter("@DependentCareReported", DependentCareReported)
                sqlParams(24) = New SQLite.SQLiteParameter("@DependentCareCorrect", DependentCareCorrect)
                sqlParams(25) = New SQLite.SQLiteParameter("@NonqualifiedPlansReported", NonqualifiedPlansReported)
                sqlParams(26) = New SQLite.SQLiteParameter("@NonqualifiedPlansCorrect", NonqualifiedPlansCorrect)
                sqlParams(27) = New SQLite.SQLiteParameter("@ReportedCodeB", ReportedCodeB)
                sqlParams(28) = New SQLite.SQLiteParameter("@CorrectCodeB", CorrectCodeB)
                sqlParams(29) = New SQLite.SQLiteParameter("@ReportedCodeC", ReportedCodeC)
                sqlParams(30) = New SQLite.SQLiteParameter("@CorrectCodeC", CorrectCodeC)
                sqlParams(31) = New SQLite.SQLiteParameter("@ReportedCodeD", ReportedCodeD)
                sqlParams(32) = New SQLite.SQLiteParameter("@CorrectCodeD", CorrectCodeD)
                sqlParams(33) = New SQLite.SQLiteParameter("@ReportedAmtA", ReportedAmtA)
                sqlParams(34) = New SQLite.SQLiteParameter("@CorrectAmtA", CorrectAmtA)
                sqlParams(35) = New SQLite.SQLiteParameter("@ReportedAmtB", ReportedAmtB)
                sqlParams(36) = New SQLite.SQLiteParameter("@CorrectAmtB", CorrectAmtB)
                sqlParams(37) = New SQLite.SQLiteParameter("@ReportedAmtC", ReportedAmtC)
                sqlParams(38) = New SQLite.SQLiteParameter("@CorrectAmtC", CorrectAmtC)
                sqlParams(40) = New SQLite.SQLiteParameter("@ReportedAmtD", ReportedAmtD)
                sqlParams(41) = New SQLite.SQLiteParameter("@CorrectAmtD", CorrectAmtD)
                sqlParams(42) = New SQLite.SQLiteParameter("@IsStatutoryEmployeeReported", IsStatutoryEmployeeReported)
                sqlParams(43) = New SQLite.SQLiteParameter("@IsStatutoryEmployeeCorrect", IsStatutoryEmployeeCorrect)
                sqlParams(44) = New SQLite.SQLiteParameter("@IsRetirementPlanReported", IsRetirementPlanReported)
                sqlParams(45) = New SQLite.SQLiteParameter("@IsRetirementPlanCorrect", IsRetirementPlanCorrect)
                sqlParams(46) = New SQLite.SQLiteParameter("@IsThirdPartySickPayReported", IsThirdPartySickPayReported)
                sqlParams(47) = New SQLite.SQLiteParameter("@IsThirdPartySickPayCorrect", IsThirdPartySickPayCorrect)
                sqlParams(48) = New SQLite.SQLiteParameter("@OtherLine1Reported", OtherLine1Reported)
                sqlParams(49) = New SQLite.SQLiteParameter("@OtherLine1Correct", OtherLine1Correct)
                sqlParams(50) = New SQLite.SQLiteParameter("@OtherLine2Reported", OtherLine2Reported)
                sqlParams(51) = New SQLite.SQLiteParameter("@OtherLine2Correct", OtherLine2Correct)
                sqlParams(52) = New SQLite.SQLiteParameter("@OtherLine3Reported", OtherLine3Reported)
                sqlParams(53) = New SQLite.SQLiteParameter("@OtherLine3Correct", OtherLine3Correct)
                sqlParams(54) = New SQLite.SQLiteParameter("@StateCode1Reported", StateCode1Reported)
                sqlParams(55) = New SQLite.SQLiteParameter("@StateCode1Correct", StateCode1Correct)
                sqlParams(56) = New SQLite.SQLiteParameter("@StateId1Reported", StateId1Reported)
                sqlParams(57) = New SQLite.SQLiteParameter("@StateId1Correct", StateId1Correct)
                sqlParams(58) = New SQLite.SQLiteParameter("@AmtStateWages1Reported", AmtStateWages1Reported)
                sqlParams(59) = New SQLite.SQLiteParameter("@AmtStateWages1Correct", AmtStateWages1Correct)
                sqlParams(60) = New SQLite.SQLiteParameter("@AmtStateTax1Reported", AmtStateTax1Reported)
                sqlParams(61) = New SQLite.SQLiteParameter("@AmtStateTax1Correct", AmtStateTax1Correct)
                sqlParams(62) = New SQLite.SQLiteParameter("@AmtLocalWages1Reported", AmtLocalWages1Reported)
                sqlParams(63) = New SQLite.SQLiteParameter("@AmtLocalWages1Correct", AmtLocalWages1Correct)
                sqlParams(64) = New SQLite.SQLiteParameter("@AmtLocalTax1Reported", AmtLocalTax1Reported)
                sqlParams(65) = New SQLite.SQLiteParameter("@AmtLocalTax1Correct", AmtLocalTax1Correct)
                sqlParams(66) = New SQLite.SQLiteParameter("@LocalityName1Reported", LocalityName1Reported)
                sqlParams(67) = New SQLite.SQLiteParameter("@LocalityName1Correct", LocalityName1Correct)
                sqlParams(68) = New SQLite.SQLiteParameter("@StateCode2Reported", StateCode2Reported)
                sqlParams(69) = New SQLite.SQLiteParameter("@StateCode2Correct", StateCode2Correct)
                sqlParams(70) = New SQLite.SQLiteParameter("@StateId2Reported", StateId2Reported)
                sqlParams(71) = New SQLite.SQLiteParameter("@StateId2Correct", StateId2Correct)
                sqlParams(72) = New SQLite.SQLiteParameter("@AmtStateWages2Reported", AmtStateWages2Reported)
                sqlParams(73) = New SQLite.SQLiteParameter("@AmtStateWages2Correct", AmtStateWages2Correct)
                sqlParams(74) = New SQLite.SQLiteParameter("@AmtStateTax2Reported", AmtStateTax2Reported)
                sqlParams(75) = New SQLite.SQLiteParameter("@AmtStateTax2Correct", AmtStateTax2Correct)
                sqlParams(76) = New SQLite.SQLiteParameter("@AmtLocalWages2Reported", AmtLocalWages2Reported)
                sqlParams(77) = New SQLite.SQLiteParameter("@AmtLocalWages2Correct", AmtLocalWages2Correct)
                sqlParams(78) = New SQLite.SQLiteParameter("@AmtLocalTax2Correct", AmtLocalTax2Correct)
                sqlParams(79) = New SQLite.SQLiteParameter("@LocalityName2Reported", LocalityName2Reported)
                sqlParams(80) = New SQLite.SQLiteParameter("@LocalityName2Correct", LocalityName2Correct)
                sqlParams(81) = New SQLite.SQLiteParameter("@IsEFile", 0)
                sqlParams(82) = New SQLite.SQLiteParameter("@IsFinished", 1)
                ' The freshly computed number, for example "5" when the recipient's highest
                ' existing transaction was 4, becomes this new form's key.
                sqlParams(83) = New SQLite.SQLiteParameter("@ClientId", transactionId)
                sqlParams(84) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
                sqlParams(85) = New SQLite.SQLiteParameter("@IsPrinted", 0)
                sqlParams(86) = New SQLite.SQLiteParameter("@Corr_SSN", DataEncryption.Encrypt(CorrSsn))
                sqlParams(87) = New SQLite.SQLiteParameter("@Corr_FirstName", CorrFirstName)
                sqlParams(88) = New SQLite.SQLiteParameter("@Corr_MI", CorrMi)
                sqlParams(89) = New SQLite.SQLiteParameter("@Corr_LastName", CorrLastName)
                sqlParams(90) = New SQLite.SQLiteParameter("@Corr_Suffix", CorrSuffix)
                sqlParams(91) = New SQLite.SQLiteParameter("@Address1", Address1)
                sqlParams(92) = New SQLite.SQLiteParameter("@Address2", Address2)
                sqlParams(93) = New SQLite.SQLiteParameter("@AddressCity", AddressCity)
                sqlParams(94) = New SQLite.SQLiteParameter("@AddressStateOrProvince", AddressStateOrProvince)
                sqlParams(95) = New SQLite.SQLiteParameter("@AddressCountryCode", AddressCountryCode)
                sqlParams(96) = New SQLite.SQLiteParameter("@AddressPostalCode", AddressPostalCode)
                sqlParams(97) = New SQLite.SQLiteParameter("@OtherAmt1Reported", OtherAmt1Reported)
                sqlParams(98) = New SQLite.SQLiteParameter("@OtherAmt1Correct", OtherAmt1Correct)
                sqlParams(99) = New SQLite.SQLiteParameter("@OtherAmt2Reported", OtherAmt2Reported)
                sqlParams(100) = New SQLite.SQLiteParameter("@OtherAmt2Correct", OtherAmt2Correct)
                sqlParams(101) = New SQLite.SQLiteParameter("@OtherAmt3Reported", OtherAmt3Reported)
                sqlParams(102) = New SQLite.SQLiteParameter("@OtherAmt3Correct", OtherAmt3Correct)
                sqlParams(103) = New SQLite.SQLiteParameter("@TTOC1Reported", TTOC1Reported)
                sqlParams(104) = New SQLite.SQLiteParameter("@TTOC1Correct", TTOC1Correct)
                sqlParams(105) = New SQLite.SQLiteParameter("@TTOC2Reported", TTOC2Reported)
                sqlParams(106) = New SQLite.SQLiteParameter("@TTOC2Correct", TTOC2Correct)
                sqlParams(107) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)
                ' If the insert changes no row, no message is shown, and the method still goes on
                ' to the W-3C step.
                Dim rowAffected As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateFormW2C, sqlParams)
                If rowAffected > 0 Then
                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "W-2C")
                End If
            End If
            ' Runs after both the update and the insert, and whether or not the write changed a
            ' row. SaveFormW3C catches and displays its own errors, so those never reach the
            ' feedback dictionary.
            SaveFormW3C(YearCorrected)
        Catch ex As Exception
            ' Only the first exception is recorded under this single key, because the Try ends at
            ' the first throw. An empty dictionary therefore means no exception was raised here,
            ' although a message box from SaveFormW3C may still have reported one.
            feedback.Add("Database Update Exception", ex.Message)
        End Try
        Return feedback
    End Function
    ''' <summary>
    ''' Runs the CreateW3CByFilerByYear query for the given year and CurrFilerId. It recomputes box
    ''' 12 only when that query changed at least one row. The year arrives as an Integer converted
    ''' from the string property, and errors are shown in a message box rather than rethrown.
    ''' </summary>
    Private Sub SaveFormW3C(ByRef correctedYear As Integer)
        Try
            Dim sqlParams(2) As SQLite.SQLiteParameter
            sqlParams(0) = New SQLite.SQLiteParameter("@YearCorrected", correctedYear)
            sqlParams(1) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)
            Dim rowAffected As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateW3CByFilerByYear, sqlParams)
            If rowAffected > 0 Then
                ' When the W-3C query affects no rows, the box 12 totals are not refreshed from
                ' here. Delete compensates by calling CalculateBox12CAmount directly, but
                ' UpdateTaxData does not.
                CalculateBox12CAmount(CurrFilerId, correctedYear)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2C")
        End Try

    End Sub
    ''' <summary>
    ''' Re-sums box 12 for a filer and year. It reads the rows from the CalculateCode12AmtW3C query,
    ''' adds the reported amounts (AmtA0 to AmtD0) and the corrected amounts (AmtA1 to AmtD1) across
    ''' all rows, and writes both totals into the W-3C through UpdateFormW3CBox12.
    ''' </summary>
    Private Sub CalculateBox12CAmount(ByRef filerId As Integer, ByRef correctedYear As Integer)
        Try
            Dim sqlParams(2) As SQLite.SQLiteParameter
            sqlParams(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
            sqlParams(1) = New SQLite.SQLiteParameter("@YearCorrected", correctedYear)
            ' Each row contributes its four code amounts. With no rows, every sum is 0, and the
            ' W-3C box 12 totals are written as 0.
            Dim dt As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CalculateCode12AmtW3C, sqlParams).Tables(0)
            ' Convert.ToDecimal throws on DBNull, so a single null amount in any row aborts the
            ' whole recompute. The error then appears in a message box, and the W-3C keeps its
            ' previous totals. Text amounts are parsed using the current culture.
            Dim codeAReportedAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtA0")))
            Dim codeBReportedAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtB0")))
            Dim codeCReportedAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtC0")))
            Dim codeDReportedAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtD0")))

            Dim codeACorrectAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtA1")))
            Dim codeBCorrectAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtB1")))
            Dim codeCCorrectAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtC1")))
            Dim codeDCorrectAmtSum = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtD1")))


            ' The four per-code totals are combined into one figure for each side. For example,
            ' rows with AmtA0 100 and AmtB0 50, plus another row with AmtA0 20, give a reported
            ' sum of 170.
            Dim Box12AmountReportedSum As Decimal = codeAReportedAmtSum + codeBReportedAmtSum + codeCReportedAmtSum + codeDReportedAmtSum
            ' Built the same way from the corrected columns, so the reported and corrected totals
            ' stay independent; for example, corrected amounts of 120 and 50 give 170 even when
            ' their codes differ from the reported ones.
            Dim Box12AmountCorrectedSum As Decimal = codeACorrectAmtSum + codeBCorrectAmtSum + codeCCorrectAmtSum + codeDCorrectAmtSum

            Dim sqlParamx(4) As SQLite.SQLiteParameter
            sqlParamx(0) = New SQLite.SQLiteParameter("@Box12AmtReported", Box12AmountReportedSum)
            sqlParamx(1) = New SQLite.SQLiteParameter("@Box12AmtCorrected", Box12AmountCorrectedSum)
            sqlParamx(2) = New SQLite.SQLiteParameter("@FilerId", filerId)
            sqlParamx(3) = New SQLite.SQLiteParameter("@YearCorrected", correctedYear)

            ' The affected-row count is ignored. If no W-3C row exists for this filer and year,
            ' the totals are silently not stored, which is why SaveFormW3C runs before this
            ' method.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateFormW3CBox12, sqlParamx)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "W-2C")
        End Try

    End Sub


End Class
