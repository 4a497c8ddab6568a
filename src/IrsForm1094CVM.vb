Imports LanraNix.TaxSoftware.Enums
Imports System.Text
Imports System.Data.SqlClient
Imports LanraNix.Utilities

''' <summary>
''' View model for the 1094-C return. It loads filer, country, tax and 1095-C count data and
''' saves or deletes the return through stored procedures. Most results are shown to the user in
''' message boxes rather than returned.
''' </summary>
Public Class IrsForm1094CVM
    Inherits _BaseIrsFormVM

#Region "Private Variables"
    Private _CurrentRecipientVM As RecipientVM
    Private Property FormTableName As String
#End Region

#Region "Methods"

#Region "Properties"
    ''' <summary>
    ''' Month blocks are five parameters each, starting at index 23 + 5 × (month − 1). For
    ''' example, March (month 3) starts at 33 and December (month 12) at 78.
    ''' </summary>
    Public Sub New(CurrentRecipientVM As RecipientVM)
        ' The recipient goes to the base form view model. UpdateTaxData later reads
        ' CurrRecipientVm.ParentFilerVm.Id for @FilerId, so a parent filer must be reachable
        ' through that path before any save. If it is not, the save stops with an exception that
        ' lands in the returned error list.
        MyBase.New(CurrentRecipientVM)
        ' strSQL starts as an empty builder for each instance.
        strSQL = New StringBuilder

        ' Delete reads this table name.
        FormTableName = "IrsFormData1094C"
    End Sub
#End Region

    ''' <summary>
    ''' Get payer's info
    ''' </summary>
    ''' <param name="filerId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        ' On success, DtFiler and the returned value are the same DataTable object. Edits a caller
        ' makes to the returned rows are therefore visible through DtFiler too, and the next call
        ' clears them both.
        Try
            ' Clear empties the table currently held in DtFiler before it is replaced.
            ' Anything still bound to the old table sees no rows. If the query fails, DtFiler
            ' stays cleared, the error is shown and the function returns Nothing.
            DtFiler.Clear()
            Dim params(1) As SqlParameter
            ' @FilerId takes the current value of the ByRef argument. The method never assigns to
            ' filerId, so the caller's variable comes back unchanged.
            params(0) = New SqlParameter("@FilerId", filerId)

            ' The call uses the connection string held in DBConnString, runs GetFilerInfo as a
            ' stored procedure and reads only Tables(0) of the result. Any further result sets the
            ' procedure returns are ignored.
            Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", params)
            ' DtFiler is replaced by the first result table, not merged into it.
            DtFiler = ds.Tables(0)

            ' This returns the field itself rather than a copy, so holding the result and holding
            ' DtFiler amount to the same thing until the next load replaces the field.
            Return DtFiler
        Catch ex As Exception
            ' The message box is modal. After it closes, the function reaches End Function without
            ' a Return, so the caller gets Nothing and must check for it before touching Rows.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Name column of the first row found for the code. Any failure, including an
    ''' empty result where Rows(0) throws, returns the code unchanged, so the caller always gets
    ''' a displayable string. For example, a code with no matching row comes back as the same
    ''' code.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            Dim params(1) As SqlParameter
            ' CountryCode is passed exactly as received, with no trimming or case change in this
            ' method. A code with stray spaces is looked up as is and, when nothing matches, comes
            ' back with those spaces.
            params(0) = New SqlParameter("@CountryCode", CountryCode)

            Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetACACountryName", params)
            ' Only the Name column of the first row is read. Extra rows for the same code are
            ' ignored. A DBNull Name turns into an empty string through ToString rather than
            ' falling back to the code, because no exception is raised in that case.
            Dim CountyName As String = ds.Tables(0).Rows(0)("Name").ToString()

            Return CountyName
        Catch ex As Exception
            ' Errors are swallowed here without a message box, unlike RetrievePayerData and
            ' RetrieveTaxData. A failed connection therefore shows up only as raw codes where
            ' names were expected.
            Return CountryCode
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef FilerId As Integer) As DataTable
        ' The flow matches RetrievePayerData: clear the cached table, run the procedure, then
        ' replace the field with Tables(0). Here the call is Get1094CTaxDataByFiler.
        Try
            ' Same pattern as RetrievePayerData: the old DtTax is cleared first. After a
            ' failure the caller gets Nothing and DtTax stays empty.
            DtTax.Clear()
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@FilerId", FilerId)
            'Get Providers info
            Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "Get1094CTaxDataByFiler", params)
            ' DtTax becomes the first result table of Get1094CTaxDataByFiler.
            DtTax = ds.Tables(0)


            ' As in the payer loader, the returned object is the DtTax field itself. Changes made
            ' through either reference affect both.
            Return DtTax

        Catch ex As Exception
            ' After the message the function returns Nothing. Callers binding the result must
            ' handle that case, because DtTax has already been cleared.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, unlike the other loaders, so database errors reach the caller. The
    ''' first result table is returned as it comes from the procedure.
    ''' </summary>
    Public Function Get1095CTotalNumber(ByRef FilerId As Integer) As DataTable
        Dim params(1) As SqlParameter
        params(1) = New SqlParameter("@FilerID", FilerId)
        ' Exceptions from ExecuteDataset reach the caller directly. Reading Tables(0) also throws
        ' when the procedure produces no result set at all.
        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "Get1095CTotalNumber", params)

        ' The table is not cached in any field. Each call queries the database again and leaves
        ' DtFiler and DtTax untouched.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Update Form Data
    ''' </summary>
    ''' <remarks></remarks>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        ' A new dictionary is made on each call, so the single Add in the Catch block never
        ' meets an existing key.
        Dim ErrorList As New Dictionary(Of String, String)

        ' Parameter building, both procedure calls and the Id lookup all sit inside this Try. An
        ' exception from a property getter or from a missing CurrRecipientVm or ParentFilerVm is
        ' caught the same way as a database error and returned in ErrorList.
        Try
            ' Declared without a size. Each branch allocates its own array: 148 slots for update,
            ' 147 for create.
            Dim params As SqlParameter()
            Dim ConnString As String
            Dim commandType As CommandType
            ' ConnString and commandType get the same values in both branches. Only spName
            ' differs, choosing UpdateForm1094C or CreateForm1094C.
            Dim spName As String

            ' An Id of -1 means no record has been saved for this return, so it goes to the
            ' create branch. Any other value is passed as @Id to the update procedure.
            If Me.Id <> -1 Then ' Update Form Data
                ' The update list has 148 slots. Indices 1 to 146 match the create branch slot
                ' for slot, and index 147 carries @Id. A new field must go into both branches
                ' at the same index, or the two procedures get different argument sets.
                params = New SqlParameter(147) {}

                ' The filer id comes from CurrRecipientVm.ParentFilerVm, not from the Filerld
                ' property. Delete removes by Filerld, so save and delete act on the same
                ' filer only when those two hold the same value.
                params(1) = New SqlParameter("@FilerId", CurrRecipientVm.ParentFilerVm.Id)
                ' Indices 2 to 17 carry the provider header. Boolean properties go in as Boolean
                ' values, and the counts go in as whatever text the string properties hold, with
                ' no numeric check here. A string left as Nothing gives a SqlParameter whose Value
                ' is Nothing. ADO.NET then sends no value for it, and the procedure's default
                ' applies if it has one.
                params(2) = New SqlParameter("@ProviderName", ProviderName)
                params(3) = New SqlParameter("@ProviderEin", ProviderEin)
                params(4) = New SqlParameter("@ProviderStreet", ProviderStreet)
                params(5) = New SqlParameter("@ProviderCity", ProviderCity)
                params(6) = New SqlParameter("@ProviderState", ProviderState)
                params(7) = New SqlParameter("@ProviderPostal", ProviderPostal)
                params(8) = New SqlParameter("@ProviderContactName", ProviderContactName)
                params(9) = New SqlParameter("@ProviderPhone", ProviderPhone)
                params(10) = New SqlParameter("@TotalFormCount", TotalFormCount)
                params(11) = New SqlParameter("@IsAuthoritative", IsAuthoritative)
                params(12) = New SqlParameter("@TotalFormForALE", TotalFormForALE)
                ' IsMemberALEgroup is Nullable(Of Boolean). With no value it boxes to Nothing and
                ' behaves like an unset string parameter, so "not answered" reaches the procedure
                ' differently from an explicit False.
                params(13) = New SqlParameter("@IsMemberALEgroup", IsMemberALEgroup)
                params(14) = New SqlParameter("@IsQualifyingOffer", IsQualifyingOffer)
                params(15) = New SqlParameter("@IsSection4980h", IsSection4980h)
                params(16) = New SqlParameter("@Is98percent", Is98percent)
                params(17) = New SqlParameter("@ContactTitle", ContactTitle)

                ' Indices 18 to 22 hold the all-months row. Every month block after it keeps the
                ' same five-field order: essential offer, 4980H count, ALE member count,
                ' aggregated group, relief. A new month field must follow that order in each
                ' block, or every later index shifts.
                params(18) = New SqlParameter("@P3AllMonthsEssentialOffer", P3AllMonthsEssentitalOffer)
                params(19) = New SqlParameter("@P3AllMonthsSection4980hCount", P3AllMonthsSection4980hCount)
                params(20) = New SqlParameter("@P3AllMonthsALEmemberCount", P3AllMonthsALEmemberCount)
                params(21) = New SqlParameter("@P3AllMonthsAggregatedGroup", P3AllMonthsAggregatedGroup)
                params(22) = New SqlParameter("@P3AllMonthsSection4980hRelief", P3AllMonthsSection4980hRelief)

                ' January opens the twelve month blocks. Each block passes its string properties
                ' unchanged, so an empty entry goes to the procedure as an empty string and an
                ' unset one as Nothing.
                params(23) = New SqlParameter("@P3JanEssentialOffer", P3JanEssentitalOffer)
                params(24) = New SqlParameter("@P3JanSection4980hCount", P3JanSection4980hCount)
                params(25) = New SqlParameter("@P3JanALEmemberCount", P3JanALEmemberCount)
                params(26) = New SqlParameter("@P3JanAggregatedGroup", P3JanAggregatedGroup)
                params(27) = New SqlParameter("@P3JanSection4980hRelief", P3JanSection4980hRelief)

                params(28) = New SqlParameter("@P3FebEssentialOffer", P3FebEssentitalOffer)
                params(29) = New SqlParameter("@P3FebSection4980hCount", P3FebSection4980hCount)
                params(30) = New SqlParameter("@P3FebALEmemberCount", P3FebALEmemberCount)
                params(31) = New SqlParameter("@P3FebAggregatedGroup", P3FebAggregatedGroup)
                params(32) = New SqlParameter("@P3FebSection4980hRelief", P3FebSection4980hRelief)

                ' The trailing flags at 143 to 146 share the same indices in both branches.
                ' Only the update branch adds a slot after them.
                params(33) = New SqlParameter("@P3MarEssentialOffer", P3MarEssentitalOffer)
                params(34) = New SqlParameter("@P3MarSection4980hCount", P3MarSection4980hCount)
                params(35) = New SqlParameter("@P3MarALEmemberCount", P3MarALEmemberCount)
                params(36) = New SqlParameter("@P3MarAggregatedGroup", P3MarAggregatedGroup)
                params(37) = New SqlParameter("@P3MarSection4980hRelief", P3MarSection4980hRelief)

                ' April, June and July are written out in full in both the property and parameter
                ' names, unlike the three-letter months. A search by three-letter month
                ' abbreviation misses these three blocks.
                params(38) = New SqlParameter("@P3AprilEssentialOffer", P3AprilEssentitalOffer)
                params(39) = New SqlParameter("@P3AprilSection4980hCount", P3AprilSection4980hCount)
                params(40) = New SqlParameter("@P3AprilALEmemberCount", P3AprilALEmemberCount)
                params(41) = New SqlParameter("@P3AprilAggregatedGroup", P3AprilAggregatedGroup)
                params(42) = New SqlParameter("@P3AprilSection4980hRelief", P3AprilSection4980hRelief)

                params(43) = New SqlParameter("@P3MayEssentialOffer", P3MayEssentitalOffer)
                params(44) = New SqlParameter("@P3MaySection4980hCount", P3MaySection4980hCount)
                params(45) = New SqlParameter("@P3MayALEmemberCount", P3MayALEmemberCount)
                params(46) = New SqlParameter("@P3MayAggregatedGroup", P3MayAggregatedGroup)
                params(47) = New SqlParameter("@P3MaySection4980hRelief", P3MaySection4980hRelief)

                params(48) = New SqlParameter("@P3JuneEssentialOffer", P3JuneEssentitalOffer)
                params(49) = New SqlParameter("@P3JuneSection4980hCount", P3JuneSection4980hCount)
                params(50) = New SqlParameter("@P3JuneALEmemberCount", P3JuneALEmemberCount)
                params(51) = New SqlParameter("@P3JuneAggregatedGroup", P3JuneAggregatedGroup)
                params(52) = New SqlParameter("@P3JuneSection4980hRelief", P3JuneSection4980hRelief)

                params(53) = New SqlParameter("@P3JulyEssentialOffer", P3JulyEssentitalOffer)
                params(54) = New SqlParameter("@P3JulySection4980hCount", P3JulySection4980hCount)
                params(55) = New SqlParameter("@P3JulyALEmemberCount", P3JulyALEmemberCount)
                params(56) = New SqlParameter("@P3JulyAggregatedGroup", P3JulyAggregatedGroup)
                params(57) = New SqlParameter("@P3JulySection4980hRelief", P3JulySection4980hRelief)

                params(58) = New SqlParameter("@P3AugEssentialOffer", P3AugEssentitalOffer)
                params(59) = New SqlParameter("@P3AugSection4980hCount", P3AugSection4980hCount)
                params(60) = New SqlParameter("@P3AugALEmemberCount", P3AugALEmemberCount)
                params(61) = New SqlParameter("@P3AugAggregatedGroup", P3AugAggregatedGroup)
                params(62) = New SqlParameter("@P3AugSection4980hRelief", P3AugSection4980hRelief)

                params(63) = New SqlParameter("@P3SepEssentialOffer", P3SepEssentitalOffer)
                params(64) = New SqlParameter("@P3SepSection4980hCount", P3SepSection4980hCount)
                params(65) = New SqlParameter("@P3SepALEmemberCount", P3SepALEmemberCount)
                params(66) = New SqlParameter("@P3SepAggregatedGroup", P3SepAggregatedGroup)
                params(67) = New SqlParameter("@P3SepSection4980hRelief", P3SepSection4980hRelief)

                ' The P3Otc properties feed the @P3Oct parameters. Searching for "Oct" will
                ' not find the properties behind them.
                params(68) = New SqlParameter("@P3OctEssentialOffer", P3OtcEssentitalOffer)
                params(69) = New SqlParameter("@P3OctSection4980hCount", P3OtcSection4980hCount)
                params(70) = New SqlParameter("@P3OctALEmemberCount", P3OtcALEmemberCount)
                params(71) = New SqlParameter("@P3OctAggregatedGroup", P3OtcAggregatedGroup)
                params(72) = New SqlParameter("@P3OctSection4980hRelief", P3OtcSection4980hRelief)

                params(73) = New SqlParameter("@P3NovEssentialOffer", P3NovEssentitalOffer)
                params(74) = New SqlParameter("@P3NovSection4980hCount", P3NovSection4980hCount)
                params(75) = New SqlParameter("@P3NovALEmemberCount", P3NovALEmemberCount)
                params(76) = New SqlParameter("@P3NovAggregatedGroup", P3NovAggregatedGroup)
                params(77) = New SqlParameter("@P3NovSection4980hRelief", P3NovSection4980hRelief)

                params(78) = New SqlParameter("@P3DecEssentialOffer", P3DecEssentitalOffer)
                params(79) = New SqlParameter("@P3DecSection4980hCount", P3DecSection4980hCount)
                params(80) = New SqlParameter("@P3DecALEmemberCount", P3DecALEmemberCount)
                params(81) = New SqlParameter("@P3DecAggregatedGroup", P3DecAggregatedGroup)
                params(82) = New SqlParameter("@P3DecSection4980hRelief", P3DecSection4980hRelief)

                params(83) = New SqlParameter("@P4L36Name", Name36)
                params(84) = New SqlParameter("@P4L37Name", Name37)
                params(85) = New SqlParameter("@P4L38Name", Name38)
                params(86) = New SqlParameter("@P4L39Name", Name39)
                params(87) = New SqlParameter("@P4L40Name", Name40)
                params(88) = New SqlParameter("@P4L41Name", Name41)
                params(89) = New SqlParameter("@P4L42Name", Name42)
                params(90) = New SqlParameter("@P4L43Name", Name43)
                params(91) = New SqlParameter("@P4L44Name", Name44)
                params(92) = New SqlParameter("@P4L45Name", Name45)
                params(93) = New SqlParameter("@P4L46Name", Name46)
                params(94) = New SqlParameter("@P4L47Name", Name47)
                params(95) = New SqlParameter("@P4L48Name", Name48)
                params(96) = New SqlParameter("@P4L49Name", Name49)
                params(97) = New SqlParameter("@P4L50Name", Name50)
                params(98) = New SqlParameter("@P4L51Name", Name51)
                params(99) = New SqlParameter("@P4L52Name", Name52)
                params(100) = New SqlParameter("@P4L53Name", Name53)
                params(101) = New SqlParameter("@P4L54Name", Name54)
                params(102) = New SqlParameter("@P4L55Name", Name55)
                params(103) = New SqlParameter("@P4L56Name", Name56)
                params(104) = New SqlParameter("@P4L57Name", Name57)
                params(105) = New SqlParameter("@P4L58Name", Name58)
                params(106) = New SqlParameter("@P4L59Name", Name59)
                params(107) = New SqlParameter("@P4L60Name", Name60)
                params(108) = New SqlParameter("@P4L61Name", Name61)
                params(109) = New SqlParameter("@P4L62Name", Name62)
                params(110) = New SqlParameter("@P4L63Name", Name63)
                params(111) = New SqlParameter("@P4L64Name", Name64)
                params(112) = New SqlParameter("@P4L65Name", Name65)
                params(113) = New SqlParameter("@P4L36EIN", EIN36)
                params(114) = New SqlParameter("@P4L37EIN", EIN37)
                params(115) = New SqlParameter("@P4L38EIN", EIN38)
                params(116) = New SqlParameter("@P4L39EIN", EIN39)
                params(117) = New SqlParameter("@P4L40EIN", EIN40)
                params(118) = New SqlParameter("@P4L41EIN", EIN41)
                params(119) = New SqlParameter("@P4L42EIN", EIN42)
                params(120) = New SqlParameter("@P4L43EIN", EIN43)
                params(121) = New SqlParameter("@P4L44EIN", EIN44)
                params(122) = New SqlParameter("@P4L45EIN", EIN45)
                params(123) = New SqlParameter("@P4L46EIN", EIN46)
                params(124) = New SqlParameter("@P4L47EIN", EIN47)
                params(125) = New SqlParameter("@P4L48EIN", EIN48)
                params(126) = New SqlParameter("@P4L49EIN", EIN49)
                params(127) = New SqlParameter("@P4L50EIN", EIN50)
                params(128) = New SqlParameter("@P4L51EIN", EIN51)
                params(129) = New SqlParameter("@P4L52EIN", EIN52)
                params(130) = New SqlParameter("@P4L53EIN", EIN53)
                params(131) = New SqlParameter("@P4L54EIN", EIN54)
                params(132) = New SqlParameter("@P4L55EIN", EIN55)
                params(133) = New SqlParameter("@P4L56EIN", EIN56)
                params(134) = New SqlParameter("@P4L57EIN", EIN57)
                params(135) = New SqlParameter("@P4L58EIN", EIN58)
                params(136) = New SqlParameter("@P4L59EIN", EIN59)
                params(137) = New SqlParameter("@P4L60EIN", EIN60)
                params(138) = New SqlParameter("@P4L61EIN", EIN61)
                params(139) = New SqlParameter("@P4L62EIN", EIN62)
                params(140) = New SqlParameter("@P4L63EIN", EIN63)
                params(141) = New SqlParameter("@P4L64EIN", EIN64)
                params(142) = New SqlParameter("@P4L65EIN", EIN65)

                ' These four flags sit after the Part 4 EINs in both lists. Inserting a field
                ' before them shifts 143 to 146, and in this branch @Id as well, and the create
                ' branch must shift the same way.
                params(143) = New SqlParameter("@IsCorrected", IsCorrected)
                params(144) = New SqlParameter("@FILING", FILING)
                params(145) = New SqlParameter("@IsReserved", IsReserved)
                params(146) = New SqlParameter("@ProviderReserved", ProviderReserved)
                ' @Id is the last slot and exists only in the update list. It picks the row
                ' that UpdateForm1094C changes.
                params(147) = New SqlParameter("@Id", Id)

                ' This is the same DBConnString the loaders use, so saving and loading always
                ' address the same database.
                ConnString = DBConnString
                commandType = CommandType.StoredProcedure
                spName = "UpdateForm1094C"
                ' The confirmation appears only when the procedure reports at least one
                ' affected row. With zero, the user sees nothing and the method still returns
                ' an empty error list.
                If DBUtils.ExecuteNonQuery(ConnString, commandType, spName, params) > 0 Then
                    ' The modal message blocks until it is dismissed. The empty error list is
                    ' returned only after the user closes it.
                    MsgBox("Tax form saved.", , "1094-C")
                End If
            Else
                ' The create list has 147 slots: the update layout without @Id. Keep indices 1
                ' to 146 identical to the update branch.
                params = New SqlParameter(146) {}
                '' Create Form Data
                params(1) = New SqlParameter("@FilerId", CurrRecipientVm.ParentFilerVm.Id)
                ' Create sends the same provider fields at the same indices as the update branch.
                ' It has no @Id slot because the row does not exist yet, and its Id is read back
                ' after the insert.
                params(2) = New SqlParameter("@ProviderName", ProviderName)
                params(3) = New SqlParameter("@ProviderEin", ProviderEin)
                params(4) = New SqlParameter("@ProviderStreet", ProviderStreet)
                params(5) = New SqlParameter("@ProviderCity", ProviderCity)
                params(6) = New SqlParameter("@ProviderState", ProviderState)
                params(7) = New SqlParameter("@ProviderPostal", ProviderPostal)
                params(8) = New SqlParameter("@ProviderContactName", ProviderContactName)
                params(9) = New SqlParameter("@ProviderPhone", ProviderPhone)
                params(10) = New SqlParameter("@TotalFormCount", TotalFormCount)
                params(11) = New SqlParameter("@IsAuthoritative", IsAuthoritative)
                params(12) = New SqlParameter("@TotalFormForALE", TotalFormForALE)
                params(13) = New SqlParameter("@IsMemberALEgroup", IsMemberALEgroup)
                params(14) = New SqlParameter("@IsQualifyingOffer", IsQualifyingOffer)
                params(15) = New SqlParameter("@IsSection4980h", IsSection4980h)
                params(16) = New SqlParameter("@Is98percent", Is98percent)
                params(17) = New SqlParameter("@ContactTitle", ContactTitle)

                ' The all-months row has mixed types: a Nullable Boolean offer flag, string
                ' counts and Boolean group and relief flags. Each single-month row below is
                ' all strings, so the two do not convert the same way.
                params(18) = New SqlParameter("@P3AllMonthsEssentialOffer", P3AllMonthsEssentitalOffer)
                params(19) = New SqlParameter("@P3AllMonthsSection4980hCount", P3AllMonthsSection4980hCount)
                params(20) = New SqlParameter("@P3AllMonthsALEmemberCount", P3AllMonthsALEmemberCount)
                ' The all-months aggregated-group and relief values are plain Booleans. An
                ' unchecked value therefore goes in as False, never as a missing value, unlike
                ' @P3AllMonthsEssentialOffer.
                params(21) = New SqlParameter("@P3AllMonthsAggregatedGroup", P3AllMonthsAggregatedGroup)
                params(22) = New SqlParameter("@P3AllMonthsSection4980hRelief", P3AllMonthsSection4980hRelief)

                ' The month blocks here mirror the update branch field for field. A change to one
                ' month's parameters must be made in both places at the same index.
                params(23) = New SqlParameter("@P3JanEssentialOffer", P3JanEssentitalOffer)
                params(24) = New SqlParameter("@P3JanSection4980hCount", P3JanSection4980hCount)
                params(25) = New SqlParameter("@P3JanALEmemberCount", P3JanALEmemberCount)
                params(26) = New SqlParameter("@P3JanAggregatedGroup", P3JanAggregatedGroup)
                params(27) = New SqlParameter("@P3JanSection4980hRelief", P3JanSection4980hRelief)

                params(28) = New SqlParameter("@P3FebEssentialOffer", P3FebEssentitalOffer)
                params(29) = New SqlParameter("@P3FebSection4980hCount", P3FebSection4980hCount)
                params(30) = New SqlParameter("@P3FebALEmemberCount", P3FebALEmemberCount)
                params(31) = New SqlParameter("@P3FebAggregatedGroup", P3FebAggregatedGroup)
                params(32) = New SqlParameter("@P3FebSection4980hRelief", P3FebSection4980hRelief)

                params(33) = New SqlParameter("@P3MarEssentialOffer", P3MarEssentitalOffer)
                params(34) = New SqlParameter("@P3MarSection4980hCount", P3MarSection4980hCount)
                params(35) = New SqlParameter("@P3MarALEmemberCount", P3MarALEmemberCount)
                params(36) = New SqlParameter("@P3MarAggregatedGroup", P3MarAggregatedGroup)
                params(37) = New SqlParameter("@P3MarSection4980hRelief", P3MarSection4980hRelief)

                params(38) = New SqlParameter("@P3AprilEssentialOffer", P3AprilEssentitalOffer)
                params(39) = New SqlParameter("@P3AprilSection4980hCount", P3AprilSection4980hCount)
                params(40) = New SqlParameter("@P3AprilALEmemberCount", P3AprilALEmemberCount)
                params(41) = New SqlParameter("@P3AprilAggregatedGroup", P3AprilAggregatedGroup)
                params(42) = New SqlParameter("@P3AprilSection4980hRelief", P3AprilSection4980hRelief)

                params(43) = New SqlParameter("@P3MayEssentialOffer", P3MayEssentitalOffer)
                params(44) = New SqlParameter("@P3MaySection4980hCount", P3MaySection4980hCount)
                params(45) = New SqlParameter("@P3MayALEmemberCount", P3MayALEmemberCount)
                params(46) = New SqlParameter("@P3MayAggregatedGroup", P3MayAggregatedGroup)
                params(47) = New SqlParameter("@P3MaySection4980hRelief", P3MaySection4980hRelief)

                params(48) = New SqlParameter("@P3JuneEssentialOffer", P3JuneEssentitalOffer)
                params(49) = New SqlParameter("@P3JuneSection4980hCount", P3JuneSection4980hCount)
                params(50) = New SqlParameter("@P3JuneALEmemberCount", P3JuneALEmemberCount)
                params(51) = New SqlParameter("@P3JuneAggregatedGroup", P3JuneAggregatedGroup)
                params(52) = New SqlParameter("@P3JuneSection4980hRelief", P3JuneSection4980hRelief)

                params(53) = New SqlParameter("@P3JulyEssentialOffer", P3JulyEssentitalOffer)
                params(54) = New SqlParameter("@P3JulySection4980hCount", P3JulySection4980hCount)
                params(55) = New SqlParameter("@P3JulyALEmemberCount", P3JulyALEmemberCount)
                params(56) = New SqlParameter("@P3JulyAggregatedGroup", P3JulyAggregatedGroup)
                params(57) = New SqlParameter("@P3JulySection4980hRelief", P3JulySection4980hRelief)

                params(58) = New SqlParameter("@P3AugEssentialOffer", P3AugEssentitalOffer)
                params(59) = New SqlParameter("@P3AugSection4980hCount", P3AugSection4980hCount)
                params(60) = New SqlParameter("@P3AugALEmemberCount", P3AugALEmemberCount)
                params(61) = New SqlParameter("@P3AugAggregatedGroup", P3AugAggregatedGroup)
                params(62) = New SqlParameter("@P3AugSection4980hRelief", P3AugSection4980hRelief)

                params(63) = New SqlParameter("@P3SepEssentialOffer", P3SepEssentitalOffer)
                params(64) = New SqlParameter("@P3SepSection4980hCount", P3SepSection4980hCount)
                params(65) = New SqlParameter("@P3SepALEmemberCount", P3SepALEmemberCount)
                params(66) = New SqlParameter("@P3SepAggregatedGroup", P3SepAggregatedGroup)
                params(67) = New SqlParameter("@P3SepSection4980hRelief", P3SepSection4980hRelief)

                ' Same P3Otc-to-@P3Oct mapping as in the update branch.
                params(68) = New SqlParameter("@P3OctEssentialOffer", P3OtcEssentitalOffer)
                ' These five still fill indices 68 to 72, the tenth month block: 23 + 5 × 9 = 68.
                params(69) = New SqlParameter("@P3OctSection4980hCount", P3OtcSection4980hCount)
                params(70) = New SqlParameter("@P3OctALEmemberCount", P3OtcALEmemberCount)
                params(71) = New SqlParameter("@P3OctAggregatedGroup", P3OtcAggregatedGroup)
                params(72) = New SqlParameter("@P3OctSection4980hRelief", P3OtcSection4980hRelief)

                params(73) = New SqlParameter("@P3NovEssentialOffer", P3NovEssentitalOffer)
                params(74) = New SqlParameter("@P3NovSection4980hCount", P3NovSection4980hCount)
                params(75) = New SqlParameter("@P3NovALEmemberCount", P3NovALEmemberCount)
                params(76) = New SqlParameter("@P3NovAggregatedGroup", P3NovAggregatedGroup)
                params(77) = New SqlParameter("@P3NovSection4980hRelief", P3NovSection4980hRelief)

                params(78) = New SqlParameter("@P3DecEssentialOffer", P3DecEssentitalOffer)
                params(79) = New SqlParameter("@P3DecSection4980hCount", P3DecSection4980hCount)
                params(80) = New SqlParameter("@P3DecALEmemberCount", P3DecALEmemberCount)
                params(81) = New SqlParameter("@P3DecAggregatedGroup", P3DecAggregatedGroup)
                params(82) = New SqlParameter("@P3DecSection4980hRelief", P3DecSection4980hRelief)

                ' The same index rules as the update branch apply here: name at N + 47 and EIN at
                ' N + 77 for Part 4 line N.
                params(83) = New SqlParameter("@P4L36Name", Name36)
                params(84) = New SqlParameter("@P4L37Name", Name37)
                params(85) = New SqlParameter("@P4L38Name", Name38)
                params(86) = New SqlParameter("@P4L39Name", Name39)
                params(87) = New SqlParameter("@P4L40Name", Name40)
                params(88) = New SqlParameter("@P4L41Name", Name41)
                params(89) = New SqlParameter("@P4L42Name", Name42)
                params(90) = New SqlParameter("@P4L43Name", Name43)
                params(91) = New SqlParameter("@P4L44Name", Name44)
                params(92) = New SqlParameter("@P4L45Name", Name45)
                params(93) = New SqlParameter("@P4L46Name", Name46)
                params(94) = New SqlParameter("@P4L47Name", Name47)
                params(95) = New SqlParameter("@P4L48Name", Name48)
                params(96) = New SqlParameter("@P4L49Name", Name49)
                params(97) = New SqlParameter("@P4L50Name", Name50)
                params(98) = New SqlParameter("@P4L51Name", Name51)
                params(99) = New SqlParameter("@P4L52Name", Name52)
                params(100) = New SqlParameter("@P4L53Name", Name53)
                params(101) = New SqlParameter("@P4L54Name", Name54)
                params(102) = New SqlParameter("@P4L55Name", Name55)
                params(103) = New SqlParameter("@P4L56Name", Name56)
                params(104) = New SqlParameter("@P4L57Name", Name57)
                params(105) = New SqlParameter("@P4L58Name", Name58)
                params(106) = New SqlParameter("@P4L59Name", Name59)
                params(107) = New SqlParameter("@P4L60Name", Name60)
                params(108) = New SqlParameter("@P4L61Name", Name61)
                params(109) = New SqlParameter("@P4L62Name", Name62)
                params(110) = New SqlParameter("@P4L63Name", Name63)
                params(111) = New SqlParameter("@P4L64Name", Name64)
                params(112) = New SqlParameter("@P4L65Name", Name65)
                params(113) = New SqlParameter("@P4L36EIN", EIN36)
                params(114) = New SqlParameter("@P4L37EIN", EIN37)
                params(115) = New SqlParameter("@P4L38EIN", EIN38)
                params(116) = New SqlParameter("@P4L39EIN", EIN39)
                params(117) = New SqlParameter("@P4L40EIN", EIN40)
                params(118) = New SqlParameter("@P4L41EIN", EIN41)
                params(119) = New SqlParameter("@P4L42EIN", EIN42)
                params(120) = New SqlParameter("@P4L43EIN", EIN43)
                params(121) = New SqlParameter("@P4L44EIN", EIN44)
                params(122) = New SqlParameter("@P4L45EIN", EIN45)
                params(123) = New SqlParameter("@P4L46EIN", EIN46)
                params(124) = New SqlParameter("@P4L47EIN", EIN47)
                params(125) = New SqlParameter("@P4L48EIN", EIN48)
                params(126) = New SqlParameter("@P4L49EIN", EIN49)
                params(127) = New SqlParameter("@P4L50EIN", EIN50)
                params(128) = New SqlParameter("@P4L51EIN", EIN51)
                params(129) = New SqlParameter("@P4L52EIN", EIN52)
                params(130) = New SqlParameter("@P4L53EIN", EIN53)
                params(131) = New SqlParameter("@P4L54EIN", EIN54)
                params(132) = New SqlParameter("@P4L55EIN", EIN55)
                params(133) = New SqlParameter("@P4L56EIN", EIN56)
                params(134) = New SqlParameter("@P4L57EIN", EIN57)
                params(135) = New SqlParameter("@P4L58EIN", EIN58)
                params(136) = New SqlParameter("@P4L59EIN", EIN59)
                params(137) = New SqlParameter("@P4L60EIN", EIN60)
                params(138) = New SqlParameter("@P4L61EIN", EIN61)
                params(139) = New SqlParameter("@P4L62EIN", EIN62)
                params(140) = New SqlParameter("@P4L63EIN", EIN63)
                params(141) = New SqlParameter("@P4L64EIN", EIN64)
                params(142) = New SqlParameter("@P4L65EIN", EIN65)

                ' The create list ends at index 146. The update list's extra slot 147 for @Id is
                ' the only difference in layout between the two arrays.
                params(143) = New SqlParameter("@IsCorrected", IsCorrected)
                params(144) = New SqlParameter("@FILING", FILING)
                params(145) = New SqlParameter("@IsReserved", IsReserved)
                params(146) = New SqlParameter("@ProviderReserved", ProviderReserved)

                ConnString = DBConnString
                commandType = CommandType.StoredProcedure
                ' Only when this procedure reports at least one affected row does the method go on
                ' to read back an Id.
                spName = "CreateForm1094C"
                ' Same rule as the update branch: the message shows only when more than zero
                ' rows are affected.
                If DBUtils.ExecuteNonQuery(ConnString, commandType, spName, params) > 0 Then
                    ' Setting Me.Id away from -1 is what sends the next UpdateTaxData call down
                    ' the update branch with @Id. The lookup runs as plain text against the table
                    ' named by FormTableName and takes cell (0, 0). If this line throws, the row
                    ' is already inserted but Me.Id stays -1 and ErrorList gets the message, so
                    ' the next save takes the create branch again.
                    Me.Id = CInt(DBUtils.ExecuteDataset(ConnString, CommandType.Text, "SELECT MAX(Id) FROM " & FormTableName).Tables(0).Rows(0)(0))
                    ' The confirmation appears after Me.Id is assigned, so the view model already
                    ' holds the new Id while the dialog is open.
                    MsgBox("Tax form saved.", , "1094-C")
                End If
            End If
        Catch ex As Exception
            ' Every failure collapses into one entry keyed "Database Update Exception",
            ' holding the exception message. An empty dictionary means no exception was
            ' thrown; it is also what comes back when no row was affected.
            ErrorList.Add("Database Update Exception", ex.Message)
        End Try
        Return ErrorList
    End Function
