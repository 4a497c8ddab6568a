' Holds the editable values of one 1095-C form for one recipient and moves them between the form
' and a SQLite database, using DbUtils to run the SQL text held in QueryBuilder. RetrieveTaxData
' loads a stored form and records the filer in CurrFilerId. UpdateTaxData later binds that filer
' id with every property and list to create or update the row. After a delete or a non-void save
' changes rows, UpdateTax1094C recounts the filer's 1095-C forms and updates or deletes the
' matching 1094-C record. The lookups share the DataTables DtFiler, DtTax and DtRecip, which are
' cleared and replaced on each call, so a table returned earlier can be emptied by a later call.
Imports System.Data.SQLite
Imports System.Text
Imports LanraNix.Utilities

''' <summary>
''' Uses members it does not declare here, such as DtFiler, DtTax, DtRecip and SoftwareTaxYear,
''' alongside the query keys held in its own properties.
''' </summary>
Public Class IrsForm1095Cvm
    Inherits BaseIrsFormVm

    Private _currentRecipientVm As RecipientVm

#Region "Constructor"

    ''' <summary>
    ''' Only forwards the recipient to the base constructor. RecipientId, TransId and CurrFilerId
    ''' are not set here, so callers must assign them before running any query method.
    ''' </summary>
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

#End Region

