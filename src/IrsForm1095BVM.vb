Option Explicit On
Option Infer On

Imports System.Text
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports LanraNix.Utilities.StringUtil

Public Class IrsForm1095BVM
    Inherits _BaseIrsFormVM

#Region "Class level variables "
    'Variables for 1095B
    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As New StringBuilder

    Property RecipientId As Integer
    Property TransId As String


    Private Property FormTableName As String = "IrsFormData1095B"
    Property IsVoid As Boolean
    Property IsFinished As Boolean
    Property IsCorrected As Boolean
    Property RecipientDob As String
    Property OriginCoverage As String
    Property Postal As String
    Property Country As String

    Property EmployerName As String
    Property EmployerEin As String
    Property EmployerStreet As String

    Property EmployerCity As String

    Property EmployerState As String

    Property EmployerPostal As String

    'Line 17 Variables
    Property L17_FirstName As String
    ''' <summary>
    ''' The save path does not read these per-line properties; it takes line values from FNameList
    ''' and the other lists at index (line number minus 17).
    ''' </summary>
    Property L17_MI As String
    Property L17_LastName As String
    Property L17_Suffix As String
    Property L17_TIN As String

    Property L17_Dob As String
    ''' <summary>
    ''' The all-months and month flags per line mirror checkAllMonthList and CheckMonthList, which
    ''' are the values UpdateTaxData actually sends.
    ''' </summary>
    Property Is17AllMonths As Boolean
    Property Is17Jan As Boolean
    Property Is17Feb As Boolean
    Property Is17Mar As Boolean
    Property Is17April As Boolean
    Property Is17May As Boolean
    Property Is17June As Boolean
    Property Is17July As Boolean
    Property Is17Aug As Boolean
    Property Is17Sep As Boolean
    Property Is17Oct As Boolean
    Property Is17Nov As Boolean
    Property Is17Dec As Boolean
    'Line18 Variables
    Property L18_FirstName As String
    Property L18_MI As String
    Property L18_LastName As String
    Property L18_Suffix As String
    Property L18_TIN As String
    Property L18_Dob As String
    Property Is18AllMonths As Boolean
    Property Is18Jan As Boolean
    Property Is18Feb As Boolean
    Property Is18Mar As Boolean
    Property Is18April As Boolean
    Property Is18May As Boolean
    Property Is18June As Boolean
    Property Is18July As Boolean
    Property Is18Aug As Boolean
    Property Is18Sep As Boolean
    Property Is18Oct As Boolean
    Property Is18Nov As Boolean
    Property Is18Dec As Boolean
    'Line19 Variables
    Property L19_FirstName As String
    Property L19_MI As String
    Property L19_LastName As String
    Property L19_Suffix As String
    Property L19_TIN As String
    Property L19_Dob As String
    Property Is19AllMonths As Boolean
    Property Is19Jan As Boolean
    Property Is19Feb As Boolean
    Property Is19Mar As Boolean
    Property Is19April As Boolean
    Property Is19May As Boolean
    Property Is19June As Boolean
    Property Is19July As Boolean
    Property Is19Aug As Boolean
    Property Is19Sep As Boolean
    Property Is19Oct As Boolean
    Property Is19Nov As Boolean
    Property Is19Dec As Boolean
    'Line20 Variables
    Property L20_FirstName As String
    Property L20_MI As String
    Property L20_LastName As String
    Property L20_Suffix As String
    Property L20_TIN As String
    Property L20_Dob As String
    Property Is20AllMonths As Boolean
    Property Is20Jan As Boolean
    Property Is20Feb As Boolean
    Property Is20Mar As Boolean
    Property Is20April As Boolean
    Property Is20May As Boolean
    Property Is20June As Boolean
    Property Is20July As Boolean
    Property Is20Aug As Boolean
    Property Is20Sep As Boolean
    Property Is20Oct As Boolean
    Property Is20Nov As Boolean
    Property Is20Dec As Boolean
    'Line21 Variables
    Property L21_FirstName As String
    Property L21_MI As String
    Property L21_LastName As String
    Property L21_Suffix As String
    Property L21_TIN As String
    Property L21_Dob As String
    Property Is21AllMonths As Boolean
    Property Is21Jan As Boolean
    Property Is21Feb As Boolean
    Property Is21Mar As Boolean
    Property Is21April As Boolean
    Property Is21May As Boolean
    Property Is21June As Boolean
    Property Is21July As Boolean
    Property Is21Aug As Boolean
    Property Is21Sep As Boolean
    Property Is21Oct As Boolean
    Property Is21Nov As Boolean
    Property Is21Dec As Boolean
    'Line22 Variables
    Property L22_FirstName As String
    Property L22_MI As String
    Property L22_LastName As String
    Property L22_Suffix As String
    Property L22_TIN As String
    Property L22_Dob As String
    Property Is22AllMonths As Boolean
    Property Is22Jan As Boolean
    Property Is22Feb As Boolean
    Property Is22Mar As Boolean
    Property Is22April As Boolean
    Property Is22May As Boolean
    Property Is22June As Boolean
    Property Is22July As Boolean
    Property Is22Aug As Boolean
    Property Is22Sep As Boolean
    Property Is22Oct As Boolean
    Property Is22Nov As Boolean
    Property Is22Dec As Boolean
    'Line23 Variables
    Property L23_FirstName As String
    Property L23_MI As String
    Property L23_LastName As String
    Property L23_Suffix As String
    Property L23_TIN As String
    Property L23_Dob As String
    Property Is23AllMonths As Boolean
    Property Is23Jan As Boolean
    Property Is23Feb As Boolean
    Property Is23Mar As Boolean
    Property Is23April As Boolean
    Property Is23May As Boolean
    Property Is23June As Boolean
    Property Is23July As Boolean
    Property Is23Aug As Boolean
    Property Is23Sep As Boolean
    Property Is23Oct As Boolean
    Property Is23Nov As Boolean
    Property Is23Dec As Boolean
    'Line24 Variables
    Property L24_FirstName As String
    Property L24_MI As String
    Property L24_LastName As String
    Property L24_Suffix As String
    Property L24_TIN As String
    Property L24_Dob As String
    Property Is24AllMonths As Boolean
    Property Is24Jan As Boolean
    Property Is24Feb As Boolean
    Property Is24Mar As Boolean
    Property Is24April As Boolean
    Property Is24May As Boolean
    Property Is24June As Boolean
    Property Is24July As Boolean
    Property Is24Aug As Boolean
    Property Is24Sep As Boolean
    Property Is24Oct As Boolean
    Property Is24Nov As Boolean
    Property Is24Dec As Boolean
    'Line25 Variables
    Property L25_FirstName As String
    Property L25_MI As String
    Property L25_LastName As String
    Property L25_Suffix As String
    Property L25_TIN As String
    Property L25_Dob As String
    Property Is25AllMonths As Boolean
    Property Is25Jan As Boolean
    Property Is25Feb As Boolean
    Property Is25Mar As Boolean
    Property Is25April As Boolean
    Property Is25May As Boolean
    Property Is25June As Boolean
    Property Is25July As Boolean
    Property Is25Aug As Boolean
    Property Is25Sep As Boolean
    Property Is25Oct As Boolean
    Property Is25Nov As Boolean
    Property Is25Dec As Boolean
    'Line26 Variables
    Property L26_FirstName As String
    Property L26_MI As String
    Property L26_LastName As String
    Property L26_Suffix As String
    Property L26_TIN As String
    Property L26_Dob As String
    Property Is26AllMonths As Boolean
    Property Is26Jan As Boolean
    Property Is26Feb As Boolean
    Property Is26Mar As Boolean
    Property Is26April As Boolean
    Property Is26May As Boolean
    Property Is26June As Boolean
    Property Is26July As Boolean
    Property Is26Aug As Boolean
    Property Is26Sep As Boolean
    Property Is26Oct As Boolean
    Property Is26Nov As Boolean
    Property Is26Dec As Boolean
    'Line27 Variables
    Property L27_FirstName As String
    Property L27_MI As String
    Property L27_LastName As String
    Property L27_Suffix As String
    Property L27_TIN As String
    Property L27_Dob As String
    Property Is27AllMonths As Boolean
    Property Is27Jan As Boolean
    Property Is27Feb As Boolean
    Property Is27Mar As Boolean
    Property Is27April As Boolean
    Property Is27May As Boolean
    Property Is27June As Boolean
    Property Is27July As Boolean
    Property Is27Aug As Boolean
    Property Is27Sep As Boolean
    Property Is27Oct As Boolean
    Property Is27Nov As Boolean
    Property Is27Dec As Boolean
    'Line28 Variables
    Property L28_FirstName As String
    Property L28_MI As String
    Property L28_LastName As String
    Property L28_Suffix As String
    Property L28_TIN As String
    Property L28_Dob As String
    Property Is28AllMonths As Boolean
    Property Is28Jan As Boolean
    Property Is28Feb As Boolean
    Property Is28Mar As Boolean
    Property Is28April As Boolean
    Property Is28May As Boolean
    Property Is28June As Boolean
    Property Is28July As Boolean
    Property Is28Aug As Boolean
    Property Is28Sep As Boolean
    Property Is28Oct As Boolean
    Property Is28Nov As Boolean
    Property Is28Dec As Boolean
    'Line29 Variables
    Property L29_FirstName As String
    Property L29_MI As String
    Property L29_LastName As String
    Property L29_Suffix As String
    Property L29_TIN As String
    Property L29_Dob As String
    Property Is29AllMonths As Boolean
    Property Is29Jan As Boolean
    Property Is29Feb As Boolean
    Property Is29Mar As Boolean
    Property Is29April As Boolean
    Property Is29May As Boolean
    Property Is29June As Boolean
    Property Is29July As Boolean
    Property Is29Aug As Boolean
    Property Is29Sep As Boolean
    Property Is29Oct As Boolean
    Property Is29Nov As Boolean
    Property Is29Dec As Boolean
    'Line30 Variables
    Property L30_FirstName As String
    Property L30_MI As String
    Property L30_LastName As String
    Property L30_Suffix As String
    Property L30_TIN As String
    Property L30_Dob As String
    Property Is30AllMonths As Boolean
    Property Is30Jan As Boolean
    Property Is30Feb As Boolean
    Property Is30Mar As Boolean
    Property Is30April As Boolean
    Property Is30May As Boolean
    Property Is30June As Boolean
    Property Is30July As Boolean
    Property Is30Aug As Boolean
    Property Is30Sep As Boolean
    Property Is30Oct As Boolean
    Property Is30Nov As Boolean
    Property Is30Dec As Boolean
    'Line31 Variables
    Property L31_FirstName As String
    Property L31_MI As String
    Property L31_LastName As String
    Property L31_Suffix As String
    Property L31_TIN As String
    Property L31_Dob As String
    Property Is31AllMonths As Boolean
    Property Is31Jan As Boolean
    Property Is31Feb As Boolean
    Property Is31Mar As Boolean
    Property Is31April As Boolean
    Property Is31May As Boolean
    Property Is31June As Boolean
    Property Is31July As Boolean
    Property Is31Aug As Boolean
    Property Is31Sep As Boolean
    Property Is31Oct As Boolean
    Property Is31Nov As Boolean
    Property Is31Dec As Boolean
    'Line32 Variables
    Property L32_FirstName As String
    Property L32_MI As String
    Property L32_LastName As String
    Property L32_Suffix As String
    Property L32_TIN As String
    Property L32_Dob As String
    Property Is32AllMonths As Boolean
    Property Is32Jan As Boolean
    Property Is32Feb As Boolean
    Property Is32Mar As Boolean
    Property Is32April As Boolean
    Property Is32May As Boolean
    Property Is32June As Boolean
    Property Is32July As Boolean
    Property Is32Aug As Boolean
    Property Is32Sep As Boolean
    Property Is32Oct As Boolean
    Property Is32Nov As Boolean
    Property Is32Dec As Boolean
    'Line33 Variables
    Property L33_FirstName As String
    Property L33_MI As String
    Property L33_LastName As String
    Property L33_Suffix As String
    Property L33_TIN As String
    Property L33_Dob As String
    Property Is33AllMonths As Boolean
    Property Is33Jan As Boolean
    Property Is33Feb As Boolean
    Property Is33Mar As Boolean
    Property Is33April As Boolean
    Property Is33May As Boolean
    Property Is33June As Boolean
    Property Is33July As Boolean
    Property Is33Aug As Boolean
    Property Is33Sep As Boolean
    Property Is33Oct As Boolean
    Property Is33Nov As Boolean
    Property Is33Dec As Boolean
    'Line34 Variables
    Property L34_FirstName As String
    Property L34_MI As String
    Property L34_LastName As String
    Property L34_Suffix As String
    Property L34_TIN As String
    Property L34_Dob As String
    Property Is34AllMonths As Boolean
    Property Is34Jan As Boolean
    Property Is34Feb As Boolean
    Property Is34Mar As Boolean
    Property Is34April As Boolean
    Property Is34May As Boolean
    Property Is34June As Boolean
    Property Is34July As Boolean
    Property Is34Aug As Boolean
    Property Is34Sep As Boolean
    Property Is34Oct As Boolean
    Property Is34Nov As Boolean
    Property Is34Dec As Boolean

    Property IsCOVERAGE As Boolean


    Property FNameList As List(Of String)
    Property MNameList As List(Of String)
    Property LNameList As List(Of String)
    Property SuffixList As List(Of String)
    Property SSNList As List(Of String)
    Property DOBList As List(Of String)
    Property checkAllMonthList As List(Of Boolean)
    Property CheckMonthList As List(Of List(Of String))

    Property ExsitingCount As Integer
    Property RowinExcelCount As Integer

