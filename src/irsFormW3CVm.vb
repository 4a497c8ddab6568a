' Loads, totals and saves data for a W-3C correction form in a SQLite database, taking each query
' text from QueryBuilder and running it through DbUtils. The retrieve methods bind a filer ID and,
' where needed, a not-e-file flag, year and state codes, keep the first result table in a
' property, and return it. Tax and state totals are built in steps: non-query statements prepare
' rows, sums computed in code are written back, and a final select reads the result. UpdateTaxData
' saves the bound properties, then reloads tax data with the flag and states remembered from the
' last RetrieveTaxData call. Errors appear in message boxes titled W-3C, except UpdateTaxData's
' own, which go into a returned dictionary.
Imports System.Data.SQLite
Imports LanraNix.Utilities
Imports System
Imports System.Data

Public Class IrsFormW3CVm
    Inherits BaseIrsFormVm

#Region "Public Properties"

    Public Property YearCorrected As String
    Public Property TotalFormCount As String
    Public Property EinCorrect As String
    Public Property EstablishmentCorrect As String
    Public Property StateIdCorrect As String
    Public Property StateCodeCorrect As String
    Public Property EinReported As String
    Public Property EstablishmentReported As String
    Public Property StateIdReported As String
    Public Property StateCodeReported As String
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
    Public Property DeferredCompReported As String
    Public Property DeferredCompCorrect As String
    Public Property ThirdPartyTaxReported As String
    Public Property ThirdPartyTaxCorrect As String
    Public Property AmtStateWagesReported As String
    Public Property AmtStateWagesCorrect As String
    Public Property AmtStateTaxReported As String
    Public Property AmtStateTaxCorrect As String
    Public Property AmtLocalWagesReported As String
    Public Property AmtLocalWagesCorrect As String
    Public Property AmtLocalTaxReported As String
    Public Property AmtLocalTaxCorrect As String
    Public Property Explanation1 As String
    Public Property Explanation2 As String
    Public Property IsYes As Boolean
    Public Property IsNo As Boolean
    Public Property ReturnDate As String
    Public Property PreparerTitle As String
    Public Property FilingDate As String
    Public Property EmployerFaxNum As String
    Public Property ContactPerson As String
    Public Property PhoneNum As String
    Public Property OfficeOnly As String
    Public Property FaxNum As String
    Public Property Email As String
    Public Property IsSickPay As Boolean
    Public Property KindOfPayer As String
    Public Property KindOfEmployer As String

    ''' <summary>
    ''' Each of these tables is replaced by the first result table of its own retrieve method. When
    ''' that method fails, the table keeps its earlier value and is returned unchanged.
    ''' </summary>
    Public Property DtTaxStates As DataTable
    Public Property DtYearCorrected As DataTable
    Public Property DtOtherData As DataTable

    ' The filing flag and state pair of the last RetrieveTaxData, which UpdateTaxData loads again.
    Private _isNotEfiling As Integer
    Private _lastStateCodeCorrect, _lastStateIdCorrect, _lastStateCodeReported, _lastStateIdReported As String
