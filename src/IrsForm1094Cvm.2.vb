Imports LanraNix.Utilities

Imports System.Data.SQLite

''' <summary>
''' View model for one 1094-C transmittal return. It holds the form's fields as plain properties,
''' loads filer and saved return rows, counts the filer's 1095-C statements, and saves the return as
''' a new or updated row. The loaders show errors in a message box. The save method returns its
''' errors to the caller instead.
''' </summary>
Public Class IrsForm1094Cvm
    Inherits BaseIrsFormVm

#Region "Properties"
    ''' <summary>
    ''' The save path reads the recipient and its filer through the inherited CurrRecipientVm, which
    ''' the constructor hands to the base class. This private field has no effect on which filer id
    ''' UpdateTaxData writes.
    ''' </summary>
    Private _currentRecipientVm As RecipientVm

    ''' <summary>
    ''' The builder is created with each instance, so a derived class that appends to it never finds
    ''' Nothing. Nothing in this class clears it, so appended text stays until other code resets it.
    ''' </summary>
    Protected Property StrSql As Text.StringBuilder = New Text.StringBuilder

    ''' <summary>
    ''' Neither parameter list in UpdateTaxData includes this value. It lives only in memory, and
    ''' the save does not write it.
    ''' </summary>
    Public Property TransId As String

    ''' <summary>
    ''' This is set once in the constructor and read only when the new row's Id is fetched after an
    ''' insert. It is joined directly into that SQL text, so it must name the table that
    ''' QueryBuilder.CreateForm1094C writes to, or the Id read back would come from a different
    ''' table.
    ''' </summary>
    Private Property FormTableName As String

    Public Property Filerld As String

    ''' <summary>
    ''' The four filer contact name parts are written on both the insert and update paths. They sit
    ''' at the very end of each parameter list, after the Part IV EIN fields and the flags.
    ''' </summary>
    Public Property FilerContactFirstName As String

    Public Property FilerContactMid As String

    Public Property FilerContactLastName As String

    Public Property FilerContactSuffix As String

    ''' <summary>
    ''' From here to ProviderPhone, each Provider property is bound under a parameter with the same
    ''' name. The one exception is the contact's middle name.
    ''' </summary>
    Public Property ProviderName As String

    ''' <summary>
    ''' Like TransId, Postal and Country appear in neither save list, so UpdateTaxData does not
    ''' write them. The postal code that does get saved is ProviderPostal.
    ''' </summary>
    Public Property Postal As String

    Public Property Country As String

    Public Property ProviderEin As String

    Public Property ProviderStreet As String

    Public Property ProviderCity As String

    Public Property ProviderState As String

    ''' <summary>
    ''' This is the postal code the save writes. Keep it apart from the unsaved Postal property
    ''' above when wiring form fields.
    ''' </summary>
    Public Property ProviderPostal As String

    Public Property ProviderContactFirstName As String

    Public Property ProviderContactMidname As String

    Public Property ProviderContactLastName As String

    Public Property ProviderContactSuffix As String

    Public Property ProviderPhone As String

    ''' <summary>
    ''' The count is kept as text and bound to the database as text. A blank or non-numeric value is
    ''' passed through unchanged.
    ''' </summary>
    Public Property TotalFormCount As String

    ''' <summary>
    ''' A plain Boolean starts as False, so a return saved before this is set is stored as not
    ''' authoritative rather than unanswered. Only IsMemberALEgroup and P3AllMonthsEssentitalOffer
    ''' can carry an unanswered state.
    ''' </summary>
    Public Property IsAuthoritative As Boolean

    Public Property TotalFormForALE As String

    ''' <summary>
    ''' This is a three-state flag. Nothing means the question is unanswered, which differs from
    ''' False.
    ''' </summary>
    Public Property IsMemberALEgroup As Boolean?

    Public Property IsQualifyingOffer As Boolean

    Public Property IsSection4980H As Boolean

    Public Property Is98Percent As Boolean

    Public Property ContactTitle As String

    Public Property IsCorrected As Boolean

    Public Property IsReserved As Boolean

    Public Property Filing As String

    Public Property ProviderReserved As Boolean

    ''' <summary>
    ''' Only the all-months offer flag is a nullable Boolean. The matching monthly fields are
    ''' strings, so a month's value is whatever text the form supplies.
    ''' </summary>
    Public Property P3AllMonthsEssentitalOffer As Boolean?

    ''' <summary>
    ''' The all-months row mixes types. The two counts are text, the offer flag is nullable, and the
    ''' aggregated-group and relief flags are plain Booleans, while every monthly counterpart from
    ''' January on is a string.
    ''' </summary>
    Public Property P3AllMonthsSection4980HCount As String

    ''' <summary>
    ''' Counts are text, so an empty string or Nothing is passed to the query as given and is not
    ''' turned into zero here.
    ''' </summary>
    Public Property P3AllMonthsALEmemberCount As String

    ''' <summary>
    ''' For all months this answer is a Boolean, but each single month's AggregatedGroup below is a
    ''' string. The same answer therefore has two types depending on which row it belongs to.
    ''' </summary>
    Public Property P3AllMonthsAggregatedGroup As Boolean

    Public Property P3AllMonthsSection4980HRelief As Boolean

    Public Property P3JanEssentitalOffer As String

    Public Property P3JanSection4980HCount As String

    Public Property P3JanALEmemberCount As String

    Public Property P3JanAggregatedGroup As String

    Public Property P3JanSection4980HRelief As String

    Public Property P3FebEssentitalOffer As String

    Public Property P3FebSection4980HCount As String

    Public Property P3FebALEmemberCount As String

    Public Property P3FebAggregatedGroup As String

    Public Property P3FebSection4980HRelief As String

    Public Property P3MarEssentitalOffer As String

    Public Property P3MarSection4980HCount As String

    Public Property P3MarALEmemberCount As String

    Public Property P3MarAggregatedGroup As String

    Public Property P3MarSection4980HRelief As String

    Public Property P3AprilEssentitalOffer As String

    Public Property P3AprilSection4980HCount As String

    Public Property P3AprilALEmemberCount As String

    Public Property P3AprilAggregatedGroup As String

    Public Property P3AprilSection4980HRelief As String

    Public Property P3MayEssentitalOffer As String

    Public Property P3MaySection4980HCount As String

    Public Property P3MayALEmemberCount As String

    Public Property P3MayAggregatedGroup As String

    Public Property P3MaySection4980HRelief As String

    Public Property P3JuneEssentitalOffer As String

    Public Property P3JuneSection4980HCount As String

    Public Property P3JuneALEmemberCount As String

    Public Property P3JuneAggregatedGroup As String

    Public Property P3JuneSection4980HRelief As String

    Public Property P3JulyEssentitalOffer As String

    Public Property P3JulySection4980HCount As String

    Public Property P3JulyALEmemberCount As String

    Public Property P3JulyAggregatedGroup As String

    Public Property P3JulySection4980HRelief As String

    Public Property P3AugEssentitalOffer As String

    Public Property P3AugSection4980HCount As String

    Public Property P3AugALEmemberCount As String

    Public Property P3AugAggregatedGroup As String

    Public Property P3AugSection4980HRelief As String

    Public Property P3SepEssentitalOffer As String

    Public Property P3SepSection4980HCount As String

    Public Property P3SepALEmemberCount As String

    Public Property P3SepAggregatedGroup As String

    Public Property P3SepSection4980HRelief As String

    ''' <summary>
    ''' Renaming these five properties to the Oct spelling would not change what is saved. The
    ''' parameter names are written out by hand in both lists rather than taken from the property
    ''' names.
    ''' </summary>
    Public Property P3OtcEssentitalOffer As String

    Public Property P3OtcSection4980HCount As String

    Public Property P3OtcALEmemberCount As String

    Public Property P3OtcAggregatedGroup As String

    Public Property P3OtcSection4980HRelief As String

    Public Property P3NovEssentitalOffer As String

    Public Property P3NovSection4980HCount As String

    Public Property P3NovALEmemberCount As String

    Public Property P3NovAggregatedGroup As String

    Public Property P3NovSection4980HRelief As String

    Public Property P3DecEssentitalOffer As String

    Public Property P3DecSection4980HCount As String

    Public Property P3DecALEmemberCount As String

    Public Property P3DecAggregatedGroup As String

    Public Property P3DecSection4980HRelief As String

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

    Public Property Ein36 As String

    Public Property Ein37 As String

    Public Property Ein38 As String

    Public Property Ein39 As String

    Public Property Ein40 As String

    Public Property Ein41 As String

    Public Property Ein42 As String

    Public Property Ein43 As String

    Public Property Ein44 As String

    Public Property Ein45 As String

    Public Property Ein46 As String

    Public Property Ein47 As String

    Public Property Ein48 As String

    Public Property Ein49 As String

    Public Property Ein50 As String

    Public Property Ein51 As String

    Public Property Ein52 As String

    Public Property Ein53 As String

    Public Property Ein54 As String

    Public Property Ein55 As String

    Public Property Ein56 As String

    Public Property Ein57 As String

    Public Property Ein58 As String

    Public Property Ein59 As String

    Public Property Ein60 As String

    Public Property Ein61 As String

    Public Property Ein62 As String

    Public Property Ein63 As String

    Public Property Ein64 As String

    Public Property Ein65 As String

    ''' <summary>
    ''' These list properties are Nothing until a caller assigns them. The constructor does not
    ''' create them.
    ''' </summary>
    Public Property CheckEssentialListNo As List(Of Boolean)

    ''' <summary>
    ''' UpdateTaxData reads only the scalar properties, so none of these lists is saved. Changing an
    ''' entry here does not change the stored row unless other code copies it into the matching
    ''' property.
    ''' </summary>
    Public Property CheckEssentialList As List(Of Boolean)

    Public Property CheckGroupList As List(Of Boolean)

    ''' <summary>
    ''' These string lists sit beside the per-month string properties but are not linked to them.
    ''' Nothing in this class keeps the two in step.
    ''' </summary>
    Public Property Section4980HList As List(Of String)

    Public Property TotalALEList As List(Of String)

    Public Property ALENameList As List(Of String)

    Public Property ALEEINList As List(Of String)
#End Region

    ''' <summary>
    ''' The base constructor receives the recipient view model. UpdateTaxData later reads the filer
    ''' id from CurrRecipientVm.ParentFilerVm, so that chain must be set before saving.
    ''' </summary>
    Public Sub New(ByVal currentRecipientVm As RecipientVm)
        ' Visual Basic requires the base constructor call to come first, so FormTableName is
        ' assigned only after the base class has finished its own setup.
        MyBase.New(currentRecipientVm)
        ' The table name is fixed for every instance of this class.
        Me.FormTableName = "IrsFormData1094C"
    End Sub

    Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        ' Every failure in this block, whether from the connection, the query text or the missing
        ' result table, is handled by the single Catch below.
        Try
            ' The query result replaces DtFiler rather than filling it. This Clear only matters
            ' when the query throws: the caller then gets an empty table, not the previous filer's
            ' rows.
            DtFiler.Clear()
            ' Every parameter array in this class ends with a Nothing entry after its real
            ' parameters. Keep that shape when adding parameters here.
            Dim sqlParameters = {
            New SQLiteParameter("@FilerId", filerId), Nothing}

            ' Only the first result table is kept. If the query returns no table, the index throws
            ' and ends up in the message box below.
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, sqlParameters).Tables(0)

        Catch ex As Exception

            ' The exception is swallowed here. Callers cannot tell a failed load from a filer with
            ' no rows except by the message shown.
            MsgBox(ex.Message, , "1094-C")
        End Try

        ' Reached on both paths. After a successful load this is the new table. After an error it
        ' is the table that was cleared at the start of the call.
        Return DtFiler
    End Function

    ''' <summary>
    ''' This follows the same pattern as RetrievePayerData, but for the saved 1094-C data of one
    ''' filer.
    ''' </summary>
    Function RetrieveTaxData(ByRef filerId As Integer) As DataTable
        ' A failure here shows its message under the same "1094-C" caption as the filer load, so
        ' the message box alone does not tell the user which load failed.
        Try
            ' As above, the cleared table is what the caller gets back if the query fails.
            DtTax.Clear()
            ' This has the same single-parameter shape as the filer load. The query text decides
            ' which saved rows come back for the filer.
            Dim sqlParameters = {
            New SQLiteParameter("@FilerId", filerId), Nothing}

            ' The new table replaces DtTax. Code still holding the previous DtTax reference keeps
            ' the old rows, not the ones just loaded.
            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Get1094CTaxDataByFiler, sqlParameters).Tables(0)

        Catch ex As Exception

            ' MsgBox is modal, so a failed load holds up the calling code until the user closes
            ' the box. Only then does the cleared table come back.
            MsgBox(ex.Message, , "1094-C")
        End Try

        ' The caller should treat an empty table as "no saved return or a failed load", because
        ' the two cases look the same here.
        Return DtTax
    End Function

    ''' <summary>
    ''' Unlike the two loaders, this has no Try. Any database error or a missing result table
    ''' propagates to the caller.
    ''' </summary>
    Public Function Get1095CTotalNumber(ByRef filerId As Integer) As DataTable

        ' This uses the same @FilerId binding as the two loaders, so one filer id drives all three
        ' reads.
        Dim sqlParameters = {
            New SQLiteParameter("@FilerId", filerId), Nothing}

        ' The first result table is returned directly. Unlike the loaders, nothing is stored on
        ' the instance, so each call gives a new, separate table.
        Return DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Get1095CTotalNumber, sqlParameters).Tables(0)

    End Function

    ''' <summary>
    ''' Saves the form as a new row when Id is -1, otherwise updates the row with that Id. The
    ''' returned dictionary is empty on success. On an exception it holds one entry under "Database
    ''' Update Exception" with the message.
    ''' </summary>
    Function UpdateTaxData() As Dictionary(Of String, String)
        ' A new dictionary is made on each call, so errors from an earlier save never carry over
        ' into this result.
        Dim errors As New Dictionary(Of String, String)
        ' The Try also covers building the parameter lists. If CurrRecipientVm or its
        ' ParentFilerVm is Nothing, the NullReferenceException message ends up in the returned
        ' dictionary instead of being thrown.
        Try
            ' -1 marks a return not yet stored. Any other value is sent as @Id, so it must
            ' identify an existing row for the update to take effect.
            If Me.Id <> -1 Then
                ' Parameter names follow the SQL placeholders, not the property names. For
                ' example, @ProviderContactMI takes ProviderContactMidname, @FilerContactMI takes
                ' FilerContactMid, and @P3OctEssentialOffer takes P3OtcEssentitalOffer. This list
                ' and the insert list below must stay identical except for @Id. A field added to
                ' one but not the other is saved on only one path.
                Dim sqlParameters = {
                    Nothing,
                    New SQLiteParameter("@FilerId", CurrRecipientVm.ParentFilerVm.Id),
                New SQLiteParameter("@ProviderName", Me.ProviderName),
                New SQLiteParameter("@ProviderEin", Me.ProviderEin),
                New SQLiteParameter("@ProviderStreet", Me.ProviderStreet),
                    New SQLiteParameter("@ProviderCity", Me.ProviderCity),
                New SQLiteParameter("@ProviderState", Me.ProviderState),
                New SQLiteParameter("@ProviderPostal", Me.ProviderPostal),
                New SQLiteParameter("@ProviderContactFirstName", Me.ProviderContactFirstName),
                    New SQLiteParameter("@ProviderPhone", Me.ProviderPhone),
                New SQLiteParameter("@TotalFormCount", Me.TotalFormCount),
                New SQLiteParameter("@IsAuthoritative", Me.IsAuthoritative),
                New SQLiteParameter("@TotalFormForALE", Me.TotalFormForALE),
                    New SQLiteParameter("@IsMemberALEgroup", Me.IsMemberALEgroup),
                New SQLiteParameter("@IsQualifyingOffer", Me.IsQualifyingOffer),
                New SQLiteParameter("@IsSection4980h", Me.IsSection4980H),
                New SQLiteParameter("@Is98percent", Me.Is98Percent),
                    New SQLiteParameter("@ContactTitle", Me.ContactTitle),
            New SQLiteParameter("@P3AllMonthsEssentialOffer", Me.P3AllMonthsEssentitalOffer),
            New SQLiteParameter("@P3AllMonthsSection4980hCount", Me.P3AllMonthsSection4980HCount),
            New SQLiteParameter("@P3AllMonthsALEmemberCount", Me.P3AllMonthsALEmemberCount),
            New SQLiteParameter("@P3AllMonthsAggregatedGroup", Me.P3AllMonthsAggregatedGroup),
            New SQLiteParameter("@P3AllMonthsSection4980hRelief", Me.P3AllMonthsSection4980HRelief),
            New SQLiteParameter("@P3JanEssentialOffer", Me.P3JanEssentitalOffer),
            New SQLiteParameter("@P3JanSection4980hCount", Me.P3JanSection4980HCount),
            New SQLiteParameter("@P3JanALEmemberCount", Me.P3JanALEmemberCount),
            New SQLiteParameter("@P3JanAggregatedGroup", Me.P3JanAggregatedGroup),
            New SQLiteParameter("@P3JanSection4980hRelief", Me.P3JanSection4980HRelief),
            New SQLiteParameter("@P3FebEssentialOffer", Me.P3FebEssentitalOffer),
            New SQLiteParameter("@P3FebSection4980hCount", Me.P3FebSection4980HCount),
            New SQLiteParameter("@P3FebALEmemberCount", Me.P3FebALEmemberCount),
            New SQLiteParameter("@P3FebAggregatedGroup", Me.P3FebAggregatedGroup),
            New SQLiteParameter("@P3FebSection4980hRelief", Me.P3FebSection4980HRelief),
            New SQLiteParameter("@P3MarEssentialOffer", Me.P3MarEssentitalOffer),
            New SQLiteParameter("@P3MarSection4980hCount", Me.P3MarSection4980HCount),
            New SQLiteParameter("@P3MarALEmemberCount", Me.P3MarALEmemberCount),
            New SQLiteParameter("@P3MarAggregatedGroup", Me.P3MarAggregatedGroup),
            New SQLiteParameter("@P3MarSection4980hRelief", Me.P3MarSection4980HRelief),
            New SQLiteParameter("@P3AprilEssentialOffer", Me.P3AprilEssentitalOffer),
            New SQLiteParameter("@P3AprilSection4980hCount", Me.P3AprilSection4980HCount),
            New SQLiteParameter("@P3AprilALEmemberCount", Me.P3AprilALEmemberCount),
            New SQLiteParameter("@P3AprilAggregatedGroup", Me.P3AprilAggregatedGroup),
            New SQLiteParameter("@P3AprilSection4980hRelief", Me.P3AprilSection4980HRelief),
            New SQLiteParameter("@P3MayEssentialOffer", Me.P3MayEssentitalOffer),
            New SQLiteParameter("@P3MaySection4980hCount", Me.P3MaySection4980HCount),
            New SQLiteParameter("@P3MayALEmemberCount", Me.P3MayALEmemberCount),
            New SQLiteParameter("@P3MayAggregatedGroup", Me.P3MayAggregatedGroup),
            New SQLiteParameter("@P3MaySection4980hRelief", Me.P3MaySection4980HRelief),
            New SQLiteParameter("@P3JuneEssentialOffer", Me.P3JuneEssentitalOffer),
            New SQLiteParameter("@P3JuneSection4980hCount", Me.P3JuneSection4980HCount),
            New SQLiteParameter("@P3JuneALEmemberCount", Me.P3JuneALEmemberCount),
            New SQLiteParameter("@P3JuneAggregatedGroup", Me.P3JuneAggregatedGroup),
            New SQLiteParameter("@P3JuneSection4980hRelief", Me.P3JuneSection4980HRelief),
            New SQLiteParameter("@P3JulyEssentialOffer", Me.P3JulyEssentitalOffer),
            New SQLiteParameter("@P3JulySection4980hCount", Me.P3JulySection4980HCount),
            New SQLiteParameter("@P3JulyALEmemberCount", Me.P3JulyALEmemberCount),
            New SQLiteParameter("@P3JulyAggregatedGroup", Me.P3JulyAggregatedGroup),
            New SQLiteParameter("@P3JulySection4980hRelief", Me.P3JulySection4980HRelief),
            New SQLiteParameter("@P3AugEssentialOffer", Me.P3AugEssentitalOffer),
            New SQLiteParameter("@P3AugSection4980hCount", Me.P3AugSection4980HCount),
            New SQLiteParameter("@P3AugALEmemberCount", Me.P3AugALEmemberCount),
            New SQLiteParameter("@P3AugAggregatedGroup", Me.P3AugAggregatedGroup),
            New SQLiteParameter("@P3AugSection4980hRelief", Me.P3AugSection4980HRelief),
            New SQLiteParameter("@P3SepEssentialOffer", Me.P3SepEssentitalOffer),
            New SQLiteParameter("@P3SepSection4980hCount", Me.P3SepSection4980HCount),
            New SQLiteParameter("@P3SepALEmemberCount", Me.P3SepALEmemberCount),
            New SQLiteParameter("@P3SepAggregatedGroup", Me.P3SepAggregatedGroup),
            New SQLiteParameter("@P3SepSection4980hRelief", Me.P3SepSection4980HRelief),
            New SQLiteParameter("@P3OctEssentialOffer", Me.P3OtcEssentitalOffer),
            New SQLiteParameter("@P3OctSection4980hCount", Me.P3OtcSection4980HCount),
            New SQLiteParameter("@P3OctALEmemberCount", Me.P3OtcALEmemberCount),
            New SQLiteParameter("@P3OctAggregatedGroup", Me.P3OtcAggregatedGroup),
            New SQLiteParameter("@P3OctSection4980hRelief", Me.P3OtcSection4980HRelief),
            New SQLiteParameter("@P3NovEssentialOffer", Me.P3NovEssentitalOffer),
            New SQLiteParameter("@P3NovSection4980hCount", Me.P3NovSection4980HCount),
            New SQLiteParameter("@P3NovALEmemberCount", Me.P3NovALEmemberCount),
            New SQLiteParameter("@P3NovAggregatedGroup", Me.P3NovAggregatedGroup),
            New SQLiteParameter("@P3NovSection4980hRelief", Me.P3NovSection4980HRelief),
            New SQLiteParameter("@P3DecEssentialOffer", Me.P3DecEssentitalOffer),
            New SQLiteParameter("@P3DecSection4980hCount", Me.P3DecSection4980HCount),
            New SQLiteParameter("@P3DecALEmemberCount", Me.P3DecALEmemberCount),
            New SQLiteParameter("@P3DecAggregatedGroup", Me.P3DecAggregatedGroup),
            New SQLiteParameter("@P3DecSection4980hRelief", Me.P3DecSection4980HRelief),
            New SQLiteParameter("@P4L36Name", Me.Name36),
            New SQLiteParameter("@P4L37Name", Me.Name37),
            New SQLiteParameter("@P4L38Name", Me.Name38),
            New SQLiteParameter("@P4L39Name", Me.Name39),
            New SQLiteParameter("@P4L40Name", Me.Name40),
            New SQLiteParameter("@P4L41Name", Me.Name41),
            New SQLiteParameter("@P4L42Name", Me.Name42),
            New SQLiteParameter("@P4L43Name", Me.Name43),
            New SQLiteParameter("@P4L44Name", Me.Name44),
            New SQLiteParameter("@P4L45Name", Me.Name45),
            New SQLiteParameter("@P4L46Name", Me.Name46),
            New SQLiteParameter("@P4L47Name", Me.Name47),
            New SQLiteParameter("@P4L48Name", Me.Name48),
            New SQLiteParameter("@P4L49Name", Me.Name49),
            New SQLiteParameter("@P4L50Name", Me.Name50),
            New SQLiteParameter("@P4L51Name", Me.Name51),
            New SQLiteParameter("@P4L52Name", Me.Name52),
            New SQLiteParameter("@P4L53Name", Me.Name53),
            New SQLiteParameter("@P4L54Name", Me.Name54),
            New SQLiteParameter("@P4L55Name", Me.Name55),
            New SQLiteParameter("@P4L56Name", Me.Name56),
            New SQLiteParameter("@P4L57Name", Me.Name57),
            New SQLiteParameter("@P4L58Name", Me.Name58),
            New SQLiteParameter("@P4L59Name", Me.Name59),
            New SQLiteParameter("@P4L60Name", Me.Name60),
            New SQLiteParameter("@P4L61Name", Me.Name61),
            New SQLiteParameter("@P4L62Name", Me.Name62),
            New SQLiteParameter("@P4L63Name", Me.Name63),
            New SQLiteParameter("@P4L64Name", Me.Name64),
            New SQLiteParameter("@P4L65Name", Me.Name65),
            New SQLiteParameter("@P4L36EIN", Me.Ein36),
            New SQLiteParameter("@P4L37EIN", Me.Ein37),
            New SQLiteParameter("@P4L38EIN", Me.Ein38),
            New SQLiteParameter("@P4L39EIN", Me.Ein39),
            New SQLiteParameter("@P4L40EIN", Me.Ein40),
            New SQLiteParameter("@P4L41EIN", Me.Ein41),
            New SQLiteParameter("@P4L42EIN", Me.Ein42),
            New SQLiteParameter("@P4L43EIN", Me.Ein43),
            New SQLiteParameter("@P4L44EIN", Me.Ein44),
            New SQLiteParameter("@P4L45EIN", Me.Ein45),
            New SQLiteParameter("@P4L46EIN", Me.Ein46),
            New SQLiteParameter("@P4L47EIN", Me.Ein47),
            New SQLiteParameter("@P4L48EIN", Me.Ein48),
            New SQLiteParameter("@P4L49EIN", Me.Ein49),
            New SQLiteParameter("@P4L50EIN", Me.Ein50),
            New SQLiteParameter("@P4L51EIN", Me.Ein51),
            New SQLiteParameter("@P4L52EIN", Me.Ein52),
            New SQLiteParameter("@P4L53EIN", Me.Ein53),
            New SQLiteParameter("@P4L54EIN", Me.Ein54),
            New SQLiteParameter("@P4L55EIN", Me.Ein55),
            New SQLiteParameter("@P4L56EIN", Me.Ein56),
            New SQLiteParameter("@P4L57EIN", Me.Ein57),
            New SQLiteParameter("@P4L58EIN", Me.Ein58),
            New SQLiteParameter("@P4L59EIN", Me.Ein59),
            New SQLiteParameter("@P4L60EIN", Me.Ein60),
            New SQLiteParameter("@P4L61EIN", Me.Ein61),
            New SQLiteParameter("@P4L62EIN", Me.Ein62),
            New SQLiteParameter("@P4L63EIN", Me.Ein63),
            New SQLiteParameter("@P4L64EIN", Me.Ein64),
            New SQLiteParameter("@P4L65EIN", Me.Ein65),
                    New SQLiteParameter("@IsCorrected", Me.IsCorrected),
                    New SQLiteParameter("@FILING", Me.Filing),
                    New SQLiteParameter("@IsReserved", Me.IsReserved),
                    New SQLiteParameter("@ProviderReserved", Me.ProviderReserved),
            New SQLiteParameter("@Id", Me.Id),
        New SQLiteParameter("@ProviderContactMI", Me.ProviderContactMidname),
        New SQLiteParameter("@ProviderContactLastName", Me.ProviderContactLastName),
        New SQLiteParameter("@ProviderContactSuffix", Me.ProviderContactSuffix),
        New SQLiteParameter("@FilerContactFirstName", Me.FilerContactFirstName),
        New SQLiteParameter("@FilerContactMI", Me.FilerContactMid),
        New SQLiteParameter("@FilerContactLastName", Me.FilerContactLastName),
        New SQLiteParameter("@FilerContactSuffix", Me.FilerContactSuffix),
                    Nothing
                            }
                ' The confirmation appears only when at least one row changed. If no row matches
                ' the Id, nothing is shown and no error is returned.
                If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1094C, sqlParameters) > 0 Then
                    ' MsgBox is modal, so the follow-up boolean query and the return to the caller
                    ' both wait until the user closes this box. The update has already been
                    ' written by then.
                    MsgBox(QueryBuilder.TaxformSaved,, "1094-C")
                End If
            Else
                ' This is the same parameter set as the update branch without @Id. The new row's
                ' id comes from the database and is read back into Me.Id, so a second save from
                ' this instance takes the update path.
                Dim sqlParameters = {
                   Nothing,
                   New SQLiteParameter("@FilerId", CurrRecipientVm.ParentFilerVm.Id),
                New SQLiteParameter("@ProviderName", Me.ProviderName),
                New SQLiteParameter("@ProviderEin", Me.ProviderEin),
                New SQLiteParameter("@ProviderStreet", Me.ProviderStreet),
                    New SQLiteParameter("@ProviderCity", Me.ProviderCity),
                New SQLiteParameter("@ProviderState", Me.ProviderState),
                New SQLiteParameter("@ProviderPostal", Me.ProviderPostal),
                New SQLiteParameter("@ProviderContactFirstName", Me.ProviderContactFirstName),
                    New SQLiteParameter("@ProviderPhone", Me.ProviderPhone),
                New SQLiteParameter("@TotalFormCount", Me.TotalFormCount),
                New SQLiteParameter("@IsAuthoritative", Me.IsAuthoritative),
                New SQLiteParameter("@TotalFormForALE", Me.TotalFormForALE),
                    New SQLiteParameter("@IsMemberALEgroup", Me.IsMemberALEgroup),
                New SQLiteParameter("@IsQualifyingOffer", Me.IsQualifyingOffer),
                New SQLiteParameter("@IsSection4980h", Me.IsSection4980H),
                New SQLiteParameter("@Is98percent", Me.Is98Percent),
                    New SQLiteParameter("@ContactTitle", Me.ContactTitle),
            New SQLiteParameter("@P3AllMonthsEssentialOffer", Me.P3AllMonthsEssentitalOffer),
            New SQLiteParameter("@P3AllMonthsSection4980hCount", Me.P3AllMonthsSection4980HCount),
            New SQLiteParameter("@P3AllMonthsALEmemberCount", Me.P3AllMonthsALEmemberCount),
            New SQLiteParameter("@P3AllMonthsAggregatedGroup", Me.P3AllMonthsAggregatedGroup),
            New SQLiteParameter("@P3AllMonthsSection4980hRelief", Me.P3AllMonthsSection4980HRelief),
            New SQLiteParameter("@P3JanEssentialOffer", Me.P3JanEssentitalOffer),
            New SQLiteParameter("@P3JanSection4980hCount", Me.P3JanSection4980HCount),
            New SQLiteParameter("@P3JanALEmemberCount", Me.P3JanALEmemberCount),
            New SQLiteParameter("@P3JanAggregatedGroup", Me.P3JanAggregatedGroup),
            New SQLiteParameter("@P3JanSection4980hRelief", Me.P3JanSection4980HRelief),
            New SQLiteParameter("@P3FebEssentialOffer", Me.P3FebEssentitalOffer),
            New SQLiteParameter("@P3FebSection4980hCount", Me.P3FebSection4980HCount),
            New SQLiteParameter("@P3FebALEmemberCount", Me.P3FebALEmemberCount),
            New SQLiteParameter("@P3FebAggregatedGroup", Me.P3FebAggregatedGroup),
            New SQLiteParameter("@P3FebSection4980hRelief", Me.P3FebSection4980HRelief),
            New SQLiteParameter("@P3MarEssentialOffer", Me.P3MarEssentitalOffer),
            New SQLiteParameter("@P3MarSection4980hCount", Me.P3MarSection4980HCount),
            New SQLiteParameter("@P3MarALEmemberCount", Me.P3MarALEmemberCount),
            New SQLiteParameter("@P3MarAggregatedGroup", Me.P3MarAggregatedGroup),
            New SQLiteParameter("@P3MarSection4980hRelief", Me.P3MarSection4980HRelief),
            New SQLiteParameter("@P3AprilEssentialOffer", Me.P3AprilEssentitalOffer),
            New SQLiteParameter("@P3AprilSection4980hCount", Me.P3AprilSection4980HCount),
            New SQLiteParameter("@P3AprilALEmemberCount", Me.P3AprilALEmemberCount),
            New SQLiteParameter("@P3AprilAggregatedGroup", Me.P3AprilAggregatedGroup),
            New SQLiteParameter("@P3AprilSection4980hRelief", Me.P3AprilSection4980HRelief),
            New SQLiteParameter("@P3MayEssentialOffer", Me.P3MayEssentitalOffer),
            New SQLiteParameter("@P3MaySection4980hCount", Me.P3MaySection4980HCount),
            New SQLiteParameter("@P3MayALEmemberCount", Me.P3MayALEmemberCount),
            New SQLiteParameter("@P3MayAggregatedGroup", Me.P3MayAggregatedGroup),
            New SQLiteParameter("@P3MaySection4980hRelief", Me.P3MaySection4980HRelief),
            New SQLiteParameter("@P3JuneEssentialOffer", Me.P3JuneEssentitalOffer),
            New SQLiteParameter("@P3JuneSection4980hCount", Me.P3JuneSection4980HCount),
            New SQLiteParameter("@P3JuneALEmemberCount", Me.P3JuneALEmemberCount),
            New SQLiteParameter("@P3JuneAggregatedGroup", Me.P3JuneAggregatedGroup),
            New SQLiteParameter("@P3JuneSection4980hRelief", Me.P3JuneSection4980HRelief),
            New SQLiteParameter("@P3JulyEssentialOffer", Me.P3JulyEssentitalOffer),
            New SQLiteParameter("@P3JulySection4980hCount", Me.P3JulySection4980HCount),
            New SQLiteParameter("@P3JulyALEmemberCount", Me.P3JulyALEmemberCount),
            New SQLiteParameter("@P3JulyAggregatedGroup", Me.P3JulyAggregatedGroup),
            New SQLiteParameter("@P3JulySection4980hRelief", Me.P3JulySection4980HRelief),
            New SQLiteParameter("@P3AugEssentialOffer", Me.P3AugEssentitalOffer),
            New SQLiteParameter("@P3AugSection4980hCount", Me.P3AugSection4980HCount),
            New SQLiteParameter("@P3AugALEmemberCount", Me.P3AugALEmemberCount),
            New SQLiteParameter("@P3AugAggregatedGroup", Me.P3AugAggregatedGroup),
            New SQLiteParameter("@P3AugSection4980hRelief", Me.P3AugSection4980HRelief),
            New SQLiteParameter("@P3SepEssentialOffer", Me.P3SepEssentitalOffer),
            New SQLiteParameter("@P3SepSection4980hCount", Me.P3SepSection4980HCount),
            New SQLiteParameter("@P3SepALEmemberCount", Me.P3SepALEmemberCount),
            New SQLiteParameter("@P3SepAggregatedGroup", Me.P3SepAggregatedGroup),
            New SQLiteParameter("@P3SepSection4980hRelief", Me.P3SepSection4980HRelief),
            New SQLiteParameter("@P3OctEssentialOffer", Me.P3OtcEssentitalOffer),
            New SQLiteParameter("@P3OctSection4980hCount", Me.P3OtcSection4980HCount),
            New SQLiteParameter("@P3OctALEmemberCount", Me.P3OtcALEmemberCount),
            New SQLiteParameter("@P3OctAggregatedGroup", Me.P3OtcAggregatedGroup),
            New SQLiteParameter("@P3OctSection4980hRelief", Me.P3OtcSection4980HRelief),
            New SQLiteParameter("@P3NovEssentialOffer", Me.P3NovEssentitalOffer),
            New SQLiteParameter("@P3NovSection4980hCount", Me.P3NovSection4980HCount),
            New SQLiteParameter("@P3NovALEmemberCount", Me.P3NovALEmemberCount),
            New SQLiteParameter("@P3NovAggregatedGroup", Me.P3NovAggregatedGroup),
            New SQLiteParameter("@P3NovSection4980hRelief", Me.P3NovSection4980HRelief),
            New SQLiteParameter("@P3DecEssentialOffer", Me.P3DecEssentitalOffer),
            New SQLiteParameter("@P3DecSection4980hCount", Me.P3DecSection4980HCount),
            New SQLiteParameter("@P3DecALEmemberCount", Me.P3DecALEmemberCount),
            New SQLiteParameter("@P3DecAggregatedGroup", Me.P3DecAggregatedGroup),
            New SQLiteParameter("@P3DecSection4980hRelief", Me.P3DecSection4980HRelief),
            New SQLiteParameter("@P4L36Name", Me.Name36),
            New SQLiteParameter("@P4L37Name", Me.Name37),
            New SQLiteParameter("@P4L38Name", Me.Name38),
            New SQLiteParameter("@P4L39Name", Me.Name39),
            New SQLiteParameter("@P4L40Name", Me.Name40),
            New SQLiteParameter("@P4L41Name", Me.Name41),
            New SQLiteParameter("@P4L42Name", Me.Name42),
            New SQLiteParameter("@P4L43Name", Me.Name43),
            New SQLiteParameter("@P4L44Name", Me.Name44),
            New SQLiteParameter("@P4L45Name", Me.Name45),
            New SQLiteParameter("@P4L46Name", Me.Name46),
            New SQLiteParameter("@P4L47Name", Me.Name47),
            New SQLiteParameter("@P4L48Name", Me.Name48),
            New SQLiteParameter("@P4L49Name", Me.Name49),
            New SQLiteParameter("@P4L50Name", Me.Name50),
            New SQLiteParameter("@P4L51Name", Me.Name51),
            New SQLiteParameter("@P4L52Name", Me.Name52),
            New SQLiteParameter("@P4L53Name", Me.Name53),
            New SQLiteParameter("@P4L54Name", Me.Name54),
            New SQLiteParameter("@P4L55Name", Me.Name55),
            New SQLiteParameter("@P4L56Name", Me.Name56),
            New SQLiteParameter("@P4L57Name", Me.Name57),
            New SQLiteParameter("@P4L58Name", Me.Name58),
            New SQLiteParameter("@P4L59Name", Me.Name59),
            New SQLiteParameter("@P4L60Name", Me.Name60),
            New SQLiteParameter("@P4L61Name", Me.Name61),
            New SQLiteParameter("@P4L62Name", Me.Name62),
            New SQLiteParameter("@P4L63Name", Me.Name63),
            New SQLiteParameter("@P4L64Name", Me.Name64),
            New SQLiteParameter("@P4L65Name", Me.Name65),
            New SQLiteParameter("@P4L36EIN", Me.Ein36),
            New SQLiteParameter("@P4L37EIN", Me.Ein37),
            New SQLiteParameter("@P4L38EIN", Me.Ein38),
            New SQLiteParameter("@P4L39EIN", Me.Ein39),
            New SQLiteParameter("@P4L40EIN", Me.Ein40),
            New SQLiteParameter("@P4L41EIN", Me.Ein41),
            New SQLiteParameter("@P4L42EIN", Me.Ein42),
            New SQLiteParameter("@P4L43EIN", Me.Ein43),
            New SQLiteParameter("@P4L44EIN", Me.Ein44),
            New SQLiteParameter("@P4L45EIN", Me.Ein45),
            New SQLiteParameter("@P4L46EIN", Me.Ein46),
            New SQLiteParameter("@P4L47EIN", Me.Ein47),
            New SQLiteParameter("@P4L48EIN", Me.Ein48),
            New SQLiteParameter("@P4L49EIN", Me.Ein49),
            New SQLiteParameter("@P4L50EIN", Me.Ein50),
            New SQLiteParameter("@P4L51EIN", Me.Ein51),
            New SQLiteParameter("@P4L52EIN", Me.Ein52),
            New SQLiteParameter("@P4L53EIN", Me.Ein53),
            New SQLiteParameter("@P4L54EIN", Me.Ein54),
            New SQLiteParameter("@P4L55EIN", Me.Ein55),
            New SQLiteParameter("@P4L56EIN", Me.Ein56),
            New SQLiteParameter("@P4L57EIN", Me.Ein57),
            New SQLiteParameter("@P4L58EIN", Me.Ein58),
            New SQLiteParameter("@P4L59EIN", Me.Ein59),
            New SQLiteParameter("@P4L60EIN", Me.Ein60),
            New SQLiteParameter("@P4L61EIN", Me.Ein61),
            New SQLiteParameter("@P4L62EIN", Me.Ein62),
            New SQLiteParameter("@P4L63EIN", Me.Ein63),
            New SQLiteParameter("@P4L64EIN", Me.Ein64),
            New SQLiteParameter("@P4L65EIN", Me.Ein65),
                    New SQLiteParameter("@IsCorrected", Me.IsCorrected),
                    New SQLiteParameter("@FILING", Me.Filing),
                    New SQLiteParameter("@IsReserved", Me.IsReserved),
                    New SQLiteParameter("@ProviderReserved", Me.ProviderReserved),
            New SQLiteParameter("@ProviderContactMI", Me.ProviderContactMidname),
        New SQLiteParameter("@ProviderContactLastName", Me.ProviderContactLastName),
        New SQLiteParameter("@ProviderContactSuffix", Me.ProviderContactSuffix),
        New SQLiteParameter("@FilerContactFirstName", Me.FilerContactFirstName),
        New SQLiteParameter("@FilerContactMI", Me.FilerContactMid),
        New SQLiteParameter("@FilerContactLastName", Me.FilerContactLastName),
        New SQLiteParameter("@FilerContactSuffix", Me.FilerContactSuffix),
                   Nothing
                            }
                ' As with the update, the saved message depends on the affected-row count being
                ' above zero.
                If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1094C, sqlParameters) > 0 Then
                    ' The read-back query has no placeholders, so this array holds only the
                    ' trailing Nothing entry that every parameter array here ends with.
                    Dim idParameters As SQLiteParameter() = {Nothing}
                    ' The new row's Id is taken as the largest Id in the table. For example, if
                    ' existing rows have Ids 4 and 9 and the insert adds 10, MAX(Id) returns 10
                    ' and Me.Id becomes 10. The insert affected at least one row, so the table is
                    ' not empty and CInt gets a value. This relies on the inserted row holding the
                    ' table's largest Id.
                    Me.Id = CInt(DbUtils.ExecuteSqLiteDataset(DataConnString, "SELECT MAX(Id) FROM " & Me.FormTableName, idParameters).Tables(0).Rows(0)(0))
                    ' The message is shown only after Me.Id is set. If reading the Id throws, no
                    ' saved message appears even though the row was inserted, and the error lands
                    ' in the returned dictionary.
                    MsgBox(QueryBuilder.TaxformSaved,, "1094-C")
                End If
            End If

            ' This runs after both branches, with no parameters, even when the save changed no
            ' rows. Its row count is ignored. If it throws, the error goes into the same
            ' dictionary entry as a failed save, even though the save may already be committed.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1094CBoolean, Nothing)
        Catch ex As Exception
            ' Only one entry can be added, because the Catch runs at most once per call. Callers
            ' check for an empty dictionary to detect success.
            errors.Add("Database Update Exception", ex.Message)
        End Try
        ' The success message box has already been shown by this point. The caller only needs to
        ' report the returned errors.
        Return errors
    End Function

End Class