#End Region

    ''' <summary>
    ''' Passes the recipient view model to the base form view model. The list properties start as
    ''' Nothing and must be assigned before UpdateTaxData runs.
    ''' </summary>
    Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)

    End Sub

    ''' <summary>
    ''' Deletes the form that matches TransId and RecipientId from the table named by
    ''' FormTableName. The confirmation only shows when the procedure reports at least one
    ''' affected row, so no match shows nothing. Exceptions are shown in a message box and their
    ''' message is returned.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(3) {}
            SQLParams(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            SQLParams(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            SQLParams(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            ' The confirmation depends on the row count reported by DeleteFormByRecipient, matched
            ' on table name, ClientId and RecipientId.
            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", SQLParams) > 0 Then
                RetVar = xMsgBox("Tax form deleted.", "1095-C", vbInformation, vbDefaultButton3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            ' On success the function reaches End Function without a Return, so callers get
            ' Nothing; a non-Nothing result means an exception message.
            Return ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Clears DtFiler, then replaces it with the first table returned by GetFilerInfo for the
    ''' filer. On an exception it shows the message and returns Nothing, leaving DtFiler cleared.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            DtFiler.Clear()
            Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(1) {}
            SQLParams(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", SQLParams).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the display name for a country code from the first row's Name column. Any failure,
    ''' including a code with no matching row, falls back to returning the code unchanged; for
    ''' example, an unknown "XX" returns "XX".
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(1) {}
            SQLParams(0) = New SqlClient.SqlParameter("@CountryCode", CountryCode)

            Return DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetACACountryName", SQLParams).Tables(0).Rows(0)("Name").ToString()
        Catch ex As Exception
            Return CountryCode
        End Try

    End Function

    ''' <summary>
    ''' Fetches the recipient row for a filer and recipient pair into DtTax, so it overwrites
    ''' whatever the last tax-data retrieve left there. On an exception it shows a message and
    ''' returns Nothing.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()

            Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}

            SQLParams(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            SQLParams(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)


            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", SQLParams).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            DtTax = New DataTable()

            Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(3) {}

            SQLParams(0) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            SQLParams(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            SQLParams(2) = New SqlClient.SqlParameter("@ClientId", Transaction)
            SQLParams(3) = New SqlClient.SqlParameter("@FormTable", FormTableName)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", SQLParams).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

#Region "Insert/Update"
    ''' <summary>
    ''' Saves the form and reports problems through the returned dictionary. The dictionary is empty
    ''' after a save or a zero-row result, and holds one "Database Update Exception" entry when the
    ''' Try block throws. Success is also shown to the user by message box unless the form is void.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim ret As New Dictionary(Of String, String)


        ' Computes the next ClientId for this recipient from existing 1095-B rows, ignoring blank
        ' ids. For example, ids "1" and "3" give a maximum of 3, while no rows give 0 through
        ' DefaultIfEmpty. A non-numeric id throws here, before the Try, so that exception reaches
        ' the caller instead of the dictionary.
        Dim maxTransId As String =
            (From form In _Context.IrsFormData1095B Where form.RecipientId = Me.RecipientId Select form.ClientId).AsEnumerable().Where(Function(id) Not String.IsNullOrWhiteSpace(id)).Select(Function(id) Integer.Parse(id)).DefaultIfEmpty(0).Max().ToString()
        If String.IsNullOrWhiteSpace(maxTransId) Then
            maxTransId = 1
        Else
            ' Moves one past the highest existing id, so the ids "1" and "3" lead to "4", and no
            ' prior forms lead to "1".
            maxTransId = (Integer.Parse(maxTransId) + 1)
        End If

        Try
            ' call a stored proc per form, 
            ' to update its specific table
            If Not String.IsNullOrWhiteSpace(TransId) Then
                ' An update keeps the form's existing ClientId, which overrides the number
                ' computed above.
                maxTransId = TransId
                'update
                Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(401) {}
                SQLParams(401) = New SqlClient.SqlParameter("@RecipientDob", RecipientDob)
                SQLParams(2) = New SqlClient.SqlParameter("@OriginCoverage", OriginCoverage)
                SQLParams(3) = New SqlClient.SqlParameter("@EmployerName", EmployerName)
                SQLParams(4) = New SqlClient.SqlParameter("@EmployerEin", EmployerEin)
                SQLParams(5) = New SqlClient.SqlParameter("@EmployerStreet", EmployerStreet)
                SQLParams(6) = New SqlClient.SqlParameter("@EmployerCity", EmployerCity)
                SQLParams(7) = New SqlClient.SqlParameter("@EmployerState", EmployerState)
                SQLParams(8) = New SqlClient.SqlParameter("@EmployerPostal", EmployerPostal)

                'Line17 SQl Parameters
                For i = 0 To 17
                    ' Each loop fills one block of 18 slots. For example, i=0 writes slot 9 as
                    ' @L17_FirstName from FNameList(0), and i=17 writes slot 26 as @L34_FirstName.
                    SQLParams(9 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_FirstName", FNameList(i))
                Next
                For i = 0 To 17
                    SQLParams(27 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_MI", MNameList(i))
                Next
                For i = 0 To 17
                    SQLParams(45 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_LastName", LNameList(i))
                Next
                For i = 0 To 17
                    SQLParams(63 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_Suffix", SuffixList(i))
                Next
                For i = 0 To 17
                    SQLParams(81 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_TIN", SSNList(i))
                Next
                For i = 0 To 17
                    SQLParams(99 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_Dob", DOBList(i))
                Next

                For i = 0 To 17
                    SQLParams(117 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "AllMonths", checkAllMonthList(i))
                Next
                Dim tempList As List(Of String)
                ' Each month's block starts 18 slots after the previous one, running from January
                ' at 135 to December at 333. For example, i=1 writes slot 208 as @Is18May from
                ' CheckMonthList(1)(4). The month values are strings and are passed through as
                ' they are.
                For i = 0 To 17
                    tempList = CheckMonthList(i)
                    SQLParams(135 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Jan", tempList(0))
                    SQLParams(153 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Feb", tempList(1))
                    SQLParams(171 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Mar", tempList(2))
                    SQLParams(189 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "April", tempList(3))
                    SQLParams(207 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "May", tempList(4))
                    SQLParams(225 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "June", tempList(5))
                    SQLParams(243 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "July", tempList(6))
                    SQLParams(261 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Aug", tempList(7))
                    SQLParams(279 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Sep", tempList(8))
                    SQLParams(297 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Oct", tempList(9))
                    SQLParams(315 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Nov", tempList(10))
                    SQLParams(333 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Dec", tempList(11))
                Next

                ' The update path sends the status flags but not @TaxYear, @IsFinished or
                ' @IsEFIle, which only the create path adds.
                SQLParams(383) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
                SQLParams(384) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
                SQLParams(387) = New SqlClient.SqlParameter("@ClientId", maxTransId)
                SQLParams(388) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
                SQLParams(389) = New SqlClient.SqlParameter("@IsCOVERAGE", IsCOVERAGE)
                ' Every save sends IsPrinted as the text "False".
                SQLParams(390) = New SqlClient.SqlParameter("@IsPrinted", "False")

                ' The message appears only when UpdateForm1095B reports at least one affected row
                ' and the form is not void. A zero-row result shows nothing and still returns an
                ' empty dictionary.
                If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "UpdateForm1095B", SQLParams) > 0 Then
                    If Not IsVoid Then
                        MsgBox("Tax form saved.", , "1095-B")
                    End If
                End If
            Else
                'create

                Dim SQLParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(401) {}
                ' The create path fills the same employer and line slots as the update path, so
                ' any change to the slot layout must be made in both branches.
                SQLParams(401) = New SqlClient.SqlParameter("@RecipientDob", RecipientDob)
                SQLParams(2) = New SqlClient.SqlParameter("@OriginCoverage", OriginCoverage)
                SQLParams(3) = New SqlClient.SqlParameter("@EmployerName", EmployerName)
                SQLParams(4) = New SqlClient.SqlParameter("@EmployerEin", EmployerEin)
                SQLParams(5) = New SqlClient.SqlParameter("@EmployerStreet", EmployerStreet)
                SQLParams(6) = New SqlClient.SqlParameter("@EmployerCity", EmployerCity)
                SQLParams(7) = New SqlClient.SqlParameter("@EmployerState", EmployerState)
                SQLParams(8) = New SqlClient.SqlParameter("@EmployerPostal", EmployerPostal)

                For i = 0 To 17
                    SQLParams(9 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_FirstName", FNameList(i))
                Next
                For i = 0 To 17
                    SQLParams(27 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_MI", MNameList(i))
                Next
                For i = 0 To 17
                    SQLParams(45 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_LastName", LNameList(i))
                Next
                For i = 0 To 17
                    SQLParams(63 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_Suffix", SuffixList(i))
                Next
                For i = 0 To 17
                    SQLParams(81 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_TIN", SSNList(i))
                Next
                For i = 0 To 17
                    SQLParams(99 + i) = New SqlClient.SqlParameter("@L" & (i + 17) & "_Dob", DOBList(i))
                Next

                For i = 0 To 17
                    SQLParams(117 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "AllMonths", checkAllMonthList(i))
                Next
                Dim tempList As List(Of String)
                For i = 0 To 17
                    tempList = CheckMonthList(i)
                    SQLParams(135 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Jan", tempList(0))
                    SQLParams(153 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Feb", tempList(1))
                    SQLParams(171 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Mar", tempList(2))
                    SQLParams(189 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "April", tempList(3))
                    SQLParams(207 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "May", tempList(4))
                    SQLParams(225 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "June", tempList(5))
                    SQLParams(243 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "July", tempList(6))
                    SQLParams(261 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Aug", tempList(7))
                    SQLParams(279 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Sep", tempList(8))
                    SQLParams(297 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Oct", tempList(9))
                    SQLParams(315 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Nov", tempList(10))
                    SQLParams(333 + i) = New SqlClient.SqlParameter("@Is" & (i + 17) & "Dec", tempList(11))
                Next

                SQLParams(383) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
                SQLParams(384) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
                ' A new form also records the software tax year, IsFinished as "True" and IsEFIle
                ' as "False".
                SQLParams(385) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
                SQLParams(386) = New SqlClient.SqlParameter("@IsFinished", "True")
                ' The new form gets the ClientId computed above, one higher than the recipient's
                ' highest numeric ClientId.
                SQLParams(387) = New SqlClient.SqlParameter("@ClientId", maxTransId)
                SQLParams(388) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
                SQLParams(389) = New SqlClient.SqlParameter("@IsCOVERAGE", IsCOVERAGE)
                SQLParams(390) = New SqlClient.SqlParameter("@IsPrinted", "False")
                SQLParams(391) = New SqlClient.SqlParameter("@IsEFIle", "False")

                If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "CreateForm1095B", SQLParams) > 0 Then
                    If Not IsVoid Then
                        MsgBox("Tax form saved.", , "1095-B")
                    End If
                End If

            End If
        Catch ex As Exception
            ' A failure in any step inside the Try, including a short list or a procedure error,
            ' becomes this single entry and shows no message box.
            ret.Add("Database Update Exception", ex.Message)
        End Try

        ' Callers test for an empty dictionary to decide whether the save raised an error.
        Return ret
    End Function
#End Region


End Class
