Imports System.Data.SQLite
Imports System.Text
Imports LanraNix.Utilities

''' <summary>
''' Keeps one 1095-B form for a recipient in flat properties and moves it to and from SQLite through
''' the queries named on QueryBuilder, which DbUtils runs against Base.DataConnString. Methods here
''' read and replace the shared tables DtFiler, DtTax and DtRecip on BaseIrsFormVm, so a table
''' returned by one call can be emptied or swapped out by the next. A save or delete ends by
''' refreshing the 1094-B form count for CurrFilerId, so that id has to be set before either runs,
''' usually through RetrievePayerData.
''' </summary>
Public Class IrsForm1095BVm
    Inherits BaseIrsFormVm
#Region "Members"
    Private _StrSql As StringBuilder

    Private _RecipientId As Integer
    Private _TransId As String
    Private _CurrFilerId As Integer
    Private _FilerTelephone As String
    Private _IsVoid As Boolean
    Private _IsFinished As Boolean
    Private _IsCorrected As Boolean
    Private _RecipientDob As String
    Private _OriginCoverage As String
    ''' <summary>
    ''' UpdateTaxData binds neither Postal nor Country, so changing them has no effect on a save
    ''' made through that method.
    ''' </summary>
    Private _Postal As String
    Private _Country As String
    ''' <summary>
    ''' The six employer fields fill slots 3 to 8 in this order: name, EIN, street, city, state,
    ''' postal. The existing-form path trims every one except the EIN; the new-form path trims none
    ''' of them.
    ''' </summary>
    Private _EmployerName As String
    Private _EmployerEin As String
    Private _EmployerStreet As String
    Private _EmployerCity As String
    Private _EmployerState As String
    Private _EmployerPostal As String
    ''' <summary>
    ''' Lines L17 to L34 each have the same nineteen fields: six text fields (first, middle and last
    ''' name, suffix, TIN, birth date) and thirteen flags (all months plus one per month). Line nn
    ''' matches index nn - 17 in the list properties, so L17 is index 0 and L34 is index 17.
    ''' </summary>
    Private _L17FirstName As String
    Private _L17Midname As String
    Private _L17LastName As String
    Private _L17Suffix As String
    Private _L17Tin As String
    Private _L17Dob As String
    ''' <summary>
    ''' The all-months flag and the twelve month flags are separate booleans. Each setter here
    ''' stores only its own value, so setting AllMonths leaves the month flags as they were, and the
    ''' reverse.
    ''' </summary>
    Private _Is17AllMonths As Boolean
    Private _Is17Jan As Boolean
    Private _Is17Feb As Boolean
    Private _Is17Mar As Boolean
    Private _Is17April As Boolean
    Private _Is17May As Boolean
    Private _Is17June As Boolean
    Private _Is17July As Boolean
    Private _Is17Aug As Boolean
    Private _Is17Sep As Boolean
    Private _Is17Oct As Boolean
    Private _Is17Nov As Boolean
    Private _Is17Dec As Boolean
    Private _L18FirstName As String
    Private _L18Midname As String
    Private _L18LastName As String
    Private _L18Suffix As String
    Private _L18Tin As String
    Private _L18Dob As String
    Private _Is18AllMonths As Boolean
    Private _Is18Jan As Boolean
    Private _Is18Feb As Boolean
    Private _Is18Mar As Boolean
    Private _Is18April As Boolean
    Private _Is18May As Boolean
    Private _Is18June As Boolean
    Private _Is18July As Boolean
    Private _Is18Aug As Boolean
    Private _Is18Sep As Boolean
    Private _Is18Oct As Boolean
    Private _Is18Nov As Boolean
    Private _Is18Dec As Boolean
    Private _L19FirstName As String
    Private _L19Midname As String
    Private _L19LastName As String
    Private _L19Suffix As String
    Private _L19Tin As String
    Private _L19Dob As String
    Private _Is19AllMonths As Boolean
    Private _Is19Jan As Boolean
    Private _Is19Feb As Boolean
    Private _Is19Mar As Boolean
    Private _Is19April As Boolean
    Private _Is19May As Boolean
    Private _Is19June As Boolean
    Private _Is19July As Boolean
    Private _Is19Aug As Boolean
    Private _Is19Sep As Boolean
    Private _Is19Oct As Boolean
    Private _Is19Nov As Boolean
    Private _Is19Dec As Boolean
    Private _L20FirstName As String
    Private _L20Midname As String
    Private _L20LastName As String
    Private _L20Suffix As String
    Private _L20Tin As String
    Private _L20Dob As String
    Private _Is20AllMonths As Boolean
    Private _Is20Jan As Boolean
    Private _Is20Feb As Boolean
    Private _Is20Mar As Boolean
    Private _Is20April As Boolean
    Private _Is20May As Boolean
    Private _Is20June As Boolean
    Private _Is20July As Boolean
    Private _Is20Aug As Boolean
    Private _Is20Sep As Boolean
    Private _Is20Oct As Boolean
    Private _Is20Nov As Boolean
    Private _Is20Dec As Boolean
    Private _L21FirstName As String
    Private _L21Midname As String
    Private _L21LastName As String
    Private _L21Suffix As String
    Private _L21Tin As String
    Private _L21Dob As String
    Private _Is21AllMonths As Boolean
    Private _Is21Jan As Boolean
    Private _Is21Feb As Boolean
    Private _Is21Mar As Boolean
    Private _Is21April As Boolean
    Private _Is21May As Boolean
    Private _Is21June As Boolean
    Private _Is21July As Boolean
    Private _Is21Aug As Boolean
    Private _Is21Sep As Boolean
    Private _Is21Oct As Boolean
    Private _Is21Nov As Boolean
    Private _Is21Dec As Boolean
    Private _L22FirstName As String
    Private _L22Midname As String
    Private _L22LastName As String
    Private _L22Suffix As String
    Private _L22Tin As String
    Private _L22Dob As String
    Private _Is22AllMonths As Boolean
    Private _Is22Jan As Boolean
    Private _Is22Feb As Boolean
    Private _Is22Mar As Boolean
    Private _Is22April As Boolean
    Private _Is22May As Boolean
    Private _Is22June As Boolean
    Private _Is22July As Boolean
    Private _Is22Aug As Boolean
    Private _Is22Sep As Boolean
    Private _Is22Oct As Boolean
    Private _Is22Nov As Boolean
    Private _Is22Dec As Boolean
    Private _L23FirstName As String
    Private _L23Midname As String
    Private _L23LastName As String
    Private _L23Suffix As String
    Private _L23Tin As String
    Private _L23Dob As String
    Private _Is23AllMonths As Boolean
    Private _Is23Jan As Boolean
    Private _Is23Feb As Boolean
    Private _Is23Mar As Boolean
    Private _Is23April As Boolean
    Private _Is23May As Boolean
    Private _Is23June As Boolean
    Private _Is23July As Boolean
    Private _Is23Aug As Boolean
    Private _Is23Sep As Boolean
    Private _Is23Oct As Boolean
    Private _Is23Nov As Boolean
    Private _Is23Dec As Boolean
    Private _L24FirstName As String
    Private _L24Midname As String
    Private _L24LastName As String
    Private _L24Suffix As String
    Private _L24Tin As String
    Private _L24Dob As String
    Private _Is24AllMonths As Boolean
    Private _Is24Jan As Boolean
    Private _Is24Feb As Boolean
    Private _Is24Mar As Boolean
    Private _Is24April As Boolean
    Private _Is24May As Boolean
    Private _Is24June As Boolean
    Private _Is24July As Boolean
    Private _Is24Aug As Boolean
    Private _Is24Sep As Boolean
    Private _Is24Oct As Boolean
    Private _Is24Nov As Boolean
    Private _Is24Dec As Boolean
    Private _L25FirstName As String
    Private _L25Midname As String
    Private _L25LastName As String
    Private _L25Suffix As String
    Private _L25Tin As String
    Private _L25Dob As String
    Private _Is25AllMonths As Boolean
    Private _Is25Jan As Boolean
    Private _Is25Feb As Boolean
    Private _Is25Mar As Boolean
    Private _Is25April As Boolean
    Private _Is25May As Boolean
    Private _Is25June As Boolean
    Private _Is25July As Boolean
    Private _Is25Aug As Boolean
    Private _Is25Sep As Boolean
    Private _Is25Oct As Boolean
    Private _Is25Nov As Boolean
    Private _Is25Dec As Boolean
    Private _L26FirstName As String
    Private _L26Midname As String
    Private _L26LastName As String
    Private _L26Suffix As String
    Private _L26Tin As String
    Private _L26Dob As String
    Private _Is26AllMonths As Boolean
    Private _Is26Jan As Boolean
    Private _Is26Feb As Boolean
    Private _Is26Mar As Boolean
    Private _Is26April As Boolean
    Private _Is26May As Boolean
    Private _Is26June As Boolean
    Private _Is26July As Boolean
    Private _Is26Aug As Boolean
    Private _Is26Sep As Boolean
    Private _Is26Oct As Boolean
    Private _Is26Nov As Boolean
    Private _Is26Dec As Boolean
    Private _L27FirstName As String
    Private _L27Midname As String
    Private _L27LastName As String
    Private _L27Suffix As String
    Private _L27Tin As String
    Private _L27Dob As String
    Private _Is27AllMonths As Boolean
    Private _Is27Jan As Boolean
    Private _Is27Feb As Boolean
    Private _Is27Mar As Boolean
    Private _Is27April As Boolean
    Private _Is27May As Boolean
    Private _Is27June As Boolean
    Private _Is27July As Boolean
    Private _Is27Aug As Boolean
    Private _Is27Sep As Boolean
    Private _Is27Oct As Boolean
    Private _Is27Nov As Boolean
    Private _Is27Dec As Boolean
    Private _L28FirstName As String
    Private _L28Midname As String
    Private _L28LastName As String
    Private _L28Suffix As String
    Private _L28Tin As String
    Private _L28Dob As String
    Private _Is28AllMonths As Boolean
    Private _Is28Jan As Boolean
    Private _Is28Feb As Boolean
    Private _Is28Mar As Boolean
    Private _Is28April As Boolean
    Private _Is28May As Boolean
    Private _Is28June As Boolean
    Private _Is28July As Boolean
    Private _Is28Aug As Boolean
    Private _Is28Sep As Boolean
    Private _Is28Oct As Boolean
    Private _Is28Nov As Boolean
    Private _Is28Dec As Boolean
    Private _L29FirstName As String
    Private _L29Midname As String
    Private _L29LastName As String
    Private _L29Suffix As String
    Private _L29Tin As String
    Private _L29Dob As String
    Private _Is29AllMonths As Boolean
    Private _Is29Jan As Boolean
    Private _Is29Feb As Boolean
    Private _Is29Mar As Boolean
    Private _Is29April As Boolean
    Private _Is29May As Boolean
    Private _Is29June As Boolean
    Private _Is29July As Boolean
    Private _Is29Aug As Boolean
    Private _Is29Sep As Boolean
    Private _Is29Oct As Boolean
    Private _Is29Nov As Boolean
    Private _Is29Dec As Boolean
    Private _L30FirstName As String
    Private _L30Midname As String
    Private _L30LastName As String
    Private _L30Suffix As String
    Private _L30Tin As String
    Private _L30Dob As String
    Private _Is30AllMonths As Boolean
    Private _Is30Jan As Boolean
    Private _Is30Feb As Boolean
    Private _Is30Mar As Boolean
    Private _Is30April As Boolean
    Private _Is30May As Boolean
    Private _Is30June As Boolean
    Private _Is30July As Boolean
    Private _Is30Aug As Boolean
    Private _Is30Sep As Boolean
    Private _Is30Oct As Boolean
    Private _Is30Nov As Boolean
    Private _Is30Dec As Boolean
    Private _L31FirstName As String
    Private _L31Midname As String
    Private _L31LastName As String
    Private _L31Suffix As String
    Private _L31Tin As String
    Private _L31Dob As String
    Private _Is31AllMonths As Boolean
    Private _Is31Jan As Boolean
    Private _Is31Feb As Boolean
    Private _Is31Mar As Boolean
    Private _Is31April As Boolean
    Private _Is31May As Boolean
    Private _Is31June As Boolean
    Private _Is31July As Boolean
    Private _Is31Aug As Boolean
    Private _Is31Sep As Boolean
    Private _Is31Oct As Boolean
    Private _Is31Nov As Boolean
    Private _Is31Dec As Boolean
    Private _L32FirstName As String
    Private _L32Midname As String
    Private _L32LastName As String
    Private _L32Suffix As String
    Private _L32Tin As String
    Private _L32Dob As String
    Private _Is32AllMonths As Boolean
    Private _Is32Jan As Boolean
    Private _Is32Feb As Boolean
    Private _Is32Mar As Boolean
    Private _Is32April As Boolean
    Private _Is32May As Boolean
    Private _Is32June As Boolean
    Private _Is32July As Boolean
    Private _Is32Aug As Boolean
    Private _Is32Sep As Boolean
    Private _Is32Oct As Boolean
    Private _Is32Nov As Boolean
    Private _Is32Dec As Boolean
    Private _L33FirstName As String
    Private _L33Midname As String
    Private _L33LastName As String
    Private _L33Suffix As String
    Private _L33Tin As String
    Private _L33Dob As String
    Private _Is33AllMonths As Boolean
    Private _Is33Jan As Boolean
    Private _Is33Feb As Boolean
    Private _Is33Mar As Boolean
    Private _Is33April As Boolean
    Private _Is33May As Boolean
    Private _Is33June As Boolean
    Private _Is33July As Boolean
    Private _Is33Aug As Boolean
    Private _Is33Sep As Boolean
    Private _Is33Oct As Boolean
    Private _Is33Nov As Boolean
    Private _Is33Dec As Boolean
    Private _L34FirstName As String
    Private _L34Midname As String
    Private _L34LastName As String
    Private _L34Suffix As String
    Private _L34Tin As String
    Private _L34Dob As String
    Private _Is34AllMonths As Boolean
    Private _Is34Jan As Boolean
    Private _Is34Feb As Boolean
    Private _Is34Mar As Boolean
    Private _Is34April As Boolean
    Private _Is34May As Boolean
    Private _Is34June As Boolean
    Private _Is34July As Boolean
    Private _Is34Aug As Boolean
    Private _Is34Sep As Boolean
    Private _Is34Oct As Boolean
    Private _Is34Nov As Boolean
    Private _Is34Dec As Boolean
    Private _IsCoverage As Boolean
    ''' <summary>
    ''' The six text lists and two flag lists are read in parallel by index: entry k of each
    ''' describes line k + 17. A save needs at least 18 entries in each, because UpdateTaxData reads
    ''' indexes 0 through 17. Entries past index 17 are never read, so extra rows are dropped
    ''' silently.
    ''' </summary>
    Private _FNameList As List(Of String)
    Private _MNameList As List(Of String)
    Private _LNameList As List(Of String)
    Private _SuffixList As List(Of String)
    Private _SsnList As List(Of String)
    Private _DobList As List(Of String)
    ''' <summary>
    ''' This holds Boolean values while CheckMonthList holds strings, so the all-months flag and the
    ''' month flags reach SQLite as different .NET types.
    ''' </summary>
    Private _CheckAllMonthList As List(Of Boolean)
    Private _CheckMonthList As List(Of List(Of String))
    Private _ExsitingCount As Integer
    Private _RowinExcelCount As Integer

#End Region

#Region "Properties"

    ''' <summary>
    ''' Set in the constructor, so each instance starts with its own empty builder.
    ''' </summary>
    Protected Property StrSql() As StringBuilder
        Get
            Return _StrSql
        End Get
        Set(value As StringBuilder)
            _StrSql = value
        End Set
    End Property

    ''' <summary>
    ''' Used with TransId to find a stored form, and as the key for the next form id on a new
    ''' save.
    ''' </summary>
    Public Property RecipientId() As Integer
        Get
            Return _RecipientId
        End Get
        Set(value As Integer)
            _RecipientId = value
        End Set
    End Property
    ''' <summary>
    ''' Blank means the form has not been stored yet, so a save inserts it. Otherwise a save
    ''' rewrites the row with this id.
    ''' </summary>
    Public Property TransId() As String
        Get
            Return _TransId
        End Get
        Set(value As String)
            _TransId = value
        End Set
    End Property

    ''' <summary>
    ''' The setter is public, so a caller can point later saves and 1094-B refreshes at another
    ''' filer without querying for it first.
    ''' </summary>
    Public Property CurrFilerId() As Integer
        Get
            Return _CurrFilerId
        End Get
        Set(value As Integer)
            _CurrFilerId = value
        End Set
    End Property

    Public Property FilerTelephone() As String
        Get
            Return _FilerTelephone
        End Get
        Set(value As String)
            _FilerTelephone = value
        End Set
    End Property

    ''' <summary>
    ''' A void form is still written, but a void save shows no message and does not refresh the
    ''' 1094-B count.
    ''' </summary>
    Public Property IsVoid() As Boolean
        Get
            Return _IsVoid
        End Get
        Set(value As Boolean)
            _IsVoid = value
        End Set
    End Property
    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(value As Boolean)
            _IsFinished = value
        End Set
    End Property

    ''' <summary>
    ''' Bound on both the insert and the update path.
    ''' </summary>
    Public Property IsCorrected() As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(value As Boolean)
            _IsCorrected = value
        End Set
    End Property
    Public Property RecipientDob() As String
        Get
            Return _RecipientDob
        End Get
        Set(value As String)
            _RecipientDob = value
        End Set
    End Property
    Public Property OriginCoverage() As String
        Get
            Return _OriginCoverage
        End Get
        Set(value As String)
            _OriginCoverage = value
        End Set
    End Property
    Public Property Postal() As String
        Get
            Return _Postal
        End Get
        Set(value As String)
            _Postal = value
        End Set
    End Property
    Public Property Country() As String
        Get
            Return _Country
        End Get
        Set(value As String)
            _Country = value
        End Set
    End Property
    Public Property EmployerName() As String
        Get
            Return _EmployerName
        End Get
        Set(value As String)
            _EmployerName = value
        End Set
    End Property
    ''' <summary>
    ''' The EIN is bound untrimmed on both paths, so spaces around it are stored as entered. On an
    ''' existing form every other employer field is trimmed.
    ''' </summary>
    Public Property EmployerEin() As String
        Get
            Return _EmployerEin
        End Get
        Set(value As String)
            _EmployerEin = value
        End Set
    End Property

    Public Property EmployerStreet() As String
        Get
            Return _EmployerStreet
        End Get
        Set(value As String)
            _EmployerStreet = value
        End Set
    End Property
    Public Property EmployerCity() As String
        Get
            Return _EmployerCity
        End Get
        Set(value As String)
            _EmployerCity = value
        End Set
    End Property
    Public Property EmployerState() As String
        Get
            Return _EmployerState
        End Get
        Set(value As String)
            _EmployerState = value
        End Set
    End Property
    Public Property EmployerPostal() As String
        Get
            Return _EmployerPostal
        End Get
        Set(value As String)
            _EmployerPostal = value
        End Set
    End Property
    Public Property L17FirstName() As String
        Get
            Return _L17FirstName
        End Get
        Set(value As String)
            _L17FirstName = value
        End Set
    End Property
    Public Property L17Midname() As String
        Get
            Return _L17Midname
        End Get
        Set(value As String)
            _L17Midname = value
        End Set
    End Property

    Public Property L17LastName() As String
        Get
            Return _L17LastName
        End Get
        Set(value As String)
            _L17LastName = value
        End Set
    End Property
    Public Property L17Suffix() As String
        Get
            Return _L17Suffix
        End Get
        Set(value As String)
            _L17Suffix = value
        End Set
    End Property
    Public Property L17Tin() As String
        Get
            Return _L17Tin
        End Get
        Set(value As String)
            _L17Tin = value
        End Set
    End Property
    Public Property L17Dob() As String
        Get
            Return _L17Dob
        End Get
        Set(value As String)
            _L17Dob = value
        End Set
    End Property
    Public Property Is17AllMonths() As Boolean
        Get
            Return _Is17AllMonths
        End Get
        Set(value As Boolean)
            _Is17AllMonths = value
        End Set
    End Property
    Public Property Is17Jan() As Boolean
        Get
            Return _Is17Jan
        End Get
        Set(value As Boolean)
            _Is17Jan = value
        End Set
    End Property
    Public Property Is17Feb() As Boolean
        Get
            Return _Is17Feb
        End Get
        Set(value As Boolean)
            _Is17Feb = value
        End Set
    End Property
    Public Property Is17Mar() As Boolean
        Get
            Return _Is17Mar
        End Get
        Set(value As Boolean)
            _Is17Mar = value
        End Set
    End Property
    Public Property Is17April() As Boolean
        Get
            Return _Is17April
        End Get
        Set(value As Boolean)
            _Is17April = value
        End Set
    End Property
    Public Property Is17May() As Boolean
        Get
            Return _Is17May
        End Get
        Set(value As Boolean)
            _Is17May = value
        End Set
    End Property
    Public Property Is17June() As Boolean
        Get
            Return _Is17June
        End Get
        Set(value As Boolean)
            _Is17June = value
        End Set
    End Property
    Public Property Is17July() As Boolean
        Get
            Return _Is17July
        End Get
        Set(value As Boolean)
            _Is17July = value
        End Set
    End Property
    Public Property Is17Aug() As Boolean
        Get
            Return _Is17Aug
        End Get
        Set(value As Boolean)
            _Is17Aug = value
        End Set
    End Property
    Public Property Is17Sep() As Boolean
        Get
            Return _Is17Sep
        End Get
        Set(value As Boolean)
            _Is17Sep = value
        End Set
    End Property
    Public Property Is17Oct() As Boolean
        Get
            Return _Is17Oct
        End Get
        Set(value As Boolean)
            _Is17Oct = value
        End Set
    End Property
    Public Property Is17Nov() As Boolean
        Get
            Return _Is17Nov
        End Get
        Set(value As Boolean)
            _Is17Nov = value
        End Set
    End Property
    Public Property Is17Dec() As Boolean
        Get
            Return _Is17Dec
        End Get
        Set(value As Boolean)
            _Is17Dec = value
        End Set
    End Property
    Public Property L18FirstName() As String
        Get
            Return _L18FirstName
        End Get
        Set(value As String)
            _L18FirstName = value
        End Set
    End Property
    Public Property L18Midname() As String
        Get
            Return _L18Midname
        End Get
        Set(value As String)
            _L18Midname = value
        End Set
    End Property

    Public Property L18LastName() As String
        Get
            Return _L18LastName
        End Get
        Set(value As String)
            _L18LastName = value
        End Set
    End Property
    Public Property L18Suffix() As String
        Get
            Return _L18Suffix
        End Get
        Set(value As String)
            _L18Suffix = value
        End Set
    End Property
    Public Property L18Tin() As String
        Get
            Return _L18Tin
        End Get
        Set(value As String)
            _L18Tin = value
        End Set
    End Property
    Public Property L18Dob() As String
        Get
            Return _L18Dob
        End Get
        Set(value As String)
            _L18Dob = value
        End Set
    End Property
    Public Property Is18AllMonths() As Boolean
        Get
            Return _Is18AllMonths
        End Get
        Set(value As Boolean)
            _Is18AllMonths = value
        End Set
    End Property
    Public Property Is18Jan() As Boolean
        Get
            Return _Is18Jan
        End Get
        Set(value As Boolean)
            _Is18Jan = value
        End Set
    End Property
    Public Property Is18Feb() As Boolean
        Get
            Return _Is18Feb
        End Get
        Set(value As Boolean)
            _Is18Feb = value
        End Set
    End Property
    Public Property Is18Mar() As Boolean
        Get
            Return _Is18Mar
        End Get
        Set(value As Boolean)
            _Is18Mar = value
        End Set
    End Property
    Public Property Is18April() As Boolean
        Get
            Return _Is18April
        End Get
        Set(value As Boolean)
            _Is18April = value
        End Set
    End Property
    Public Property Is18May() As Boolean
        Get
            Return _Is18May
        End Get
        Set(value As Boolean)
            _Is18May = value
        End Set
    End Property
    Public Property Is18June() As Boolean
        Get
            Return _Is18June
        End Get
        Set(value As Boolean)
            _Is18June = value
        End Set
    End Property
    Public Property Is18July() As Boolean
        Get
            Return _Is18July
        End Get
        Set(value As Boolean)
            _Is18July = value
        End Set
    End Property
    Public Property Is18Aug() As Boolean
        Get
            Return _Is18Aug
        End Get
        Set(value As Boolean)
            _Is18Aug = value
        End Set
    End Property
    Public Property Is18Sep() As Boolean
        Get
            Return _Is18Sep
        End Get
        Set(value As Boolean)
            _Is18Sep = value
        End Set
    End Property
    Public Property Is18Oct() As Boolean
        Get
            Return _Is18Oct
        End Get
        Set(value As Boolean)
            _Is18Oct = value
        End Set
    End Property
    Public Property Is18Nov() As Boolean
        Get
            Return _Is18Nov
        End Get
        Set(value As Boolean)
            _Is18Nov = value
        End Set
    End Property
    Public Property Is18Dec() As Boolean
        Get
            Return _Is18Dec
        End Get
        Set(value As Boolean)
            _Is18Dec = value
        End Set
    End Property
    Public Property L19FirstName() As String
        Get
            Return _L19FirstName
        End Get
        Set(value As String)
            _L19FirstName = value
        End Set
    End Property
    Public Property L19Midname() As String
        Get
            Return _L19Midname
        End Get
        Set(value As String)
            _L19Midname = value
        End Set
    End Property

    Public Property L19LastName() As String
        Get
            Return _L19LastName
        End Get
        Set(value As String)
            _L19LastName = value
        End Set
    End Property
    Public Property L19Suffix() As String
        Get
            Return _L19Suffix
        End Get
        Set(value As String)
            _L19Suffix = value
        End Set
    End Property
    Public Property L19Tin() As String
        Get
            Return _L19Tin
        End Get
        Set(value As String)
            _L19Tin = value
        End Set
    End Property
    Public Property L19Dob() As String
        Get
            Return _L19Dob
        End Get
        Set(value As String)
            _L19Dob = value
        End Set
    End Property
    Public Property Is19AllMonths() As Boolean
        Get
            Return _Is19AllMonths
        End Get
        Set(value As Boolean)
            _Is19AllMonths = value
        End Set
    End Property
    Public Property Is19Jan() As Boolean
        Get
            Return _Is19Jan
        End Get
        Set(value As Boolean)
            _Is19Jan = value
        End Set
    End Property
    Public Property Is19Feb() As Boolean
        Get
            Return _Is19Feb
        End Get
        Set(value As Boolean)
            _Is19Feb = value
        End Set
    End Property
    Public Property Is19Mar() As Boolean
        Get
            Return _Is19Mar
        End Get
        Set(value As Boolean)
            _Is19Mar = value
        End Set
    End Property
    Public Property Is19April() As Boolean
        Get
            Return _Is19April
        End Get
        Set(value As Boolean)
            _Is19April = value
        End Set
    End Property
    Public Property Is19May() As Boolean
        Get
            Return _Is19May
        End Get
        Set(value As Boolean)
            _Is19May = value
        End Set
    End Property
    Public Property Is19June() As Boolean
        Get
            Return _Is19June
        End Get
        Set(value As Boolean)
            _Is19June = value
        End Set
    End Property
    Public Property Is19July() As Boolean
        Get
            Return _Is19July
        End Get
        Set(value As Boolean)
            _Is19July = value
        End Set
    End Property
    Public Property Is19Aug() As Boolean
        Get
            Return _Is19Aug
        End Get
        Set(value As Boolean)
            _Is19Aug = value
        End Set
    End Property
    Public Property Is19Sep() As Boolean
        Get
            Return _Is19Sep
        End Get
        Set(value As Boolean)
            _Is19Sep = value
        End Set
    End Property
    Public Property Is19Oct() As Boolean
        Get
            Return _Is19Oct
        End Get
        Set(value As Boolean)
            _Is19Oct = value
        End Set
    End Property
    Public Property Is19Nov() As Boolean
        Get
            Return _Is19Nov
        End Get
        Set(value As Boolean)
            _Is19Nov = value
        End Set
    End Property
    Public Property Is19Dec() As Boolean
        Get
            Return _Is19Dec
        End Get
        Set(value As Boolean)
            _Is19Dec = value
        End Set
    End Property
    Public Property L20FirstName() As String
        Get
            Return _L20FirstName
        End Get
        Set(value As String)
            _L20FirstName = value
        End Set
    End Property
    Public Property L20Midname() As String
        Get
            Return _L20Midname
        End Get
        Set(value As String)
            _L20Midname = value
        End Set
    End Property

    Public Property L20LastName() As String
        Get
            Return _L20LastName
        End Get
        Set(value As String)
            _L20LastName = value
        End Set
    End Property
    Public Property L20Suffix() As String
        Get
            Return _L20Suffix
        End Get
        Set(value As String)
            _L20Suffix = value
        End Set
    End Property
    Public Property L20Tin() As String
        Get
            Return _L20Tin
        End Get
        Set(value As String)
            _L20Tin = value
        End Set
    End Property
    Public Property L20Dob() As String
        Get
            Return _L20Dob
        End Get
        Set(value As String)
            _L20Dob = value
        End Set
    End Property
    Public Property Is20AllMonths() As Boolean
        Get
            Return _Is20AllMonths
        End Get
        Set(value As Boolean)
            _Is20AllMonths = value
        End Set
    End Property
    Public Property Is20Jan() As Boolean
        Get
            Return _Is20Jan
        End Get
        Set(value As Boolean)
            _Is20Jan = value
        End Set
    End Property
    Public Property Is20Feb() As Boolean
        Get
            Return _Is20Feb
        End Get
        Set(value As Boolean)
            _Is20Feb = value
        End Set
    End Property
    Public Property Is20Mar() As Boolean
        Get
            Return _Is20Mar
        End Get
        Set(value As Boolean)
            _Is20Mar = value
        End Set
    End Property
    Public Property Is20April() As Boolean
        Get
            Return _Is20April
        End Get
        Set(value As Boolean)
            _Is20April = value
        End Set
    End Property
    Public Property Is20May() As Boolean
        Get
            Return _Is20May
        End Get
        Set(value As Boolean)
            _Is20May = value
        End Set
    End Property
    Public Property Is20June() As Boolean
        Get
            Return _Is20June
        End Get
        Set(value As Boolean)
            _Is20June = value
        End Set
    End Property
    Public Property Is20July() As Boolean
        Get
            Return _Is20July
        End Get
        Set(value As Boolean)
            _Is20July = value
        End Set
    End Property
    Public Property Is20Aug() As Boolean
        Get
            Return _Is20Aug
        End Get
        Set(value As Boolean)
            _Is20Aug = value
        End Set
    End Property
    Public Property Is20Sep() As Boolean
        Get
            Return _Is20Sep
        End Get
        Set(value As Boolean)
            _Is20Sep = value
        End Set
    End Property
    Public Property Is20Oct() As Boolean
        Get
            Return _Is20Oct
        End Get
        Set(value As Boolean)
            _Is20Oct = value
        End Set
    End Property
    Public Property Is20Nov() As Boolean
        Get
            Return _Is20Nov
        End Get
        Set(value As Boolean)
            _Is20Nov = value
        End Set
    End Property
    Public Property Is20Dec() As Boolean
        Get
            Return _Is20Dec
        End Get
        Set(value As Boolean)
            _Is20Dec = value
        End Set
    End Property
    Public Property L21FirstName() As String
        Get
            Return _L21FirstName
        End Get
        Set(value As String)
            _L21FirstName = value
        End Set
    End Property
    Public Property L21Midname() As String
        Get
            Return _L21Midname
        End Get
        Set(value As String)
            _L21Midname = value
        End Set
    End Property

    Public Property L21LastName() As String
        Get
            Return _L21LastName
        End Get
        Set(value As String)
            _L21LastName = value
        End Set
    End Property
    Public Property L21Suffix() As String
        Get
            Return _L21Suffix
        End Get
        Set(value As String)
            _L21Suffix = value
        End Set
    End Property
    Public Property L21Tin() As String
        Get
            Return _L21Tin
        End Get
        Set(value As String)
            _L21Tin = value
        End Set
    End Property
    Public Property L21Dob() As String
        Get
            Return _L21Dob
        End Get
        Set(value As String)
            _L21Dob = value
        End Set
    End Property
    Public Property Is21AllMonths() As Boolean
        Get
            Return _Is21AllMonths
        End Get
        Set(value As Boolean)
            _Is21AllMonths = value
        End Set
    End Property
    Public Property Is21Jan() As Boolean
        Get
            Return _Is21Jan
        End Get
        Set(value As Boolean)
            _Is21Jan = value
        End Set
    End Property
    Public Property Is21Feb() As Boolean
        Get
            Return _Is21Feb
        End Get
        Set(value As Boolean)
            _Is21Feb = value
        End Set
    End Property
    Public Property Is21Mar() As Boolean
        Get
            Return _Is21Mar
        End Get
        Set(value As Boolean)
            _Is21Mar = value
        End Set
    End Property
    Public Property Is21April() As Boolean
        Get
            Return _Is21April
        End Get
        Set(value As Boolean)
            _Is21April = value
        End Set
    End Property
    Public Property Is21May() As Boolean
        Get
            Return _Is21May
        End Get
        Set(value As Boolean)
            _Is21May = value
        End Set
    End Property
    Public Property Is21June() As Boolean
        Get
            Return _Is21June
        End Get
        Set(value As Boolean)
            _Is21June = value
        End Set
    End Property
    Public Property Is21July() As Boolean
        Get
            Return _Is21July
        End Get
        Set(value As Boolean)
            _Is21July = value
        End Set
    End Property
    Public Property Is21Aug() As Boolean
        Get
            Return _Is21Aug
        End Get
        Set(value As Boolean)
            _Is21Aug = value
        End Set
    End Property
    Public Property Is21Sep() As Boolean
        Get
            Return _Is21Sep
        End Get
        Set(value As Boolean)
            _Is21Sep = value
        End Set
    End Property
    Public Property Is21Oct() As Boolean
        Get
            Return _Is21Oct
        End Get
        Set(value As Boolean)
            _Is21Oct = value
        End Set
    End Property
    Public Property Is21Nov() As Boolean
        Get
            Return _Is21Nov
        End Get
        Set(value As Boolean)
            _Is21Nov = value
        End Set
    End Property
    Public Property Is21Dec() As Boolean
        Get
            Return _Is21Dec
        End Get
        Set(value As Boolean)
            _Is21Dec = value
        End Set
    End Property
    Public Property L22FirstName() As String
        Get
            Return _L22FirstName
        End Get
        Set(value As String)
            _L22FirstName = value
        End Set
    End Property
    Public Property L22Midname() As String
        Get
            Return _L22Midname
        End Get
        Set(value As String)
            _L22Midname = value
        End Set
    End Property

    Public Property L22LastName() As String
        Get
            Return _L22LastName
        End Get
        Set(value As String)
            _L22LastName = value
        End Set
    End Property
    Public Property L22Suffix() As String
        Get
            Return _L22Suffix
        End Get
        Set(value As String)
            _L22Suffix = value
        End Set
    End Property
    Public Property L22Tin() As String
        Get
            Return _L22Tin
        End Get
        Set(value As String)
            _L22Tin = value
        End Set
    End Property
    Public Property L22Dob() As String
        Get
            Return _L22Dob
        End Get
        Set(value As String)
            _L22Dob = value
        End Set
    End Property
    Public Property Is22AllMonths() As Boolean
        Get
            Return _Is22AllMonths
        End Get
        Set(value As Boolean)
            _Is22AllMonths = value
        End Set
    End Property
    Public Property Is22Jan() As Boolean
        Get
            Return _Is22Jan
        End Get
        Set(value As Boolean)
            _Is22Jan = value
        End Set
    End Property
    Public Property Is22Feb() As Boolean
        Get
            Return _Is22Feb
        End Get
        Set(value As Boolean)
            _Is22Feb = value
        End Set
    End Property
    Public Property Is22Mar() As Boolean
        Get
            Return _Is22Mar
        End Get
        Set(value As Boolean)
            _Is22Mar = value
        End Set
    End Property
    Public Property Is22April() As Boolean
        Get
            Return _Is22April
        End Get
        Set(value As Boolean)
            _Is22April = value
        End Set
    End Property
    Public Property Is22May() As Boolean
        Get
            Return _Is22May
        End Get
        Set(value As Boolean)
            _Is22May = value
        End Set
    End Property
    Public Property Is22June() As Boolean
        Get
            Return _Is22June
        End Get
        Set(value As Boolean)
            _Is22June = value
        End Set
    End Property
    Public Property Is22July() As Boolean
        Get
            Return _Is22July
        End Get
        Set(value As Boolean)
            _Is22July = value
        End Set
    End Property
    Public Property Is22Aug() As Boolean
        Get
            Return _Is22Aug
        End Get
        Set(value As Boolean)
            _Is22Aug = value
        End Set
    End Property
    Public Property Is22Sep() As Boolean
        Get
            Return _Is22Sep
        End Get
        Set(value As Boolean)
            _Is22Sep = value
        End Set
    End Property
    Public Property Is22Oct() As Boolean
        Get
            Return _Is22Oct
        End Get
        Set(value As Boolean)
            _Is22Oct = value
        End Set
    End Property
    Public Property Is22Nov() As Boolean
        Get
            Return _Is22Nov
        End Get
        Set(value As Boolean)
            _Is22Nov = value
        End Set
    End Property
    Public Property Is22Dec() As Boolean
        Get
            Return _Is22Dec
        End Get
        Set(value As Boolean)
            _Is22Dec = value
        End Set
    End Property
    Public Property L23FirstName() As String
        Get
            Return _L23FirstName
        End Get
        Set(value As String)
            _L23FirstName = value
        End Set
    End Property
    Public Property L23Midname() As String
        Get
            Return _L23Midname
        End Get
        Set(value As String)
            _L23Midname = value
        End Set
    End Property

    Public Property L23LastName() As String
        Get
            Return _L23LastName
        End Get
        Set(value As String)
            _L23LastName = value
        End Set
    End Property
    Public Property L23Suffix() As String
        Get
            Return _L23Suffix
        End Get
        Set(value As String)
            _L23Suffix = value
        End Set
    End Property
    Public Property L23Tin() As String
        Get
            Return _L23Tin
        End Get
        Set(value As String)
            _L23Tin = value
        End Set
    End Property
    Public Property L23Dob() As String
        Get
            Return _L23Dob
        End Get
        Set(value As String)
            _L23Dob = value
        End Set
    End Property
    Public Property Is23AllMonths() As Boolean
        Get
            Return _Is23AllMonths
        End Get
        Set(value As Boolean)
            _Is23AllMonths = value
        End Set
    End Property
    Public Property Is23Jan() As Boolean
        Get
            Return _Is23Jan
        End Get
        Set(value As Boolean)
            _Is23Jan = value
        End Set
    End Property
    Public Property Is23Feb() As Boolean
        Get
            Return _Is23Feb
        End Get
        Set(value As Boolean)
            _Is23Feb = value
        End Set
    End Property
    Public Property Is23Mar() As Boolean
        Get
            Return _Is23Mar
        End Get
        Set(value As Boolean)
            _Is23Mar = value
        End Set
    End Property
    Public Property Is23April() As Boolean
        Get
            Return _Is23April
        End Get
        Set(value As Boolean)
            _Is23April = value
        End Set
    End Property
    Public Property Is23May() As Boolean
        Get
            Return _Is23May
        End Get
        Set(value As Boolean)
            _Is23May = value
        End Set
    End Property
    Public Property Is23June() As Boolean
        Get
            Return _Is23June
        End Get
        Set(value As Boolean)
            _Is23June = value
        End Set
    End Property
    Public Property Is23July() As Boolean
        Get
            Return _Is23July
        End Get
        Set(value As Boolean)
            _Is23July = value
        End Set
    End Property
    Public Property Is23Aug() As Boolean
        Get
            Return _Is23Aug
        End Get
        Set(value As Boolean)
            _Is23Aug = value
        End Set
    End Property
    Public Property Is23Sep() As Boolean
        Get
            Return _Is23Sep
        End Get
        Set(value As Boolean)
            _Is23Sep = value
        End Set
    End Property
    Public Property Is23Oct() As Boolean
        Get
            Return _Is23Oct
        End Get
        Set(value As Boolean)
            _Is23Oct = value
        End Set
    End Property
    Public Property Is23Nov() As Boolean
        Get
            Return _Is23Nov
        End Get
        Set(value As Boolean)
            _Is23Nov = value
        End Set
    End Property
    Public Property Is23Dec() As Boolean
        Get
            Return _Is23Dec
        End Get
        Set(value As Boolean)
            _Is23Dec = value
        End Set
    End Property
    Public Property L24FirstName() As String
        Get
            Return _L24FirstName
        End Get
        Set(value As String)
            _L24FirstName = value
        End Set
    End Property
    Public Property L24Midname() As String
        Get
            Return _L24Midname
        End Get
        Set(value As String)
            _L24Midname = value
        End Set
    End Property

    Public Property L24LastName() As String
        Get
            Return _L24LastName
        End Get
        Set(value As String)
            _L24LastName = value
        End Set
    End Property
    Public Property L24Suffix() As String
        Get
            Return _L24Suffix
        End Get
        Set(value As String)
            _L24Suffix = value
        End Set
    End Property
    Public Property L24Tin() As String
        Get
            Return _L24Tin
        End Get
        Set(value As String)
            _L24Tin = value
        End Set
    End Property
    Public Property L24Dob() As String
        Get
            Return _L24Dob
        End Get
        Set(value As String)
            _L24Dob = value
        End Set
    End Property
    Public Property Is24AllMonths() As Boolean
        Get
            Return _Is24AllMonths
        End Get
        Set(value As Boolean)
            _Is24AllMonths = value
        End Set
    End Property
    Public Property Is24Jan() As Boolean
        Get
            Return _Is24Jan
        End Get
        Set(value As Boolean)
            _Is24Jan = value
        End Set
    End Property
    Public Property Is24Feb() As Boolean
        Get
            Return _Is24Feb
        End Get
        Set(value As Boolean)
            _Is24Feb = value
        End Set
    End Property
    Public Property Is24Mar() As Boolean
        Get
            Return _Is24Mar
        End Get
        Set(value As Boolean)
            _Is24Mar = value
        End Set
    End Property
    Public Property Is24April() As Boolean
        Get
            Return _Is24April
        End Get
        Set(value As Boolean)
            _Is24April = value
        End Set
    End Property
    Public Property Is24May() As Boolean
        Get
            Return _Is24May
        End Get
        Set(value As Boolean)
            _Is24May = value
        End Set
    End Property
    Public Property Is24June() As Boolean
        Get
            Return _Is24June
        End Get
        Set(value As Boolean)
            _Is24June = value
        End Set
    End Property
    Public Property Is24July() As Boolean
        Get
            Return _Is24July
        End Get
        Set(value As Boolean)
            _Is24July = value
        End Set
    End Property
    Public Property Is24Aug() As Boolean
        Get
            Return _Is24Aug
        End Get
        Set(value As Boolean)
            _Is24Aug = value
        End Set
    End Property
    Public Property Is24Sep() As Boolean
        Get
            Return _Is24Sep
        End Get
        Set(value As Boolean)
            _Is24Sep = value
        End Set
    End Property
    Public Property Is24Oct() As Boolean
        Get
            Return _Is24Oct
        End Get
        Set(value As Boolean)
            _Is24Oct = value
        End Set
    End Property
    Public Property Is24Nov() As Boolean
        Get
            Return _Is24Nov
        End Get
        Set(value As Boolean)
            _Is24Nov = value
        End Set
    End Property
    Public Property Is24Dec() As Boolean
        Get
            Return _Is24Dec
        End Get
        Set(value As Boolean)
            _Is24Dec = value
        End Set
    End Property
    Public Property L25FirstName() As String
        Get
            Return _L25FirstName
        End Get
        Set(value As String)
            _L25FirstName = value
        End Set
    End Property
    Public Property L25Midname() As String
        Get
            Return _L25Midname
        End Get
        Set(value As String)
            _L25Midname = value
        End Set
    End Property

    Public Property L25LastName() As String
        Get
            Return _L25LastName
        End Get
        Set(value As String)
            _L25LastName = value
        End Set
    End Property
    Public Property L25Suffix() As String
        Get
            Return _L25Suffix
        End Get
        Set(value As String)
            _L25Suffix = value
        End Set
    End Property
    Public Property L25Tin() As String
        Get
            Return _L25Tin
        End Get
        Set(value As String)
            _L25Tin = value
        End Set
    End Property
    Public Property L25Dob() As String
        Get
            Return _L25Dob
        End Get
        Set(value As String)
            _L25Dob = value
        End Set
    End Property
    Public Property Is25AllMonths() As Boolean
        Get
            Return _Is25AllMonths
        End Get
        Set(value As Boolean)
            _Is25AllMonths = value
        End Set
    End Property
    Public Property Is25Jan() As Boolean
        Get
            Return _Is25Jan
        End Get
        Set(value As Boolean)
            _Is25Jan = value
        End Set
    End Property
    Public Property Is25Feb() As Boolean
        Get
            Return _Is25Feb
        End Get
        Set(value As Boolean)
            _Is25Feb = value
        End Set
    End Property
    Public Property Is25Mar() As Boolean
        Get
            Return _Is25Mar
        End Get
        Set(value As Boolean)
            _Is25Mar = value
        End Set
    End Property
    Public Property Is25April() As Boolean
        Get
            Return _Is25April
        End Get
        Set(value As Boolean)
            _Is25April = value
        End Set
    End Property
    Public Property Is25May() As Boolean
        Get
            Return _Is25May
        End Get
        Set(value As Boolean)
            _Is25May = value
        End Set
    End Property
    Public Property Is25June() As Boolean
        Get
            Return _Is25June
        End Get
        Set(value As Boolean)
            _Is25June = value
        End Set
    End Property
    Public Property Is25July() As Boolean
        Get
            Return _Is25July
        End Get
        Set(value As Boolean)
            _Is25July = value
        End Set
    End Property
    Public Property Is25Aug() As Boolean
        Get
            Return _Is25Aug
        End Get
        Set(value As Boolean)
            _Is25Aug = value
        End Set
    End Property
    Public Property Is25Sep() As Boolean
        Get
            Return _Is25Sep
        End Get
        Set(value As Boolean)
            _Is25Sep = value
        End Set
    End Property
    Public Property Is25Oct() As Boolean
        Get
            Return _Is25Oct
        End Get
        Set(value As Boolean)
            _Is25Oct = value
        End Set
    End Property
    Public Property Is25Nov() As Boolean
        Get
            Return _Is25Nov
        End Get
        Set(value As Boolean)
            _Is25Nov = value
        End Set
    End Property
    Public Property Is25Dec() As Boolean
        Get
            Return _Is25Dec
        End Get
        Set(value As Boolean)
            _Is25Dec = value
        End Set
    End Property
    Public Property L26FirstName() As String
        Get
            Return _L26FirstName
        End Get
        Set(value As String)
            _L26FirstName = value
        End Set
    End Property
    Public Property L26Midname() As String
        Get
            Return _L26Midname
        End Get
        Set(value As String)
            _L26Midname = value
        End Set
    End Property

    Public Property L26LastName() As String
        Get
            Return _L26LastName
        End Get
        Set(value As String)
            _L26LastName = value
        End Set
    End Property
    Public Property L26Suffix() As String
        Get
            Return _L26Suffix
        End Get
        Set(value As String)
            _L26Suffix = value
        End Set
    End Property
    Public Property L26Tin() As String
        Get
            Return _L26Tin
        End Get
        Set(value As String)
            _L26Tin = value
        End Set
    End Property
    Public Property L26Dob() As String
        Get
            Return _L26Dob
        End Get
        Set(value As String)
            _L26Dob = value
        End Set
    End Property
    Public Property Is26AllMonths() As Boolean
        Get
            Return _Is26AllMonths
        End Get
        Set(value As Boolean)
            _Is26AllMonths = value
        End Set
    End Property
    Public Property Is26Jan() As Boolean
        Get
            Return _Is26Jan
        End Get
        Set(value As Boolean)
            _Is26Jan = value
        End Set
    End Property
    Public Property Is26Feb() As Boolean
        Get
            Return _Is26Feb
        End Get
        Set(value As Boolean)
            _Is26Feb = value
        End Set
    End Property
    Public Property Is26Mar() As Boolean
        Get
            Return _Is26Mar
        End Get
        Set(value As Boolean)
            _Is26Mar = value
        End Set
    End Property
    Public Property Is26April() As Boolean
        Get
            Return _Is26April
        End Get
        Set(value As Boolean)
            _Is26April = value
        End Set
    End Property
    Public Property Is26May() As Boolean
        Get
            Return _Is26May
        End Get
        Set(value As Boolean)
            _Is26May = value
        End Set
    End Property
    Public Property Is26June() As Boolean
        Get
            Return _Is26June
        End Get
        Set(value As Boolean)
            _Is26June = value
        End Set
    End Property
    Public Property Is26July() As Boolean
        Get
            Return _Is26July
        End Get
        Set(value As Boolean)
            _Is26July = value
        End Set
    End Property
    Public Property Is26Aug() As Boolean
        Get
            Return _Is26Aug
        End Get
        Set(value As Boolean)
            _Is26Aug = value
        End Set
    End Property
    Public Property Is26Sep() As Boolean
        Get
            Return _Is26Sep
        End Get
        Set(value As Boolean)
            _Is26Sep = value
        End Set
    End Property
    Public Property Is26Oct() As Boolean
        Get
            Return _Is26Oct
        End Get
        Set(value As Boolean)
            _Is26Oct = value
        End Set
    End Property
    Public Property Is26Nov() As Boolean
        Get
            Return _Is26Nov
        End Get
        Set(value As Boolean)
            _Is26Nov = value
        End Set
    End Property
    Public Property Is26Dec() As Boolean
        Get
            Return _Is26Dec
        End Get
        Set(value As Boolean)
            _Is26Dec = value
        End Set
    End Property
    Public Property L27FirstName() As String
        Get
            Return _L27FirstName
        End Get
        Set(value As String)
            _L27FirstName = value
        End Set
    End Property
    Public Property L27Midname() As String
        Get
            Return _L27Midname
        End Get
        Set(value As String)
            _L27Midname = value
        End Set
    End Property

    Public Property L27LastName() As String
        Get
            Return _L27LastName
        End Get
        Set(value As String)
            _L27LastName = value
        End Set
    End Property
    Public Property L27Suffix() As String
        Get
            Return _L27Suffix
        End Get
        Set(value As String)
            _L27Suffix = value
        End Set
    End Property
    Public Property L27Tin() As String
        Get
            Return _L27Tin
        End Get
        Set(value As String)
            _L27Tin = value
        End Set
    End Property
    Public Property L27Dob() As String
        Get
            Return _L27Dob
        End Get
        Set(value As String)
            _L27Dob = value
        End Set
    End Property
    Public Property Is27AllMonths() As Boolean
        Get
            Return _Is27AllMonths
        End Get
        Set(value As Boolean)
            _Is27AllMonths = value
        End Set
    End Property
    Public Property Is27Jan() As Boolean
        Get
            Return _Is27Jan
        End Get
        Set(value As Boolean)
            _Is27Jan = value
        End Set
    End Property
    Public Property Is27Feb() As Boolean
        Get
            Return _Is27Feb
        End Get
        Set(value As Boolean)
            _Is27Feb = value
        End Set
    End Property
    Public Property Is27Mar() As Boolean
        Get
            Return _Is27Mar
        End Get
        Set(value As Boolean)
            _Is27Mar = value
        End Set
    End Property
    Public Property Is27April() As Boolean
        Get
            Return _Is27April
        End Get
        Set(value As Boolean)
            _Is27April = value
        End Set
    End Property
    Public Property Is27May() As Boolean
        Get
            Return _Is27May
        End Get
        Set(value As Boolean)
            _Is27May = value
        End Set
    End Property
    Public Property Is27June() As Boolean
        Get
            Return _Is27June
        End Get
        Set(value As Boolean)
            _Is27June = value
        End Set
    End Property
    Public Property Is27July() As Boolean
        Get
            Return _Is27July
        End Get
        Set(value As Boolean)
            _Is27July = value
        End Set
    End Property
    Public Property Is27Aug() As Boolean
        Get
            Return _Is27Aug
        End Get
        Set(value As Boolean)
            _Is27Aug = value
        End Set
    End Property
    Public Property Is27Sep() As Boolean
        Get
            Return _Is27Sep
        End Get
        Set(value As Boolean)
            _Is27Sep = value
        End Set
    End Property
    Public Property Is27Oct() As Boolean
        Get
            Return _Is27Oct
        End Get
        Set(value As Boolean)
            _Is27Oct = value
        End Set
    End Property
    Public Property Is27Nov() As Boolean
        Get
            Return _Is27Nov
        End Get
        Set(value As Boolean)
            _Is27Nov = value
        End Set
    End Property
    Public Property Is27Dec() As Boolean
        Get
            Return _Is27Dec
        End Get
        Set(value As Boolean)
            _Is27Dec = value
        End Set
    End Property
    Public Property L28FirstName() As String
        Get
            Return _L28FirstName
        End Get
        Set(value As String)
            _L28FirstName = value
        End Set
    End Property
    Public Property L28Midname() As String
        Get
            Return _L28Midname
        End Get
        Set(value As String)
            _L28Midname = value
        End Set
    End Property

    Public Property L28LastName() As String
        Get
            Return _L28LastName
        End Get
        Set(value As String)
            _L28LastName = value
        End Set
    End Property
    Public Property L28Suffix() As String
        Get
            Return _L28Suffix
        End Get
        Set(value As String)
            _L28Suffix = value
        End Set
    End Property
    Public Property L28Tin() As String
        Get
            Return _L28Tin
        End Get
        Set(value As String)
            _L28Tin = value
        End Set
    End Property
    Public Property L28Dob() As String
        Get
            Return _L28Dob
        End Get
        Set(value As String)
            _L28Dob = value
        End Set
    End Property
    Public Property Is28AllMonths() As Boolean
        Get
            Return _Is28AllMonths
        End Get
        Set(value As Boolean)
            _Is28AllMonths = value
        End Set
    End Property
    Public Property Is28Jan() As Boolean
        Get
            Return _Is28Jan
        End Get
        Set(value As Boolean)
            _Is28Jan = value
        End Set
    End Property
    Public Property Is28Feb() As Boolean
        Get
            Return _Is28Feb
        End Get
        Set(value As Boolean)
            _Is28Feb = value
        End Set
    End Property
    Public Property Is28Mar() As Boolean
        Get
            Return _Is28Mar
        End Get
        Set(value As Boolean)
            _Is28Mar = value
        End Set
    End Property
    Public Property Is28April() As Boolean
        Get
            Return _Is28April
        End Get
        Set(value As Boolean)
            _Is28April = value
        End Set
    End Property
    Public Property Is28May() As Boolean
        Get
            Return _Is28May
        End Get
        Set(value As Boolean)
            _Is28May = value
        End Set
    End Property
    Public Property Is28June() As Boolean
        Get
            Return _Is28June
        End Get
        Set(value As Boolean)
            _Is28June = value
        End Set
    End Property
    Public Property Is28July() As Boolean
        Get
            Return _Is28July
        End Get
        Set(value As Boolean)
            _Is28July = value
        End Set
    End Property
    Public Property Is28Aug() As Boolean
        Get
            Return _Is28Aug
        End Get
        Set(value As Boolean)
            _Is28Aug = value
        End Set
    End Property
    Public Property Is28Sep() As Boolean
        Get
            Return _Is28Sep
        End Get
        Set(value As Boolean)
            _Is28Sep = value
        End Set
    End Property
    Public Property Is28Oct() As Boolean
        Get
            Return _Is28Oct
        End Get
        Set(value As Boolean)
            _Is28Oct = value
        End Set
    End Property
    Public Property Is28Nov() As Boolean
        Get
            Return _Is28Nov
        End Get
        Set(value As Boolean)
            _Is28Nov = value
        End Set
    End Property
    Public Property Is28Dec() As Boolean
        Get
            Return _Is28Dec
        End Get
        Set(value As Boolean)
            _Is28Dec = value
        End Set
    End Property
    Public Property L29FirstName() As String
        Get
            Return _L29FirstName
        End Get
        Set(value As String)
            _L29FirstName = value
        End Set
    End Property
    Public Property L29Midname() As String
        Get
            Return _L29Midname
        End Get
        Set(value As String)
            _L29Midname = value
        End Set
    End Property

    Public Property L29LastName() As String
        Get
            Return _L29LastName
        End Get
        Set(value As String)
            _L29LastName = value
        End Set
    End Property
    Public Property L29Suffix() As String
        Get
            Return _L29Suffix
        End Get
        Set(value As String)
            _L29Suffix = value
        End Set
    End Property
    Public Property L29Tin() As String
        Get
            Return _L29Tin
        End Get
        Set(value As String)
            _L29Tin = value
        End Set
    End Property
    Public Property L29Dob() As String
        Get
            Return _L29Dob
        End Get
        Set(value As String)
            _L29Dob = value
        End Set
    End Property
    Public Property Is29AllMonths() As Boolean
        Get
            Return _Is29AllMonths
        End Get
        Set(value As Boolean)
            _Is29AllMonths = value
        End Set
    End Property
    Public Property Is29Jan() As Boolean
        Get
            Return _Is29Jan
        End Get
        Set(value As Boolean)
            _Is29Jan = value
        End Set
    End Property
    Public Property Is29Feb() As Boolean
        Get
            Return _Is29Feb
        End Get
        Set(value As Boolean)
            _Is29Feb = value
        End Set
    End Property
    Public Property Is29Mar() As Boolean
        Get
            Return _Is29Mar
        End Get
        Set(value As Boolean)
            _Is29Mar = value
        End Set
    End Property
    Public Property Is29April() As Boolean
        Get
            Return _Is29April
        End Get
        Set(value As Boolean)
            _Is29April = value
        End Set
    End Property
    Public Property Is29May() As Boolean
        Get
            Return _Is29May
        End Get
        Set(value As Boolean)
            _Is29May = value
        End Set
    End Property
    Public Property Is29June() As Boolean
        Get
            Return _Is29June
        End Get
        Set(value As Boolean)
            _Is29June = value
        End Set
    End Property
    Public Property Is29July() As Boolean
        Get
            Return _Is29July
        End Get
        Set(value As Boolean)
            _Is29July = value
        End Set
    End Property
    Public Property Is29Aug() As Boolean
        Get
            Return _Is29Aug
        End Get
        Set(value As Boolean)
            _Is29Aug = value
        End Set
    End Property
    Public Property Is29Sep() As Boolean
        Get
            Return _Is29Sep
        End Get
        Set(value As Boolean)
            _Is29Sep = value
        End Set
    End Property
    Public Property Is29Oct() As Boolean
        Get
            Return _Is29Oct
        End Get
        Set(value As Boolean)
            _Is29Oct = value
        End Set
    End Property
    Public Property Is29Nov() As Boolean
        Get
            Return _Is29Nov
        End Get
        Set(value As Boolean)
            _Is29Nov = value
        End Set
    End Property
    Public Property Is29Dec() As Boolean
        Get
            Return _Is29Dec
        End Get
        Set(value As Boolean)
            _Is29Dec = value
        End Set
    End Property
    Public Property L30FirstName() As String
        Get
            Return _L30FirstName
        End Get
        Set(value As String)
            _L30FirstName = value
        End Set
    End Property
    Public Property L30Midname() As String
        Get
            Return _L30Midname
        End Get
        Set(value As String)
            _L30Midname = value
        End Set
    End Property

    Public Property L30LastName() As String
        Get
            Return _L30LastName
        End Get
        Set(value As String)
            _L30LastName = value
        End Set
    End Property
    Public Property L30Suffix() As String
        Get
            Return _L30Suffix
        End Get
        Set(value As String)
            _L30Suffix = value
        End Set
    End Property
    Public Property L30Tin() As String
        Get
            Return _L30Tin
        End Get
        Set(value As String)
            _L30Tin = value
        End Set
    End Property
    Public Property L30Dob() As String
        Get
            Return _L30Dob
        End Get
        Set(value As String)
            _L30Dob = value
        End Set
    End Property
    Public Property Is30AllMonths() As Boolean
        Get
            Return _Is30AllMonths
        End Get
        Set(value As Boolean)
            _Is30AllMonths = value
        End Set
    End Property
    Public Property Is30Jan() As Boolean
        Get
            Return _Is30Jan
        End Get
        Set(value As Boolean)
            _Is30Jan = value
        End Set
    End Property
    Public Property Is30Feb() As Boolean
        Get
            Return _Is30Feb
        End Get
        Set(value As Boolean)
            _Is30Feb = value
        End Set
    End Property
    Public Property Is30Mar() As Boolean
        Get
            Return _Is30Mar
        End Get
        Set(value As Boolean)
            _Is30Mar = value
        End Set
    End Property
    Public Property Is30April() As Boolean
        Get
            Return _Is30April
        End Get
        Set(value As Boolean)
            _Is30April = value
        End Set
    End Property
    Public Property Is30May() As Boolean
        Get
            Return _Is30May
        End Get
        Set(value As Boolean)
            _Is30May = value
        End Set
    End Property
    Public Property Is30June() As Boolean
        Get
            Return _Is30June
        End Get
        Set(value As Boolean)
            _Is30June = value
        End Set
    End Property
    Public Property Is30July() As Boolean
        Get
            Return _Is30July
        End Get
        Set(value As Boolean)
            _Is30July = value
        End Set
    End Property
    Public Property Is30Aug() As Boolean
        Get
            Return _Is30Aug
        End Get
        Set(value As Boolean)
            _Is30Aug = value
        End Set
    End Property
    Public Property Is30Sep() As Boolean
        Get
            Return _Is30Sep
        End Get
        Set(value As Boolean)
            _Is30Sep = value
        End Set
    End Property
    Public Property Is30Oct() As Boolean
        Get
            Return _Is30Oct
        End Get
        Set(value As Boolean)
            _Is30Oct = value
        End Set
    End Property
    Public Property Is30Nov() As Boolean
        Get
            Return _Is30Nov
        End Get
        Set(value As Boolean)
            _Is30Nov = value
        End Set
    End Property
    Public Property Is30Dec() As Boolean
        Get
            Return _Is30Dec
        End Get
        Set(value As Boolean)
            _Is30Dec = value
        End Set
    End Property
    Public Property L31FirstName() As String
        Get
            Return _L31FirstName
        End Get
        Set(value As String)
            _L31FirstName = value
        End Set
    End Property
    Public Property L31Midname() As String
        Get
            Return _L31Midname
        End Get
        Set(value As String)
            _L31Midname = value
        End Set
    End Property


    Public Property L31LastName() As String
        Get
            Return _L31LastName
        End Get
        Set(value As String)
            _L31LastName = value
        End Set
    End Property
    Public Property L31Suffix() As String
        Get
            Return _L31Suffix
        End Get
        Set(value As String)
            _L31Suffix = value
        End Set
    End Property
    Public Property L31Tin() As String
        Get
            Return _L31Tin
        End Get
        Set(value As String)
            _L31Tin = value
        End Set
    End Property
    Public Property L31Dob() As String
        Get
            Return _L31Dob
        End Get
        Set(value As String)
            _L31Dob = value
        End Set
    End Property
    Public Property Is31AllMonths() As Boolean
        Get
            Return _Is31AllMonths
        End Get
        Set(value As Boolean)
            _Is31AllMonths = value
        End Set
    End Property
    Public Property Is31Jan() As Boolean
        Get
            Return _Is31Jan
        End Get
        Set(value As Boolean)
            _Is31Jan = value
        End Set
    End Property
    Public Property Is31Feb() As Boolean
        Get
            Return _Is31Feb
        End Get
        Set(value As Boolean)
            _Is31Feb = value
        End Set
    End Property
    Public Property Is31Mar() As Boolean
        Get
            Return _Is31Mar
        End Get
        Set(value As Boolean)
            _Is31Mar = value
        End Set
    End Property
    Public Property Is31April() As Boolean
        Get
            Return _Is31April
        End Get
        Set(value As Boolean)
            _Is31April = value
        End Set
    End Property
    Public Property Is31May() As Boolean
        Get
            Return _Is31May
        End Get
        Set(value As Boolean)
            _Is31May = value
        End Set
    End Property
    Public Property Is31June() As Boolean
        Get
            Return _Is31June
        End Get
        Set(value As Boolean)
            _Is31June = value
        End Set
    End Property
    Public Property Is31July() As Boolean
        Get
            Return _Is31July
        End Get
        Set(value As Boolean)
            _Is31July = value
        End Set
    End Property
    Public Property Is31Aug() As Boolean
        Get
            Return _Is31Aug
        End Get
        Set(value As Boolean)
            _Is31Aug = value
        End Set
    End Property
    Public Property Is31Sep() As Boolean
        Get
            Return _Is31Sep
        End Get
        Set(value As Boolean)
            _Is31Sep = value
        End Set
    End Property
    Public Property Is31Oct() As Boolean
        Get
            Return _Is31Oct
        End Get
        Set(value As Boolean)
            _Is31Oct = value
        End Set
    End Property
    Public Property Is31Nov() As Boolean
        Get
            Return _Is31Nov
        End Get
        Set(value As Boolean)
            _Is31Nov = value
        End Set
    End Property
    Public Property Is31Dec() As Boolean
        Get
            Return _Is31Dec
        End Get
        Set(value As Boolean)
            _Is31Dec = value
        End Set
    End Property
    Public Property L32FirstName() As String
        Get
            Return _L32FirstName
        End Get
        Set(value As String)
            _L32FirstName = value
        End Set
    End Property
    Public Property L32Midname() As String
        Get
            Return _L32Midname
        End Get
        Set(value As String)
            _L32Midname = value
        End Set
    End Property

    Public Property L32LastName() As String
        Get
            Return _L32LastName
        End Get
        Set(value As String)
            _L32LastName = value
        End Set
    End Property
    Public Property L32Suffix() As String
        Get
            Return _L32Suffix
        End Get
        Set(value As String)
            _L32Suffix = value
        End Set
    End Property
    Public Property L32Tin() As String
        Get
            Return _L32Tin
        End Get
        Set(value As String)
            _L32Tin = value
        End Set
    End Property
    Public Property L32Dob() As String
        Get
            Return _L32Dob
        End Get
        Set(value As String)
            _L32Dob = value
        End Set
    End Property
    Public Property Is32AllMonths() As Boolean
        Get
            Return _Is32AllMonths
        End Get
        Set(value As Boolean)
            _Is32AllMonths = value
        End Set
    End Property
    Public Property Is32Jan() As Boolean
        Get
            Return _Is32Jan
        End Get
        Set(value As Boolean)
            _Is32Jan = value
        End Set
    End Property
    Public Property Is32Feb() As Boolean
        Get
            Return _Is32Feb
        End Get
        Set(value As Boolean)
            _Is32Feb = value
        End Set
    End Property
    Public Property Is32Mar() As Boolean
        Get
            Return _Is32Mar
        End Get
        Set(value As Boolean)
            _Is32Mar = value
        End Set
    End Property
    Public Property Is32April() As Boolean
        Get
            Return _Is32April
        End Get
        Set(value As Boolean)
            _Is32April = value
        End Set
    End Property
    Public Property Is32May() As Boolean
        Get
            Return _Is32May
        End Get
        Set(value As Boolean)
            _Is32May = value
        End Set
    End Property
    Public Property Is32June() As Boolean
        Get
            Return _Is32June
        End Get
        Set(value As Boolean)
            _Is32June = value
        End Set
    End Property
    Public Property Is32July() As Boolean
        Get
            Return _Is32July
        End Get
        Set(value As Boolean)
            _Is32July = value
        End Set
    End Property
    Public Property Is32Aug() As Boolean
        Get
            Return _Is32Aug
        End Get
        Set(value As Boolean)
            _Is32Aug = value
        End Set
    End Property
    Public Property Is32Sep() As Boolean
        Get
            Return _Is32Sep
        End Get
        Set(value As Boolean)
            _Is32Sep = value
        End Set
    End Property
    Public Property Is32Oct() As Boolean
        Get
            Return _Is32Oct
        End Get
        Set(value As Boolean)
            _Is32Oct = value
        End Set
    End Property
    Public Property Is32Nov() As Boolean
        Get
            Return _Is32Nov
        End Get
        Set(value As Boolean)
            _Is32Nov = value
        End Set
    End Property
    Public Property Is32Dec() As Boolean
        Get
            Return _Is32Dec
        End Get
        Set(value As Boolean)
            _Is32Dec = value
        End Set
    End Property
    Public Property L33FirstName() As String
        Get
            Return _L33FirstName
        End Get
        Set(value As String)
            _L33FirstName = value
        End Set
    End Property
    Public Property L33Midname() As String
        Get
            Return _L33Midname
        End Get
        Set(value As String)
            _L33Midname = value
        End Set
    End Property

    Public Property L33LastName() As String
        Get
            Return _L33LastName
        End Get
        Set(value As String)
            _L33LastName = value
        End Set
    End Property
    Public Property L33Suffix() As String
        Get
            Return _L33Suffix
        End Get
        Set(value As String)
            _L33Suffix = value
        End Set
    End Property
    Public Property L33Tin() As String
        Get
            Return _L33Tin
        End Get
        Set(value As String)
            _L33Tin = value
        End Set
    End Property
    Public Property L33Dob() As String
        Get
            Return _L33Dob
        End Get
        Set(value As String)
            _L33Dob = value
        End Set
    End Property
    Public Property Is33AllMonths() As Boolean
        Get
            Return _Is33AllMonths
        End Get
        Set(value As Boolean)
            _Is33AllMonths = value
        End Set
    End Property
    Public Property Is33Jan() As Boolean
        Get
            Return _Is33Jan
        End Get
        Set(value As Boolean)
            _Is33Jan = value
        End Set
    End Property
    Public Property Is33Feb() As Boolean
        Get
            Return _Is33Feb
        End Get
        Set(value As Boolean)
            _Is33Feb = value
        End Set
    End Property
    Public Property Is33Mar() As Boolean
        Get
            Return _Is33Mar
        End Get
        Set(value As Boolean)
            _Is33Mar = value
        End Set
    End Property
    Public Property Is33April() As Boolean
        Get
            Return _Is33April
        End Get
        Set(value As Boolean)
            _Is33April = value
        End Set
    End Property
    Public Property Is33May() As Boolean
        Get
            Return _Is33May
        End Get
        Set(value As Boolean)
            _Is33May = value
        End Set
    End Property
    Public Property Is33June() As Boolean
        Get
            Return _Is33June
        End Get
        Set(value As Boolean)
            _Is33June = value
        End Set
    End Property
    Public Property Is33July() As Boolean
        Get
            Return _Is33July
        End Get
        Set(value As Boolean)
            _Is33July = value
        End Set
    End Property
    Public Property Is33Aug() As Boolean
        Get
            Return _Is33Aug
        End Get
        Set(value As Boolean)
            _Is33Aug = value
        End Set
    End Property
    Public Property Is33Sep() As Boolean
        Get
            Return _Is33Sep
        End Get
        Set(value As Boolean)
            _Is33Sep = value
        End Set
    End Property
    Public Property Is33Oct() As Boolean
        Get
            Return _Is33Oct
        End Get
        Set(value As Boolean)
            _Is33Oct = value
        End Set
    End Property
    Public Property Is33Nov() As Boolean
        Get
            Return _Is33Nov
        End Get
        Set(value As Boolean)
            _Is33Nov = value
        End Set
    End Property
    Public Property Is33Dec() As Boolean
        Get
            Return _Is33Dec
        End Get
        Set(value As Boolean)
            _Is33Dec = value
        End Set
    End Property
    Public Property L34FirstName() As String
        Get
            Return _L34FirstName
        End Get
        Set(value As String)
            _L34FirstName = value
        End Set
    End Property
    Public Property L34Midname() As String
        Get
            Return _L34Midname
        End Get
        Set(value As String)
            _L34Midname = value
        End Set
    End Property

    Public Property L34LastName() As String
        Get
            Return _L34LastName
        End Get
        Set(value As String)
            _L34LastName = value
        End Set
    End Property
    Public Property L34Suffix() As String
        Get
            Return _L34Suffix
        End Get
        Set(value As String)
            _L34Suffix = value
        End Set
    End Property
    Public Property L34Tin() As String
        Get
            Return _L34Tin
        End Get
        Set(value As String)
            _L34Tin = value
        End Set
    End Property
    Public Property L34Dob() As String
        Get
            Return _L34Dob
        End Get
        Set(value As String)
            _L34Dob = value
        End Set
    End Property
    Public Property Is34AllMonths() As Boolean
        Get
            Return _Is34AllMonths
        End Get
        Set(value As Boolean)
            _Is34AllMonths = value
        End Set
    End Property
    Public Property Is34Jan() As Boolean
        Get
            Return _Is34Jan
        End Get
        Set(value As Boolean)
            _Is34Jan = value
        End Set
    End Property
    Public Property Is34Feb() As Boolean
        Get
            Return _Is34Feb
        End Get
        Set(value As Boolean)
            _Is34Feb = value
        End Set
    End Property
    Public Property Is34Mar() As Boolean
        Get
            Return _Is34Mar
        End Get
        Set(value As Boolean)
            _Is34Mar = value
        End Set
    End Property
    Public Property Is34April() As Boolean
        Get
            Return _Is34April
        End Get
        Set(value As Boolean)
            _Is34April = value
        End Set
    End Property
    Public Property Is34May() As Boolean
        Get
            Return _Is34May
        End Get
        Set(value As Boolean)
            _Is34May = value
        End Set
    End Property
    Public Property Is34June() As Boolean
        Get
            Return _Is34June
        End Get
        Set(value As Boolean)
            _Is34June = value
        End Set
    End Property
    Public Property Is34July() As Boolean
        Get
            Return _Is34July
        End Get
        Set(value As Boolean)
            _Is34July = value
        End Set
    End Property
    Public Property Is34Aug() As Boolean
        Get
            Return _Is34Aug
        End Get
        Set(value As Boolean)
            _Is34Aug = value
        End Set
    End Property
    Public Property Is34Sep() As Boolean
        Get
            Return _Is34Sep
        End Get
        Set(value As Boolean)
            _Is34Sep = value
        End Set
    End Property
    Public Property Is34Oct() As Boolean
        Get
            Return _Is34Oct
        End Get
        Set(value As Boolean)
            _Is34Oct = value
        End Set
    End Property
    Public Property Is34Nov() As Boolean
        Get
            Return _Is34Nov
        End Get
        Set(value As Boolean)
            _Is34Nov = value
        End Set
    End Property
    Public Property Is34Dec() As Boolean
        Get
            Return _Is34Dec
        End Get
        Set(value As Boolean)
            _Is34Dec = value
        End Set
    End Property

    Public Property IsCoverage() As Boolean
        Get
            Return _IsCoverage
        End Get
        Set(value As Boolean)
            _IsCoverage = value
        End Set
    End Property
    Public Property FNameList() As List(Of String)
        Get
            Return _FNameList
        End Get
        Set(ByVal value As List(Of String))
            _FNameList = value
        End Set
    End Property
    Public Property MNameList() As List(Of String)
        Get
            Return _MNameList
        End Get
        Set(ByVal value As List(Of String))
            _MNameList = value
        End Set
    End Property
    Public Property LNameList() As List(Of String)
        Get
            Return _LNameList
        End Get
        Set(ByVal value As List(Of String))
            _LNameList = value
        End Set
    End Property
    ''' <summary>
    ''' Not read when saving; suffix slots are always bound as empty.
    ''' </summary>
    Public Property SuffixList() As List(Of String)
        Get
            Return _SuffixList
        End Get
        Set(ByVal value As List(Of String))
            _SuffixList = value
        End Set
    End Property
    Public Property SsnList() As List(Of String)
        Get
            Return _SsnList
        End Get
        Set(ByVal value As List(Of String))
            _SsnList = value
        End Set
    End Property
    Public Property DobList() As List(Of String)
        Get
            Return _DobList
        End Get
        Set(ByVal value As List(Of String))
            _DobList = value
        End Set
    End Property

    Public Property CheckAllMonthList() As List(Of Boolean)
        Get
            Return _CheckAllMonthList
        End Get
        Set(ByVal value As List(Of Boolean))
            _CheckAllMonthList = value
        End Set
    End Property
    ''' <summary>
    ''' One inner list per covered line. Each inner list needs 12 entries ordered January to
    ''' December, because entry k is bound to month k + 1.
    ''' </summary>
    Public Property CheckMonthList() As List(Of List(Of String))
        Get
            Return _CheckMonthList
        End Get
        Set(ByVal value As List(Of List(Of String)))
            _CheckMonthList = value
        End Set
    End Property

    Public Property ExsitingCount() As Integer
        Get
            Return _ExsitingCount
        End Get
        Set(value As Integer)
            _ExsitingCount = value
        End Set
    End Property
    Public Property RowinExcelCount() As Integer
        Get
            Return _RowinExcelCount
        End Get
        Set(value As Integer)
            _RowinExcelCount = value
        End Set
    End Property
    ' Lines the Excel template does not carry; the older import (ExcelImport1095BVM) saves them from these.
    Public Property L23_FirstName As String
    ''' <summary>
    ''' L23_Suffix, L29_TIN and L29_Dob, like L23_FirstName, are auto-properties separate from
    ''' L23Suffix, L29Tin and L29Dob. Setting one leaves its look-alike unchanged, and UpdateTaxData
    ''' reads neither set.
    ''' </summary>
    Public Property L23_Suffix As String
    Public Property L29_TIN As String
    Public Property L29_Dob As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The recipient view model goes to the base class; the SQL builder is created fresh here.
    ''' </summary>
    Public Sub New(currentRecipientVm As RecipientVm)
        ' VB requires the base constructor call to be the first statement, so the recipient view
        ' model is handed over before StrSql is assigned.
        MyBase.New(currentRecipientVm)
        StrSql = New StringBuilder()
    End Sub

