Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports LanraNix.Utilities
Imports System
Imports System.Linq
Imports LanraNix.TaxSoftware.Library

''' <summary>
''' View model for one recipient's 1095-C statement. It holds the monthly offer, contribution and
''' 4980H values, eighteen covered-individual rows numbered 17 to 34, and the lists that
''' UpdateTaxData turns into stored-procedure parameters. Filer and recipient lookups go to tables
''' shared on _BaseIrsFormVM, so results from one instance can be cleared by another.
''' </summary>
Public Class IrsForm1095CVM
    Inherits _BaseIrsFormVM

    ''' <summary>
    ''' RecipientVM reference typed for this form's recipient; it is declared here and passed to
    ''' nothing else in this class.
    ''' </summary>
    Private _CurrentRecipientVM As RecipientVM

    ''' <summary>
    ''' The recipient view model goes to the base class. FormTableName is set afterwards because
    ''' Delete and RetrieveTaxData pass it to their stored procedures to pick the table.
    ''' </summary>
    Sub New(CurrentRecipientVM As RecipientVM)
        ' VB requires the base constructor call to be the first statement. FormTableName can
        ' therefore only be set after the base has finished.
        MyBase.New(CurrentRecipientVM)
        ' This must match the table behind _Context.IrsFormData1095C, which UpdateTaxData queries
        ' for the next number. If the two differ, delete and retrieve act on a different table
        ' from the one the numbering is read from.
        FormTableName = "IrsFormData1095C"
    End Sub
    Protected Property strSQL As New Text.StringBuilder
    ''' <summary>
    ''' An Integer backing value, so RecipientId reads 0 until a caller sets it.
    ''' </summary>
    Private _RecipientId As Integer
    Public Property RecipientId As Integer
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Integer)
            _RecipientId = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until set. UpdateTaxData treats Nothing, an empty string and whitespace alike as "no
    ''' existing form number".
    ''' </summary>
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
    ''' Private so that only the constructor sets the table name.
    ''' </summary>
    Private Property FormTableName As String
        Get
            Return _FormTableName
        End Get
        Set(ByVal value As String)
            _FormTableName = value
        End Set
    End Property


    ''' <summary>
    ''' Backing field for the private FormTableName. The constructor assigns it, and Delete and
    ''' RetrieveTaxData read it.
    ''' </summary>
    Private _FormTableName As String
    Private _IsVoid As Boolean
    Public Property IsVoid() As Boolean
        Get
            Return _IsVoid
        End Get
        Set(value As Boolean)
            _IsVoid = value
        End Set
    End Property
    Private _IsFinished As Boolean
    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(value As Boolean)
            _IsFinished = value
        End Set
    End Property
    Private _IsCorrected As Boolean
    Public Property IsCorrected() As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(value As Boolean)
            _IsCorrected = value
        End Set
    End Property
    Private _StartMonth As Integer
    Public Property StartMonth As Integer
        Get
            Return _StartMonth
        End Get
        Set(value As Integer)
            _StartMonth = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the twelve monthly coverage values, the all-months coverage value is sent from this
    ''' property itself, at par(2).
    ''' </summary>
    Private _CoverageAllMonths As String
    Public Property CoverageAllMonths() As String
        Get
            Return _CoverageAllMonths
        End Get
        Set(value As String)
            _CoverageAllMonths = value
        End Set
    End Property
    Private _CoverageJan As String
    Public Property CoverageJan() As String
        Get
            Return _CoverageJan
        End Get
        Set(value As String)
            _CoverageJan = value
        End Set
    End Property
    ''' <summary>
    ''' February coverage is sent from CoverageList(1) at par(4). This property is not the source
    ''' used by the save.
    ''' </summary>
    Private _CoverageFeb As String
    Public Property CoverageFeb() As String
        Get
            Return _CoverageFeb
        End Get
        Set(value As String)
            _CoverageFeb = value
        End Set
    End Property
    ''' <summary>
    ''' March coverage reaches the procedure from CoverageList(2) at par(5), not from this field.
    ''' </summary>
    Private _CoverageMar As String
    Public Property CoverageMar() As String
        Get
            Return _CoverageMar
        End Get
        Set(value As String)
            _CoverageMar = value
        End Set
    End Property
    Private _CoverageApril As String
    Public Property CoverageApril() As String
        Get
            Return _CoverageApril
        End Get
        Set(value As String)
            _CoverageApril = value
        End Set
    End Property
    ''' <summary>
    ''' May coverage is sent from CoverageList(4) at par(7). A value held only here is not saved.
    ''' </summary>
    Private _CoverageMay As String
    Public Property CoverageMay() As String
        Get
            Return _CoverageMay
        End Get
        Set(value As String)
            _CoverageMay = value
        End Set
    End Property
    Private _CoverageJune As String
    Public Property CoverageJune() As String
        Get
            Return _CoverageJune
        End Get
        Set(value As String)
            _CoverageJune = value
        End Set
    End Property
    ''' <summary>
    ''' July coverage is read from CoverageList(6) into par(9). This field does not feed the save.
    ''' </summary>
    Private _CoverageJuly As String
    Public Property CoverageJuly() As String
        Get
            Return _CoverageJuly
        End Get
        Set(value As String)
            _CoverageJuly = value
        End Set
    End Property
    ''' <summary>
    ''' August coverage is taken from CoverageList(7) at par(10).
    ''' </summary>
    Private _CoverageAug As String
    Public Property CoverageAug() As String
        Get
            Return _CoverageAug
        End Get
        Set(value As String)
            _CoverageAug = value
        End Set
    End Property
    ''' <summary>
    ''' September coverage is taken from CoverageList(8) at par(11).
    ''' </summary>
    Private _CoverageSep As String
    Public Property CoverageSep() As String
        Get
            Return _CoverageSep
        End Get
        Set(value As String)
            _CoverageSep = value
        End Set
    End Property
    ''' <summary>
    ''' October coverage is sent from CoverageList(9) at par(12).
    ''' </summary>
    Private _CoverageOct As String
    Public Property CoverageOct() As String
        Get
            Return _CoverageOct
        End Get
        Set(value As String)
            _CoverageOct = value
        End Set
    End Property
    ''' <summary>
    ''' November coverage is sent from CoverageList(10) at par(13).
    ''' </summary>
    Private _CoverageNov As String
    Public Property CoverageNov() As String
        Get
            Return _CoverageNov
        End Get
        Set(value As String)
            _CoverageNov = value
        End Set
    End Property
    ''' <summary>
    ''' December coverage is CoverageList(11) at par(14). That is the highest list index the save
    ''' reads, which is why the list needs twelve entries.
    ''' </summary>
    Private _CoverageDec As String
    Public Property CoverageDec() As String
        Get
            Return _CoverageDec
        End Get
        Set(value As String)
            _CoverageDec = value
        End Set
    End Property

    ''' <summary>
    ''' The all-months contribution is sent from this property at par(15). It opens the contribution
    ''' block, which runs par(15) to par(27).
    ''' </summary>
    Private _ContributionAllMonths As String
    Public Property ContributionAllMonths() As String
        Get
            Return _ContributionAllMonths
        End Get
        Set(value As String)
            _ContributionAllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike coverage, January's contribution is read from this property and sent at par(16). The
    ''' text is passed as set, with no numeric parsing in this class.
    ''' </summary>
    Private _ContributionJan As String
    Public Property ContributionJan() As String
        Get
            Return _ContributionJan
        End Get
        Set(value As String)
            _ContributionJan = value
        End Set
    End Property
    ''' <summary>
    ''' February's contribution goes from this property to par(17). A Nothing value is bound as is,
    ''' with no conversion made here.
    ''' </summary>
    Private _ContributionFeb As String
    Public Property ContributionFeb() As String
        Get
            Return _ContributionFeb
        End Get
        Set(value As String)
            _ContributionFeb = value
        End Set
    End Property
    ''' <summary>
    ''' March's contribution is sent from this property at par(18).
    ''' </summary>
    Private _ContributionMar As String
    Public Property ContributionMar() As String
        Get
            Return _ContributionMar
        End Get
        Set(value As String)
            _ContributionMar = value
        End Set
    End Property
    Private _ContributionApril As String
    Public Property ContributionApril() As String
        Get
            Return _ContributionApril
        End Get
        Set(value As String)
            _ContributionApril = value
        End Set
    End Property
    ''' <summary>
    ''' May's contribution is sent from this property at par(20).
    ''' </summary>
    Private _ContributionMay As String
    Public Property ContributionMay() As String
        Get
            Return _ContributionMay
        End Get
        Set(value As String)
            _ContributionMay = value
        End Set
    End Property
    ''' <summary>
    ''' June's contribution is sent from this property at par(21).
    ''' </summary>
    Private _ContributionJune As String
    Public Property ContributionJune() As String
        Get
            Return _ContributionJune
        End Get
        Set(value As String)
            _ContributionJune = value
        End Set
    End Property
    ''' <summary>
    ''' July's contribution is sent from this property at par(22).
    ''' </summary>
    Private _ContributionJuly As String
    Public Property ContributionJuly() As String
        Get
            Return _ContributionJuly
        End Get
        Set(value As String)
            _ContributionJuly = value
        End Set
    End Property
    ''' <summary>
    ''' August's contribution is sent from this property at par(23).
    ''' </summary>
    Private _ContributionAug As String
    Public Property ContributionAug() As String
        Get
            Return _ContributionAug
        End Get
        Set(value As String)
            _ContributionAug = value
        End Set
    End Property
    ''' <summary>
    ''' September's contribution is sent from this property at par(24).
    ''' </summary>
    Private _ContributionSep As String
    Public Property ContributionSep() As String
        Get
            Return _ContributionSep
        End Get
        Set(value As String)
            _ContributionSep = value
        End Set
    End Property
    ''' <summary>
    ''' October's contribution is sent from this property at par(25).
    ''' </summary>
    Private _ContributionOct As String
    Public Property ContributionOct() As String
        Get
            Return _ContributionOct
        End Get
        Set(value As String)
            _ContributionOct = value
        End Set
    End Property
    ''' <summary>
    ''' November's contribution is sent from this property at par(26).
    ''' </summary>
    Private _ContributionNov As String
    Public Property ContributionNov() As String
        Get
            Return _ContributionNov
        End Get
        Set(value As String)
            _ContributionNov = value
        End Set
    End Property
    ''' <summary>
    ''' December's contribution is sent at par(27), the last contribution slot. The 4980H block
    ''' starts right after it, at par(28).
    ''' </summary>
    Private _ContributionDec As String
    Public Property ContributionDec() As String
        Get
            Return _ContributionDec
        End Get
        Set(value As String)
            _ContributionDec = value
        End Set
    End Property


    ''' <summary>
    ''' The all-months 4980H code is sent from this property at par(28), while the twelve monthly
    ''' codes come from Section4980hList.
    ''' </summary>
    Private _Section4980hAllMonths As String
    Public Property Section4980hAllMonths() As String
        Get
            Return _Section4980hAllMonths
        End Get
        Set(value As String)
            _Section4980hAllMonths = value
        End Set
    End Property
    Private _Section4980hJan As String
    Public Property Section4980hJan() As String
        Get
            Return _Section4980hJan
        End Get
        Set(value As String)
            _Section4980hJan = value
        End Set
    End Property
    ''' <summary>
    ''' February's 4980H code is sent from Section4980hList(1) at par(30), not from this field.
    ''' </summary>
    Private _Section4980hFeb As String
    Public Property Section4980hFeb() As String
        Get
            Return _Section4980hFeb
        End Get
        Set(value As String)
            _Section4980hFeb = value
        End Set
    End Property
    ''' <summary>
    ''' March's code goes from Section4980hList(2) to par(31).
    ''' </summary>
    Private _Section4980hMar As String
    Public Property Section4980hMar() As String
        Get
            Return _Section4980hMar
        End Get
        Set(value As String)
            _Section4980hMar = value
        End Set
    End Property
    Private _Section4980hApril As String
    Public Property Section4980hApril() As String
        Get
            Return _Section4980hApril
        End Get
        Set(value As String)
            _Section4980hApril = value
        End Set
    End Property
    ''' <summary>
    ''' May's code goes from Section4980hList(4) to par(33).
    ''' </summary>
    Private _Section4980hMay As String
    Public Property Section4980hMay() As String
        Get
            Return _Section4980hMay
        End Get
        Set(value As String)
            _Section4980hMay = value
        End Set
    End Property
    ''' <summary>
    ''' June's code goes from Section4980hList(5) to par(34).
    ''' </summary>
    Private _Section4980hJune As String
    Public Property Section4980hJune() As String
        Get
            Return _Section4980hJune
        End Get
        Set(value As String)
            _Section4980hJune = value
        End Set
    End Property
    ''' <summary>
    ''' July's code goes from Section4980hList(6) to par(35).
    ''' </summary>
    Private _Section4980hJuly As String
    Public Property Section4980hJuly() As String
        Get
            Return _Section4980hJuly
        End Get
        Set(value As String)
            _Section4980hJuly = value
        End Set
    End Property
    ''' <summary>
    ''' August's code goes from Section4980hList(7) to par(36).
    ''' </summary>
    Private _Section4980hAug As String
    Public Property Section4980hAug() As String
        Get
            Return _Section4980hAug
        End Get
        Set(value As String)
            _Section4980hAug = value
        End Set
    End Property
    ''' <summary>
    ''' September's code goes from Section4980hList(8) to par(37).
    ''' </summary>
    Private _Section4980hSep As String
    Public Property Section4980hSep() As String
        Get
            Return _Section4980hSep
        End Get
        Set(value As String)
            _Section4980hSep = value
        End Set
    End Property
    ''' <summary>
    ''' October's code goes from Section4980hList(9) to par(38).
    ''' </summary>
    Private _Section4980hOct As String
    Public Property Section4980hOct() As String
        Get
            Return _Section4980hOct
        End Get
        Set(value As String)
            _Section4980hOct = value
        End Set
    End Property
    ''' <summary>
    ''' November's code goes from Section4980hList(10) to par(39).
    ''' </summary>
    Private _Section4980hNov As String
    Public Property Section4980hNov() As String
        Get
            Return _Section4980hNov
        End Get
        Set(value As String)
            _Section4980hNov = value
        End Set
    End Property
    ''' <summary>
    ''' December's code is Section4980hList(11) at par(40), the last slot before the
    ''' covered-individual blocks begin at par(41).
    ''' </summary>
    Private _Section4980hDec As String
    Public Property Section4980hDec() As String
        Get
            Return _Section4980hDec
        End Get
        Set(value As String)
            _Section4980hDec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 17 is list position 0, the first entry in every name list. Its first name reaches the
    ''' procedure from FNameList(0) at par(41).
    ''' </summary>
    Private _L17_FirstName As String
    ''' <summary>
    ''' Covered-individual rows are numbered 17 to 34, eighteen rows in all. On save, the row number
    ''' comes from the list position plus 17, and the values come from FNameList, MNameList,
    ''' LNameList, SuffixList, SSNList and DOBList. The L17 to L34 properties are not read there.
    ''' </summary>
    Public Property L17_FirstName() As String
        Get
            Return _L17_FirstName
        End Get
        Set(value As String)
            _L17_FirstName = value
        End Set
    End Property
    Private _L17_MI As String
    Public Property L17_MI() As String
        Get
            Return _L17_MI
        End Get
        Set(value As String)
            _L17_MI = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's last name is sent from LNameList(0) at par(77).
    ''' </summary>
    Private _L17_LastName As String
    Public Property L17_LastName() As String
        Get
            Return _L17_LastName
        End Get
        Set(value As String)
            _L17_LastName = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's suffix is sent from SuffixList(0) at par(95). An empty suffix is still bound,
    ''' because no row is skipped.
    ''' </summary>
    Private _L17_Suffix As String
    Public Property L17_Suffix() As String
        Get
            Return _L17_Suffix
        End Get
        Set(value As String)
            _L17_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's identification number is sent from SSNList(0) at par(113). The list is called
    ''' SSNList while the parameter name ends in _TIN.
    ''' </summary>
    Private _L17_TIN As String
    ''' <summary>
    ''' Kept as text. No format check of the identification number happens in this class.
    ''' </summary>
    Public Property L17_TIN() As String
        Get
            Return _L17_TIN
        End Get
        Set(value As String)
            _L17_TIN = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's date of birth is sent from DOBList(0) at par(131), the first slot of the birth-date
    ''' block.
    ''' </summary>
    Private _L17_Dob As String
    ''' <summary>
    ''' The date of birth is kept as text and sent as text. No date parsing happens here, so the
    ''' procedure receives whatever string was set.
    ''' </summary>
    Public Property L17_Dob() As String
        Get
            Return _L17_Dob
        End Get
        Set(value As String)
            _L17_Dob = value
        End Set
    End Property
    Private _Is17AllMonths As Boolean
    Public Property Is17AllMonths() As Boolean
        Get
            Return _Is17AllMonths
        End Get
        Set(value As Boolean)
            _Is17AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' January for row 17 is CheckMonthList(0)(0) at par(167). That is the first of the 216 monthly
    ''' slots (18 rows × 12 months), which end at par(382).
    ''' </summary>
    Private _Is17Jan As Boolean
    ''' <summary>
    ''' The monthly flags for row 17 are sent from CheckMonthList(0), entries 0 to 11, not from
    ''' Is17Jan to Is17Dec.
    ''' </summary>
    Public Property Is17Jan() As Boolean
        Get
            Return _Is17Jan
        End Get
        Set(value As Boolean)
            _Is17Jan = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's February flag is K(1) of CheckMonthList(0) at par(185), eighteen slots after
    ''' January.
    ''' </summary>
    Private _Is17Feb As Boolean
    Public Property Is17Feb() As Boolean
        Get
            Return _Is17Feb
        End Get
        Set(value As Boolean)
            _Is17Feb = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's March flag is K(2) at par(203).
    ''' </summary>
    Private _Is17Mar As Boolean
    Public Property Is17Mar() As Boolean
        Get
            Return _Is17Mar
        End Get
        Set(value As Boolean)
            _Is17Mar = value
        End Set
    End Property
    Private _Is17April As Boolean
    Public Property Is17April() As Boolean
        Get
            Return _Is17April
        End Get
        Set(value As Boolean)
            _Is17April = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's May flag is K(4) at par(239).
    ''' </summary>
    Private _Is17May As Boolean
    Public Property Is17May() As Boolean
        Get
            Return _Is17May
        End Get
        Set(value As Boolean)
            _Is17May = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's June flag is K(5) at par(257).
    ''' </summary>
    Private _Is17June As Boolean
    Public Property Is17June() As Boolean
        Get
            Return _Is17June
        End Get
        Set(value As Boolean)
            _Is17June = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's July flag is K(6) at par(275).
    ''' </summary>
    Private _Is17July As Boolean
    Public Property Is17July() As Boolean
        Get
            Return _Is17July
        End Get
        Set(value As Boolean)
            _Is17July = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's August flag is K(7) at par(293).
    ''' </summary>
    Private _Is17Aug As Boolean
    Public Property Is17Aug() As Boolean
        Get
            Return _Is17Aug
        End Get
        Set(value As Boolean)
            _Is17Aug = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's September flag is K(8) at par(311).
    ''' </summary>
    Private _Is17Sep As Boolean
    Public Property Is17Sep() As Boolean
        Get
            Return _Is17Sep
        End Get
        Set(value As Boolean)
            _Is17Sep = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's October flag is K(9) at par(329).
    ''' </summary>
    Private _Is17Oct As Boolean
    Public Property Is17Oct() As Boolean
        Get
            Return _Is17Oct
        End Get
        Set(value As Boolean)
            _Is17Oct = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's November flag is K(10) at par(347).
    ''' </summary>
    Private _Is17Nov As Boolean
    Public Property Is17Nov() As Boolean
        Get
            Return _Is17Nov
        End Get
        Set(value As Boolean)
            _Is17Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 17's December flag is K(11) at par(365), the first slot of the December block.
    ''' </summary>
    Private _Is17Dec As Boolean
    Public Property Is17Dec() As Boolean
        Get
            Return _Is17Dec
        End Get
        Set(value As Boolean)
            _Is17Dec = value
        End Set
    End Property
    ''' <summary>
    ''' Row 18 is list position 1. Its names go from FNameList(1), MNameList(1), LNameList(1) and
    ''' SuffixList(1) to par(42), par(60), par(78) and par(96). The L18 name properties are not read
    ''' by the save.
    ''' </summary>
    Private _L18_FirstName As String
    Public Property L18_FirstName() As String
        Get
            Return _L18_FirstName
        End Get
        Set(value As String)
            _L18_FirstName = value
        End Set
    End Property
    Private _L18_MI As String
    Public Property L18_MI() As String
        Get
            Return _L18_MI
        End Get
        Set(value As String)
            _L18_MI = value
        End Set
    End Property
    Private _L18_LastName As String
    Public Property L18_LastName() As String
        Get
            Return _L18_LastName
        End Get
        Set(value As String)
            _L18_LastName = value
        End Set
    End Property
    Private _L18_Suffix As String
    Public Property L18_Suffix() As String
        Get
            Return _L18_Suffix
        End Get
        Set(value As String)
            _L18_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 18's identification number and birth date are sent from SSNList(1) at par(114) and from
    ''' DOBList(1) at par(132).
    ''' </summary>
    Private _L18_TIN As String
    Public Property L18_TIN() As String
        Get
            Return _L18_TIN
        End Get
        Set(value As String)
            _L18_TIN = value
        End Set
    End Property
    Private _L18_Dob As String
    Public Property L18_Dob() As String
        Get
            Return _L18_Dob
        End Get
        Set(value As String)
            _L18_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 18's all-months flag is sent from checkAllMonthList(1) at par(150), not from this field.
    ''' </summary>
    Private _Is18AllMonths As Boolean
    Public Property Is18AllMonths() As Boolean
        Get
            Return _Is18AllMonths
        End Get
        Set(value As Boolean)
            _Is18AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 18's month flags come from CheckMonthList(1). January sits at par(168) and each later
    ''' month is eighteen slots on, so June is par(258).
    ''' </summary>
    Private _Is18Jan As Boolean
    Public Property Is18Jan() As Boolean
        Get
            Return _Is18Jan
        End Get
        Set(value As Boolean)
            _Is18Jan = value
        End Set
    End Property
    Private _Is18Feb As Boolean
    Public Property Is18Feb() As Boolean
        Get
            Return _Is18Feb
        End Get
        Set(value As Boolean)
            _Is18Feb = value
        End Set
    End Property
    Private _Is18Mar As Boolean
    Public Property Is18Mar() As Boolean
        Get
            Return _Is18Mar
        End Get
        Set(value As Boolean)
            _Is18Mar = value
        End Set
    End Property
    Private _Is18April As Boolean
    Public Property Is18April() As Boolean
        Get
            Return _Is18April
        End Get
        Set(value As Boolean)
            _Is18April = value
        End Set
    End Property
    Private _Is18May As Boolean
    Public Property Is18May() As Boolean
        Get
            Return _Is18May
        End Get
        Set(value As Boolean)
            _Is18May = value
        End Set
    End Property
    Private _Is18June As Boolean
    Public Property Is18June() As Boolean
        Get
            Return _Is18June
        End Get
        Set(value As Boolean)
            _Is18June = value
        End Set
    End Property
    Private _Is18July As Boolean
    Public Property Is18July() As Boolean
        Get
            Return _Is18July
        End Get
        Set(value As Boolean)
            _Is18July = value
        End Set
    End Property
    Private _Is18Aug As Boolean
    Public Property Is18Aug() As Boolean
        Get
            Return _Is18Aug
        End Get
        Set(value As Boolean)
            _Is18Aug = value
        End Set
    End Property
    Private _Is18Sep As Boolean
    Public Property Is18Sep() As Boolean
        Get
            Return _Is18Sep
        End Get
        Set(value As Boolean)
            _Is18Sep = value
        End Set
    End Property
    Private _Is18Oct As Boolean
    Public Property Is18Oct() As Boolean
        Get
            Return _Is18Oct
        End Get
        Set(value As Boolean)
            _Is18Oct = value
        End Set
    End Property
    Private _Is18Nov As Boolean
    Public Property Is18Nov() As Boolean
        Get
            Return _Is18Nov
        End Get
        Set(value As Boolean)
            _Is18Nov = value
        End Set
    End Property
    ''' <summary>
    ''' December for row 18 is K(11) of CheckMonthList(1), at par(366).
    ''' </summary>
    Private _Is18Dec As Boolean
    Public Property Is18Dec() As Boolean
        Get
            Return _Is18Dec
        End Get
        Set(value As Boolean)
            _Is18Dec = value
        End Set
    End Property


    ''' <summary>
    ''' Row 19 is list position 2. Its first name, middle initial, last name and suffix go to
    ''' par(43), par(61), par(79) and par(97) from position 2 of the four name lists.
    ''' </summary>
    Private _L19_FirstName As String
    Public Property L19_FirstName() As String
        Get
            Return _L19_FirstName
        End Get
        Set(value As String)
            _L19_FirstName = value
        End Set
    End Property
    Private _L19_MI As String
    Public Property L19_MI() As String
        Get
            Return _L19_MI
        End Get
        Set(value As String)
            _L19_MI = value
        End Set
    End Property
    Private _L19_LastName As String
    Public Property L19_LastName() As String
        Get
            Return _L19_LastName
        End Get
        Set(value As String)
            _L19_LastName = value
        End Set
    End Property
    Private _L19_Suffix As String
    Public Property L19_Suffix() As String
        Get
            Return _L19_Suffix
        End Get
        Set(value As String)
            _L19_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 19 sends SSNList(2) at par(115) and DOBList(2) at par(133).
    ''' </summary>
    Private _L19_TIN As String
    Public Property L19_TIN() As String
        Get
            Return _L19_TIN
        End Get
        Set(value As String)
            _L19_TIN = value
        End Set
    End Property
    Private _L19_Dob As String
    Public Property L19_Dob() As String
        Get
            Return _L19_Dob
        End Get
        Set(value As String)
            _L19_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 19's all-months flag comes from checkAllMonthList(2) at par(151).
    ''' </summary>
    Private _Is19AllMonths As Boolean
    Public Property Is19AllMonths() As Boolean
        Get
            Return _Is19AllMonths
        End Get
        Set(value As Boolean)
            _Is19AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 19's months are read from CheckMonthList(2). January is par(169) and June is par(259).
    ''' </summary>
    Private _Is19Jan As Boolean
    Public Property Is19Jan() As Boolean
        Get
            Return _Is19Jan
        End Get
        Set(value As Boolean)
            _Is19Jan = value
        End Set
    End Property
    Private _Is19Feb As Boolean
    Public Property Is19Feb() As Boolean
        Get
            Return _Is19Feb
        End Get
        Set(value As Boolean)
            _Is19Feb = value
        End Set
    End Property
    Private _Is19Mar As Boolean
    Public Property Is19Mar() As Boolean
        Get
            Return _Is19Mar
        End Get
        Set(value As Boolean)
            _Is19Mar = value
        End Set
    End Property
    Private _Is19April As Boolean
    Public Property Is19April() As Boolean
        Get
            Return _Is19April
        End Get
        Set(value As Boolean)
            _Is19April = value
        End Set
    End Property
    Private _Is19May As Boolean
    Public Property Is19May() As Boolean
        Get
            Return _Is19May
        End Get
        Set(value As Boolean)
            _Is19May = value
        End Set
    End Property
    Private _Is19June As Boolean
    Public Property Is19June() As Boolean
        Get
            Return _Is19June
        End Get
        Set(value As Boolean)
            _Is19June = value
        End Set
    End Property
    Private _Is19July As Boolean
    Public Property Is19July() As Boolean
        Get
            Return _Is19July
        End Get
        Set(value As Boolean)
            _Is19July = value
        End Set
    End Property
    Private _Is19Aug As Boolean
    Public Property Is19Aug() As Boolean
        Get
            Return _Is19Aug
        End Get
        Set(value As Boolean)
            _Is19Aug = value
        End Set
    End Property
    Private _Is19Sep As Boolean
    Public Property Is19Sep() As Boolean
        Get
            Return _Is19Sep
        End Get
        Set(value As Boolean)
            _Is19Sep = value
        End Set
    End Property
    Private _Is19Oct As Boolean
    Public Property Is19Oct() As Boolean
        Get
            Return _Is19Oct
        End Get
        Set(value As Boolean)
            _Is19Oct = value
        End Set
    End Property
    Private _Is19Nov As Boolean
    Public Property Is19Nov() As Boolean
        Get
            Return _Is19Nov
        End Get
        Set(value As Boolean)
            _Is19Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 19's December flag is K(11) of CheckMonthList(2), at par(367).
    ''' </summary>
    Private _Is19Dec As Boolean
    Public Property Is19Dec() As Boolean
        Get
            Return _Is19Dec
        End Get
        Set(value As Boolean)
            _Is19Dec = value
        End Set
    End Property


    ''' <summary>
    ''' Row 20 is list position 3. The save binds its names from position 3 of FNameList, MNameList,
    ''' LNameList and SuffixList at par(44), par(62), par(80) and par(98).
    ''' </summary>
    Private _L20_FirstName As String
    Public Property L20_FirstName() As String
        Get
            Return _L20_FirstName
        End Get
        Set(value As String)
            _L20_FirstName = value
        End Set
    End Property
    Private _L20_MI As String
    Public Property L20_MI() As String
        Get
            Return _L20_MI
        End Get
        Set(value As String)
            _L20_MI = value
        End Set
    End Property
    Private _L20_LastName As String
    Public Property L20_LastName() As String
        Get
            Return _L20_LastName
        End Get
        Set(value As String)
            _L20_LastName = value
        End Set
    End Property
    Private _L20_Suffix As String
    Public Property L20_Suffix() As String
        Get
            Return _L20_Suffix
        End Get
        Set(value As String)
            _L20_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 20's identification number is SSNList(3) at par(116), and its birth date is DOBList(3)
    ''' at par(134).
    ''' </summary>
    Private _L20_TIN As String
    Public Property L20_TIN() As String
        Get
            Return _L20_TIN
        End Get
        Set(value As String)
            _L20_TIN = value
        End Set
    End Property
    Private _L20_Dob As String
    Public Property L20_Dob() As String
        Get
            Return _L20_Dob
        End Get
        Set(value As String)
            _L20_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 20's all-months flag is checkAllMonthList(3) at par(152).
    ''' </summary>
    Private _Is20AllMonths As Boolean
    Public Property Is20AllMonths() As Boolean
        Get
            Return _Is20AllMonths
        End Get
        Set(value As Boolean)
            _Is20AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 20's month flags are CheckMonthList(3). January is at par(170) and June at par(260).
    ''' </summary>
    Private _Is20Jan As Boolean
    Public Property Is20Jan() As Boolean
        Get
            Return _Is20Jan
        End Get
        Set(value As Boolean)
            _Is20Jan = value
        End Set
    End Property
    Private _Is20Feb As Boolean
    Public Property Is20Feb() As Boolean
        Get
            Return _Is20Feb
        End Get
        Set(value As Boolean)
            _Is20Feb = value
        End Set
    End Property
    Private _Is20Mar As Boolean
    Public Property Is20Mar() As Boolean
        Get
            Return _Is20Mar
        End Get
        Set(value As Boolean)
            _Is20Mar = value
        End Set
    End Property
    Private _Is20April As Boolean
    Public Property Is20April() As Boolean
        Get
            Return _Is20April
        End Get
        Set(value As Boolean)
            _Is20April = value
        End Set
    End Property
    Private _Is20May As Boolean
    Public Property Is20May() As Boolean
        Get
            Return _Is20May
        End Get
        Set(value As Boolean)
            _Is20May = value
        End Set
    End Property
    Private _Is20June As Boolean
    Public Property Is20June() As Boolean
        Get
            Return _Is20June
        End Get
        Set(value As Boolean)
            _Is20June = value
        End Set
    End Property
    Private _Is20July As Boolean
    Public Property Is20July() As Boolean
        Get
            Return _Is20July
        End Get
        Set(value As Boolean)
            _Is20July = value
        End Set
    End Property
    Private _Is20Aug As Boolean
    Public Property Is20Aug() As Boolean
        Get
            Return _Is20Aug
        End Get
        Set(value As Boolean)
            _Is20Aug = value
        End Set
    End Property
    Private _Is20Sep As Boolean
    Public Property Is20Sep() As Boolean
        Get
            Return _Is20Sep
        End Get
        Set(value As Boolean)
            _Is20Sep = value
        End Set
    End Property
    Private _Is20Oct As Boolean
    Public Property Is20Oct() As Boolean
        Get
            Return _Is20Oct
        End Get
        Set(value As Boolean)
            _Is20Oct = value
        End Set
    End Property
    Private _Is20Nov As Boolean
    Public Property Is20Nov() As Boolean
        Get
            Return _Is20Nov
        End Get
        Set(value As Boolean)
            _Is20Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 20's December flag lands at par(368) from K(11) of CheckMonthList(3).
    ''' </summary>
    Private _Is20Dec As Boolean
    Public Property Is20Dec() As Boolean
        Get
            Return _Is20Dec
        End Get
        Set(value As Boolean)
            _Is20Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 21 is list position 4. Its names go from position 4 of the four name lists to par(45),
    ''' par(63), par(81) and par(99). These L21 properties are not the save's source.
    ''' </summary>
    Private _L21_FirstName As String
    Public Property L21_FirstName() As String
        Get
            Return _L21_FirstName
        End Get
        Set(value As String)
            _L21_FirstName = value
        End Set
    End Property
    Private _L21_MI As String
    Public Property L21_MI() As String
        Get
            Return _L21_MI
        End Get
        Set(value As String)
            _L21_MI = value
        End Set
    End Property
    Private _L21_LastName As String
    Public Property L21_LastName() As String
        Get
            Return _L21_LastName
        End Get
        Set(value As String)
            _L21_LastName = value
        End Set
    End Property
    Private _L21_Suffix As String
    Public Property L21_Suffix() As String
        Get
            Return _L21_Suffix
        End Get
        Set(value As String)
            _L21_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 21 sends SSNList(4) at par(117) and DOBList(4) at par(135).
    ''' </summary>
    Private _L21_TIN As String
    Public Property L21_TIN() As String
        Get
            Return _L21_TIN
        End Get
        Set(value As String)
            _L21_TIN = value
        End Set
    End Property
    Private _L21_Dob As String
    Public Property L21_Dob() As String
        Get
            Return _L21_Dob
        End Get
        Set(value As String)
            _L21_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 21's all-months flag is sent from checkAllMonthList(4) at par(153).
    ''' </summary>
    Private _Is21AllMonths As Boolean
    Public Property Is21AllMonths() As Boolean
        Get
            Return _Is21AllMonths
        End Get
        Set(value As Boolean)
            _Is21AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 21's months come from CheckMonthList(4). January is par(171) and September, K(8), is
    ''' par(315).
    ''' </summary>
    Private _Is21Jan As Boolean
    Public Property Is21Jan() As Boolean
        Get
            Return _Is21Jan
        End Get
        Set(value As Boolean)
            _Is21Jan = value
        End Set
    End Property
    Private _Is21Feb As Boolean
    Public Property Is21Feb() As Boolean
        Get
            Return _Is21Feb
        End Get
        Set(value As Boolean)
            _Is21Feb = value
        End Set
    End Property
    Private _Is21Mar As Boolean
    Public Property Is21Mar() As Boolean
        Get
            Return _Is21Mar
        End Get
        Set(value As Boolean)
            _Is21Mar = value
        End Set
    End Property
    Private _Is21April As Boolean
    Public Property Is21April() As Boolean
        Get
            Return _Is21April
        End Get
        Set(value As Boolean)
            _Is21April = value
        End Set
    End Property
    Private _Is21May As Boolean
    Public Property Is21May() As Boolean
        Get
            Return _Is21May
        End Get
        Set(value As Boolean)
            _Is21May = value
        End Set
    End Property
    Private _Is21June As Boolean
    Public Property Is21June() As Boolean
        Get
            Return _Is21June
        End Get
        Set(value As Boolean)
            _Is21June = value
        End Set
    End Property
    Private _Is21July As Boolean
    Public Property Is21July() As Boolean
        Get
            Return _Is21July
        End Get
        Set(value As Boolean)
            _Is21July = value
        End Set
    End Property
    Private _Is21Aug As Boolean
    Public Property Is21Aug() As Boolean
        Get
            Return _Is21Aug
        End Get
        Set(value As Boolean)
            _Is21Aug = value
        End Set
    End Property
    Private _Is21Sep As Boolean
    Public Property Is21Sep() As Boolean
        Get
            Return _Is21Sep
        End Get
        Set(value As Boolean)
            _Is21Sep = value
        End Set
    End Property
    Private _Is21Oct As Boolean
    Public Property Is21Oct() As Boolean
        Get
            Return _Is21Oct
        End Get
        Set(value As Boolean)
            _Is21Oct = value
        End Set
    End Property
    Private _Is21Nov As Boolean
    Public Property Is21Nov() As Boolean
        Get
            Return _Is21Nov
        End Get
        Set(value As Boolean)
            _Is21Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 21's December flag is par(369), taken from K(11) of CheckMonthList(4).
    ''' </summary>
    Private _Is21Dec As Boolean
    Public Property Is21Dec() As Boolean
        Get
            Return _Is21Dec
        End Get
        Set(value As Boolean)
            _Is21Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 22 is list position 5. Its middle initial goes from MNameList(5) to par(64); its first
    ''' name, last name and suffix go to par(46), par(82) and par(100).
    ''' </summary>
    Private _L22_FirstName As String
    Public Property L22_FirstName() As String
        Get
            Return _L22_FirstName
        End Get
        Set(value As String)
            _L22_FirstName = value
        End Set
    End Property
    Private _L22_MI As String
    Public Property L22_MI() As String
        Get
            Return _L22_MI
        End Get
        Set(value As String)
            _L22_MI = value
        End Set
    End Property
    Private _L22_LastName As String
    Public Property L22_LastName() As String
        Get
            Return _L22_LastName
        End Get
        Set(value As String)
            _L22_LastName = value
        End Set
    End Property
    Private _L22_Suffix As String
    Public Property L22_Suffix() As String
        Get
            Return _L22_Suffix
        End Get
        Set(value As String)
            _L22_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 22's identification number and birth date are SSNList(5) at par(118) and DOBList(5) at
    ''' par(136).
    ''' </summary>
    Private _L22_TIN As String
    Public Property L22_TIN() As String
        Get
            Return _L22_TIN
        End Get
        Set(value As String)
            _L22_TIN = value
        End Set
    End Property
    Private _L22_Dob As String
    Public Property L22_Dob() As String
        Get
            Return _L22_Dob
        End Get
        Set(value As String)
            _L22_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 22's all-months flag is checkAllMonthList(5) at par(154).
    ''' </summary>
    Private _Is22AllMonths As Boolean
    Public Property Is22AllMonths() As Boolean
        Get
            Return _Is22AllMonths
        End Get
        Set(value As Boolean)
            _Is22AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 22's month flags are CheckMonthList(5). January is par(172) and June is par(262).
    ''' </summary>
    Private _Is22Jan As Boolean
    Public Property Is22Jan() As Boolean
        Get
            Return _Is22Jan
        End Get
        Set(value As Boolean)
            _Is22Jan = value
        End Set
    End Property
    Private _Is22Feb As Boolean
    Public Property Is22Feb() As Boolean
        Get
            Return _Is22Feb
        End Get
        Set(value As Boolean)
            _Is22Feb = value
        End Set
    End Property
    Private _Is22Mar As Boolean
    Public Property Is22Mar() As Boolean
        Get
            Return _Is22Mar
        End Get
        Set(value As Boolean)
            _Is22Mar = value
        End Set
    End Property
    Private _Is22April As Boolean
    Public Property Is22April() As Boolean
        Get
            Return _Is22April
        End Get
        Set(value As Boolean)
            _Is22April = value
        End Set
    End Property
    Private _Is22May As Boolean
    Public Property Is22May() As Boolean
        Get
            Return _Is22May
        End Get
        Set(value As Boolean)
            _Is22May = value
        End Set
    End Property
    Private _Is22June As Boolean
    Public Property Is22June() As Boolean
        Get
            Return _Is22June
        End Get
        Set(value As Boolean)
            _Is22June = value
        End Set
    End Property
    Private _Is22July As Boolean
    Public Property Is22July() As Boolean
        Get
            Return _Is22July
        End Get
        Set(value As Boolean)
            _Is22July = value
        End Set
    End Property
    Private _Is22Aug As Boolean
    Public Property Is22Aug() As Boolean
        Get
            Return _Is22Aug
        End Get
        Set(value As Boolean)
            _Is22Aug = value
        End Set
    End Property
    Private _Is22Sep As Boolean
    Public Property Is22Sep() As Boolean
        Get
            Return _Is22Sep
        End Get
        Set(value As Boolean)
            _Is22Sep = value
        End Set
    End Property
    Private _Is22Oct As Boolean
    Public Property Is22Oct() As Boolean
        Get
            Return _Is22Oct
        End Get
        Set(value As Boolean)
            _Is22Oct = value
        End Set
    End Property
    Private _Is22Nov As Boolean
    Public Property Is22Nov() As Boolean
        Get
            Return _Is22Nov
        End Get
        Set(value As Boolean)
            _Is22Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 22's December flag is K(11) of CheckMonthList(5), sent at par(370).
    ''' </summary>
    Private _Is22Dec As Boolean
    Public Property Is22Dec() As Boolean
        Get
            Return _Is22Dec
        End Get
        Set(value As Boolean)
            _Is22Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 23 is list position 6. Its names are bound at par(47), par(65), par(83) and par(101)
    ''' from position 6 of FNameList, MNameList, LNameList and SuffixList.
    ''' </summary>
    Private _L23_FirstName As String
    Public Property L23_FirstName() As String
        Get
            Return _L23_FirstName
        End Get
        Set(value As String)
            _L23_FirstName = value
        End Set
    End Property
    Private _L23_MI As String
    Public Property L23_MI() As String
        Get
            Return _L23_MI
        End Get
        Set(value As String)
            _L23_MI = value
        End Set
    End Property
    Private _L23_LastName As String
    Public Property L23_LastName() As String
        Get
            Return _L23_LastName
        End Get
        Set(value As String)
            _L23_LastName = value
        End Set
    End Property
    Private _L23_Suffix As String
    Public Property L23_Suffix() As String
        Get
            Return _L23_Suffix
        End Get
        Set(value As String)
            _L23_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 23 sends SSNList(6) at par(119) and DOBList(6) at par(137).
    ''' </summary>
    Private _L23_TIN As String
    Public Property L23_TIN() As String
        Get
            Return _L23_TIN
        End Get
        Set(value As String)
            _L23_TIN = value
        End Set
    End Property
    Private _L23_Dob As String
    Public Property L23_Dob() As String
        Get
            Return _L23_Dob
        End Get
        Set(value As String)
            _L23_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 23's all-months flag comes from checkAllMonthList(6) at par(155).
    ''' </summary>
    Private _Is23AllMonths As Boolean
    Public Property Is23AllMonths() As Boolean
        Get
            Return _Is23AllMonths
        End Get
        Set(value As Boolean)
            _Is23AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 23's months are read from CheckMonthList(6). January is par(173) and June is par(263).
    ''' </summary>
    Private _Is23Jan As Boolean
    Public Property Is23Jan() As Boolean
        Get
            Return _Is23Jan
        End Get
        Set(value As Boolean)
            _Is23Jan = value
        End Set
    End Property
    Private _Is23Feb As Boolean
    Public Property Is23Feb() As Boolean
        Get
            Return _Is23Feb
        End Get
        Set(value As Boolean)
            _Is23Feb = value
        End Set
    End Property
    Private _Is23Mar As Boolean
    Public Property Is23Mar() As Boolean
        Get
            Return _Is23Mar
        End Get
        Set(value As Boolean)
            _Is23Mar = value
        End Set
    End Property
    Private _Is23April As Boolean
    Public Property Is23April() As Boolean
        Get
            Return _Is23April
        End Get
        Set(value As Boolean)
            _Is23April = value
        End Set
    End Property
    Private _Is23May As Boolean
    Public Property Is23May() As Boolean
        Get
            Return _Is23May
        End Get
        Set(value As Boolean)
            _Is23May = value
        End Set
    End Property
    Private _Is23June As Boolean
    Public Property Is23June() As Boolean
        Get
            Return _Is23June
        End Get
        Set(value As Boolean)
            _Is23June = value
        End Set
    End Property
    Private _Is23July As Boolean
    Public Property Is23July() As Boolean
        Get
            Return _Is23July
        End Get
        Set(value As Boolean)
            _Is23July = value
        End Set
    End Property
    Private _Is23Aug As Boolean
    Public Property Is23Aug() As Boolean
        Get
            Return _Is23Aug
        End Get
        Set(value As Boolean)
            _Is23Aug = value
        End Set
    End Property
    Private _Is23Sep As Boolean
    Public Property Is23Sep() As Boolean
        Get
            Return _Is23Sep
        End Get
        Set(value As Boolean)
            _Is23Sep = value
        End Set
    End Property
    Private _Is23Oct As Boolean
    Public Property Is23Oct() As Boolean
        Get
            Return _Is23Oct
        End Get
        Set(value As Boolean)
            _Is23Oct = value
        End Set
    End Property
    Private _Is23Nov As Boolean
    Public Property Is23Nov() As Boolean
        Get
            Return _Is23Nov
        End Get
        Set(value As Boolean)
            _Is23Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 23's December flag is par(371), from K(11) of CheckMonthList(6).
    ''' </summary>
    Private _Is23Dec As Boolean
    Public Property Is23Dec() As Boolean
        Get
            Return _Is23Dec
        End Get
        Set(value As Boolean)
            _Is23Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 24 is list position 7. Its first name goes to par(48), its middle initial to par(66),
    ''' its last name to par(84) and its suffix to par(102), all from list position 7.
    ''' </summary>
    Private _L24_FirstName As String
    Public Property L24_FirstName() As String
        Get
            Return _L24_FirstName
        End Get
        Set(value As String)
            _L24_FirstName = value
        End Set
    End Property
    Private _L24_MI As String
    Public Property L24_MI() As String
        Get
            Return _L24_MI
        End Get
        Set(value As String)
            _L24_MI = value
        End Set
    End Property
    Private _L24_LastName As String
    Public Property L24_LastName() As String
        Get
            Return _L24_LastName
        End Get
        Set(value As String)
            _L24_LastName = value
        End Set
    End Property
    Private _L24_Suffix As String
    Public Property L24_Suffix() As String
        Get
            Return _L24_Suffix
        End Get
        Set(value As String)
            _L24_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 24's identification number is SSNList(7) at par(120), and its birth date is DOBList(7)
    ''' at par(138).
    ''' </summary>
    Private _L24_TIN As String
    Public Property L24_TIN() As String
        Get
            Return _L24_TIN
        End Get
        Set(value As String)
            _L24_TIN = value
        End Set
    End Property
    Private _L24_Dob As String
    Public Property L24_Dob() As String
        Get
            Return _L24_Dob
        End Get
        Set(value As String)
            _L24_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 24's all-months flag is checkAllMonthList(7) at par(156).
    ''' </summary>
    Private _Is24AllMonths As Boolean
    Public Property Is24AllMonths() As Boolean
        Get
            Return _Is24AllMonths
        End Get
        Set(value As Boolean)
            _Is24AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 24's month flags come from CheckMonthList(7). January is par(174) and June is par(264).
    ''' </summary>
    Private _Is24Jan As Boolean
    Public Property Is24Jan() As Boolean
        Get
            Return _Is24Jan
        End Get
        Set(value As Boolean)
            _Is24Jan = value
        End Set
    End Property
    Private _Is24Feb As Boolean
    Public Property Is24Feb() As Boolean
        Get
            Return _Is24Feb
        End Get
        Set(value As Boolean)
            _Is24Feb = value
        End Set
    End Property
    Private _Is24Mar As Boolean
    Public Property Is24Mar() As Boolean
        Get
            Return _Is24Mar
        End Get
        Set(value As Boolean)
            _Is24Mar = value
        End Set
    End Property
    Private _Is24April As Boolean
    Public Property Is24April() As Boolean
        Get
            Return _Is24April
        End Get
        Set(value As Boolean)
            _Is24April = value
        End Set
    End Property
    Private _Is24May As Boolean
    Public Property Is24May() As Boolean
        Get
            Return _Is24May
        End Get
        Set(value As Boolean)
            _Is24May = value
        End Set
    End Property
    Private _Is24June As Boolean
    Public Property Is24June() As Boolean
        Get
            Return _Is24June
        End Get
        Set(value As Boolean)
            _Is24June = value
        End Set
    End Property
    Private _Is24July As Boolean
    Public Property Is24July() As Boolean
        Get
            Return _Is24July
        End Get
        Set(value As Boolean)
            _Is24July = value
        End Set
    End Property
    Private _Is24Aug As Boolean
    Public Property Is24Aug() As Boolean
        Get
            Return _Is24Aug
        End Get
        Set(value As Boolean)
            _Is24Aug = value
        End Set
    End Property
    Private _Is24Sep As Boolean
    Public Property Is24Sep() As Boolean
        Get
            Return _Is24Sep
        End Get
        Set(value As Boolean)
            _Is24Sep = value
        End Set
    End Property
    Private _Is24Oct As Boolean
    Public Property Is24Oct() As Boolean
        Get
            Return _Is24Oct
        End Get
        Set(value As Boolean)
            _Is24Oct = value
        End Set
    End Property
    Private _Is24Nov As Boolean
    Public Property Is24Nov() As Boolean
        Get
            Return _Is24Nov
        End Get
        Set(value As Boolean)
            _Is24Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 24's December flag is K(11) of CheckMonthList(7), at par(372).
    ''' </summary>
    Private _Is24Dec As Boolean
    Public Property Is24Dec() As Boolean
        Get
            Return _Is24Dec
        End Get
        Set(value As Boolean)
            _Is24Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 25 is list position 8. Its names go from position 8 of the four name lists to par(49),
    ''' par(67), par(85) and par(103).
    ''' </summary>
    Private _L25_FirstName As String
    Public Property L25_FirstName() As String
        Get
            Return _L25_FirstName
        End Get
        Set(value As String)
            _L25_FirstName = value
        End Set
    End Property
    Private _L25_MI As String
    Public Property L25_MI() As String
        Get
            Return _L25_MI
        End Get
        Set(value As String)
            _L25_MI = value
        End Set
    End Property
    Private _L25_LastName As String
    Public Property L25_LastName() As String
        Get
            Return _L25_LastName
        End Get
        Set(value As String)
            _L25_LastName = value
        End Set
    End Property
    Private _L25_Suffix As String
    Public Property L25_Suffix() As String
        Get
            Return _L25_Suffix
        End Get
        Set(value As String)
            _L25_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 25 sends SSNList(8) at par(121) and DOBList(8) at par(139).
    ''' </summary>
    Private _L25_TIN As String
    Public Property L25_TIN() As String
        Get
            Return _L25_TIN
        End Get
        Set(value As String)
            _L25_TIN = value
        End Set
    End Property
    Private _L25_Dob As String
    Public Property L25_Dob() As String
        Get
            Return _L25_Dob
        End Get
        Set(value As String)
            _L25_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 25's all-months flag is sent from checkAllMonthList(8) at par(157).
    ''' </summary>
    Private _Is25AllMonths As Boolean
    Public Property Is25AllMonths() As Boolean
        Get
            Return _Is25AllMonths
        End Get
        Set(value As Boolean)
            _Is25AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 25's months are CheckMonthList(8). January is par(175), February is par(193) and June is
    ''' par(265).
    ''' </summary>
    Private _Is25Jan As Boolean
    Public Property Is25Jan() As Boolean
        Get
            Return _Is25Jan
        End Get
        Set(value As Boolean)
            _Is25Jan = value
        End Set
    End Property
    Private _Is25Feb As Boolean
    Public Property Is25Feb() As Boolean
        Get
            Return _Is25Feb
        End Get
        Set(value As Boolean)
            _Is25Feb = value
        End Set
    End Property
    Private _Is25Mar As Boolean
    Public Property Is25Mar() As Boolean
        Get
            Return _Is25Mar
        End Get
        Set(value As Boolean)
            _Is25Mar = value
        End Set
    End Property
    Private _Is25April As Boolean
    Public Property Is25April() As Boolean
        Get
            Return _Is25April
        End Get
        Set(value As Boolean)
            _Is25April = value
        End Set
    End Property
    Private _Is25May As Boolean
    Public Property Is25May() As Boolean
        Get
            Return _Is25May
        End Get
        Set(value As Boolean)
            _Is25May = value
        End Set
    End Property
    Private _Is25June As Boolean
    Public Property Is25June() As Boolean
        Get
            Return _Is25June
        End Get
        Set(value As Boolean)
            _Is25June = value
        End Set
    End Property
    Private _Is25July As Boolean
    Public Property Is25July() As Boolean
        Get
            Return _Is25July
        End Get
        Set(value As Boolean)
            _Is25July = value
        End Set
    End Property
    Private _Is25Aug As Boolean
    Public Property Is25Aug() As Boolean
        Get
            Return _Is25Aug
        End Get
        Set(value As Boolean)
            _Is25Aug = value
        End Set
    End Property
    Private _Is25Sep As Boolean
    Public Property Is25Sep() As Boolean
        Get
            Return _Is25Sep
        End Get
        Set(value As Boolean)
            _Is25Sep = value
        End Set
    End Property
    Private _Is25Oct As Boolean
    Public Property Is25Oct() As Boolean
        Get
            Return _Is25Oct
        End Get
        Set(value As Boolean)
            _Is25Oct = value
        End Set
    End Property
    Private _Is25Nov As Boolean
    Public Property Is25Nov() As Boolean
        Get
            Return _Is25Nov
        End Get
        Set(value As Boolean)
            _Is25Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 25's December flag lands at par(373) from K(11) of CheckMonthList(8).
    ''' </summary>
    Private _Is25Dec As Boolean
    Public Property Is25Dec() As Boolean
        Get
            Return _Is25Dec
        End Get
        Set(value As Boolean)
            _Is25Dec = value
        End Set
    End Property


    ''' <summary>
    ''' Row 26 is list position 9. The save binds its four name values at par(50), par(68), par(86)
    ''' and par(104) from list position 9, not from these L26 properties.
    ''' </summary>
    Private _L26_FirstName As String
    Public Property L26_FirstName() As String
        Get
            Return _L26_FirstName
        End Get
        Set(value As String)
            _L26_FirstName = value
        End Set
    End Property
    Private _L26_MI As String
    Public Property L26_MI() As String
        Get
            Return _L26_MI
        End Get
        Set(value As String)
            _L26_MI = value
        End Set
    End Property
    Private _L26_LastName As String
    Public Property L26_LastName() As String
        Get
            Return _L26_LastName
        End Get
        Set(value As String)
            _L26_LastName = value
        End Set
    End Property
    Private _L26_Suffix As String
    Public Property L26_Suffix() As String
        Get
            Return _L26_Suffix
        End Get
        Set(value As String)
            _L26_Suffix = value
        End Set
    End Property


    ''' <summary>
    ''' Row 26's identification number is SSNList(9) at par(122), and its birth date is DOBList(9)
    ''' at par(140).
    ''' </summary>
    Private _L26_TIN As String
    Public Property L26_TIN() As String
        Get
            Return _L26_TIN
        End Get
        Set(value As String)
            _L26_TIN = value
        End Set
    End Property


    Private _L26_Dob As String
    Public Property L26_Dob() As String
        Get
            Return _L26_Dob
        End Get
        Set(value As String)
            _L26_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 26's all-months flag is checkAllMonthList(9) at par(158).
    ''' </summary>
    Private _Is26AllMonths As Boolean
    Public Property Is26AllMonths() As Boolean
        Get
            Return _Is26AllMonths
        End Get
        Set(value As Boolean)
            _Is26AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 26's month flags are CheckMonthList(9). January is par(176) and June is par(266).
    ''' </summary>
    Private _Is26Jan As Boolean
    Public Property Is26Jan() As Boolean
        Get
            Return _Is26Jan
        End Get
        Set(value As Boolean)
            _Is26Jan = value
        End Set
    End Property
    Private _Is26Feb As Boolean
    Public Property Is26Feb() As Boolean
        Get
            Return _Is26Feb
        End Get
        Set(value As Boolean)
            _Is26Feb = value
        End Set
    End Property
    Private _Is26Mar As Boolean
    Public Property Is26Mar() As Boolean
        Get
            Return _Is26Mar
        End Get
        Set(value As Boolean)
            _Is26Mar = value
        End Set
    End Property
    Private _Is26April As Boolean
    Public Property Is26April() As Boolean
        Get
            Return _Is26April
        End Get
        Set(value As Boolean)
            _Is26April = value
        End Set
    End Property
    Private _Is26May As Boolean
    Public Property Is26May() As Boolean
        Get
            Return _Is26May
        End Get
        Set(value As Boolean)
            _Is26May = value
        End Set
    End Property
    Private _Is26June As Boolean
    Public Property Is26June() As Boolean
        Get
            Return _Is26June
        End Get
        Set(value As Boolean)
            _Is26June = value
        End Set
    End Property
    Private _Is26July As Boolean
    Public Property Is26July() As Boolean
        Get
            Return _Is26July
        End Get
        Set(value As Boolean)
            _Is26July = value
        End Set
    End Property
    Private _Is26Aug As Boolean
    Public Property Is26Aug() As Boolean
        Get
            Return _Is26Aug
        End Get
        Set(value As Boolean)
            _Is26Aug = value
        End Set
    End Property
    Private _Is26Sep As Boolean
    Public Property Is26Sep() As Boolean
        Get
            Return _Is26Sep
        End Get
        Set(value As Boolean)
            _Is26Sep = value
        End Set
    End Property
    Private _Is26Oct As Boolean
    Public Property Is26Oct() As Boolean
        Get
            Return _Is26Oct
        End Get
        Set(value As Boolean)
            _Is26Oct = value
        End Set
    End Property
    Private _Is26Nov As Boolean
    Public Property Is26Nov() As Boolean
        Get
            Return _Is26Nov
        End Get
        Set(value As Boolean)
            _Is26Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 26's December flag is K(11) of CheckMonthList(9), sent at par(374).
    ''' </summary>
    Private _Is26Dec As Boolean
    Public Property Is26Dec() As Boolean
        Get
            Return _Is26Dec
        End Get
        Set(value As Boolean)
            _Is26Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 27 is list position 10. Its names go to par(51), par(69), par(87) and par(105) from
    ''' position 10 of FNameList, MNameList, LNameList and SuffixList.
    ''' </summary>
    Private _L27_FirstName As String
    Public Property L27_FirstName() As String
        Get
            Return _L27_FirstName
        End Get
        Set(value As String)
            _L27_FirstName = value
        End Set
    End Property
    Private _L27_MI As String
    Public Property L27_MI() As String
        Get
            Return _L27_MI
        End Get
        Set(value As String)
            _L27_MI = value
        End Set
    End Property
    Private _L27_LastName As String
    Public Property L27_LastName() As String
        Get
            Return _L27_LastName
        End Get
        Set(value As String)
            _L27_LastName = value
        End Set
    End Property
    Private _L27_Suffix As String
    Public Property L27_Suffix() As String
        Get
            Return _L27_Suffix
        End Get
        Set(value As String)
            _L27_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 27 sends SSNList(10) at par(123) and DOBList(10) at par(141).
    ''' </summary>
    Private _L27_TIN As String
    Public Property L27_TIN() As String
        Get
            Return _L27_TIN
        End Get
        Set(value As String)
            _L27_TIN = value
        End Set
    End Property
    Private _L27_Dob As String
    Public Property L27_Dob() As String
        Get
            Return _L27_Dob
        End Get
        Set(value As String)
            _L27_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 27's all-months flag comes from checkAllMonthList(10) at par(159).
    ''' </summary>
    Private _Is27AllMonths As Boolean
    Public Property Is27AllMonths() As Boolean
        Get
            Return _Is27AllMonths
        End Get
        Set(value As Boolean)
            _Is27AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 27's months come from CheckMonthList(10). January is par(177), June is par(267) and July
    ''' is par(285).
    ''' </summary>
    Private _Is27Jan As Boolean
    Public Property Is27Jan() As Boolean
        Get
            Return _Is27Jan
        End Get
        Set(value As Boolean)
            _Is27Jan = value
        End Set
    End Property
    Private _Is27Feb As Boolean
    Public Property Is27Feb() As Boolean
        Get
            Return _Is27Feb
        End Get
        Set(value As Boolean)
            _Is27Feb = value
        End Set
    End Property
    Private _Is27Mar As Boolean
    Public Property Is27Mar() As Boolean
        Get
            Return _Is27Mar
        End Get
        Set(value As Boolean)
            _Is27Mar = value
        End Set
    End Property
    Private _Is27April As Boolean
    Public Property Is27April() As Boolean
        Get
            Return _Is27April
        End Get
        Set(value As Boolean)
            _Is27April = value
        End Set
    End Property
    Private _Is27May As Boolean
    Public Property Is27May() As Boolean
        Get
            Return _Is27May
        End Get
        Set(value As Boolean)
            _Is27May = value
        End Set
    End Property
    Private _Is27June As Boolean
    Public Property Is27June() As Boolean
        Get
            Return _Is27June
        End Get
        Set(value As Boolean)
            _Is27June = value
        End Set
    End Property
    Private _Is27July As Boolean
    Public Property Is27July() As Boolean
        Get
            Return _Is27July
        End Get
        Set(value As Boolean)
            _Is27July = value
        End Set
    End Property
    Private _Is27Aug As Boolean
    Public Property Is27Aug() As Boolean
        Get
            Return _Is27Aug
        End Get
        Set(value As Boolean)
            _Is27Aug = value
        End Set
    End Property
    Private _Is27Sep As Boolean
    Public Property Is27Sep() As Boolean
        Get
            Return _Is27Sep
        End Get
        Set(value As Boolean)
            _Is27Sep = value
        End Set
    End Property
    Private _Is27Oct As Boolean
    Public Property Is27Oct() As Boolean
        Get
            Return _Is27Oct
        End Get
        Set(value As Boolean)
            _Is27Oct = value
        End Set
    End Property
    Private _Is27Nov As Boolean
    Public Property Is27Nov() As Boolean
        Get
            Return _Is27Nov
        End Get
        Set(value As Boolean)
            _Is27Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 27's December flag is par(375), from K(11) of CheckMonthList(10).
    ''' </summary>
    Private _Is27Dec As Boolean
    Public Property Is27Dec() As Boolean
        Get
            Return _Is27Dec
        End Get
        Set(value As Boolean)
            _Is27Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 28 is list position 11. Its first name, middle initial, last name and suffix are bound
    ''' at par(52), par(70), par(88) and par(106).
    ''' </summary>
    Private _L28_FirstName As String
    Public Property L28_FirstName() As String
        Get
            Return _L28_FirstName
        End Get
        Set(value As String)
            _L28_FirstName = value
        End Set
    End Property
    Private _L28_MI As String
    Public Property L28_MI() As String
        Get
            Return _L28_MI
        End Get
        Set(value As String)
            _L28_MI = value
        End Set
    End Property
    Private _L28_LastName As String
    Public Property L28_LastName() As String
        Get
            Return _L28_LastName
        End Get
        Set(value As String)
            _L28_LastName = value
        End Set
    End Property
    Private _L28_Suffix As String
    Public Property L28_Suffix() As String
        Get
            Return _L28_Suffix
        End Get
        Set(value As String)
            _L28_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 28's identification number is SSNList(11) at par(124), and its birth date is DOBList(11)
    ''' at par(142).
    ''' </summary>
    Private _L28_TIN As String
    Public Property L28_TIN() As String
        Get
            Return _L28_TIN
        End Get
        Set(value As String)
            _L28_TIN = value
        End Set
    End Property
    Private _L28_Dob As String
    Public Property L28_Dob() As String
        Get
            Return _L28_Dob
        End Get
        Set(value As String)
            _L28_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 28's all-months flag is checkAllMonthList(11) at par(160).
    ''' </summary>
    Private _Is28AllMonths As Boolean
    Public Property Is28AllMonths() As Boolean
        Get
            Return _Is28AllMonths
        End Get
        Set(value As Boolean)
            _Is28AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 28's month flags are CheckMonthList(11). January is par(178) and June is par(268).
    ''' </summary>
    Private _Is28Jan As Boolean
    Public Property Is28Jan() As Boolean
        Get
            Return _Is28Jan
        End Get
        Set(value As Boolean)
            _Is28Jan = value
        End Set
    End Property
    Private _Is28Feb As Boolean
    Public Property Is28Feb() As Boolean
        Get
            Return _Is28Feb
        End Get
        Set(value As Boolean)
            _Is28Feb = value
        End Set
    End Property
    Private _Is28Mar As Boolean
    Public Property Is28Mar() As Boolean
        Get
            Return _Is28Mar
        End Get
        Set(value As Boolean)
            _Is28Mar = value
        End Set
    End Property
    Private _Is28April As Boolean
    Public Property Is28April() As Boolean
        Get
            Return _Is28April
        End Get
        Set(value As Boolean)
            _Is28April = value
        End Set
    End Property
    Private _Is28May As Boolean
    Public Property Is28May() As Boolean
        Get
            Return _Is28May
        End Get
        Set(value As Boolean)
            _Is28May = value
        End Set
    End Property
    Private _Is28June As Boolean
    Public Property Is28June() As Boolean
        Get
            Return _Is28June
        End Get
        Set(value As Boolean)
            _Is28June = value
        End Set
    End Property
    Private _Is28July As Boolean
    Public Property Is28July() As Boolean
        Get
            Return _Is28July
        End Get
        Set(value As Boolean)
            _Is28July = value
        End Set
    End Property
    Private _Is28Aug As Boolean
    Public Property Is28Aug() As Boolean
        Get
            Return _Is28Aug
        End Get
        Set(value As Boolean)
            _Is28Aug = value
        End Set
    End Property
    Private _Is28Sep As Boolean
    Public Property Is28Sep() As Boolean
        Get
            Return _Is28Sep
        End Get
        Set(value As Boolean)
            _Is28Sep = value
        End Set
    End Property
    Private _Is28Oct As Boolean
    Public Property Is28Oct() As Boolean
        Get
            Return _Is28Oct
        End Get
        Set(value As Boolean)
            _Is28Oct = value
        End Set
    End Property
    Private _Is28Nov As Boolean
    Public Property Is28Nov() As Boolean
        Get
            Return _Is28Nov
        End Get
        Set(value As Boolean)
            _Is28Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 28's December flag is K(11) of CheckMonthList(11), at par(376).
    ''' </summary>
    Private _Is28Dec As Boolean
    Public Property Is28Dec() As Boolean
        Get
            Return _Is28Dec
        End Get
        Set(value As Boolean)
            _Is28Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 29 is list position 12. Its names come from position 12 of the four name lists and go to
    ''' par(53), par(71), par(89) and par(107).
    ''' </summary>
    Private _L29_FirstName As String
    Public Property L29_FirstName() As String
        Get
            Return _L29_FirstName
        End Get
        Set(value As String)
            _L29_FirstName = value
        End Set
    End Property
    Private _L29_MI As String
    Public Property L29_MI() As String
        Get
            Return _L29_MI
        End Get
        Set(value As String)
            _L29_MI = value
        End Set
    End Property
    Private _L29_LastName As String
    Public Property L29_LastName() As String
        Get
            Return _L29_LastName
        End Get
        Set(value As String)
            _L29_LastName = value
        End Set
    End Property
    Private _L29_Suffix As String
    Public Property L29_Suffix() As String
        Get
            Return _L29_Suffix
        End Get
        Set(value As String)
            _L29_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 29 sends SSNList(12) at par(125) and DOBList(12) at par(143).
    ''' </summary>
    Private _L29_TIN As String
    Public Property L29_TIN() As String
        Get
            Return _L29_TIN
        End Get
        Set(value As String)
            _L29_TIN = value
        End Set
    End Property
    Private _L29_Dob As String
    Public Property L29_Dob() As String
        Get
            Return _L29_Dob
        End Get
        Set(value As String)
            _L29_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 29's all-months flag is sent from checkAllMonthList(12) at par(161).
    ''' </summary>
    Private _Is29AllMonths As Boolean
    Public Property Is29AllMonths() As Boolean
        Get
            Return _Is29AllMonths
        End Get
        Set(value As Boolean)
            _Is29AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 29's months are read from CheckMonthList(12). January is par(179) and June is par(269).
    ''' </summary>
    Private _Is29Jan As Boolean
    Public Property Is29Jan() As Boolean
        Get
            Return _Is29Jan
        End Get
        Set(value As Boolean)
            _Is29Jan = value
        End Set
    End Property
    Private _Is29Feb As Boolean
    Public Property Is29Feb() As Boolean
        Get
            Return _Is29Feb
        End Get
        Set(value As Boolean)
            _Is29Feb = value
        End Set
    End Property
    Private _Is29Mar As Boolean
    Public Property Is29Mar() As Boolean
        Get
            Return _Is29Mar
        End Get
        Set(value As Boolean)
            _Is29Mar = value
        End Set
    End Property
    Private _Is29April As Boolean
    Public Property Is29April() As Boolean
        Get
            Return _Is29April
        End Get
        Set(value As Boolean)
            _Is29April = value
        End Set
    End Property
    Private _Is29May As Boolean
    Public Property Is29May() As Boolean
        Get
            Return _Is29May
        End Get
        Set(value As Boolean)
            _Is29May = value
        End Set
    End Property
    Private _Is29June As Boolean
    Public Property Is29June() As Boolean
        Get
            Return _Is29June
        End Get
        Set(value As Boolean)
            _Is29June = value
        End Set
    End Property
    Private _Is29July As Boolean
    Public Property Is29July() As Boolean
        Get
            Return _Is29July
        End Get
        Set(value As Boolean)
            _Is29July = value
        End Set
    End Property
    Private _Is29Aug As Boolean
    Public Property Is29Aug() As Boolean
        Get
            Return _Is29Aug
        End Get
        Set(value As Boolean)
            _Is29Aug = value
        End Set
    End Property
    Private _Is29Sep As Boolean
    Public Property Is29Sep() As Boolean
        Get
            Return _Is29Sep
        End Get
        Set(value As Boolean)
            _Is29Sep = value
        End Set
    End Property
    Private _Is29Oct As Boolean
    Public Property Is29Oct() As Boolean
        Get
            Return _Is29Oct
        End Get
        Set(value As Boolean)
            _Is29Oct = value
        End Set
    End Property
    Private _Is29Nov As Boolean
    Public Property Is29Nov() As Boolean
        Get
            Return _Is29Nov
        End Get
        Set(value As Boolean)
            _Is29Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 29's December flag lands at par(377) from K(11) of CheckMonthList(12).
    ''' </summary>
    Private _Is29Dec As Boolean
    Public Property Is29Dec() As Boolean
        Get
            Return _Is29Dec
        End Get
        Set(value As Boolean)
            _Is29Dec = value
        End Set
    End Property


    ''' <summary>
    ''' Row 30 is list position 13. Its names are bound at par(54), par(72), par(90) and par(108)
    ''' from list position 13; these properties are not read.
    ''' </summary>
    Private _L30_FirstName As String
    Public Property L30_FirstName() As String
        Get
            Return _L30_FirstName
        End Get
        Set(value As String)
            _L30_FirstName = value
        End Set
    End Property
    Private _L30_MI As String
    Public Property L30_MI() As String
        Get
            Return _L30_MI
        End Get
        Set(value As String)
            _L30_MI = value
        End Set
    End Property
    Private _L30_LastName As String
    Public Property L30_LastName() As String
        Get
            Return _L30_LastName
        End Get
        Set(value As String)
            _L30_LastName = value
        End Set
    End Property
    Private _L30_Suffix As String
    Public Property L30_Suffix() As String
        Get
            Return _L30_Suffix
        End Get
        Set(value As String)
            _L30_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 30's identification number is SSNList(13) at par(126), and its birth date is DOBList(13)
    ''' at par(144).
    ''' </summary>
    Private _L30_TIN As String
    Public Property L30_TIN() As String
        Get
            Return _L30_TIN
        End Get
        Set(value As String)
            _L30_TIN = value
        End Set
    End Property
    Private _L30_Dob As String
    Public Property L30_Dob() As String
        Get
            Return _L30_Dob
        End Get
        Set(value As String)
            _L30_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 30's all-months flag is checkAllMonthList(13) at par(162).
    ''' </summary>
    Private _Is30AllMonths As Boolean
    Public Property Is30AllMonths() As Boolean
        Get
            Return _Is30AllMonths
        End Get
        Set(value As Boolean)
            _Is30AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 30's month flags come from CheckMonthList(13). January is par(180), May is par(252) and
    ''' June is par(270).
    ''' </summary>
    Private _Is30Jan As Boolean
    Public Property Is30Jan() As Boolean
        Get
            Return _Is30Jan
        End Get
        Set(value As Boolean)
            _Is30Jan = value
        End Set
    End Property
    Private _Is30Feb As Boolean
    Public Property Is30Feb() As Boolean
        Get
            Return _Is30Feb
        End Get
        Set(value As Boolean)
            _Is30Feb = value
        End Set
    End Property
    Private _Is30Mar As Boolean
    Public Property Is30Mar() As Boolean
        Get
            Return _Is30Mar
        End Get
        Set(value As Boolean)
            _Is30Mar = value
        End Set
    End Property
    Private _Is30April As Boolean
    Public Property Is30April() As Boolean
        Get
            Return _Is30April
        End Get
        Set(value As Boolean)
            _Is30April = value
        End Set
    End Property
    Private _Is30May As Boolean
    Public Property Is30May() As Boolean
        Get
            Return _Is30May
        End Get
        Set(value As Boolean)
            _Is30May = value
        End Set
    End Property
    Private _Is30June As Boolean
    Public Property Is30June() As Boolean
        Get
            Return _Is30June
        End Get
        Set(value As Boolean)
            _Is30June = value
        End Set
    End Property
    Private _Is30July As Boolean
    Public Property Is30July() As Boolean
        Get
            Return _Is30July
        End Get
        Set(value As Boolean)
            _Is30July = value
        End Set
    End Property
    Private _Is30Aug As Boolean
    Public Property Is30Aug() As Boolean
        Get
            Return _Is30Aug
        End Get
        Set(value As Boolean)
            _Is30Aug = value
        End Set
    End Property
    Private _Is30Sep As Boolean
    Public Property Is30Sep() As Boolean
        Get
            Return _Is30Sep
        End Get
        Set(value As Boolean)
            _Is30Sep = value
        End Set
    End Property
    Private _Is30Oct As Boolean
    Public Property Is30Oct() As Boolean
        Get
            Return _Is30Oct
        End Get
        Set(value As Boolean)
            _Is30Oct = value
        End Set
    End Property
    Private _Is30Nov As Boolean
    Public Property Is30Nov() As Boolean
        Get
            Return _Is30Nov
        End Get
        Set(value As Boolean)
            _Is30Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 30's December flag is K(11) of CheckMonthList(13), sent at par(378).
    ''' </summary>
    Private _Is30Dec As Boolean
    Public Property Is30Dec() As Boolean
        Get
            Return _Is30Dec
        End Get
        Set(value As Boolean)
            _Is30Dec = value
        End Set
    End Property


    ''' <summary>
    ''' Row 31 is list position 14. Its first name goes to par(55), its middle initial to par(73),
    ''' its last name to par(91) and its suffix to par(109).
    ''' </summary>
    Private _L31_FirstName As String
    Public Property L31_FirstName() As String
        Get
            Return _L31_FirstName
        End Get
        Set(value As String)
            _L31_FirstName = value
        End Set
    End Property
    Private _L31_MI As String
    Public Property L31_MI() As String
        Get
            Return _L31_MI
        End Get
        Set(value As String)
            _L31_MI = value
        End Set
    End Property
    Private _L31_LastName As String
    Public Property L31_LastName() As String
        Get
            Return _L31_LastName
        End Get
        Set(value As String)
            _L31_LastName = value
        End Set
    End Property
    Private _L31_Suffix As String
    Public Property L31_Suffix() As String
        Get
            Return _L31_Suffix
        End Get
        Set(value As String)
            _L31_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 31 sends SSNList(14) at par(127) and DOBList(14) at par(145).
    ''' </summary>
    Private _L31_TIN As String
    Public Property L31_TIN() As String
        Get
            Return _L31_TIN
        End Get
        Set(value As String)
            _L31_TIN = value
        End Set
    End Property
    Private _L31_Dob As String
    Public Property L31_Dob() As String
        Get
            Return _L31_Dob
        End Get
        Set(value As String)
            _L31_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 31's all-months flag comes from checkAllMonthList(14) at par(163).
    ''' </summary>
    Private _Is31AllMonths As Boolean
    Public Property Is31AllMonths() As Boolean
        Get
            Return _Is31AllMonths
        End Get
        Set(value As Boolean)
            _Is31AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 31's months are CheckMonthList(14). January is par(181), June is par(271) and August is
    ''' par(307).
    ''' </summary>
    Private _Is31Jan As Boolean
    Public Property Is31Jan() As Boolean
        Get
            Return _Is31Jan
        End Get
        Set(value As Boolean)
            _Is31Jan = value
        End Set
    End Property
    Private _Is31Feb As Boolean
    Public Property Is31Feb() As Boolean
        Get
            Return _Is31Feb
        End Get
        Set(value As Boolean)
            _Is31Feb = value
        End Set
    End Property
    Private _Is31Mar As Boolean
    Public Property Is31Mar() As Boolean
        Get
            Return _Is31Mar
        End Get
        Set(value As Boolean)
            _Is31Mar = value
        End Set
    End Property
    Private _Is31April As Boolean
    Public Property Is31April() As Boolean
        Get
            Return _Is31April
        End Get
        Set(value As Boolean)
            _Is31April = value
        End Set
    End Property
    Private _Is31May As Boolean
    Public Property Is31May() As Boolean
        Get
            Return _Is31May
        End Get
        Set(value As Boolean)
            _Is31May = value
        End Set
    End Property
    Private _Is31June As Boolean
    Public Property Is31June() As Boolean
        Get
            Return _Is31June
        End Get
        Set(value As Boolean)
            _Is31June = value
        End Set
    End Property
    Private _Is31July As Boolean
    Public Property Is31July() As Boolean
        Get
            Return _Is31July
        End Get
        Set(value As Boolean)
            _Is31July = value
        End Set
    End Property
    Private _Is31Aug As Boolean
    Public Property Is31Aug() As Boolean
        Get
            Return _Is31Aug
        End Get
        Set(value As Boolean)
            _Is31Aug = value
        End Set
    End Property
    Private _Is31Sep As Boolean
    Public Property Is31Sep() As Boolean
        Get
            Return _Is31Sep
        End Get
        Set(value As Boolean)
            _Is31Sep = value
        End Set
    End Property
    Private _Is31Oct As Boolean
    Public Property Is31Oct() As Boolean
        Get
            Return _Is31Oct
        End Get
        Set(value As Boolean)
            _Is31Oct = value
        End Set
    End Property
    Private _Is31Nov As Boolean
    Public Property Is31Nov() As Boolean
        Get
            Return _Is31Nov
        End Get
        Set(value As Boolean)
            _Is31Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 31's December flag is par(379), from K(11) of CheckMonthList(14).
    ''' </summary>
    Private _Is31Dec As Boolean
    Public Property Is31Dec() As Boolean
        Get
            Return _Is31Dec
        End Get
        Set(value As Boolean)
            _Is31Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 32 is list position 15. Its names go from position 15 of the four name lists to par(56),
    ''' par(74), par(92) and par(110).
    ''' </summary>
    Private _L32_FirstName As String
    Public Property L32_FirstName() As String
        Get
            Return _L32_FirstName
        End Get
        Set(value As String)
            _L32_FirstName = value
        End Set
    End Property
    Private _L32_MI As String
    Public Property L32_MI() As String
        Get
            Return _L32_MI
        End Get
        Set(value As String)
            _L32_MI = value
        End Set
    End Property
    Private _L32_LastName As String
    Public Property L32_LastName() As String
        Get
            Return _L32_LastName
        End Get
        Set(value As String)
            _L32_LastName = value
        End Set
    End Property
    Private _L32_Suffix As String
    Public Property L32_Suffix() As String
        Get
            Return _L32_Suffix
        End Get
        Set(value As String)
            _L32_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 32's identification number is SSNList(15) at par(128), and its birth date is DOBList(15)
    ''' at par(146).
    ''' </summary>
    Private _L32_TIN As String
    Public Property L32_TIN() As String
        Get
            Return _L32_TIN
        End Get
        Set(value As String)
            _L32_TIN = value
        End Set
    End Property
    Private _L32_Dob As String
    Public Property L32_Dob() As String
        Get
            Return _L32_Dob
        End Get
        Set(value As String)
            _L32_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 32's all-months flag is checkAllMonthList(15) at par(164).
    ''' </summary>
    Private _Is32AllMonths As Boolean
    Public Property Is32AllMonths() As Boolean
        Get
            Return _Is32AllMonths
        End Get
        Set(value As Boolean)
            _Is32AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 32's month flags are CheckMonthList(15). January is par(182) and June is par(272).
    ''' </summary>
    Private _Is32Jan As Boolean
    Public Property Is32Jan() As Boolean
        Get
            Return _Is32Jan
        End Get
        Set(value As Boolean)
            _Is32Jan = value
        End Set
    End Property
    Private _Is32Feb As Boolean
    Public Property Is32Feb() As Boolean
        Get
            Return _Is32Feb
        End Get
        Set(value As Boolean)
            _Is32Feb = value
        End Set
    End Property
    Private _Is32Mar As Boolean
    Public Property Is32Mar() As Boolean
        Get
            Return _Is32Mar
        End Get
        Set(value As Boolean)
            _Is32Mar = value
        End Set
    End Property
    Private _Is32April As Boolean
    Public Property Is32April() As Boolean
        Get
            Return _Is32April
        End Get
        Set(value As Boolean)
            _Is32April = value
        End Set
    End Property
    Private _Is32May As Boolean
    Public Property Is32May() As Boolean
        Get
            Return _Is32May
        End Get
        Set(value As Boolean)
            _Is32May = value
        End Set
    End Property
    Private _Is32June As Boolean
    Public Property Is32June() As Boolean
        Get
            Return _Is32June
        End Get
        Set(value As Boolean)
            _Is32June = value
        End Set
    End Property
    Private _Is32July As Boolean
    Public Property Is32July() As Boolean
        Get
            Return _Is32July
        End Get
        Set(value As Boolean)
            _Is32July = value
        End Set
    End Property
    Private _Is32Aug As Boolean
    Public Property Is32Aug() As Boolean
        Get
            Return _Is32Aug
        End Get
        Set(value As Boolean)
            _Is32Aug = value
        End Set
    End Property
    Private _Is32Sep As Boolean
    Public Property Is32Sep() As Boolean
        Get
            Return _Is32Sep
        End Get
        Set(value As Boolean)
            _Is32Sep = value
        End Set
    End Property
    Private _Is32Oct As Boolean
    Public Property Is32Oct() As Boolean
        Get
            Return _Is32Oct
        End Get
        Set(value As Boolean)
            _Is32Oct = value
        End Set
    End Property
    Private _Is32Nov As Boolean
    Public Property Is32Nov() As Boolean
        Get
            Return _Is32Nov
        End Get
        Set(value As Boolean)
            _Is32Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 32's December flag is K(11) of CheckMonthList(15), at par(380).
    ''' </summary>
    Private _Is32Dec As Boolean
    Public Property Is32Dec() As Boolean
        Get
            Return _Is32Dec
        End Get
        Set(value As Boolean)
            _Is32Dec = value
        End Set
    End Property

    ''' <summary>
    ''' Row 33 is list position 16. The save binds its names at par(57), par(75), par(93) and
    ''' par(111) from list position 16.
    ''' </summary>
    Private _L33_FirstName As String
    Public Property L33_FirstName() As String
        Get
            Return _L33_FirstName
        End Get
        Set(value As String)
            _L33_FirstName = value
        End Set
    End Property
    Private _L33_MI As String
    Public Property L33_MI() As String
        Get
            Return _L33_MI
        End Get
        Set(value As String)
            _L33_MI = value
        End Set
    End Property
    Private _L33_LastName As String
    Public Property L33_LastName() As String
        Get
            Return _L33_LastName
        End Get
        Set(value As String)
            _L33_LastName = value
        End Set
    End Property
    Private _L33_Suffix As String
    Public Property L33_Suffix() As String
        Get
            Return _L33_Suffix
        End Get
        Set(value As String)
            _L33_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 33 sends SSNList(16) at par(129) and DOBList(16) at par(147).
    ''' </summary>
    Private _L33_TIN As String
    Public Property L33_TIN() As String
        Get
            Return _L33_TIN
        End Get
        Set(value As String)
            _L33_TIN = value
        End Set
    End Property
    Private _L33_Dob As String
    Public Property L33_Dob() As String
        Get
            Return _L33_Dob
        End Get
        Set(value As String)
            _L33_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 33's all-months flag is sent from checkAllMonthList(16) at par(165).
    ''' </summary>
    Private _Is33AllMonths As Boolean
    Public Property Is33AllMonths() As Boolean
        Get
            Return _Is33AllMonths
        End Get
        Set(value As Boolean)
            _Is33AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 33's months come from CheckMonthList(16). January is par(183), June is par(273) and
    ''' October is par(345).
    ''' </summary>
    Private _Is33Jan As Boolean
    Public Property Is33Jan() As Boolean
        Get
            Return _Is33Jan
        End Get
        Set(value As Boolean)
            _Is33Jan = value
        End Set
    End Property
    Private _Is33Feb As Boolean
    Public Property Is33Feb() As Boolean
        Get
            Return _Is33Feb
        End Get
        Set(value As Boolean)
            _Is33Feb = value
        End Set
    End Property
    Private _Is33Mar As Boolean
    Public Property Is33Mar() As Boolean
        Get
            Return _Is33Mar
        End Get
        Set(value As Boolean)
            _Is33Mar = value
        End Set
    End Property
    Private _Is33April As Boolean
    Public Property Is33April() As Boolean
        Get
            Return _Is33April
        End Get
        Set(value As Boolean)
            _Is33April = value
        End Set
    End Property
    Private _Is33May As Boolean
    Public Property Is33May() As Boolean
        Get
            Return _Is33May
        End Get
        Set(value As Boolean)
            _Is33May = value
        End Set
    End Property
    Private _Is33June As Boolean
    Public Property Is33June() As Boolean
        Get
            Return _Is33June
        End Get
        Set(value As Boolean)
            _Is33June = value
        End Set
    End Property
    Private _Is33July As Boolean
    Public Property Is33July() As Boolean
        Get
            Return _Is33July
        End Get
        Set(value As Boolean)
            _Is33July = value
        End Set
    End Property
    Private _Is33Aug As Boolean
    Public Property Is33Aug() As Boolean
        Get
            Return _Is33Aug
        End Get
        Set(value As Boolean)
            _Is33Aug = value
        End Set
    End Property
    Private _Is33Sep As Boolean
    Public Property Is33Sep() As Boolean
        Get
            Return _Is33Sep
        End Get
        Set(value As Boolean)
            _Is33Sep = value
        End Set
    End Property
    Private _Is33Oct As Boolean
    Public Property Is33Oct() As Boolean
        Get
            Return _Is33Oct
        End Get
        Set(value As Boolean)
            _Is33Oct = value
        End Set
    End Property
    Private _Is33Nov As Boolean
    Public Property Is33Nov() As Boolean
        Get
            Return _Is33Nov
        End Get
        Set(value As Boolean)
            _Is33Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 33's December flag lands at par(381) from K(11) of CheckMonthList(16).
    ''' </summary>
    Private _Is33Dec As Boolean
    Public Property Is33Dec() As Boolean
        Get
            Return _Is33Dec
        End Get
        Set(value As Boolean)
            _Is33Dec = value
        End Set
    End Property


    ''' <summary>
    ''' Row 34 is list position 17, the last position read. Its names go to par(58), par(76),
    ''' par(94) and par(112), the final slot of each name block.
    ''' </summary>
    Private _L34_FirstName As String
    Public Property L34_FirstName() As String
        Get
            Return _L34_FirstName
        End Get
        Set(value As String)
            _L34_FirstName = value
        End Set
    End Property
    Private _L34_MI As String
    Public Property L34_MI() As String
        Get
            Return _L34_MI
        End Get
        Set(value As String)
            _L34_MI = value
        End Set
    End Property
    Private _L34_LastName As String
    Public Property L34_LastName() As String
        Get
            Return _L34_LastName
        End Get
        Set(value As String)
            _L34_LastName = value
        End Set
    End Property
    Private _L34_Suffix As String
    Public Property L34_Suffix() As String
        Get
            Return _L34_Suffix
        End Get
        Set(value As String)
            _L34_Suffix = value
        End Set
    End Property
    ''' <summary>
    ''' Row 34's identification number is SSNList(17) at par(130), and its birth date is DOBList(17)
    ''' at par(148), the last birth-date slot.
    ''' </summary>
    Private _L34_TIN As String
    Public Property L34_TIN() As String
        Get
            Return _L34_TIN
        End Get
        Set(value As String)
            _L34_TIN = value
        End Set
    End Property
    Private _L34_Dob As String
    Public Property L34_Dob() As String
        Get
            Return _L34_Dob
        End Get
        Set(value As String)
            _L34_Dob = value
        End Set
    End Property
    ''' <summary>
    ''' Row 34's all-months flag is checkAllMonthList(17) at par(166), the last all-months slot.
    ''' </summary>
    Private _Is34AllMonths As Boolean
    Public Property Is34AllMonths() As Boolean
        Get
            Return _Is34AllMonths
        End Get
        Set(value As Boolean)
            _Is34AllMonths = value
        End Set
    End Property
    ''' <summary>
    ''' Row 34's month flags are CheckMonthList(17), the last inner list read. January is par(184),
    ''' March is par(220) and June is par(274).
    ''' </summary>
    Private _Is34Jan As Boolean
    Public Property Is34Jan() As Boolean
        Get
            Return _Is34Jan
        End Get
        Set(value As Boolean)
            _Is34Jan = value
        End Set
    End Property
    Private _Is34Feb As Boolean
    Public Property Is34Feb() As Boolean
        Get
            Return _Is34Feb
        End Get
        Set(value As Boolean)
            _Is34Feb = value
        End Set
    End Property
    Private _Is34Mar As Boolean
    Public Property Is34Mar() As Boolean
        Get
            Return _Is34Mar
        End Get
        Set(value As Boolean)
            _Is34Mar = value
        End Set
    End Property
    Private _Is34April As Boolean
    Public Property Is34April() As Boolean
        Get
            Return _Is34April
        End Get
        Set(value As Boolean)
            _Is34April = value
        End Set
    End Property
    Private _Is34May As Boolean
    Public Property Is34May() As Boolean
        Get
            Return _Is34May
        End Get
        Set(value As Boolean)
            _Is34May = value
        End Set
    End Property
    Private _Is34June As Boolean
    Public Property Is34June() As Boolean
        Get
            Return _Is34June
        End Get
        Set(value As Boolean)
            _Is34June = value
        End Set
    End Property
    Private _Is34July As Boolean
    Public Property Is34July() As Boolean
        Get
            Return _Is34July
        End Get
        Set(value As Boolean)
            _Is34July = value
        End Set
    End Property
    Private _Is34Aug As Boolean
    Public Property Is34Aug() As Boolean
        Get
            Return _Is34Aug
        End Get
        Set(value As Boolean)
            _Is34Aug = value
        End Set
    End Property
    Private _Is34Sep As Boolean
    Public Property Is34Sep() As Boolean
        Get
            Return _Is34Sep
        End Get
        Set(value As Boolean)
            _Is34Sep = value
        End Set
    End Property
    Private _Is34Oct As Boolean
    Public Property Is34Oct() As Boolean
        Get
            Return _Is34Oct
        End Get
        Set(value As Boolean)
            _Is34Oct = value
        End Set
    End Property
    Private _Is34Nov As Boolean
    Public Property Is34Nov() As Boolean
        Get
            Return _Is34Nov
        End Get
        Set(value As Boolean)
            _Is34Nov = value
        End Set
    End Property
    ''' <summary>
    ''' Row 34's December flag is K(11) of CheckMonthList(17), at par(382), the highest monthly
    ''' slot.
    ''' </summary>
    Private _Is34Dec As Boolean
    Public Property Is34Dec() As Boolean
        Get
            Return _Is34Dec
        End Get
        Set(value As Boolean)
            _Is34Dec = value
        End Set
    End Property
    Private _IsCOVERAGE As Boolean
    Public Property IsCOVERAGE() As Boolean
        Get
            Return _IsCOVERAGE
        End Get
        Set(value As Boolean)
            _IsCOVERAGE = value
        End Set
    End Property
    Private _CoverageList As List(Of String)
    ''' <summary>
    ''' UpdateTaxData reads entries 0 to 11 as January to December. It must hold at least twelve
    ''' entries. A shorter list raises an index error that the save catches and returns in its
    ''' dictionary, so nothing is sent.
    ''' </summary>
    Public Property CoverageList() As List(Of String)
        Get
            Return _CoverageList
        End Get
        Set(value As List(Of String))
            _CoverageList = value
        End Set
    End Property
    Private _ContributionList As List(Of String)
    Public Property ContributionList() As List(Of String)
        Get
            Return _ContributionList
        End Get
        Set(value As List(Of String))
            _ContributionList = value
        End Set
    End Property
    Private _Section4980hList As List(Of String)
    ''' <summary>
    ''' This list needs at least twelve entries too, indexes 0 to 11 for January to December. The
    ''' same index-error rule as CoverageList applies.
    ''' </summary>
    Public Property Section4980hList() As List(Of String)
        Get
            Return _Section4980hList
        End Get
        Set(value As List(Of String))
            _Section4980hList = value
        End Set
    End Property
    Private _FNameList As List(Of String)
    ''' <summary>
    ''' Position i is covered-individual row i + 17, so position 0 is row 17 and position 17 is row
    ''' 34. The save reads exactly eighteen entries and needs at least that many. MNameList,
    ''' LNameList, SuffixList, SSNList and DOBList follow the same positions and the same minimum.
    ''' </summary>
    Public Property FNameList() As List(Of String)
        Get
            Return _FNameList
        End Get
        Set(value As List(Of String))
            _FNameList = value
        End Set
    End Property
    ''' <summary>
    ''' Each name list is read in its own loop, in the order first, middle, last, suffix,
    ''' identification number, birth date. A Nothing or short MNameList therefore fails after all
    ''' eighteen first names are bound, and nothing is sent.
    ''' </summary>
    Private _MNameList As List(Of String)
    Public Property MNameList() As List(Of String)
        Get
            Return _MNameList
        End Get
        Set(value As List(Of String))
            _MNameList = value
        End Set
    End Property
    Private _LNameList As List(Of String)
    Public Property LNameList() As List(Of String)
        Get
            Return _LNameList
        End Get
        Set(value As List(Of String))
            _LNameList = value
        End Set
    End Property
    Private _SuffixList As List(Of String)
    Public Property SuffixList() As List(Of String)
        Get
            Return _SuffixList
        End Get
        Set(value As List(Of String))
            _SuffixList = value
        End Set
    End Property
    Private _SSNList As List(Of String)
    Public Property SSNList() As List(Of String)
        Get
            Return _SSNList
        End Get
        Set(value As List(Of String))
            _SSNList = value
        End Set
    End Property
    Private _DOBList As List(Of String)
    Public Property DOBList() As List(Of String)
        Get
            Return _DOBList
        End Get
        Set(value As List(Of String))
            _DOBList = value
        End Set
    End Property
    ''' <summary>
    ''' Needs eighteen Booleans, with position i for row i + 17. A shorter list fails the save at
    ''' the first missing position, before the monthly flags are read.
    ''' </summary>
    Private _checkAllMonthList As List(Of Boolean)
    Public Property checkAllMonthList() As List(Of Boolean)
        Get
            Return _checkAllMonthList
        End Get
        Set(value As List(Of Boolean))
            _checkAllMonthList = value
        End Set
    End Property
    Private _CheckMonthList As List(Of List(Of String))
    ''' <summary>
    ''' The outer list needs eighteen entries, one per row. Each inner list needs twelve month
    ''' values, January to December. The inner values are strings, so the monthly flags go to the
    ''' procedure as text, while the all-months flags go as Booleans.
    ''' </summary>
    Public Property CheckMonthList() As List(Of List(Of String))
        Get
            Return _CheckMonthList
        End Get
        Set(value As List(Of List(Of String)))
            _CheckMonthList = value
        End Set
    End Property
    Private _ExsitingCount As Integer
    Public Property ExsitingCount() As Integer
        Get
            Return _ExsitingCount
        End Get
        Set(value As Integer)
            _ExsitingCount = value
        End Set
    End Property
    Private _RowinExcelCount As Integer
    Public Property RowinExcelCount() As Integer
        Get
            Return _RowinExcelCount
        End Get
        Set(value As Integer)
            _RowinExcelCount = value
        End Set
    End Property

    ''' <summary>
    ''' Deletes this recipient's form identified by TransId from the table named in FormTableName. A
    ''' confirmation is shown only when the procedure reports affected rows. When nothing is
    ''' deleted, nothing is shown. Errors are reported by message box and not rethrown.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            ' Result is assigned only when rows were affected. When nothing is deleted, Delete
            ' returns Nothing rather than a message.
            Dim Result As String
            ' Holds whatever DBUtils.ExecuteNonQuery returns. Only the comparison with 0 below
            ' uses it.
            Dim retVal As Integer
            ' SqlClient binds stored-procedure parameters by name, so the order of the three
            ' entries does not matter to the procedure.
            Dim par(3) As SqlParameter
            ' FormTableName is private and set only in the constructor, so every instance of this
            ' class sends "IrsFormData1095C" here.
            par(0) = New SqlParameter("@FormTable", FormTableName)
            ' TransId is the same form number UpdateTaxData sends as @ClientId, so delete and save
            ' refer to one form by recipient and number.
            par(1) = New SqlParameter("@ClientId", TransId)
            ' The RecipientId property, not a parameter, because Delete takes no arguments.
            par(2) = New SqlParameter("@RecipientId", RecipientId)
            ' The procedure receives the table name as data and picks the table itself.
            ' FormTableName decides which form type is deleted.
            retVal = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", par)
            ' A zero or negative count gives no message, so the user gets no feedback when no row
            ' matched.
            If retVal > 0 Then

                ' This exact text is the only non-error string Delete returns, so callers can
                ' compare against it.
                Result = "Tax form deleted."
                ' The message-box result is stored in StringUtil.RetVar, which lives outside this
                ' class. This method does not read it back.
                StringUtil.RetVar = MyMsg.xMsgBox(Result, "1095-C", MyMsg.FlagType.Info)


            End If
            ' Nothing when no row matched, the success text otherwise. The catch below returns the
            ' error text instead.
            Return Result

        Catch ex As Exception
            ' The error text is shown to the user and returned, so callers can tell a failed
            ' delete from a successful one.
            MsgBox(ex.Message)
            ' An error text and the success text are both plain strings, so a caller tells them
            ' apart only by comparing with "Tax form deleted."
            Return ex.Message
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Loads the filer row into the shared _BaseIrsFormVM.DtFiler and returns that same table. On
    ''' error it shows the message and returns Nothing, so callers must check for Nothing. filerId
    ''' is passed ByRef but not assigned, so the caller's variable stays as it was.
    ''' </summary>
    Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clear runs on the shared table before it is replaced. A DataTable a caller kept from
            ' an earlier call is emptied at this point, even if the query that follows fails.
            _BaseIrsFormVM.DtFiler.Clear()
            Dim par(1) As SqlParameter
            ' The current value of the ByRef argument is bound. SqlParameter infers the database
            ' type from the Integer value.
            par(0) = New SqlParameter("@FilerId", filerId)
            ' Only the first result set is used. If the procedure returns no result set, Tables(0)
            ' throws and the catch below shows the error.
            _BaseIrsFormVM.DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", par).Tables(0)
            ' The shared table itself is returned, so row changes a caller makes are visible to
            ' any instance reading _BaseIrsFormVM.DtFiler.
            Return _BaseIrsFormVM.DtFiler
        Catch ex As Exception
            ' After the message the function falls through and returns Nothing.
            MsgBox(ex.Message)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Resolves a country code to the name from GetACACountryName. Any failure, including an empty
    ''' result where Rows(0) throws, returns the input code unchanged. The caller always gets a
    ''' string back; a Nothing code can come back as Nothing.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Dim par(1) As SqlParameter
            ' The code is bound as given. No trimming or case change happens before the lookup.
            par(0) = New SqlParameter("@CountryCode", CountryCode)
            ' Tables(0) is the first result set. If the dataset has none, the index throws and the
            ' catch returns the code.
            Dim CountryNameDt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetACACountryName", par).Tables(0)
            ' The first row's Name column is used. A DBNull name becomes an empty string through
            ' ToString.
            Return CountryNameDt.Rows(0)("Name").ToString()
        Catch e As Exception
            ' This is a deliberate fallback: display code can use the result directly without
            ' error handling.
            Return CountryCode
        End Try
    End Function
    ''' <summary>
    ''' Loads the recipient row for a filer into the shared _BaseIrsFormVM.DtTax and returns it.
    ''' RetrieveTaxData replaces the same shared table with a new one. On error it returns Nothing
    ''' after a message box.
    ''' </summary>
    Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' Clearing happens before the query, so a failed lookup leaves DtTax empty and not
            ' holding stale rows.
            _BaseIrsFormVM.DtTax.Clear()
            Dim par(2) As SqlParameter
            ' FilerId and RecipientId here are the ByRef arguments, which hide the class's
            ' RecipientId property inside this method.
            par(0) = New SqlParameter("@FilerId", FilerId)
            ' Both keys are sent, so the lookup is narrowed to one recipient of one filer.
            par(1) = New SqlParameter("@RecipientId", RecipientId)
            ' The returned reference is the shared table itself, not a copy. The next call to this
            ' method clears it.
            _BaseIrsFormVM.DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", par).Tables(0)
            Return _BaseIrsFormVM.DtTax
        Catch ex As Exception
            ' After the message, the function returns Nothing, with DtTax already emptied by the
            ' Clear above.
            MsgBox(ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reads stored form data for one recipient, filer and form number into a fresh shared DtTax
    ''' and returns it. The three arguments are ByRef but none is assigned, so callers' variables
    ''' keep their values. On error, a message box is shown and Nothing is returned.
    ''' </summary>
    Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            ' A new table replaces DtTax instead of clearing it. A table that
            ' RetrieveRecipientData returned earlier keeps its rows, because it is a different
            ' object now.
            _BaseIrsFormVM.DtTax = New DataTable()
            ' In VB the bound is the upper index, so par(3) gives four slots, 0 to 3, all filled
            ' below.
            Dim par(3) As SqlParameter
            par(0) = New SqlParameter("@RecipientId", RecipientId)
            par(1) = New SqlParameter("@FilerId", FilerId)
            ' The Transaction argument plays the role TransId plays in Delete and that NextId
            ' plays in the save, the per-recipient form number.
            par(2) = New SqlParameter("@ClientId", Transaction)
            ' The procedure picks the table from this name, so the constructor's FormTableName
            ' decides which form type is read.
            par(3) = New SqlParameter("@FormTable", FormTableName)
            ' If this call throws, DtTax stays the empty table created above and the catch returns
            ' Nothing.
            _BaseIrsFormVM.DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", par).Tables(0)
            Return _BaseIrsFormVM.DtTax
        Catch ex As Exception
            ' Falling out of the catch returns Nothing, while DtTax still holds the empty table.
            MsgBox(ex.Message)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Saves the whole form through SaveForm1095C. Success returns an empty dictionary. A failure
    ''' inside the Try returns one entry keyed "Database Update Exception" holding the message. A
    ''' failure in the next-number query or its parsing happens before the Try and is thrown to the
    ''' caller.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        ' Callers tell success from failure by whether this dictionary has entries. A confirmation
        ' message box does not mean it is empty, and an empty result does not mean rows were
        ' written.
        Dim propbagToReturn As New Dictionary(Of String, String)

        ' The highest stored form number for this recipient. Numbering is per recipient, so two
        ' recipients can both have form 1. This runs even when TransId is set, and then its value
        ' is replaced below.
        Dim NextId As String = (From form In _Context.IrsFormData1095C Where form.RecipientId = RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault()

        ' A null or blank result means this recipient has no saved 1095-C yet, and the new form
        ' becomes number 1.
        If String.IsNullOrWhiteSpace(NextId) Then
            ' The query above sorts by string length before text, so "10" outranks "9", which a
            ' plain text sort would put first. When nothing is found, the Integer 1 is converted
            ' to the string "1" on assignment.
            NextId = 1
        Else
            ' The stored number plus one, kept as text. For example, "4" gives "5". A stored value
            ' that is not an integer makes Integer.Parse throw, and since this is outside the Try,
            ' the caller receives the exception.
            NextId = (Integer.Parse(NextId) + 1)
        End If

        ' Sent as @IsEdit so the procedure can tell an update of an existing form from a new
        ' insert.
        Dim IsEditing As Boolean = False

        ' Everything from here to the procedure call is inside the Try, so list errors come back
        ' in the dictionary, while numbering errors above reach the caller as exceptions.
        Try
            ' A set TransId always wins over the computed number, so an edit overwrites that form
            ' and does not create a new one.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                ' Set only in this branch. A blank TransId leaves it False, so the procedure is
                ' told this is a new form.
                IsEditing = True
                ' The number computed above is discarded. For example, TransId "3" with a stored
                ' highest number of "7" sends "3", not "8".
                NextId = TransId
            End If

            ' Parameter layout by index: 1 is the start month, 2 to 14 are coverage, 15 to 27
            ' contribution, 28 to 40 the 4980H codes, 41 to 382 the eighteen covered rows, and 383
            ' to 392 the flags and keys. Because SqlClient binds by name, the index fixes only
            ' where a value sits in this array, not how the procedure sees it.
            Dim par(400) As SqlParameter

            ' Index 1 holds the start month. The month groups that follow each take thirteen
            ' slots: the all-months value, then January to December.
            par(1) = New SqlParameter("@StartMonth", StartMonth)
            ''ID Item 14
            par(2) = New SqlParameter("@CoverageAllMonths", CoverageAllMonths)
            ' CoverageList(0) is January and CoverageList(11) is December. A null list or one with
            ' fewer than twelve entries throws here, and the error goes to the returned dictionary
            ' before any database call.
            par(3) = New SqlParameter("@CoverageJan", CoverageList(0))
            ' Throughout this block the par index is the list index plus 3, so February's
            ' CoverageList(1) sits at par(4).
            par(4) = New SqlParameter("@CoverageFeb", CoverageList(1))
            par(5) = New SqlParameter("@CoverageMar", CoverageList(2))
            par(6) = New SqlParameter("@CoverageApril", CoverageList(3))
            par(7) = New SqlParameter("@CoverageMay", CoverageList(4))
            par(8) = New SqlParameter("@CoverageJune", CoverageList(5))
            par(9) = New SqlParameter("@CoverageJuly", CoverageList(6))
            par(10) = New SqlParameter("@CoverageAug", CoverageList(7))
            par(11) = New SqlParameter("@CoverageSep", CoverageList(8))
            par(12) = New SqlParameter("@CoverageOct", CoverageList(9))
            par(13) = New SqlParameter("@CoverageNov", CoverageList(10))
            ' December is the last coverage index read. A list of exactly twelve passes, and any
            ' entries beyond index 11 are ignored.
            par(14) = New SqlParameter("@CoverageDec", CoverageList(11))


            ' Contribution values come from the individual month properties and not from
            ' ContributionList, so the two sources can differ.
            par(15) = New SqlParameter("@ContributionAllMonths", ContributionAllMonths)
            ' No list index is involved here, so a Nothing month property does not throw. It is
            ' simply bound as Nothing.
            par(16) = New SqlParameter("@ContributionJan", ContributionJan)
            par(17) = New SqlParameter("@ContributionFeb", ContributionFeb)
            par(18) = New SqlParameter("@ContributionMar", ContributionMar)
            par(19) = New SqlParameter("@ContributionApril", ContributionApril)
            par(20) = New SqlParameter("@ContributionMay", ContributionMay)
            par(21) = New SqlParameter("@ContributionJune", ContributionJune)
            par(22) = New SqlParameter("@ContributionJuly", ContributionJuly)
            par(23) = New SqlParameter("@ContributionAug", ContributionAug)
            par(24) = New SqlParameter("@ContributionSep", ContributionSep)
            par(25) = New SqlParameter("@ContributionOct", ContributionOct)
            par(26) = New SqlParameter("@ContributionNov", ContributionNov)
            ' The contribution block ends here, at par(27), thirteen slots after it began at
            ' par(15).
            par(27) = New SqlParameter("@ContributionDec", ContributionDec)


            ' The 4980H month codes come from Section4980hList, indexes 0 to 11. Fewer than twelve
            ' entries ends the save at the first missing index.
            par(28) = New SqlParameter("@Section4980hAllMonths", Section4980hAllMonths)
            ' The par index is the list index plus 29 in this block, so January's
            ' Section4980hList(0) is par(29).
            par(29) = New SqlParameter("@Section4980hJan", Section4980hList(0))
            par(30) = New SqlParameter("@Section4980hFeb", Section4980hList(1))
            par(31) = New SqlParameter("@Section4980hMar", Section4980hList(2))
            par(32) = New SqlParameter("@Section4980hApril", Section4980hList(3))
            par(33) = New SqlParameter("@Section4980hMay", Section4980hList(4))
            par(34) = New SqlParameter("@Section4980hJune", Section4980hList(5))
            par(35) = New SqlParameter("@Section4980hJuly", Section4980hList(6))
            par(36) = New SqlParameter("@Section4980hAug", Section4980hList(7))
            par(37) = New SqlParameter("@Section4980hSep", Section4980hList(8))
            par(38) = New SqlParameter("@Section4980hOct", Section4980hList(9))
            par(39) = New SqlParameter("@Section4980hNov", Section4980hList(10))
            ' December's code is the highest index read from Section4980hList. Entries after index
            ' 11 are not sent.
            par(40) = New SqlParameter("@Section4980hDec", Section4980hList(11))


            ' Each of the six name and identity fields takes a block of eighteen slots, and list
            ' position i maps to row i + 17. Worked example: for i = 5 (row 22), the first name
            ' goes to par(46) as @L22_FirstName, the last name to par(82), the suffix to par(100),
            ' the TIN to par(118) and the date of birth to par(136).
            For i = 0 To 17
                ' The name is built as "@L", the row number, then "_FirstName". For i = 0 that
                ' gives "@L17_FirstName" at par(41), and for i = 17 it gives "@L34_FirstName" at
                ' par(58).
                par(41 + i) = New SqlParameter("@L" + (i + 17).ToString + "_FirstName", FNameList(i))
            Next

            ' This loop runs only after all eighteen first names are bound. A failure here still
            ' sends nothing, because the database call comes later.
            For i = 0 To 17
                ' Middle initials take par(59) to par(76), directly after the first-name block
                ' ends at 58.
                par(59 + i) = New SqlParameter("@L" + (i + 17).ToString + "_MI", MNameList(i))
            Next

            ' For i = 17 the name built is "@L34_LastName" at par(94), the last slot of this
            ' block.
            For i = 0 To 17
                ' Last names take par(77) to par(94).
                par(77 + i) = New SqlParameter("@L" + (i + 17).ToString + "_LastName", LNameList(i))
            Next

            ' Blank suffixes are bound like any other value. No row is skipped for empty data, so
            ' all eighteen rows are sent on every save.
            For i = 0 To 17
                ' Suffixes take par(95) to par(112).
                par(95 + i) = New SqlParameter("@L" + (i + 17).ToString + "_Suffix", SuffixList(i))
            Next

            ' The row number in the name always equals i + 17 here. For example, i = 9 gives
            ' "@L26_TIN" at par(122).
            For i = 0 To 17
                ' Identification numbers from SSNList take par(113) to par(130).
                par(113 + i) = New SqlParameter("@L" + (i + 17).ToString + "_TIN", SSNList(i))
            Next

            ' For example, i = 9 is row 26, sent as "@L26_Dob" at par(140).
            For i = 0 To 17
                ' Dates of birth take par(131) to par(148). The all-months flags start at 149.
                par(131 + i) = New SqlParameter("@L" + (i + 17).ToString + "_Dob", DOBList(i))
            Next
            'CheckAll Month true or false
            For i = 0 To 17
                ' The all-months Booleans take par(149) to par(166). For example, row 34 (i = 17)
                ' goes to par(166) as @Is34AllMonths.
                par(149 + i) = New SqlParameter("@Is" + (i + 17).ToString + "AllMonths", checkAllMonthList(i))

            Next


            ' The monthly flags use one block of eighteen slots per month, at 167 + 18 × month +
            ' i, with month 0 for January to 11 for December. Worked example: row 20 (i = 3) in
            ' March (month 2) lands at 167 + 36 + 3 = par(206). The December block ends at 365 +
            ' 17 = par(382).
            For i = 0 To 17
                ' The inner list for row i + 17. It must have twelve entries, since K(11) is read
                ' for December. A missing row or short inner list ends the save in the catch
                ' below.
                Dim K As List(Of String) = CheckMonthList.Item(i)

                ' Month parameters use the same spelling as the properties, such as "April",
                ' "June" and "July", so "@Is17April" is correct and "@Is17Apr" is not.
                par(167 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Jan", K(0))
                ' The February block starts at 167 + 18 = 185. Row 25 (i = 8) lands at par(193).
                par(185 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Feb", K(1))
                ' The March block starts at 203. Row 34 (i = 17) lands at par(220), the block's
                ' last slot.
                par(203 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Mar", K(2))
                ' The April block starts at 221. K(3) is the fourth entry of the row's inner list.
                par(221 + i) = New SqlParameter("@Is" + (i + 17).ToString + "April", K(3))
                ' The May block starts at 239. Row 30 (i = 13) lands at par(252).
                par(239 + i) = New SqlParameter("@Is" + (i + 17).ToString + "May", K(4))
                ' The June block starts at 257. Row 18 (i = 1) lands at par(258).
                par(257 + i) = New SqlParameter("@Is" + (i + 17).ToString + "June", K(5))
                ' The July block starts at 275. Row 27 (i = 10) lands at par(285).
                par(275 + i) = New SqlParameter("@Is" + (i + 17).ToString + "July", K(6))
                ' The August block starts at 293. Row 31 (i = 14) lands at par(307).
                par(293 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Aug", K(7))
                ' The September block starts at 311. Row 21 (i = 4) lands at par(315).
                par(311 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Sep", K(8))
                ' The October block starts at 329. Row 33 (i = 16) lands at par(345).
                par(329 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Oct", K(9))
                ' The November block starts at 347. Row 19 (i = 2) lands at par(349).
                par(347 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Nov", K(10))
                ' K(11) is the last entry read for a row. An inner list of eleven entries fails
                ' here, after that row's January to November flags were bound.
                par(365 + i) = New SqlParameter("@Is" + (i + 17).ToString + "Dec", K(11))

            Next

            ' The fixed flags start at 383, right after the last monthly slot, 382.
            par(383) = New SqlParameter("@IsVoid", IsVoid)
            ' IsVoid and IsCorrected go as Booleans, while @IsFinished, @IsPrinted and @IsEFIle
            ' below go as the strings "True" and "False". SqlParameter infers a different type for
            ' each kind.
            par(384) = New SqlParameter("@IsCorrected", IsCorrected)



            ' The tax year comes from the program-wide software year and not from the form. Saving
            ' an older form under a different year setting sends that setting's year.
            par(385) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
            ' Every save, including edits and voids, is marked finished with the text "True". The
            ' IsFinished property has no effect on this value.
            par(386) = New SqlParameter("@IsFinished", "True")
            ' NextId is text: either the computed next number or TransId when editing. For
            ' example, stored numbers "9" and "10" give "11".
            par(387) = New SqlParameter("@ClientId", NextId)
            ' The same RecipientId property that filtered the next-number query, so the number and
            ' the recipient sent agree.
            par(388) = New SqlParameter("@RecipientId", RecipientId)
            ' IsCOVERAGE is the only Boolean in this group read from a property the caller sets.
            par(389) = New SqlParameter("@IsCOVERAGE", IsCOVERAGE)
            ' Every save sends the printed and e-file flags as "False", including saves that edit
            ' an existing form.
            par(390) = New SqlParameter("@IsPrinted", "False")
            par(391) = New SqlParameter("@IsEFIle", "False")
            ' True only when TransId was set, meaning an existing form number is being saved
            ' again.
            par(392) = New SqlParameter("@IsEdit", IsEditing) 'to know if it is editing created e_file


            ' Any exception from the procedure, such as a missing or misnamed parameter, is caught
            ' below and returned in the dictionary, not shown to the user.
            Dim retVal As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1095C", par)
            ' The confirmation depends on a positive count. The IsVoid test sits inside that
            ' check.
            If retVal > 0 Then
                ' A voided form saves silently. Callers that void need their own feedback.
                If Not IsVoid Then
                    ' A modal box shown from the view model, so the save does not return until the
                    ' user closes it.
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1095-C")
                End If
            End If


        Catch ex As Exception

            ' Add runs once per call, so the fixed key cannot clash. Only the message is kept; the
            ' exception type and stack are dropped.
            propbagToReturn.Add("Database Update Exception", ex.Message)
        Finally
        End Try


        ' An empty dictionary is returned both on success and when the procedure reports zero
        ' rows. Callers cannot tell those two cases apart from this value.
        Return propbagToReturn
    End Function
End Class