#Region "Property - Section"

    Protected Property StrSql As New StringBuilder

    Public Property RecipientId As Integer
    Public Property TransId As String
    Public Property CurrFilerId As Integer
    ''' <summary>
    ''' When True, a successful save shows no message and skips the 1094-C recount.
    ''' </summary>
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean

    Public Property CurrentAge As String

#Region "Coverage Properties"

    Public Property StartMonth As String

    ''' <summary>
    ''' UpdateTaxData saves this all-months value, but it takes the twelve monthly coverage values
    ''' from CoverageList, not from CoverageJan through CoverageDec.
    ''' </summary>
    Public Property CoverageAllMonths As String
    Public Property CoverageJan As String
    Public Property CoverageFeb As String
    Public Property CoverageMar As String
    Public Property CoverageApril As String
    Public Property CoverageMay As String
    Public Property CoverageJune As String
    Public Property CoverageJuly As String
    Public Property CoverageAug As String
    Public Property CoverageSep As String
    Public Property CoverageOct As String
    Public Property CoverageNov As String
    Public Property CoverageDec As String

    ''' <summary>
    ''' Part IV Cell 14
    ''' </summary>
    Public Property ContributionAllMonths As String
    ''' <summary>
    ''' Unlike coverage, the twelve contribution months are saved straight from these properties,
    ''' into parameter slots 16 to 27.
    ''' </summary>
    Public Property ContributionJan As String
    Public Property ContributionFeb As String
    Public Property ContributionMar As String
    Public Property ContributionApril As String
    Public Property ContributionMay As String
    Public Property ContributionJune As String
    Public Property ContributionJuly As String
    Public Property ContributionAug As String
    Public Property ContributionSep As String
    Public Property ContributionOct As String
    Public Property ContributionNov As String
    Public Property ContributionDec As String

    'Part IV Cell 15
    Public Property Section4980HAllMonths As String
    ''' <summary>
    ''' The 4980H months are saved from Section4980HList, so these monthly properties are not what
    ''' UpdateTaxData sends.
    ''' </summary>
    Public Property Section4980HJan As String
    Public Property Section4980HFeb As String
    Public Property Section4980HMar As String
    Public Property Section4980HApril As String
    Public Property Section4980HMay As String
    Public Property Section4980HJune As String
    Public Property Section4980HJuly As String
    Public Property Section4980HAug As String
    Public Property Section4980HSep As String
    Public Property Section4980HOct As String
    Public Property Section4980HNov As String
    Public Property Section4980HDec As String

    'Part V Cell16
    Public Property ZipCodeAllMonths As String
    Public Property ZipCodeJan As String
    Public Property ZipCodeFeb As String
    Public Property ZipCodeMar As String
    Public Property ZipCodeApr As String
    Public Property ZipCodeMay As String
    Public Property ZipCodeJune As String
    Public Property ZipCodeJuly As String
    Public Property ZipCodeAug As String
    Public Property ZipCodeSep As String
    Public Property ZipCodeOct As String
    Public Property ZipCodeNov As String
    Public Property ZipCodeDec As String


    'INCLUDE FIELD CELLS FROM 18 TO 30 
    Public Property L18FirstName As String
    Public Property L18Midname As String
    Public Property L18LastName As String
    Public Property L18Suffix As String

    ''' <summary>
    ''' Line 15 TIN
    ''' </summary>
    Public Property L18_TIN As String
    Public Property L18Dob As String

    '----18
    Public Property Is18AllMonths As Boolean
    Public Property Is18Jan As Boolean
    Public Property Is18Feb As Boolean
    Public Property Is18Mar As Boolean
    Public Property Is18April As Boolean
    Public Property Is18May As Boolean
    Public Property Is18June As Boolean
    Public Property Is18July As Boolean
    Public Property Is18Aug As Boolean
    Public Property Is18Sep As Boolean
    Public Property Is18Oct As Boolean
    Public Property Is18Nov As Boolean
    Public Property Is18Dec As Boolean

    Public Property L19FirstName As String
    Public Property L19Midname As String
    Public Property L19LastName As String
    Public Property L19Suffix As String

    ''' <summary>
    ''' line16 TIN
    ''' </summary>
    Public Property L19_TIN As String
    Public Property L19Dob As String

    '----19
    Public Property Is19AllMonths As Boolean
    Public Property Is19Jan As Boolean
    Public Property Is19Feb As Boolean
    Public Property Is19Mar As Boolean
    Public Property Is19April As Boolean
    Public Property Is19May As Boolean
    Public Property Is19June As Boolean
    Public Property Is19July As Boolean
    Public Property Is19Aug As Boolean
    Public Property Is19Sep As Boolean
    Public Property Is19Oct As Boolean
    Public Property Is19Nov As Boolean
    Public Property Is19Dec As Boolean

    Public Property L20FirstName As String
    Public Property L20_MI As String
    Public Property L20LastName As String
    Public Property L20Suffix As String

    ''' <summary>
    ''' line17 TIN
    ''' </summary>
    Public Property L20_TIN As String
    Public Property L20Dob As String

    '----20
    Public Property Is20AllMonths As Boolean
    Public Property Is20Jan As Boolean
    Public Property Is20Feb As Boolean
    Public Property Is20Mar As Boolean
    Public Property Is20April As Boolean
    Public Property Is20May As Boolean
    Public Property Is20June As Boolean
    Public Property Is20July As Boolean
    Public Property Is20Aug As Boolean
    Public Property Is20Sep As Boolean
    Public Property Is20Oct As Boolean
    Public Property Is20Nov As Boolean
    Public Property Is20Dec As Boolean

    Public Property L21_FirstName As String
    Public Property L21_MI As String
    Public Property L21_LastName As String
    Public Property L21_Suffix As String

    ''' <summary>
    ''' line18 TIN
    ''' </summary>
    Public Property L21_TIN As String
    Public Property L21_Dob As String

    '----21
    Public Property Is21AllMonths As Boolean
    Public Property Is21Jan As Boolean
    Public Property Is21Feb As Boolean
    Public Property Is21Mar As Boolean
    Public Property Is21April As Boolean
    Public Property Is21May As Boolean
    Public Property Is21June As Boolean
    Public Property Is21July As Boolean
    Public Property Is21Aug As Boolean
    Public Property Is21Sep As Boolean
    Public Property Is21Oct As Boolean
    Public Property Is21Nov As Boolean
    Public Property Is21Dec As Boolean

    Public Property L22_FirstName As String
    Public Property L22_MI As String
    Public Property L22_LastName As String
    Public Property L22_Suffix As String

    ''' <summary>
    ''' line19 TIN
    ''' </summary>
    Public Property L22_TIN As String
    Public Property L22_Dob As String

    '----22
    Public Property Is22AllMonths As Boolean
    Public Property Is22Jan As Boolean
    Public Property Is22Feb As Boolean
    Public Property Is22Mar As Boolean
    Public Property Is22April As Boolean
    Public Property Is22May As Boolean
    Public Property Is22June As Boolean
    Public Property Is22July As Boolean
    Public Property Is22Aug As Boolean
    Public Property Is22Sep As Boolean
    Public Property Is22Oct As Boolean
    Public Property Is22Nov As Boolean
    Public Property Is22Dec As Boolean


    Public Property L23_FirstName As String
    Public Property L23_MI As String
    Public Property L23_LastName As String
    Public Property L23_Suffix As String

    ''' <summary>
    ''' line20 TIN
    ''' </summary>
    Public Property L23_TIN As String
    Public Property L23_Dob As String

    '----23
    Public Property Is23AllMonths As Boolean
    Public Property Is23Jan As Boolean
    Public Property Is23Feb As Boolean
    Public Property Is23Mar As Boolean
    Public Property Is23April As Boolean
    Public Property Is23May As Boolean
    Public Property Is23June As Boolean
    Public Property Is23July As Boolean
    Public Property Is23Aug As Boolean
    Public Property Is23Sep As Boolean
    Public Property Is23Oct As Boolean
    Public Property Is23Nov As Boolean
    Public Property Is23Dec As Boolean


    Public Property L24_FirstName As String
    Public Property L24_MI As String
    Public Property L24_LastName As String
    Public Property L24_Suffix As String

    ''' <summary>
    ''' line21 TIN
    ''' </summary>
    Public Property L24_TIN As String
    Public Property L24_Dob As String

    '----24
    Public Property Is24AllMonths As Boolean
    Public Property Is24Jan As Boolean
    Public Property Is24Feb As Boolean
    Public Property Is24Mar As Boolean
    Public Property Is24April As Boolean
    Public Property Is24May As Boolean
    Public Property Is24June As Boolean
    Public Property Is24July As Boolean
    Public Property Is24Aug As Boolean
    Public Property Is24Sep As Boolean
    Public Property Is24Oct As Boolean
    Public Property Is24Nov As Boolean
    Public Property Is24Dec As Boolean


    Public Property L25_FirstName As String
    Public Property L25_MI As String
    Public Property L25_LastName As String
    Public Property L25_Suffix As String

    ''' <summary>
    ''' line22 TIN
    ''' </summary>
    Public Property L25_TIN As String
    Public Property L25_Dob As String

    '----25
    Public Property Is25AllMonths As Boolean
    Public Property Is25Jan As Boolean
    Public Property Is25Feb As Boolean
    Public Property Is25Mar As Boolean
    Public Property Is25April As Boolean
    Public Property Is25May As Boolean
    Public Property Is25June As Boolean
    Public Property Is25July As Boolean
    Public Property Is25Aug As Boolean
    Public Property Is25Sep As Boolean
    Public Property Is25Oct As Boolean
    Public Property Is25Nov As Boolean
    Public Property Is25Dec As Boolean


    Public Property L26_FirstName As String
    Public Property L26_MI As String
    Public Property L26_LastName As String
    Public Property L26_Suffix As String

    'line23TIN
    Public Property L26_TIN As String
    Public Property L26_Dob As String

    '----26
    Public Property Is26AllMonths As Boolean
    Public Property Is26Jan As Boolean
    Public Property Is26Feb As Boolean
    Public Property Is26Mar As Boolean
    Public Property Is26April As Boolean
    Public Property Is26May As Boolean
    Public Property Is26June As Boolean
    Public Property Is26July As Boolean
    Public Property Is26Aug As Boolean
    Public Property Is26Sep As Boolean
    Public Property Is26Oct As Boolean
    Public Property Is26Nov As Boolean
    Public Property Is26Dec As Boolean

    Public Property L27_FirstName As String
    Public Property L27_MI As String
    Public Property L27_LastName As String
    Public Property L27_Suffix As String

    'line24 TIN
    Public Property L27_TIN As String
    Public Property L27_Dob As String

    '----27
    Public Property Is27AllMonths As Boolean
    Public Property Is27Jan As Boolean
    Public Property Is27Feb As Boolean
    Public Property Is27Mar As Boolean
    Public Property Is27April As Boolean
    Public Property Is27May As Boolean
    Public Property Is27June As Boolean
    Public Property Is27July As Boolean
    Public Property Is27Aug As Boolean
    Public Property Is27Sep As Boolean
    Public Property Is27Oct As Boolean
    Public Property Is27Nov As Boolean
    Public Property Is27Dec As Boolean

    Public Property L28_FirstName As String
    Public Property L28_MI As String
    Public Property L28_LastName As String
    Public Property L28_Suffix As String

    'line25 TIN
    Public Property L28_TIN As String
    Public Property L28_Dob As String

    '----28
    Public Property Is28AllMonths As Boolean
    Public Property Is28Jan As Boolean
    Public Property Is28Feb As Boolean
    Public Property Is28Mar As Boolean
    Public Property Is28April As Boolean
    Public Property Is28May As Boolean
    Public Property Is28June As Boolean
    Public Property Is28July As Boolean
    Public Property Is28Aug As Boolean
    Public Property Is28Sep As Boolean
    Public Property Is28Oct As Boolean
    Public Property Is28Nov As Boolean
    Public Property Is28Dec As Boolean


    Public Property L29_FirstName As String
    Public Property L29_MI As String
    Public Property L29_LastName As String
    Public Property L29_Suffix As String

    'line26 TIN
    Public Property L29_TIN As String
    Public Property L29_Dob As String

    '----29
    Public Property Is29AllMonths As Boolean
    Public Property Is29Jan As Boolean
    Public Property Is29Feb As Boolean
    Public Property Is29Mar As Boolean
    Public Property Is29April As Boolean
    Public Property Is29May As Boolean
    Public Property Is29June As Boolean
    Public Property Is29July As Boolean
    Public Property Is29Aug As Boolean
    Public Property Is29Sep As Boolean
    Public Property Is29Oct As Boolean
    Public Property Is29Nov As Boolean
    Public Property Is29Dec As Boolean


    Public Property L30FirstName As String
    Public Property L30Midname As String
    Public Property L30LastName As String
    Public Property L30Suffix As String

    ''' <summary>
    ''' Line27 TIN
    ''' </summary>
    Public Property L30Tin As String

    Public Property L30Dob As String

    '----30
    Public Property Is30AllMonths As Boolean
    Public Property Is30Jan As Boolean
    Public Property Is30Feb As Boolean
    Public Property Is30Mar As Boolean
    Public Property Is30April As Boolean
    Public Property Is30May As Boolean
    Public Property Is30June As Boolean
    Public Property Is30July As Boolean
    Public Property Is30Aug As Boolean
    Public Property Is30Sep As Boolean
    Public Property Is30Oct As Boolean
    Public Property Is30Nov As Boolean
    Public Property Is30Dec As Boolean

    Public Property IsCoverage As Boolean

    ''' <summary>
    ''' The save loops use a fixed 0 To 12 and never read this value, so changing it alone does not
    ''' change how many people are saved.
    ''' </summary>
    Public Property NumberOfCoveredIndividuals As Integer = 13


    ''' <summary>
    ''' Must hold at least 12 items, with January at index 0. A shorter list, or Nothing, makes
    ''' UpdateTaxData fail and report the error in its dictionary instead of saving.
    ''' </summary>
    Public Property CoverageList As List(Of String)
    Public Property ContributionList As List(Of String)
    ''' <summary>
    ''' Same rule as CoverageList: at least 12 items, January first, read by index 0 to 11 during
    ''' the save.
    ''' </summary>
    Public Property Section4980HList As List(Of String)
    Public Property ZipCodeList As List(Of String)

    Public Property FNameList As List(Of String)
    Public Property MNameList As List(Of String)
    Public Property LNameList As List(Of String)
    Public Property SuffixList As List(Of String)
    Public Property SsnList As List(Of String)
    Public Property DobList As List(Of String)
    Public Property CheckAllMonthList As List(Of Boolean)
    ''' <summary>
    ''' One inner list per person, so 13 are needed. Each inner list holds at least 12 month values,
    ''' with index 0 for January and 11 for December.
    ''' </summary>
    Public Property CheckMonthList As List(Of List(Of String))

    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer

#End Region
#End Region

#Region "Methods"

    Public Overrides Function Delete() As String
        Try
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(2) {}
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            If DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1095C, sqlParameters) > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1095-C")
                UpdateTax1094C()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-C")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first matching row as text, and a DBNull value gives an
    ''' empty string. Any failure, including no matching row (Rows(0) then throws), shows a message
    ''' titled with form and returns "False".
    ''' </summary>
    Public Function IsPrinted1095C(ByRef form As String) As String
        Dim printed As String
        Try
            ' Clear empties the table object DtFiler currently points to before it is replaced. A
            ' table a caller got earlier from RetrievePayerData therefore loses its rows here.
            DtFiler.Clear()
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(2) {}
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted95C, sqlParameters).Tables(0)

            printed = DtFiler.Rows(0)("IsPrinted").ToString()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            printed = "False"
        End Try

        Return printed
    End Function

    ''' <summary>
    ''' Same pattern as IsPrinted1095C, but reads the IsEFile column. It also returns "False" on any
    ''' error and likewise clears the shared DtFiler first.
    ''' </summary>
    Public Function IsEfiled1095C(ByRef form As String) As String
        Dim efiled As String
        Try
            DtFiler.Clear()
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(2) {}
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled95C, sqlParameters).Tables(0)
            efiled = DtFiler.Rows(0)("IsEFile").ToString()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            efiled = "False"
        End Try
        Return efiled
    End Function

    ''' <summary>
    ''' Looks up the filer by filerId alone and returns the shared DtFiler. A later call to this
    ''' method, IsPrinted1095C or IsEfiled1095C clears that table, so callers that need the rows
    ''' afterwards must copy them. If the query throws after the clear, the emptied table is
    ''' returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(1) {}
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-C")
        End Try
        Return DtFiler
    End Function

    ''' <summary>
    ''' Loads the recipient row for the filer and recipient pair into the shared DtTax. Its Clear
    ''' also empties any table returned earlier by RetrieveTaxData, because that method leaves DtTax
    ''' pointing at its result.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(2) {}
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-C")
        End Try
        Return DtTax
    End Function

    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable

        Try
            ' A new table replaces DtTax here instead of clearing it, so a failed query returns an
            ' empty table and leaves any earlier returned table intact.
            DtTax = New DataTable()
            CurrFilerId = filerId
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(3) {}
            sqlParameters(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlParameters(1) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(2) = New SQLiteParameter("@ClientId", transaction)

            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1095C, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-C")
        End Try

        Return DtTax
    End Function

    ''' <summary>
    ''' Creates or updates the 1095-C row from the current properties and lists, and returns errors
    ''' under the key "Database Update Exception". An empty dictionary means nothing threw, not that
    ''' a row changed, because a zero row count also leaves it empty.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim dbExceptionList = New Dictionary(Of String, String)()

        Dim retval As Integer
        ' Next transaction number: a blank maximum gives "1", and a maximum of "4" gives "5". This
        ' runs before the Try, so a non-numeric maximum makes Integer.Parse throw to the caller
        ' rather than into the returned dictionary.
        Dim transaction As String = DataAccess.GetMaxTransaction("IrsFormData1095C", RecipientId)
        If String.IsNullOrWhiteSpace(transaction) Then
            transaction = CStr(1)
        Else
            transaction = CStr(Integer.Parse(transaction) + 1)
        End If

        Dim isExisting As Boolean = False
        Try
            ' isExisting is True when an id already exists, and that path runs UpdateForm1095C with
            ' TransId. The computed next id is used only when creating.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isExisting = True
                transaction = TransId
            End If

            ' The 411 slots, 0 to 410, follow fixed offsets. Slots 1 to 40 hold the start month,
            ' coverage, contribution and 4980H values, and the person fields start at 41 in blocks
            ' spaced 18 apart. Slots 383 to 395 hold ZIP codes and 396 to 406 hold flags and keys.
            ' Slot 0, slots 407 to 410 and the last five slots of each person block are left
            ' Nothing.
            Dim sqlParameters(410) As SQLiteParameter
            sqlParameters(1) = New SQLiteParameter("@StartMonth", StartMonth)
            sqlParameters(2) = New SQLiteParameter("@CoverageAllMonths", CoverageAllMonths)

            ' Index 0 of CoverageList is January. Fewer than 12 items throws, and the failure is
            ' reported through the dictionary.
            sqlParameters(3) = New SQLiteParameter("@CoverageJan", CoverageList.Item(0))
            sqlParameters(4) = New SQLiteParameter("@CoverageFeb", CoverageList.Item(1))
            sqlParameters(5) = New SQLiteParameter("@CoverageMar", CoverageList.Item(2))
            sqlParameters(6) = New SQLiteParameter("@CoverageApril", CoverageList.Item(3))
            sqlParameters(7) = New SQLiteParameter("@CoverageMay", CoverageList.Item(4))
            sqlParameters(8) = New SQLiteParameter("@CoverageJune", CoverageList.Item(5))
            sqlParameters(9) = New SQLiteParameter("@CoverageJuly", CoverageList.Item(6))
            sqlParameters(10) = New SQLiteParameter("@CoverageAug", CoverageList.Item(7))
            sqlParameters(11) = New SQLiteParameter("@CoverageSep", CoverageList.Item(8))
            sqlParameters(12) = New SQLiteParameter("@CoverageOct", CoverageList.Item(9))
            sqlParameters(13) = New SQLiteParameter("@CoverageNov", CoverageList.Item(10))
            sqlParameters(14) = New SQLiteParameter("@CoverageDec", CoverageList.Item(11))

            sqlParameters(15) = New SQLiteParameter("@ContributionAllMonths", ContributionAllMonths)
            sqlParameters(16) = New SQLiteParameter("@ContributionJan", ContributionJan)
            sqlParameters(17) = New SQLiteParameter("@ContributionFeb", ContributionFeb)
            sqlParameters(18) = New SQLiteParameter("@ContributionMar", ContributionMar)
            sqlParameters(19) = New SQLiteParameter("@ContributionApril", ContributionApril)
            sqlParameters(20) = New SQLiteParameter("@ContributionMay", ContributionMay)
            sqlParameters(21) = New SQLiteParameter("@ContributionJune", ContributionJune)
            sqlParameters(22) = New SQLiteParameter("@ContributionJuly", ContributionJuly)
            sqlParameters(23) = New SQLiteParameter("@ContributionAug", ContributionAug)
            sqlParameters(24) = New SQLiteParameter("@ContributionSep", ContributionSep)
            sqlParameters(25) = New SQLiteParameter("@ContributionOct", ContributionOct)
            sqlParameters(26) = New SQLiteParameter("@ContributionNov", ContributionNov)
            sqlParameters(27) = New SQLiteParameter("@ContributionDec", ContributionDec)

            sqlParameters(28) = New SQLiteParameter("@Section4980hAllMonths", Section4980HAllMonths)
            sqlParameters(29) = New SQLiteParameter("@Section4980hJan", Section4980HList.Item(0))
            sqlParameters(30) = New SQLiteParameter("@Section4980hFeb", Section4980HList.Item(1))
            sqlParameters(31) = New SQLiteParameter("@Section4980hMar", Section4980HList.Item(2))
            sqlParameters(32) = New SQLiteParameter("@Section4980hApril", Section4980HList.Item(3))
            sqlParameters(33) = New SQLiteParameter("@Section4980hMay", Section4980HList.Item(4))
            sqlParameters(34) = New SQLiteParameter("@Section4980hJune", Section4980HList.Item(5))
            sqlParameters(35) = New SQLiteParameter("@Section4980hJuly", Section4980HList.Item(6))
            sqlParameters(36) = New SQLiteParameter("@Section4980hAug", Section4980HList.Item(7))
            sqlParameters(37) = New SQLiteParameter("@Section4980hSep", Section4980HList.Item(8))
            sqlParameters(38) = New SQLiteParameter("@Section4980hOct", Section4980HList.Item(9))
            sqlParameters(39) = New SQLiteParameter("@Section4980hNov", Section4980HList.Item(10))
            sqlParameters(40) = New SQLiteParameter("@Section4980hDec", Section4980HList.Item(11))


            ' Each person field fills one run of 13 slots. For example, i = 2 puts FNameList(2) in
            ' slot 43 as "@L20_FirstName". Because + binds tighter than &, i + 18 is added before
            ' the concatenation.
            For i As Integer = 0 To 12
                sqlParameters(41 + i) = New SQLiteParameter("@L" & i + 18 & "_FirstName", FNameList.Item(i))
            Next
            For j As Integer = 0 To 12
                sqlParameters(59 + j) = New SQLiteParameter("@L" & j + 18 & "_MI", MNameList.Item(j))
            Next
            For j As Integer = 0 To 12
                sqlParameters(77 + j) = New SQLiteParameter("@L" & j + 18 & "_LastName", LNameList.Item(j))
            Next
            For j As Integer = 0 To 12
                sqlParameters(95 + j) = New SQLiteParameter("@L" & j + 18 & "_Suffix", SuffixList.Item(j))
            Next
            For j As Integer = 0 To 12
                sqlParameters(113 + j) = New SQLiteParameter("@L" & j + 18 & "_TIN", SsnList.Item(j))
            Next
            For j As Integer = 0 To 12
                sqlParameters(131 + j) = New SQLiteParameter("@L" & j + 18 & "_Dob", DobList.Item(j))
            Next

            ' Booleans, unlike the month values below, which are passed as strings from
            ' CheckMonthList.
            For k As Integer = 0 To 12
                sqlParameters(149 + k) = New SQLiteParameter("@Is" & k + 18 & "AllMonths", CheckAllMonthList.Item(k))
            Next

            ' Spreads each person's twelve month values over twelve separate blocks. For example,
            ' l = 3 puts item 1 in slot 188 as "@Is21Feb" and item 11 in slot 368 as "@Is21Dec".
            For l As Integer = 0 To 12
                Dim grouplist = CheckMonthList.Item(l)
                sqlParameters(167 + l) = New SQLiteParameter("@Is" & l + 18 & "Jan", grouplist.Item(0))
                sqlParameters(185 + l) = New SQLiteParameter("@Is" & l + 18 & "Feb", grouplist.Item(1))
                sqlParameters(203 + l) = New SQLiteParameter("@Is" & l + 18 & "Mar", grouplist.Item(2))
                sqlParameters(221 + l) = New SQLiteParameter("@Is" & l + 18 & "April", grouplist.Item(3))
                sqlParameters(239 + l) = New SQLiteParameter("@Is" & l + 18 & "May", grouplist.Item(4))
                sqlParameters(257 + l) = New SQLiteParameter("@Is" & l + 18 & "June", grouplist.Item(5))
                sqlParameters(275 + l) = New SQLiteParameter("@Is" & l + 18 & "July", grouplist.Item(6))
                sqlParameters(293 + l) = New SQLiteParameter("@Is" & l + 18 & "Aug", grouplist.Item(7))
                sqlParameters(311 + l) = New SQLiteParameter("@Is" & l + 18 & "Sep", grouplist.Item(8))
                sqlParameters(329 + l) = New SQLiteParameter("@Is" & l + 18 & "Oct", grouplist.Item(9))
                sqlParameters(347 + l) = New SQLiteParameter("@Is" & l + 18 & "Nov", grouplist.Item(10))
                sqlParameters(365 + l) = New SQLiteParameter("@Is" & l + 18 & "Dec", grouplist.Item(11))
            Next

            sqlParameters(383) = New SQLiteParameter("@ZipCodeAllMonths", ZipCodeAllMonths)
            sqlParameters(384) = New SQLiteParameter("@ZipCodeJan", ZipCodeJan)
            sqlParameters(385) = New SQLiteParameter("@ZipCodeFeb", ZipCodeFeb)
            sqlParameters(386) = New SQLiteParameter("@ZipCodeMar", ZipCodeMar)
            sqlParameters(387) = New SQLiteParameter("@ZipCodeApr", ZipCodeApr)
            sqlParameters(388) = New SQLiteParameter("@ZipCodeMay", ZipCodeMay)
            sqlParameters(389) = New SQLiteParameter("@ZipCodeJune", ZipCodeJune)
            sqlParameters(390) = New SQLiteParameter("@ZipCodeJuly", ZipCodeJuly)
            sqlParameters(391) = New SQLiteParameter("@ZipCodeAug", ZipCodeAug)
            sqlParameters(392) = New SQLiteParameter("@ZipCodeSep", ZipCodeSep)
            sqlParameters(393) = New SQLiteParameter("@ZipCodeOct", ZipCodeOct)
            sqlParameters(394) = New SQLiteParameter("@ZipCodeNov", ZipCodeNov)
            sqlParameters(395) = New SQLiteParameter("@ZipCodeDec", ZipCodeDec)


            sqlParameters(396) = New SQLiteParameter("@IsVoid", IsVoid)
            sqlParameters(397) = New SQLiteParameter("@IsCorrected", IsCorrected)
            ' The tax year comes from SoftwareTaxYear, not from a property of this class.
            sqlParameters(398) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            sqlParameters(399) = New SQLiteParameter("@IsFinished", 1)
            sqlParameters(400) = New SQLiteParameter("@ClientId", transaction)
            sqlParameters(401) = New SQLiteParameter("@RecipientId", Me.RecipientId)

            sqlParameters(402) = New SQLiteParameter("@IsCOVERAGE", Me.IsCoverage)
            ' Both create and update send 0 for @IsPrinted and @IsEFile, the columns that
            ' IsPrinted1095C and IsEfiled1095C read back.
            sqlParameters(403) = New SQLiteParameter("@IsPrinted", 0)
            sqlParameters(404) = New SQLiteParameter("@IsEFile", 0)
            ' CurrFilerId must already name the right filer, normally through an earlier
            ' RetrieveTaxData call.
            sqlParameters(405) = New SQLiteParameter("@FilerId", Me.CurrFilerId)
            sqlParameters(406) = New SQLiteParameter("@CurrentAge", Me.CurrentAge)

            ' Both queries get the same full parameter array, and which one runs depends only on
            ' whether TransId was blank.
            If isExisting = False Then
                retval = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1095C, sqlParameters)
            Else
                retval = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1095C, sqlParameters)
            End If

            If retval > 0 AndAlso Not IsVoid Then
                MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1095-C")
                UpdateTax1094C()
            End If

        Catch ex As Exception
            ' Any exception, including one from a short or Nothing list above, is collected here
            ' instead of shown. The other methods show errors in message boxes instead.
            dbExceptionList.Add("Database Update Exception", ex.Message)
        End Try
        Return dbExceptionList
    End Function

    ''' <summary>
    ''' Recounts the filer's 1095-C forms with Get1095CTotalNumber and keeps the 1094-C record in
    ''' step. A positive CountTotal is written through Update1094CFormCount, and zero or less runs
    ''' Delete1094C. For example, "3" sets the count to 3, while "0" deletes the record.
    ''' </summary>
    Private Sub UpdateTax1094C()

        Try

            ' Clears the object DtRecip points at before reuse, which empties any table a caller
            ' still holds through it.
            DtRecip.Clear()
            ' Slot 1 stays empty until the count is known. The count query and Delete1094C
            ' therefore get only @FilerId, while Update1094CFormCount also gets @TotalFormCount.
            Dim sqlParameters As SQLiteParameter() = New SQLiteParameter(2) {}

            sqlParameters(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            DtRecip = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Get1095CTotalNumber, sqlParameters).Tables(0)


            ' With no rows, nothing is updated or deleted. A blank or DBNull CountTotal makes
            ' Integer.Parse throw, which ends in the message box.
            If DtRecip.Rows.Count > 0 Then
                Dim firstRow As DataRow = DtRecip.Rows(0)
                Dim totalCount As Integer = Integer.Parse(firstRow("CountTotal").ToString())
                'UPDATE FORMCOUNT 
                'IF FORMCOUNT ALL EQUAL 0 -1-- DELETE THT HEADER
                'OTHERWISE UPDATE THE COUNT 
                If totalCount > 0 Then
                    sqlParameters(1) = New SQLiteParameter("@TotalFormCount", totalCount)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1094CFormCount, sqlParameters)
                Else
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1094C, sqlParameters)
                End If

                DtRecip.Clear()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-C")
        End Try
    End Sub

    ''' <summary>
    ''' Pads to at least two characters with leading zeros. "3" becomes "03", "12" and "123" are
    ''' unchanged, and "" becomes "00". A Nothing argument throws NullReferenceException, which is
    ''' not caught here, and the ByRef argument itself is never changed.
    ''' </summary>
    Public Function FormatMonthStart(ByRef monthstart As String) As String
        Return monthstart.PadLeft(2, "0"c)

    End Function

#End Region

End Class