#End Region

#Region "Actions"
    ''' <summary>
    ''' Deletes the stored form matching TransId and RecipientId. It always returns an empty
    ''' string, and errors are shown in a message box instead of being thrown.
    ''' </summary>
    Public Overrides Function Delete() As String

        ' Every step, including the message box, sits inside this Try, so nothing escapes to the
        ' caller.
        Try
            Dim arParams(3) As SQLiteParameter
            ' TransId is bound under @ClientId, the same name UpdateTaxData uses when it binds the
            ' form id.
            arParams(1) = New SQLiteParameter("@ClientId", TransId)
            arParams(2) = New SQLiteParameter("@RecipientId", RecipientId)

            Dim intRowsAffected As Integer = 0
            ' The affected-row count from DbUtils decides whether the message and the 1094-B
            ' refresh follow.
            intRowsAffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.DeleteTaxForm1095B, arParams)

            ' With no matching row, nothing is shown and the 1094-B count is left as it was.
            If (intRowsAffected > 0) Then
                MsgBox(QueryBuilder.TaxformDeleted, MsgBoxStyle.ApplicationModal, "1095-B")
                ' The count refresh runs after the row is gone, so the new total no longer
                ' includes it.
                UpdateTax1094B()
            End If

        Catch ex As Exception
            ' UpdateTax1094B catches its own errors, so a failed count refresh shows its own
            ' message and does not reach this handler.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-B")

        End Try

        ' Callers get the same empty string after a deletion, after no match and after a failure,
        ' so the outcome shows only in the message box and the stored data.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the stored IsPrinted value as text, or the literal "False" on any failure. The
    ''' form argument is only the message box title.
    ''' </summary>
    Public Function IsPrinted1095B(ByRef form As String) As String
        Try
            ' The table being cleared here is the same object an earlier call may have
            ' returned, so that earlier result is emptied too.
            BaseIrsFormVm.DtFiler.Clear()
            ' VB sizes this array to three elements, 0 through 2.
            Dim arParams(2) As SQLiteParameter

            ' TransId is bound as @ClientId, the form id under which UpdateTaxData stored the row.
            arParams(0) = New SQLiteParameter("@ClientId", TransId)
            arParams(1) = New SQLiteParameter("@RecipientId", RecipientId)

            ' DtFiler is shared on BaseIrsFormVm, so this result replaces the filer row
            ' RetrievePayerData left there. Code that reads DtFiler afterwards sees the IsPrinted
            ' row, not filer data.
            BaseIrsFormVm.DtFiler = _
                DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IsPrinted95B, arParams).Tables(0)
            ' With no matching row, Rows(0) throws. The caught error shows a message and
            ' returns "False", so callers cannot tell "not printed" from "not found".
            Return BaseIrsFormVm.DtFiler.Rows(0).Item("IsPrinted").ToString
        Catch ex As Exception
            ' The form argument is passed ByRef but never assigned, so the caller's variable keeps
            ' its value.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            ' A column that holds NULL does not reach this line: DBNull.ToString gives an empty
            ' string, so the return above yields "" and not "False".
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as IsPrinted1095B, but for the IsEFile column.
    ''' </summary>
    Public Function IsEfiled1095B(ByRef form As String) As String
        Try
            ' This empties the same shared DtFiler that RetrievePayerData and IsPrinted1095B fill,
            ' so any of their earlier results held by a caller is emptied too.
            BaseIrsFormVm.DtFiler.Clear()
            Dim arParams(2) As SQLiteParameter

            ' TransId again serves as @ClientId, matching the id bound by UpdateTaxData.
            arParams(0) = New SQLiteParameter("@ClientId", TransId)
            arParams(1) = New SQLiteParameter("@RecipientId", RecipientId)

            ' The shared DtFiler now holds the IsEFile row, not filer data, until
            ' RetrievePayerData runs again.
            BaseIrsFormVm.DtFiler =
                DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.IseFiled95B, arParams).Tables(0)
            ' An empty result throws here and ends as a message plus "False".
            Return BaseIrsFormVm.DtFiler.Rows(0).Item("IsEFile").ToString
        Catch ex As Exception
            ' The form argument is used only as the title of this message box.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, form)
            ' A NULL IsEFile column gives "" from the return above, not "False". Only an exception
            ' leads here.
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Loads the filer row and remembers the filer id for later saves and count refreshes.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        ' Both the parameter binding and the query sit inside this Try. A failure shows a message,
        ' and the method still returns a table.
        Try

            ' Clearing empties any table this method returned earlier, because the same object
            ' is handed out.
            BaseIrsFormVm.DtFiler.Clear()
            ' This is set before the query, so a failed lookup still switches later saves to
            ' this filer.
            CurrFilerId = filerId
            ' VB sizes this array to two elements; only slot 0 carries a value.
            Dim arParams(1) As SQLiteParameter

            ' filerId is passed ByRef but only read. The caller's variable is not changed.
            arParams(0) = New SQLiteParameter("@FilerId", filerId)

            ' This result stays in DtFiler only until IsPrinted1095B or IsEfiled1095B replaces it,
            ' so read the filer columns before calling either of them.
            BaseIrsFormVm.DtFiler =
                DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, arParams).Tables(0)

        Catch ex As Exception
            ' After a failure, CurrFilerId already holds the new filer id while DtFiler is empty.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-B")
        End Try

        ' When the query fails after the clear, this returns the emptied table, so callers see
        ' no rows instead of an exception.
        Return BaseIrsFormVm.DtFiler
    End Function

    ''' <summary>
    ''' Shares its result table with RetrieveTaxData, so calling it empties the table either
    ''' one returned.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        ' recipId and filerId are ByRef but only read, so the caller's variables are left as they
        ' were.
        Try
            BaseIrsFormVm.DtTax.Clear()
            ' VB sizes this array to three elements, 0 through 2; slots 0 and 1 carry the two ids.
            Dim arParams(2) As SQLiteParameter

            ' The filer id is bound first here, the reverse of RetrieveTaxData. Each value is tied
            ' to its parameter by the name given here, not by slot.
            arParams(0) = New SQLiteParameter("@FilerId", filerId)
            arParams(1) = New SQLiteParameter("@RecipientId", recipId)

            ' DtTax is replaced by the query result, so the table cleared above is no longer the
            ' one this method returns.
            BaseIrsFormVm.DtTax =
                DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient,
                                             arParams).Tables(0)

        Catch ex As Exception
            ' After a failure the message is shown, and the emptied DtTax is returned.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-B")
        End Try

        ' Callers have to check Rows.Count before reading Rows(0), because both no match and a
        ' failure give a table with no rows.
        Return BaseIrsFormVm.DtTax
    End Function

    ''' <summary>
    ''' Loads the stored 1095-B row for a recipient, filer and form id into the shared DtTax and
    ''' returns it. Unlike RetrieveRecipientData, it replaces DtTax with a new table instead of
    ''' clearing the old one, so a table returned earlier by either method keeps its rows.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer,
                                    ByRef transaction As String) _
        As DataTable
        Try
            ' The new table has no columns, so if the query below fails, reading any column by
            ' name from the returned table throws.
            BaseIrsFormVm.DtTax = New DataTable()
            ' VB sizes this array to four elements, 0 through 3; slots 0 to 2 carry the three
            ' values.
            Dim arParams(3) As SQLiteParameter

            arParams(0) = New SQLiteParameter("@RecipientId", recipId)
            arParams(1) = New SQLiteParameter("@FilerId", filerId)
            ' The transaction argument is the form id, bound under the same @ClientId name that
            ' UpdateTaxData and Delete use.
            arParams(2) = New SQLiteParameter("@ClientId", transaction)

            BaseIrsFormVm.DtTax =
                DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Retrieve1095B, arParams).Tables(0)
        Catch ex As Exception
            ' After a failure the message is shown, and the empty table created above is returned.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-B")
        End Try

        ' On no match the table returned has the query's columns but no rows. On failure it has
        ' neither.
        Return BaseIrsFormVm.DtTax
    End Function


    ''' <summary>
    ''' Saves the form and returns an empty dictionary on success. On failure it holds one
    ''' entry, "Database Update Exception", with the message. The covered people are read from
    ''' the parallel list properties, not from the per-line L17 to L34 properties.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        ' An empty dictionary is the success signal; the caller checks its Count rather than
        ' catching exceptions.
        Dim result = New Dictionary(Of String, String)()
        ' This is not set in advance. Each branch assigns it from its own query before it is
        ' tested.
        Dim intRowsAffected As Integer

        ' The new form id is one past the highest stored transaction for this recipient. For
        ' example, a stored maximum of "7" gives "8", and no stored rows (a blank result) give
        ' "1".
        Dim formId As String = DataAccess.GetMaxTransaction("IrsFormData1095B", RecipientId)
        ' IsNullOrWhiteSpace also treats a result of spaces only as blank, so that also gives "1".
        If String.IsNullOrWhiteSpace(formId) Then
            ' Form ids are kept as strings: "1" here, and digit text from the else branch.
            formId = CStr(1)
        Else
            ' This runs before the Try, so a non-numeric maximum throws a FormatException to
            ' the caller instead of being returned in the result dictionary.
            formId = CStr(Integer.Parse(formId) + 1)
        End If

        ' This flag picks UpdateForm1095B over CreateForm1095B in the new-form branch below.
        Dim isUpdate = False

        ' From here on, any failure in list indexing, parameter creation, a database call or a
        ' message box ends in the Catch. It is recorded in the dictionary, and the remaining steps
        ' are skipped.
        Try
            ' A non-blank TransId marks an existing form. It replaces the computed id, so the
            ' maximum lookup only affects new forms.
            If (Not String.IsNullOrWhiteSpace(TransId)) Then
                ' For example, with TransId "3" and a stored maximum of "7", the form is saved as
                ' "3". The computed "8" is dropped.
                isUpdate = True
                ' The form id stays text, so TransId is bound exactly as held, with no numeric
                ' check.
                formId = TransId
            End If
            ' This repeats the test above, so this branch runs exactly when isUpdate is True.
            If (Not String.IsNullOrWhiteSpace(TransId)) Then
                '1095 - B
                Dim arParams(401) As SQLiteParameter
                ' Dim arParams(401) gives 402 elements, 0 through 401, so RecipientDob takes the
                ' last slot.
                arParams(401) = New SQLiteParameter("@RecipientDob", RecipientDob)
                ' Slot 2 is the first one filled from the lower numbers. Slots 0 and 1 are left
                ' unassigned.
                arParams(2) = New SQLiteParameter("@OriginCoverage", OriginCoverage)
                ' Employer text is trimmed on this path. If any employer property is Nothing,
                ' Trim throws and the whole save ends in the result dictionary with nothing
                ' written.
                arParams(3) = New SQLiteParameter("@EmployerName", EmployerName.Trim())
                ' The EIN is bound without Trim, unlike its neighbours, so a Nothing EIN does not
                ' throw here.
                arParams(4) = New SQLiteParameter("@EmployerEin", EmployerEin)
                arParams(5) = New SQLiteParameter("@EmployerStreet", EmployerStreet.Trim())
                arParams(6) = New SQLiteParameter("@EmployerCity", EmployerCity.Trim())
                arParams(7) = New SQLiteParameter("@EmployerState", EmployerState.Trim())
                ' After this line every employer value is in place; slot 9 starts the per-line
                ' blocks.
                arParams(8) = New SQLiteParameter("@EmployerPostal", EmployerPostal.Trim())

                ' The parameter slots come in blocks of 18, one slot per covered line. The
                ' blocks are: first names 9-26, middle 27-44, last 45-62, suffix 63-80, TIN
                ' 81-98, birth date 99-116, all-months 117-134, then one block per month from
                ' 135 up to 333-350 for December.
                For num0 = 0 To 17
                    ' In VB, + binds tighter than &, so the line number is added before it is
                    ' joined into the name. For example, num0 = 5 gives "@L22_FirstName" in
                    ' slot 14.
                    arParams(9 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_FirstName", FNameList(num0))
                Next

                ' Every list read below must hold at least 18 entries. With 17 entries, index 17
                ' throws ArgumentOutOfRangeException, nothing is written, and the message goes
                ' into the dictionary. A list set to Nothing fails the same way with a
                ' NullReferenceException.
                For num0 = 0 To 17
                    ' The middle name is bound under "_MI". For example, num0 = 0 gives "@L17_MI"
                    ' in slot 27.
                    arParams(27 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_MI", MNameList(num0))
                Next

                ' For example, num0 = 17 binds LNameList(17) as "@L34_LastName" in slot 62, the
                ' last slot of this block.
                For num0 = 0 To 17
                    arParams(45 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_LastName", LNameList(num0))
                Next

                For num0 = 0 To 17
                    ' The suffix is always bound as an empty string here; SuffixList and the
                    ' LnnSuffix properties are not read by the save.
                    arParams(63 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_Suffix", String.Empty)
                Next

                ' TIN values come from SsnList. For example, num0 = 1 gives "@L18_TIN" in slot 82.
                For num0 = 0 To 17
                    ' The value is bound as the stored string, with no check of length or digits.
                    arParams(81 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_TIN", SsnList(num0))
                Next

                ' For example, num0 = 9 binds DobList(9) as "@L26_Dob" in slot 108.
                For num0 = 0 To 17
                    arParams(99 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_Dob", DobList(num0))
                Next

                ' Names here join with no underscore. For example, num0 = 2 gives "@Is19AllMonths"
                ' in slot 119.
                For num0 = 0 To 17
                    arParams(117 + num0) = _
                                   New SQLiteParameter("@Is" & num0 + 17 & "AllMonths", _
                                                       CheckAllMonthList(num0))
                Next
                ' Each inner list must be ordered January to December. For example, num0 = 3
                ' and lstMonth(4) bind "@Is20May" into slot 207 + 3 = 210.
                For num0 = 0 To 17
                    ' An inner list with fewer than 12 entries throws when the first missing month
                    ' is read. For example, 11 entries fail at lstMonth(11), December, and the
                    ' save ends in the dictionary.
                    Dim lstMonth = CheckMonthList(num0)
                    ' Each month block starts 18 slots after the previous one: January at 135 +
                    ' num0, February at 153 + num0, and so on up to December at 333 + num0.
                    arParams(135 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Jan", lstMonth(0))
                    arParams(153 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Feb", lstMonth(1))
                    arParams(171 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Mar", lstMonth(2))
                    arParams(189 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "April", lstMonth(3))
                    arParams(207 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "May", lstMonth(4))
                    arParams(225 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "June", lstMonth(5))
                    arParams(243 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "July", lstMonth(6))
                    arParams(261 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Aug", lstMonth(7))
                    arParams(279 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Sep", lstMonth(8))
                    arParams(297 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Oct", lstMonth(9))
                    arParams(315 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Nov", lstMonth(10))
                    ' For example, num0 = 0 binds lstMonth(11) as "@Is17Dec" in slot 333.
                    arParams(333 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Dec", lstMonth(11))
                Next
                ' The form-level values sit in fixed slots after the month blocks. This path
                ' binds no TaxYear, IsFinished or IsEFile value.
                arParams(383) = New SQLiteParameter("@IsVoid", IsVoid)
                ' IsCorrected is bound here, on both paths, to slot 384, the slot after IsVoid.
                arParams(384) = New SQLiteParameter("@IsCorrected", IsCorrected)
                ' On this path formId equals TransId, so the existing row's id is what gets
                ' bound as @ClientId.
                arParams(387) = New SQLiteParameter("@ClientId", formId)
                ' RecipientId goes with @ClientId, so the update is bound with both the form id
                ' and the recipient.
                arParams(388) = New SQLiteParameter("@RecipientId", RecipientId)
                ' The coverage flag is taken from IsCoverage, not from any per-line value.
                arParams(389) = New SQLiteParameter("@IsCOVERAGE", IsCoverage)
                ' IsPrinted is bound as 0 on every save.
                arParams(390) = New SQLiteParameter("@IsPrinted", 0)
                ' The filer id on this path is slot 391, the last filled slot before RecipientDob
                ' at 401.
                arParams(391) = New SQLiteParameter("@FilerId", CurrFilerId)
                ' The existing-form array is passed as built, unfilled slots included.
                intRowsAffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1095B,
                                                                arParams)
                ' The message and the 1094-B count refresh happen only when a row changed and
                ' the form is not void. A void save stays silent and leaves the transmittal
                ' count untouched.
                If (intRowsAffected > 0) Then
                    If Not IsVoid Then
                        ' The message box is modal, so UpdateTax1094B runs only after the user
                        ' closes it.
                        MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1095-B")
                        ' The refresh counts forms for CurrFilerId, the same id just bound as
                        ' @FilerId.
                        UpdateTax1094B()
                    End If
                End If

            Else
                '1095 - B
                Dim arParams(403) As SQLiteParameter
                ' New form: the same slot layout as above, plus the creation-only values.
                arParams(401) = New SQLiteParameter("@RecipientDob", RecipientDob)
                ' Dim arParams(403) gives 404 elements, 0 through 403. RecipientDob still sits in
                ' slot 401, and slot 402 is added for the filer id.
                arParams(2) = New SQLiteParameter("@OriginCoverage", OriginCoverage)
                ' Employer values are bound as entered on this path, without the Trim applied
                ' to existing forms.
                arParams(3) = New SQLiteParameter("@EmployerName", EmployerName)
                ' Untrimmed here, as on the existing-form path.
                arParams(4) = New SQLiteParameter("@EmployerEin", EmployerEin)
                arParams(5) = New SQLiteParameter("@EmployerStreet", EmployerStreet)
                arParams(6) = New SQLiteParameter("@EmployerCity", EmployerCity)
                arParams(7) = New SQLiteParameter("@EmployerState", EmployerState)
                arParams(8) = New SQLiteParameter("@EmployerPostal", EmployerPostal)

                ' This loop and those below repeat the existing-form mapping slot for slot. A
                ' change to one layout has to be made in both branches, or the two paths bind
                ' different values under the same names.
                For num0 = 0 To 17
                    ' For example, num0 = 4 binds FNameList(4) as "@L21_FirstName" in slot 13.
                    arParams(9 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_FirstName", FNameList(num0))
                Next

                ' For example, num0 = 6 binds MNameList(6) as "@L23_MI" in slot 33.
                For num0 = 0 To 17
                    arParams(27 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_MI", MNameList(num0))
                Next

                ' For example, num0 = 12 binds LNameList(12) as "@L29_LastName" in slot 57.
                For num0 = 0 To 17
                    arParams(45 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_LastName", LNameList(num0))
                Next

                ' The suffix is empty on new forms too, so no suffix reaches a new row through
                ' this method.
                For num0 = 0 To 17
                    arParams(63 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_Suffix", String.Empty)
                Next
                ' For example, num0 = 13 binds SsnList(13) as "@L30_TIN" in slot 94.
                For num0 = 0 To 17
                    arParams(81 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_TIN", SsnList(num0))
                Next

                ' For example, num0 = 16 binds DobList(16) as "@L33_Dob" in slot 115.
                For num0 = 0 To 17
                    arParams(99 + num0) = New SQLiteParameter("@L" & num0 + 17 & "_Dob", DobList(num0))
                Next

                ' For example, num0 = 11 binds CheckAllMonthList(11) as "@Is28AllMonths" in slot
                ' 128.
                For num0 = 0 To 17
                    arParams(117 + num0) = _
                                   New SQLiteParameter("@Is" & num0 + 17 & "AllMonths", _
                                                       CheckAllMonthList(num0))
                Next
                ' Same rule as the existing-form loop: every inner list needs 12 entries, in order
                ' January to December.
                For num0 = 0 To 17
                    ' For example, num0 = 8 and lstMonth(9) give "@Is25Oct" in slot 297 + 8 = 305.
                    Dim lstMonth = CheckMonthList(num0)
                    arParams(135 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Jan", lstMonth(0))
                    arParams(153 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Feb", lstMonth(1))
                    arParams(171 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Mar", lstMonth(2))
                    arParams(189 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "April", lstMonth(3))
                    arParams(207 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "May", lstMonth(4))
                    arParams(225 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "June", lstMonth(5))
                    arParams(243 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "July", lstMonth(6))
                    arParams(261 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Aug", lstMonth(7))
                    arParams(279 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Sep", lstMonth(8))
                    arParams(297 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Oct", lstMonth(9))
                    arParams(315 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Nov", lstMonth(10))
                    arParams(333 + num0) = New SQLiteParameter("@Is" & num0 + 17 & "Dec", lstMonth(11))
                Next
                ' IsVoid is bound in slot 383 on both paths.
                arParams(383) = New SQLiteParameter("@IsVoid", IsVoid)
                arParams(384) = New SQLiteParameter("@IsCorrected", IsCorrected)
                ' The tax year comes from the software's configured year and is bound only
                ' when the row is first created.
                arParams(385) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                ' A new row starts finished, not printed and not e-filed.
                arParams(386) = New SQLiteParameter("@IsFinished", 1)
                ' Here formId is the value computed from GetMaxTransaction, because TransId was
                ' blank.
                arParams(387) = New SQLiteParameter("@ClientId", formId)
                arParams(388) = New SQLiteParameter("@RecipientId", RecipientId)
                ' The coverage flag goes in slot 389, as on the existing-form path.
                arParams(389) = New SQLiteParameter("@IsCOVERAGE", IsCoverage)
                arParams(390) = New SQLiteParameter("@IsPrinted", 0)
                ' Slot 391, which holds the filer id on the existing-form path, holds @IsEFile 0
                ' here.
                arParams(391) = New SQLiteParameter("@IsEFile", 0)
                ' On this path the filer id goes into slot 402, not 391 as for existing forms.
                arParams(402) = New SQLiteParameter("@FilerId", CurrFilerId)
                ' On this branch TransId is blank, so isUpdate is False, and CreateForm1095B runs
                ' with the new-form array.
                If Not isUpdate Then
                    ' The insert receives formId under @ClientId. Two saves that read the same
                    ' maximum before either writes would both use the same next id.
                    intRowsAffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1095B,
                                                                    arParams)

                Else
                    intRowsAffected = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1095B,
                                                                    arParams)

                End If
                ' Same rule as for existing forms: only a changed, non-void form shows the
                ' message and refreshes the 1094-B count.
                If (intRowsAffected > 0) Then
                    If Not IsVoid Then
                        ' A successful new save shows the same message as an update, so the user
                        ' cannot tell them apart from the text.
                        MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1095-B")
                        ' After a new form is added, the recount includes it, and the 1094-B total
                        ' grows by one for that filer.
                        UpdateTax1094B()

                    End If
                End If
            End If
            ' This runs after either branch even when no row was affected. It is skipped only
            ' if an earlier step threw.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateForm1095BBoolean, Nothing)
        Catch ex As Exception
            ' Only one entry is ever added, because the first exception ends the save.
            result.Add("Database Update Exception", ex.Message)
        End Try
        ' On failure the dictionary holds one entry, keyed "Database Update Exception"; on success
        ' it is empty.
        Return result
    End Function
    ''' <summary>
    ''' Recounts this filer's 1095-B forms and stores the total on the 1094-B. When the count is
    ''' zero, it runs Delete1094B instead.
    ''' </summary>
    Private Sub UpdateTax1094B()
        ' Every step, including the parse of the count, is inside this Try, so errors never reach
        ' Delete or UpdateTaxData.
        Try

            ' DtRecip is shared on BaseIrsFormVm, so clearing it also empties any earlier result
            ' still held through that field.
            BaseIrsFormVm.DtRecip.Clear()

            ' VB sizes this array to three elements, 0 through 2. Slot 0 takes the filer id, and
            ' slot 1 is filled only when the count is positive.
            Dim arParams(2) As SQLiteParameter
            ' The same parameter array is reused: slot 0 carries the filer id for the count
            ' query and for the following update or delete.
            arParams(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            ' The count query result replaces DtRecip; the row count of this table is checked
            ' next.
            BaseIrsFormVm.DtRecip =
                DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetTotalFormCountFrom1095B,
                                             arParams).Tables(0)

            ' With no rows returned, the 1094-B is left unchanged.
            Dim intCount = BaseIrsFormVm.DtRecip.Rows.Count

            ' intCount counts result rows, not forms. The form total is the CountNum value in row
            ' 0.
            If intCount > 0 Then
                ' For example, three stored 1095-B forms for this filer return CountNum "3",
                ' which is bound as @TotalFormCount 3. Text that is not an integer throws and
                ' is shown as a message.
                Dim totalFormCount As Integer =
                        Integer.Parse(BaseIrsFormVm.DtRecip.Rows(0).Item("CountNum").ToString())
                ' A count of zero, such as after deleting the last form, takes the Delete1094B
                ' path.
                If totalFormCount > 0 Then
                    ' For example, a CountNum of "5" binds @TotalFormCount 5 in slot 1, next to
                    ' @FilerId in slot 0.
                    arParams(1) = New SQLiteParameter("@TotalFormCount", totalFormCount)
                    ' This writes the new total for the filer whose id is in slot 0.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1094BFormCount, arParams)
                Else
                    ' On this path slot 1 is still unset, so the delete receives the filer id in
                    ' slot 0 and nothing in slot 1.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1094B, arParams)
                End If

                ' Emptied after use so stale counts are not left in the table.
                BaseIrsFormVm.DtRecip.Clear()
            End If

        Catch ex As Exception
            ' Errors are only shown here. The save or delete that called this has already
            ' succeeded and is not rolled back.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1095-B")
        End Try
    End Sub


#End Region

End Class