#End Region
    ''' <summary>
    ''' Deletes by filer and table name, not by Id. The procedure receives FormTableName and
    ''' Filerld, so it decides which rows go for that filer.
    ''' </summary>
    Public Overrides Function Delete() As String
        ' On success, or when no row is affected, the function reaches End Function without a
        ' Return and yields Nothing. Only a caught exception produces a string, its message, so
        ' callers can test the result for Nothing.
        Try
            Dim params(2) As SqlParameter
            ' FormTableName is set in the constructor. It is what tells the shared
            ' DeleteFormByFiler procedure which form table to act on.
            params(0) = New SqlParameter("@FormTable", FormTableName)
            ' Filerld is a String property, so this parameter carries text. The save path instead
            ' passes the parent filer's Id, as noted on the property.
            params(1) = New SqlParameter("@FilerId", Filerld)

            Dim ConnString As String = DBConnString
            Dim commandType As CommandType = CommandType.StoredProcedure
            ' DeleteFormByFiler receives both the table name and the filer, so one procedure can
            ' serve different form tables chosen by FormTableName.
            Dim spName As String = "DeleteFormByFiler"

            ' The confirmation shows only when at least one row was affected. A filer with
            ' nothing saved gets no message.
            If DBUtils.ExecuteNonQuery(ConnString, commandType, spName, params) > 0 Then
                Dim myMsg1 As String
                myMsg1 = "Tax form deleted."
                ' This text goes to xMsgBox as its second argument, next to the message and the
                ' Info flag.
                Dim myButtons1 = "1094C"

                ' The dialog result is stored in StringUtil.RetVar rather than returned from
                ' this method.
                StringUtil.RetVar = MyMsg.xMsgBox(myMsg1, myButtons1, MyMsg.FlagType.Info)
            End If
        Catch ex As Exception
            ' Errors are shown to the user and returned, so callers can tell a failed delete
            ' from a successful one.
            MsgBox(ex.Message)
            ' A failed delete shows the message box and also returns the same text, so the caller
            ' gets a value it can check after the user has seen the error.
            Return ex.Message
        End Try
    End Function