#End Region


    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub

    Public Overrides Function Delete() As String

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills DtFiler from the GetFilerInfo query for the given filer and returns it. The existing
    ''' table is cleared first, so if the query then fails the caller gets that same table back,
    ''' empty, rather than its old rows.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Dim ds As DataSet
        Try
            DtFiler.Clear()
            Dim sqlParameters(1) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, sqlParameters)
            DtFiler = ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, , "W-3C")
        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' Returns the corrected-year rows for a filer, filtered by the not-e-file flag. No return type
    ''' is declared, so callers receive the table typed as Object.
    ''' </summary>
    Public Function RetrieveYearData(ByRef filerId As Integer, ByRef notEfileFiling As Integer)
        Dim ds As DataSet
        Try
            Dim sqlParameters(2) As SQLiteParameter

            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@IsNotEfile", notEfileFiling)
            ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetW3CYearCorrectedByFiler, sqlParameters)
            DtYearCorrected = ds.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "W-3C")
        End Try
        Return DtYearCorrected
    End Function

    ''' <summary>
    ''' Follows the same pattern as RetrieveYearData, but is keyed on filer and year.
    ''' RetrieveTaxData also runs this query, with its own seven-parameter array, when the corrected
    ''' state code is "X".
    ''' </summary>
    Public Function Getw3COtherDataByYear(ByRef filerId As Integer, ByRef yearCorrect As Integer)
        Dim ds As DataSet
        Try
            Dim sqlParameters(2) As SQLiteParameter

            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@YearCorrected", yearCorrect)
            ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Getw3COtherDataByYear, sqlParameters)
            DtOtherData = ds.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "W-3C")
        End Try
        Return DtOtherData
    End Function

    Public Function RetrieveTaxData(
                                   ByRef filerId As Integer,
                                   ByRef notEfileFiling As Integer,
                                   ByRef stateNameCorrect As String,
                                   ByRef stateNumberCorrect As String,
                                   ByRef stateNameReported As String,
                                   ByRef stateNumberReported As String,
                                   ByRef yearCorrect As Integer) As DataTable
        Dim ds As DataSet
        ' These are recorded before the Try, so even a failed query leaves them set for
        ' UpdateTaxData's reload. The year is not stored; the reload takes it from YearCorrected
        ' instead.
        _isNotEfiling = notEfileFiling
        _lastStateCodeCorrect = stateNameCorrect : _lastStateIdCorrect = stateNumberCorrect
        _lastStateCodeReported = stateNameReported : _lastStateIdReported = stateNumberReported
        Try
            Dim sqlParameters(6) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@IsNotEfile", notEfileFiling)
            sqlParameters(2) = New SQLiteParameter("@StateCodeCorrect", stateNameCorrect)
            sqlParameters(3) = New SQLiteParameter("@StateIdCorrect", stateNumberCorrect)
            sqlParameters(4) = New SQLiteParameter("@StateCodeReported", stateNameReported)
            sqlParameters(5) = New SQLiteParameter("@StateIdReported", stateNumberReported)
            sqlParameters(6) = New SQLiteParameter("@YearCorrected", yearCorrect)
            ' A corrected state code of "X" skips the build steps and reads Getw3COtherDataByYear
            ' directly. In Visual Basic, Nothing compares unequal to "X", so a Nothing state takes
            ' the build branch.
            If stateNameCorrect <> "X" Then
                ' The order matters: the create statement runs first, CalculateTempBox12 then
                ' writes the box 12 sums, and the select runs last so it reads after both writes.
                ' CalculateTempBox12 catches its own errors, so the select still runs if it fails.
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateTempW3CByFiler, sqlParameters)
                CalculateTempBox12(filerId, stateNameCorrect, stateNameReported, yearCorrect)
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetW3CTaxDataByFiler, sqlParameters)
            Else
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Getw3COtherDataByYear, sqlParameters)
            End If

            ' On any exception DtTax keeps its previous value, and the method returns that value.
            DtTax = ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, , "W-3C")

        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Sets NULL state codes and IDs in both state slots to empty strings. Each statement touches
    ''' only NULL rows, so running it again changes nothing. An exception skips the remaining
    ''' statements and shows its message in a message box.
    ''' </summary>
    Public Sub UpdateNullStateValueW2C()
        Try
            ' Each statement goes through a separate UpdateDetails call on this one new MdiHostVm,
            ' not through DbUtils and DataConnString like the rest of the class.
            Dim ctl As New MdiHostVm
            Dim task As String
            task = "UPDATE IrsFormDataW2c SET StateCode1Reported = '' WHERE StateCode1Reported IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateCode1Correct = '' WHERE StateCode1Correct IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateId1Reported = '' WHERE StateId1Reported IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateId1Correct = '' WHERE StateId1Correct IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateCode2Reported = '' WHERE StateCode2Reported IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateCode2Correct = '' WHERE StateCode2Correct IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateId2Reported = '' WHERE StateId2Reported IS NULL;"
            ctl.UpdateDetails(task)
            task = "UPDATE IrsFormDataW2c SET StateId2Correct = '' WHERE StateId2Correct IS NULL;"
            ctl.UpdateDetails(task)

        Catch ex As Exception
            MsgBox(ex.Message, , "W-3C")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the per-state totals for a filer and year and returns them as DtTaxStates, typed as
    ''' Object because no return type is declared. The steps run in a fixed order: delete,
    ''' initialise, collect, read totals, write totals back, then select.
    ''' </summary>
    Public Function RetrieveTaxStates(ByRef filerId As Integer, ByRef notEfileFiling As Integer, ByRef yearToCorrect As Integer)
        Dim ds As DataSet
        Dim dt As DataTable
        Dim reportedStateWages As String
        Dim reportedStateTax As String
        Dim reportedLocalWages As String
        Dim reportedLocalTax As String
        Dim correctedStateWages As String
        Dim correctedStateTax As String
        Dim correctedLocalWages As String
        Dim correctedLocalTax As String
        Try
            Dim sqlParameters(3) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@IsNotEfile", notEfileFiling)
            sqlParameters(2) = New SQLiteParameter("@YearCorrected", yearToCorrect)
            ' This statement runs first and takes no parameters, so it is not limited to this
            ' filer or year. The two statements after it reuse the same parameter array.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTempStateData)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateInitStateCorrected, sqlParameters)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CollectStateCorrectedByFiler, sqlParameters)
            ' Only the first row is read. If the total query returns no rows, Rows(0) throws, the
            ' message box shows, and DtTaxStates keeps its previous value.
            dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.SelectTotalStateCorrected).Tables(0)
            ' ToString turns a NULL column (DBNull) into an empty string, so a missing total is
            ' passed on as "" rather than 0.
            reportedStateWages = dt.Rows(0)("StateWages").ToString
            reportedStateTax = dt.Rows(0)("StateTax").ToString
            reportedLocalWages = dt.Rows(0)("LocalWages").ToString
            reportedLocalTax = dt.Rows(0)("LocalTax").ToString
            correctedStateWages = dt.Rows(0)("StateWagesCorrected").ToString
            correctedStateTax = dt.Rows(0)("StateTaxCorrected").ToString
            correctedLocalWages = dt.Rows(0)("LocalWagesCorrected").ToString
            correctedLocalTax = dt.Rows(0)("LocalTaxCorrected").ToString

            Dim sqlParameters2(8) As SQLiteParameter
            sqlParameters2(0) = New SQLiteParameter("@StateWages", reportedStateWages)
            sqlParameters2(1) = New SQLiteParameter("@StateTax", reportedStateTax)
            sqlParameters2(2) = New SQLiteParameter("@LocalWages", reportedLocalWages)
            sqlParameters2(3) = New SQLiteParameter("@LocalTax", reportedLocalTax)
            sqlParameters2(4) = New SQLiteParameter("@StateWagesCorrect", correctedStateWages)
            sqlParameters2(5) = New SQLiteParameter("@StateTaxCorrect", correctedStateTax)
            sqlParameters2(6) = New SQLiteParameter("@LocalWagesCorrect", correctedLocalWages)
            sqlParameters2(7) = New SQLiteParameter("@LocalTaxCorrect", correctedLocalTax)

            ' Writes the eight totals back, bound as strings, before the final select. That select
            ' reuses the first parameter array.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateInitalTotalStateCorrected, sqlParameters2)
            ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetW3CTaxStatesByFiler, sqlParameters)
            DtTaxStates = ds.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, , "W-3C")

        End Try
        Return DtTaxStates
    End Function

    ''' <summary>
    ''' Saves the bound properties to the form row identified by Id and the parent filer, then
    ''' reloads the tax data. The dictionary comes back empty both on success and when no row
    ''' matched; only a thrown exception adds an entry.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errDic = New Dictionary(Of String, String)

        Try

            ' Of the Reported/Correct amount pairs, only the third-party tax pair is bound. Edits
            ' to the other wage, tax, state and local amount properties are not saved by this
            ' call.
            Dim sqlParameters(22) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@IsSickPay", Me.IsSickPay)
            sqlParameters(1) = New SQLiteParameter("@YearCorrected", Me.YearCorrected)
            sqlParameters(2) = New SQLiteParameter("@EmployerContactPerson", Me.ContactPerson)
            sqlParameters(3) = New SQLiteParameter("@EmployerPhoneNum", Me.PhoneNum)
            sqlParameters(4) = New SQLiteParameter("@OfficeOnly", Me.OfficeOnly)
            sqlParameters(5) = New SQLiteParameter("@EmployerFaxNum", Me.FaxNum)
            sqlParameters(6) = New SQLiteParameter("@EmployerEmailAddress", Me.Email)
            sqlParameters(7) = New SQLiteParameter("@KindOfPayer", KindOfPayer)
            sqlParameters(8) = New SQLiteParameter("@KindOfEmployer", KindOfEmployer)
            sqlParameters(9) = New SQLiteParameter("@EinCorrected", Me.EinCorrect)
            sqlParameters(10) = New SQLiteParameter("@EinReported", Me.EinReported)
            sqlParameters(11) = New SQLiteParameter("@ThirdPartyTaxReported", Me.ThirdPartyTaxReported)
            sqlParameters(12) = New SQLiteParameter("@ThirdPartyTaxCorrect", Me.ThirdPartyTaxCorrect)
            sqlParameters(13) = New SQLiteParameter("@EstablishmentReported", Me.EstablishmentReported)
            sqlParameters(14) = New SQLiteParameter("@EstablishmentCorrected", Me.EstablishmentCorrect)
            sqlParameters(15) = New SQLiteParameter("@Explanation1", Me.Explanation1)
            sqlParameters(16) = New SQLiteParameter("@Explanation2", Me.Explanation2)
            sqlParameters(17) = New SQLiteParameter("@IsYes", Me.IsYes)
            sqlParameters(18) = New SQLiteParameter("@IsNo", Me.IsNo)
            sqlParameters(19) = New SQLiteParameter("@ReturnDate", Me.ReturnDate)
            sqlParameters(20) = New SQLiteParameter("@Id", Me.Id)
            ' @Id comes from the base class, and @FilerId from the recipient's parent filer. The
            ' reload below passes the same filer ID to RetrieveTaxData.
            sqlParameters(21) = New SQLiteParameter("@FilerId", Me.CurrRecipientVm.ParentFilerVm.Id)

            Dim rows As Integer
            rows = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateFormW3C, sqlParameters)

            ' rows is the affected-row count from UpdateFormW3C. Zero shows no message and skips
            ' the reload.
            If rows > 0 Then
                MsgBox(QueryBuilder.TaxformSaved, , "W-3C")
                ' The returned table is discarded; the call matters only because it refreshes
                ' DtTax. It reuses the flag and states saved by the last RetrieveTaxData, which
                ' are 0 and Nothing before any such call. YearCorrected is converted to Integer
                ' for the ByRef argument, so a non-numeric or empty value throws here, after the
                ' saved message has shown, and the error lands in the dictionary.
                Dim dt = RetrieveTaxData(CurrRecipientVm.ParentFilerVm.Id, _isNotEfiling, _lastStateCodeCorrect, _lastStateIdCorrect, _lastStateCodeReported, _lastStateIdReported, YearCorrected)

            End If
        Catch ex As Exception
            ' Only one exception can reach this point per call, so the dictionary holds at most
            ' one entry and the fixed key cannot collide.
            errDic.Add("Database Update Exception", ex.Message)
        End Try

        Return errDic

    End Function

    ''' <summary>
    ''' Sums the reported and corrected box 12 amounts from the CalculateBox12TempW3C rows and
    ''' writes both totals with UpdateTempW3CBox12. It is private and is called only from
    ''' RetrieveTaxData, after the create statement.
    ''' </summary>
    Private Sub CalculateTempBox12(ByRef filerId As Integer, ByRef correctStateCode As String, ByRef reportedStateCode As String, ByRef yearToCorrect As Integer)
        Try
            Dim dt As DataTable
            Dim sum1 As Decimal
            Dim sum2 As Decimal
            Dim sum3 As Decimal
            Dim sum4 As Decimal
            Dim sum5 As Decimal
            Dim sum6 As Decimal
            Dim sum7 As Decimal
            Dim sum8 As Decimal

            Dim sumOfReported As Decimal
            Dim sumOfCorrected As Decimal

            Dim sqlParameters(4) As SQLiteParameter
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@YearCorrected", yearToCorrect)
            sqlParameters(2) = New SQLiteParameter("@StateCodeCorrect", correctStateCode)
            sqlParameters(3) = New SQLiteParameter("@StateCodeReported", reportedStateCode)
            dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CalculateBox12TempW3C, sqlParameters).Tables(0)
            ' Convert.ToDecimal throws on DBNull, so one NULL amount in any row aborts the whole
            ' calculation and nothing is written. An empty result gives 0 for every sum, and those
            ' zeros are still written.
            sum1 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtA0")))
            sum2 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtB0")))
            sum3 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtC0")))
            sum4 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtD0")))
            sum5 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtA1")))
            sum6 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtB1")))
            sum7 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtC1")))
            sum8 = dt.AsEnumerable().Sum(Function(x) Convert.ToDecimal(x("AmtD1")))
            ' Columns ending in 0 form the reported total, and those ending in 1 form the
            ' corrected total. For example, one row with AmtA0=100, AmtB0=20, AmtC0=0, AmtD0=5
            ' gives sumOfReported = 125; a second row with AmtA0=10 and other zeros raises it to
            ' 135.
            sumOfReported = sum1 + sum2 + sum3 + sum4
            sumOfCorrected = sum5 + sum6 + sum7 + sum8

            Dim sqlParameters2(4) As SQLiteParameter
            sqlParameters2(0) = New SQLiteParameter("@Box12AmtReported", sumOfReported)
            sqlParameters2(1) = New SQLiteParameter("@Box12AmtCorrected", sumOfCorrected)
            ' Only the two totals are bound; this update receives no filer, year or state
            ' parameter.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateTempW3CBox12, sqlParameters2)
        Catch ex As Exception
            ' Errors end here with a message box and are not rethrown, so RetrieveTaxData
            ' continues to its select.
            MsgBox(ex.Message, , "W-3C")
        End Try

    End Sub

End Class