#Region "Property 1094-C"
    Protected Property strSQL As StringBuilder

    Public Property TransId As String

    ''' <summary>
    ''' Delete selects rows by this value. Saving uses the parent filer's Id instead.
    ''' </summary>
    Public Property Filerld As String

    Public Property ProviderName As String

    ''' <summary>
    ''' UpdateTaxData sends ProviderPostal, not this property. A value held only here is not written
    ''' by either save procedure.
    ''' </summary>
    Public Property Postal As String

    ''' <summary>
    ''' Neither save procedure receives this property. GetCountry works from a code passed in, not
    ''' from this value.
    ''' </summary>
    Public Property Country As String

    Public Property ProviderEin As String

    Public Property ProviderStreet As String

    Public Property ProviderCity As String

    Public Property ProviderState As String

    Public Property ProviderPostal As String

    Public Property ProviderContactName As String

    Public Property ProviderPhone As String

    Public Property TotalFormCount As String

    ''' <summary>
    ''' A plain Boolean starts as False, so a new view model saves False for this flag unless the
    ''' form sets it. The same holds for the other non-nullable Boolean flags below.
    ''' </summary>
    Public Property IsAuthoritative As Boolean

    Public Property TotalFormForALE As String

    ''' <summary>
    ''' Nullable, so "not answered" is kept apart from False when it is passed to the
    ''' procedures.
    ''' </summary>
    Public Property IsMemberALEgroup As Nullable(Of Boolean)

    Public Property IsQualifyingOffer As Boolean

    Public Property IsSection4980h As Boolean

    Public Property Is98percent As Boolean

    Public Property ContactTitle As String

    ''' <summary>
    ''' Sent at index 143 in both save lists, the first of the four trailing fields.
    ''' </summary>
    Public Property IsCorrected As Boolean

    Public Property IsReserved As Boolean

    ''' <summary>
    ''' The only string among the four trailing fields, sent at index 144 between the Boolean flags.
    ''' </summary>
    Public Property FILING As String

    Public Property ProviderReserved As Boolean

    ''' <summary>
    ''' Nullable like IsMemberALEgroup. The matching single-month offer fields are plain
    ''' strings.
    ''' </summary>
    Public Property P3AllMonthsEssentitalOffer As Nullable(Of Boolean)

    Public Property P3AllMonthsSection4980hCount As String

    Public Property P3AllMonthsALEmemberCount As String

    Public Property P3AllMonthsAggregatedGroup As Boolean

    Public Property P3AllMonthsSection4980hRelief As Boolean

    ''' <summary>
    ''' The month fields are text. Each month's five properties feed one block, so January's five
    ''' land at indices 23 to 27.
    ''' </summary>
    Public Property P3JanEssentitalOffer As String

    Public Property P3JanSection4980hCount As String

    Public Property P3JanALEmemberCount As String

    Public Property P3JanAggregatedGroup As String

    Public Property P3JanSection4980hRelief As String

    Public Property P3FebEssentitalOffer As String

    Public Property P3FebSection4980hCount As String

    Public Property P3FebALEmemberCount As String

    Public Property P3FebAggregatedGroup As String

    Public Property P3FebSection4980hRelief As String

    Public Property P3MarEssentitalOffer As String

    Public Property P3MarSection4980hCount As String

    Public Property P3MarALEmemberCount As String

    Public Property P3MarAggregatedGroup As String

    Public Property P3MarSection4980hRelief As String

    Public Property P3AprilEssentitalOffer As String

    Public Property P3AprilSection4980hCount As String

    Public Property P3AprilALEmemberCount As String

    Public Property P3AprilAggregatedGroup As String

    Public Property P3AprilSection4980hRelief As String

    Public Property P3MayEssentitalOffer As String

    Public Property P3MaySection4980hCount As String

    Public Property P3MayALEmemberCount As String

    Public Property P3MayAggregatedGroup As String

    Public Property P3MaySection4980hRelief As String

    Public Property P3JuneEssentitalOffer As String

    Public Property P3JuneSection4980hCount As String

    Public Property P3JuneALEmemberCount As String

    Public Property P3JuneAggregatedGroup As String

    Public Property P3JuneSection4980hRelief As String

    Public Property P3JulyEssentitalOffer As String

    Public Property P3JulySection4980hCount As String

    Public Property P3JulyALEmemberCount As String

    Public Property P3JulyAggregatedGroup As String

    Public Property P3JulySection4980hRelief As String

    Public Property P3AugEssentitalOffer As String

    Public Property P3AugSection4980hCount As String

    Public Property P3AugALEmemberCount As String

    Public Property P3AugAggregatedGroup As String

    Public Property P3AugSection4980hRelief As String

    Public Property P3SepEssentitalOffer As String

    Public Property P3SepSection4980hCount As String

    Public Property P3SepALEmemberCount As String

    Public Property P3SepAggregatedGroup As String

    Public Property P3SepSection4980hRelief As String

    Public Property P3OtcEssentitalOffer As String

    Public Property P3OtcSection4980hCount As String

    Public Property P3OtcALEmemberCount As String

    Public Property P3OtcAggregatedGroup As String

    Public Property P3OtcSection4980hRelief As String

    Public Property P3NovEssentitalOffer As String

    Public Property P3NovSection4980hCount As String

    Public Property P3NovALEmemberCount As String

    Public Property P3NovAggregatedGroup As String

    Public Property P3NovSection4980hRelief As String

    ''' <summary>
    ''' December's five properties fill the last month block, indices 78 to 82, right before the
    ''' Part 4 names.
    ''' </summary>
    Public Property P3DecEssentitalOffer As String

    Public Property P3DecSection4980hCount As String

    Public Property P3DecALEmemberCount As String

    Public Property P3DecAggregatedGroup As String

    Public Property P3DecSection4980hRelief As String

    Public Property Name36 As String

    Public Property Name37 As String

    Public Property Name38 As String

    Public Property Name39 As String

    Public Property Name40 As String

    Public Property Name41 As String

    Public Property Name42 As String

    Public Property Name43 As String

    Public Property Name44 As String

    Public Property Name45 As String

    Public Property Name46 As String

    Public Property Name47 As String

    Public Property Name48 As String

    Public Property Name49 As String

    Public Property Name50 As String

    Public Property Name51 As String

    Public Property Name52 As String

    Public Property Name53 As String

    Public Property Name54 As String

    Public Property Name55 As String

    Public Property Name56 As String

    Public Property Name57 As String

    Public Property Name58 As String

    Public Property Name59 As String

    Public Property Name60 As String

    Public Property Name61 As String

    Public Property Name62 As String

    Public Property Name63 As String

    Public Property Name64 As String

    Public Property Name65 As String

    ''' <summary>
    ''' Kept as a string, so any hyphen or spacing the user enters passes unchanged to the
    ''' procedure.
    ''' </summary>
    Public Property EIN36 As String

    Public Property EIN37 As String

    Public Property EIN38 As String

    Public Property EIN39 As String

    Public Property EIN40 As String

    Public Property EIN41 As String

    Public Property EIN42 As String

    Public Property EIN43 As String

    Public Property EIN44 As String

    Public Property EIN45 As String

    Public Property EIN46 As String

    Public Property EIN47 As String

    Public Property EIN48 As String

    Public Property EIN49 As String

    Public Property EIN50 As String

    Public Property EIN51 As String

    Public Property EIN52 As String

    Public Property EIN53 As String

    Public Property EIN54 As String

    Public Property EIN55 As String

    Public Property EIN56 As String

    Public Property EIN57 As String

    Public Property EIN58 As String

    Public Property EIN59 As String

    Public Property EIN60 As String

    Public Property EIN61 As String

    Public Property EIN62 As String

    Public Property EIN63 As String

    Public Property EIN64 As String

    ''' <summary>
    ''' EIN65 fills the last Part 4 slot, index 142 in both save lists.
    ''' </summary>
    Public Property EIN65 As String

    Public Property CheckEssentialListNo As List(Of Boolean)

    Public Property CheckEssentialList As List(Of Boolean)

    Public Property CheckGroupList As List(Of Boolean)

    Public Property Section4980HList As List(Of String)

    Public Property TotalALEList As List(Of String)

    Public Property Section4980hReliefList As List(Of Boolean)

    Public Property ALENameList As List(Of String)

    Public Property ALEEINList As List(Of String)

#End Region


End Class
