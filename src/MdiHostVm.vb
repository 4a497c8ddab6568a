' Loads lookup lists and filer view models from the local SQLite database, carries configuration
' strings and test-site addresses, and runs the schema and data upkeep that happens before the
' application starts. Almost all database work goes through GetDetails, UpdateDetails and
' DetailExisted, which open a new connection per call and swallow SQL errors, so callers see
' failure only as an empty table, a zero count or False. Schema upgrades come in pairs: a Check
' method reports on a table, column count or marker column, and a matching Create or Add method
' runs a QueryBuilder script. Many settings live in the Preparer row with PreparerEntityId = 1. An
' ini file at EfileQaPath can switch e-file, update and print to test sites.
Imports System.IO
Imports RestSharp
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports TaxSoftware.Library.CustomizedApplication
Imports Unit = LanraNix.TaxSoftware.Enums.PrintModel.Unit
Imports TaxSoftware.Library
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Net
Imports System.Net.Http
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Inherits BaseVm and overrides its CRUD members; of those overrides, only the parameterless
''' GetData does any work in this class.
''' </summary>
Public Class MdiHostVm
    Inherits BaseVm
    Implements INotifyPropertyChanged

    Public Shared BUpdate As Boolean = False

#Region "   Properties  "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' A BindingList, so controls bound to it see the Clear, Add and Remove calls made by GetFilers
    ''' and DeleteFiler. GetFilers refills this same instance instead of assigning a new one, so
    ''' existing bindings keep working; assigning through the setter swaps the instance out from
    ''' under any bound control.
    ''' </summary>
    Private _Filers As BindingList(Of FilerVm) = New BindingList(Of FilerVm)()
    Public Property Filers As BindingList(Of FilerVm)
        Get
            Return _Filers
        End Get
        Set(value As BindingList(Of FilerVm))
            _Filers = value
        End Set
    End Property
    ''' <summary>
    ''' Filled by GetData from lkupStateOrProvince, ordered by CountryCode and then
    ''' StateOrProvinceCode. GetData clears and refills this same list object.
    ''' </summary>
    Private _ListOfStatesOrProvinces As List(Of StateOrProvinceInfo) = New List(Of StateOrProvinceInfo)()
    Public Property ListOfStatesOrProvinces As List(Of StateOrProvinceInfo)
        Get
            Return _ListOfStatesOrProvinces
        End Get
        Set(value As List(Of StateOrProvinceInfo))
            _ListOfStatesOrProvinces = value
        End Set
    End Property
    ''' <summary>
    ''' Filled by GetData from lkupCountry in table order. Like the state list, it is cleared and
    ''' refilled in place.
    ''' </summary>
    Private _ListOfCountries As List(Of CountryInfo) = New List(Of CountryInfo)()
   Public Property ListOfCountries As List(Of CountryInfo)
      Get
         Return _ListOfCountries
      End Get
      Set(value As List(Of CountryInfo))
         _ListOfCountries = value
      End Set
   End Property
   ' this property will contain a list of valid Ein prefixes
   Private _ListOfEinValidationPrefixes As List(Of EinValidPrefixInfo) = New List(Of EinValidPrefixInfo)()
   Public Property ListOfEinValidationPrefixes As List(Of EinValidPrefixInfo)
      Get
         Return _ListOfEinValidationPrefixes
      End Get
      Set(value As List(Of EinValidPrefixInfo))
         _ListOfEinValidationPrefixes = value
      End Set
   End Property

   ''' <summary>
   ''' Set to the current time by GetData only after both lookup lists have been refilled. The
   ''' constructor backdates it, so the value already looks old before the first load.
   ''' </summary>
   Public Property DateTimeOfLastDataRetrieval As DateTime

   Public TaxSoftware As String
    Public TaxForm As String
    ' to know the sorting column
    Public TopColIndex As Integer = -1

    Public IsEfileAvailable As Boolean = True
    Public IsAcaEfileAvailable As Boolean = False

    Public CheckInternetConnection As Boolean = True

    Public IsPrintingAvailable As Boolean = True
    Public IsImportAvailable As Boolean = True

    ''' <summary>
    ''' Path.Combine joins the application folder with CurrentDataFilePath and the readme name. If
    ''' that joined tail is itself a rooted path, Path.Combine returns the tail alone.
    ''' CheckEfileInfoExist creates the file at this path, and RetrieveEfileAccount shows the path
    ''' to the user.
    ''' </summary>
    Public EfileInfoPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, CurrentDataFilePath & "ReadMe_Efile.txt")
    Public RegisterSite As String = "http://www.vendorsupport.example/html/register.html"
    Public SupportSite As String = "https://support.vendorsupport.example/hc/en-us"
    ''' <summary>
    ''' IsInternetConnected probes these two addresses, trying the https one first and falling back
    ''' to the http one.
    ''' </summary>
    Public HttpsToTest As String = "https://vendorsupport.example/html/register.html"
    Public HttpToTest As String = "http://vendorsupport.example/html/register.html"
    ''' <summary>
    ''' GetApplicationSettings reassigns Helpfile according to the detected software version. For
    ''' the "lslink" version it keeps whatever value Helpfile already holds.
    ''' </summary>
    Public Helpfile As String = "Instructions\LaserLink2026.chm"
    Public HelpfileTR As String = "Instructions\TaxRight2026.chm"
    Public HelpFileAca As String = "Instructions\ACA2025.chm"
    Public QuickHelp As String = "Instructions\LSLquickHelp.pdf"
    Public VideoFile As String = "https://support.vendorsupport.example/hc/en-us/articles/43252586890523"
    Public VideoFileAca As String = "https://support.vendorsupport.example/hc/en-us/articles/43253494736027"
    Public ExtensionRequest As String = "https://www.irs.gov/pub/irs-pdf/f8809.pdf"
    Public CorrectionOnEfile As String = "https://support.vendorsupport.example/hc/en-us/articles/210239426"

    ''' <summary>
    ''' GetEFile1Site overwrites BaseUrlQaProd with BaseUrlDev when the ini selects EDDEV_TEST. That
    ''' change stays for the life of this instance.
    ''' </summary>
    Public BaseUrl_QaDev As String = "https://api-qa-dev.example"
    Public BaseUrlQaProd As String = "https://api.formsqa.example"
    Public BaseUrlProd As String = "https://api.forms.example"
    Public BaseUrlDev As String = "https://api.formsdev.example"

    ''' <summary>
    ''' GetEFile1Site chooses among these test sites by the URL value in the ini's "E-file" section:
    ''' DEVQA gives DevQaSite, PROD_TEST gives WebProdTest, EDQA_TEST gives WebEdqaTest and
    ''' EDDEV_TEST gives WebEddevTest.
    ''' </summary>
    Public DevQaSite As String = "https://filings.efiledev.example"
    Public WebProdTest As String = "https://testsite.efile.example"
    Public WebEdqaTest As String = "https://testsite.efileqa.example"
    Public WebEddevTest As String = "http://localhost:4200"

    ' show efile costs
    Public EfilePrice As String = "$3.40"
    Public EfileAcaPrice As String = "$4.50"

    ' e-file season
    Public FirstDayOfEFile As String = SoftwareTaxYear.ToString + "-11-1"
    ''' <summary>
    ''' The season runs from November 1 of SoftwareTaxYear to October 31 of the next year. With
    ''' SoftwareTaxYear Y, the two strings are "Y-11-1" and "(Y+1)-10-31", and IsEfileSeasonEnding
    ''' parses them with DateTime.Parse. Instance field initializers like these capture
    ''' SoftwareTaxYear at the moment the object is constructed.
    ''' </summary>
    Public LastDayOfEFile As String = (SoftwareTaxYear + 1).ToString + "-10-31"
    ''' <summary>
    ''' Declared without As, so the field is typed Object. EfileSeasonDuration joins it into the
    ''' season reminder text.
    ''' </summary>
    Public FirstDayOfEFileString = "November 1, " + SoftwareTaxYear.ToString
    Public LastDayOfEFileString = "October 31, " + (SoftwareTaxYear + 1).ToString

    ' update textbox data ACA 
    Public AcaMenuDataText As String = "Companies & Employees"
    Public AcaRollDataAllCompanies = "All Companies"
    Public AcaRollDataSingleCompany = "Single Company"

    ' update reports title 
    Public AcaReportTitle As String = "Companies & Employees Reports"
    Public AcaReportCompanyList As String = "Company/Employee Report"
    Public ReportPayerList As String = "Payer/Recipient Report"
    Public ReportSummary As String = "Summary Report"
    Public ReportTotals As String = "Totals Report"
    Public ReportMaster As String = "List of Payers Report"
    Public ReportRecipients As String = "List of Recipients Report"

    Public BenefitPopup As String = "Benefits of E-file"
    Public NoInternetButton As String = "OK"

    Public LoginToExport As String = "In order to export your payers and recipients you must log in to your e-file account."

    ' warning message if no internet connection
    Public FormAvailable As String = "This form will be available in next release."
    Public PrintAvailable As String = "Printing will be available in next release."
    Public ImportAvailable As String = "Excel Import will be available in next release."
    ''' <summary>
    ''' Embeds SoftwareTaxYear at construction time, like the season fields above.
    ''' </summary>
    Public EfileAvailable As String = " E-File service will be available in November " + SoftwareTaxYear.ToString + "."
    Public EfileAcaAvailable As String = " E-File service will be available in next release."

   Public DefaultPrinter As String = String.Empty

#End Region

#Region "   Constructor "

   ''' <summary>
   ''' The base constructor runs first, then the retrieval timestamp is backdated.
   ''' </summary>
   Public Sub New()
      MyBase.New()
      ' Backdated by 9999 seconds (about 2 h 46 min). The timestamp therefore reads as old until
      ' GetData sets the real time.
      DateTimeOfLastDataRetrieval = DateTime.Now.AddSeconds(-9999)
   End Sub
#End Region

#Region "   Methods "

   ' Process Ini file for application settings
   Public Function GetApplicationSettings() As String
      ' Asks TitleCustomizationManager for a version code and maps it to SoftwareVersion, Helpfile
      ' and QuickHelp. "lslink" and "taxright" are matched exactly. Any other non-null code,
      ' including different casing, falls to the ACA-only version. The method returns the code
      ' itself, or an error sentence when no code is found, so callers have to tell the two
      ' results apart by their content.
      Dim PositionalSoftwareVersion As String=Nothing
      
      Dim TitleCustomization As TitleCustomizationManager = New TitleCustomizationManager()
      PositionalSoftwareVersion = TitleCustomization.GetSoftwareVersion()

      ' When no code is found the method returns before SoftwareTitle is set. SaveDataPathLocation
      ' and CheckRegistration then use whatever title the property already held.
      If PositionalSoftwareVersion Is Nothing Then
         Return "Error: Configuration Information NOT found!"
      End If

      If PositionalSoftwareVersion = "lslink" Then
         SoftwareVersion = ApplicationPermissionEnum.SoftwareVersionLsLink
         Helpfile = Helpfile
         QuickHelp = "Instructions\LSLquickHelp.pdf"
      ElseIf PositionalSoftwareVersion = "taxright" Then
         SoftwareVersion = ApplicationPermissionEnum.SoftwareVersionTaxRight
         Helpfile = HelpfileTR
         QuickHelp = "Instructions\TRquickHelp.pdf"
      Else
         SoftwareVersion = ApplicationPermissionEnum.SoftwareVersionAcaOnly
			' ACA help file updates and corrections
			Helpfile = HelpFileAca
         QuickHelp = "Instructions\ACAquickHelp.pdf"
      End If

      ' SoftwareTitle feeds the registry path in SaveDataPathLocation and the new Preparer record
      ' in CheckRegistration, so this method should run before either of them.
      SoftwareTitle = TitleCustomization.GetTitle()

      Return PositionalSoftwareVersion
   End Function

   ' to show a dialog to user if no internet connection
   Public Function InternetConnection() As String
      ' Only builds the notice text; it performs no connectivity check. IsInternetConnected does
      ' the actual probing.
      Return "In order to e-file your forms, you must have Internet Access to ensure that you have the latest updates." + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf +
             "If you have further questions please contact customer support."
   End Function

   ' update the database before the application launch
   Public Sub UpdateDatabaseBeforeLaunch(ByVal currentVersion As String)
      ' Runs the launch upgrade in a fixed order: insert product keys, fill deadlines, rebuild the
      ' per-form detail and totals views, remove Massachusetts filing rows, rewrite
      ' self-compliance payer names, and finally stamp currentVersion as the title version.
      ' UpdateDetails swallows SQL errors itself, so these Try blocks only see exceptions raised
      ' while QueryBuilder builds a script or by the other helper calls.
      Dim str As String

      Try
         ' replacement
         str  = QueryBuilder.InsertNewProductKeys()
         ' The number of affected rows that UpdateDetails returns is ignored here and by every
         ' later step.
         UpdateDetails(str)

         ' update the database before launch
         FillUpDeadLines()

         ' This inner Try isolates the view rebuilds. An exception skips the remaining views and
         ' the Massachusetts removal, but the payer-name and title-version steps after it still
         ' run.
         Try
            ' modify view_1098
            str = QueryBuilder.ModifyViewDetails1098()
            UpdateDetails(str)
            ' modify view_1098-E
            str = QueryBuilder.ModifyViewDetails1098E()
            UpdateDetails(str)
            ' modify view_1098-T
            str = QueryBuilder.ModifyViewDetails1098T()
            UpdateDetails(str)
            ' modify view_1099-A
            str = QueryBuilder.ModifyViewDetails1099A()
            UpdateDetails(str)
            str = QueryBuilder.ModifyViewTotals1099A()
            UpdateDetails(str)
            ' modify view_1099-B
            str = QueryBuilder.ModifyViewDetails1099B()
            UpdateDetails(str)
            ' modify view_1099-C
            str = QueryBuilder.ModifyViewDetails1099C()
            UpdateDetails(str)
            ' modify view_1099-DIV
            str = QueryBuilder.ModifyViewDetails1099Div()
            UpdateDetails(str)
            ' modify view_1099-G
            str = QueryBuilder.ModifyViewDetails1099G()
            UpdateDetails(str)
            str = QueryBuilder.ModifyViewTotals1099G()
            UpdateDetails(str)
            ' modify view_1099-INT
            str = QueryBuilder.ModifyViewDetails1099Int()
            UpdateDetails(str)
            ' modify view_1099-MISC
            str = QueryBuilder.ModifyViewDetails1099Misc()
            UpdateDetails(str)
            ' modify view_1099-NEC
            str = QueryBuilder.ModifyViewDetails1099Nec()
            UpdateDetails(str)
            ' modify view_1099-PATR
            str = QueryBuilder.ModifyViewDetails1099Patr()
            UpdateDetails(str)
            ' modify view_1099-R
            str = QueryBuilder.ModifyViewDetails1099R()
            UpdateDetails(str)
            ' modify view_1099-S
            str = QueryBuilder.ModifyViewDetails1099S()
            UpdateDetails(str)
            ' modify view_5498
            str = QueryBuilder.ModifyViewDetails5498()
            UpdateDetails(str)
            ' modify view_W2G
            str = QueryBuilder.ModifyViewDetailsW2G()
            UpdateDetails(str)
            ' modify view_W2
            str = QueryBuilder.ModifyViewDetailsW2()
            UpdateDetails(str)
            ' The Massachusetts removal also runs in RetrieveTaxTableWithStateId, so one launch
            ' can execute it more than once.
            RemoveMassachusettsFiling()
         Catch ex As Exception
            ' Shows a plain message box and continues with the payer-name fix and the version
            ' stamp.
            MsgBox(ex.Message)
         End Try

         ' Fixing the Payer names for Self Compliance, for whom the Payer name has been changed because of the fix
         ArrangePayerNameIfSelfComp()
         ' update Title version in Preparer table
         UpdateTitleVersion(currentVersion)

      Catch ex As Exception
         ' Reached only when the product-key, deadline, payer-name or title-version steps throw.
         ' Anything after the failing step is skipped.
         MsgBox(ex.Message, vbCritical, "Update Database")
      End Try
   End Sub

#End Region

#Region "   CRUD"

   ''' <summary>
   ''' These BaseVm overrides return Nothing without touching any state.
   ''' </summary>
   Public Overrides Function IsValid() As Dictionary(Of String, String)
      Return Nothing
   End Function

   Public Overrides Function CancelEdit() As String
      Return Nothing
   End Function

   Public Overrides Function Add() As String
      Return Nothing
   End Function

   Public Overrides Function Delete() As String
      Return Nothing
   End Function

   ''' <summary>
   ''' No return type is declared, so the function returns Object, which is always Nothing here. The
   ''' Contains check makes removing an absent filer a no-op. BindingList.Remove raises ListChanged,
   ''' so bound grids drop the row immediately.
   ''' </summary>
   Public Function DeleteFiler(ByVal filerToDelete As FilerVm)
      Try
         If Filers.Contains(filerToDelete) Then
            Filers.Remove(filerToDelete)
         End If
      Catch ex As Exception
         Throw
      End Try
      Return Nothing
   End Function

   ''' <summary>
   ''' Reloads both lookup lists from the database. Each list is cleared and refilled in place, so
   ''' any object already holding a reference to it sees the new rows. A query error inside
   ''' GetDetails produces an empty table rather than an exception here. The method returns an empty
   ''' string whether or not rows were found.
   ''' </summary>
   Public Overrides Function GetData() As String
      Dim sqlQuery As String = "Select * From lkupCountry;"

      Dim dtCountries As DataTable = GetDetails(sqlQuery)
      Dim getCountryList As List(Of CountryInfo) =
          DataAccess.ConvertDataTableToList(Of CountryInfo)(dtCountries)

      ListOfCountries.Clear()
      ListOfCountries.AddRange(getCountryList)

      ' Sorting by CountryCode first keeps each country's states together, in code order.
      sqlQuery = "select * from lkupStateOrProvince order by CountryCode, StateOrProvinceCode;"

      Dim dtStates As DataTable = GetDetails(sqlQuery)
      Dim getStateList As List(Of StateOrProvinceInfo) =
          DataAccess.ConvertDataTableToList(Of StateOrProvinceInfo)(dtStates)

      ListOfStatesOrProvinces.Clear()
      ListOfStatesOrProvinces.AddRange(getStateList)
      ' The timestamp is updated only when both refills have completed without throwing.
      DateTimeOfLastDataRetrieval = DateTime.Now
      Return String.Empty
   End Function

   Public Overrides Function GetData(ByVal id As Integer) As String
      Return Nothing
   End Function

   Public Overrides Function GetPayerData(id As Integer) As String
      Return Nothing
   End Function

   Public Overrides Function Update() As Dictionary(Of String, String)
      Return Nothing
   End Function

   ''' <summary>
   ''' Reads every Filer Id, builds one FilerVm per id with this view model as its owner, then
   ''' clears Filers and refills it in the order chosen by TopColIndex. Errors are swallowed, and
   ''' the method returns whatever Filers.Count is at the end.
   ''' </summary>
   Public Function GetFilers() As Integer
      Dim filerList As List(Of FilerVm) = New List(Of FilerVm)()

      Try
         Dim script As String = "select " +
                                          "Id " +
                                          "from Filer;"

         ' A failed query gives an empty table, so no FilerVm is built, Filers is cleared and the
         ' method returns 0. If GetDetails returns Nothing, AsEnumerable throws before Clear is
         ' reached, so Filers keeps its previous rows and their count is returned.
         Dim payerResults As EnumerableRowCollection(Of Int32) = GetDetails(script) _
         .AsEnumerable() _
         .Select(Function(row) Convert.ToInt32(row("Id")))

         ' store ids in a list
         Dim listOfPayerIds As List(Of Int32) = payerResults.ToList()

         For Each filerId As Int32 In listOfPayerIds
            filerList.Add(New FilerVm(Me, filerId))
         Next

         ' refresh payers with the new bindinglist
         Filers.Clear()

         ' TopColIndex -1 sorts by LocationAndName, 1 by OfficeLocationCode then FullPayerName,
         ' and 2 by FullPayerName. Any other value leaves Filers empty after the Clear above.
         ' Example for 1: (B, Acme), (A, Zed), (A, Beta) come out as A/Beta, A/Zed, B/Acme.
         If TopColIndex = -1 Then
            For Each f As FilerVm In filerList.OrderBy(Function(x) x.LocationAndName)
               Filers.Add(f)
            Next
         ElseIf TopColIndex = 1 Then
            For Each f As FilerVm In filerList.OrderBy(Function(x) x.OfficeLocationCode).ThenBy(Function(x) x.FullPayerName)
               Filers.Add(f)
            Next
         ElseIf TopColIndex = 2 Then
            For Each f As FilerVm In filerList.OrderBy(Function(x) x.FullPayerName)
               Filers.Add(f)
            Next
         End If

      Catch ex As Exception

      End Try

      Return Filers.Count
   End Function

   ' Check the Excel version
   Public Function CheckXLversion() As Boolean
      ' Always returns False, because nothing in the body gives bRes another value.
      Dim bRes As Boolean = False

      Try
         bRes = bRes
      Catch ex As Exception
         MsgBox(ex.Message, vbExclamation, "XL Product Key")
      End Try
      Return bRes
   End Function

   ' Check the setting "Option to E-file"
   Public Function CheckOptionToEfile() As Boolean
      ' Reads OptionToEfile from Preparer row 1 and returns True only for the exact,
      ' case-sensitive text "NotNow"; every other value gives False. If the row is missing,
      ' Rows(0) throws, a message box appears and the initial True is returned.
      Dim bStatus As Boolean = True
      Try
         Dim sqlCommand As String = "Select * FROM Preparer WHERE PreparerEntityId = 1;"
         Dim dt As DataTable = GetDetails(sqlCommand)
         Dim effile As String = dt.Rows(0)("OptionToEfile").ToString()

         If effile = "NotNow" Then
            bStatus = True
         Else
            bStatus = False
         End If

      Catch ex As Exception
         MsgBox(ex.Message, vbExclamation, "Option To Efile")
      End Try
      Return bStatus
   End Function

   ' Check EFile PopUp
   Public Function CheckEfilePopUp() As Boolean
      ' Compares the text form of IsEfilePopUp with "True". That matches only when the column
      ' comes back as a Boolean; a value read as the integer 1 would give "1" and return False. On
      ' any exception the method shows a message and returns the initial True.
      Dim bStatus As Boolean = True
      Try
         Dim sqlCommand As String = "Select * FROM Preparer WHERE PreparerEntityId = 1;"
         Dim dt As DataTable = GetDetails(sqlCommand)
         Dim bPopup As String = dt.Rows(0)("IsEfilePopUp").ToString()

         If bPopup = "True" Then
            bStatus = True
         Else
            bStatus = False
         End If

      Catch ex As Exception
         MsgBox(ex.Message, vbExclamation, "Efile Popup")
      End Try
      Return bStatus
   End Function

   Public Function CheckRegistration() As String
      ' Returns one of three strings: "True" or "False" for the stored registration flag, or
      ' "None" when an exception occurred. When no Preparer row exists, a new record is inserted
      ' and "True" is returned without reading the flag.
      Dim bRes As String = "True"
      Try
         If Not DetailExisted("Select Id FROM Preparer;") Then
            'create a new Preparer record

            Dim newPreparerRecord = QueryBuilder.CreatePeparerRecord(SoftwareTitle)
            UpdateDetails(newPreparerRecord)
         Else
            ' turn off the register if the Register.ini file is existed
            If File.Exists(RegisterFile) Then
               ' The mere presence of RegisterFile forces the stored flag to unregistered. Kill
               ' then deletes the file, so the reset happens only once and later starts keep
               ' whatever is stored.
               Dim query = "UPDATE Preparer SET IsRegistered = 0 WHERE PreparerEntityId = 1;"
               UpdateDetails(query)
               Kill(RegisterFile)
            End If

            ' The flag is read back after the optional reset, so a reset in this same call is
            ' reflected in the result.
            Dim sqlCommand As String = "Select * FROM Preparer WHERE PreparerEntityId = 1;"
            Dim dt As DataTable = GetDetails(sqlCommand)
            Dim bRegister As String = dt.Rows(0)("IsRegistered").ToString()

            If bRegister = "True" Then
               bRes = "True"
            Else
               bRes = "False"
            End If
         End If
         bRes = bRes
      Catch ex As Exception
         bRes = "None"
         MsgBox(ex.Message, vbExclamation, "Registration")
         bRes = bRes
      End Try
      Return bRes
   End Function

   ''' <summary>
   ''' DefaultView.ToTable with True keeps one row for each distinct combination of the named
   ''' columns, and it also honours any RowFilter or Sort set on the view. Example: rows (CA,1),
   ''' (CA,1), (NY,2) with columns {"State","Id"} give two rows.
   ''' </summary>
   Public Function GetDistinctRecords(ByVal dt As DataTable, ByVal columns As String()) As DataTable
      Return dt.DefaultView.ToTable(True, columns)
   End Function

   ''' <summary>
   ''' Opens a fresh connection from DataConnString, runs the query and fills a DataTable with
   ''' invariant culture. If opening or querying fails, the inner Catch leaves the initial
   ''' DataTable, which has no columns and no rows, and that table is returned. Nothing comes back
   ''' only when something outside that inner block throws, so callers that check only for Nothing
   ''' treat a failed query as a success.
   ''' </summary>
   Public Function GetDetails(ByVal sqlCommand As String) As DataTable
      Try
         Dim dt As New DataTable()
         Using conn As New SQLite.SQLiteConnection(DataConnString)
            Try
               conn.Open()

               Using comm As New SQLite.SQLiteCommand(sqlCommand, conn)
                  comm.CommandText = sqlCommand
                  Dim da As New System.Data.SQLite.SQLiteDataAdapter
                  da.SelectCommand = comm
                  ' A new table replaces the placeholder only once the command and adapter are
                  ' ready. The invariant locale keeps formatting and comparisons within the table
                  ' independent of the user's regional settings.
                  dt = New DataTable With {
                     .Locale = System.Globalization.CultureInfo.InvariantCulture
                  }
                  da.Fill(dt)
               End Using

            Catch ex As Exception

            End Try
         End Using
         Return dt
      Catch ex As Exception
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Runs a non-query on its own connection and returns ExecuteNonQuery's count. Open or execution
   ''' errors are swallowed, leaving 0, so a caller cannot tell a failure from a statement that
   ''' changed nothing. ResetReg relies on this count being above zero.
   ''' </summary>
   Public Function UpdateDetails(ByVal sqlCommand As String) As Integer
      Dim ret As Integer = 0
      Try
         Using conn As New SQLite.SQLiteConnection(DataConnString)
            Try
               conn.Open()
               Using comm As New SQLite.SQLiteCommand(sqlCommand, conn)
                  comm.CommandText = sqlCommand
                  ret = comm.ExecuteNonQuery()
               End Using
            Catch ex As Exception
            End Try
         End Using
      Catch ex As Exception
         Return 0
      End Try
      Return ret
   End Function

   ''' <summary>
   ''' Returns True when the query yields at least one row. Any open or query error leaves bRes at
   ''' its default of False, so a failed query reads as "no such row". CheckRegistration uses this
   ''' to decide whether to create the Preparer record.
   ''' </summary>
   Public Function DetailExisted(ByVal sqlCommand As String) As Boolean
      Dim bExist As Boolean = False

      Try
         Dim bRes As Boolean
         Using conn As New SQLite.SQLiteConnection(DataConnString)
            Try
               conn.Open()

               Using comm As New SQLite.SQLiteCommand(sqlCommand, conn)
                  comm.CommandText = sqlCommand
                  Dim da As New System.Data.SQLite.SQLiteDataAdapter
                  da.SelectCommand = comm
                  Dim dt As DataTable = New DataTable With {
                         .Locale = System.Globalization.CultureInfo.InvariantCulture
                     }
                  da.Fill(dt)

                  If dt.Rows.Count > 0 Then
                     bRes = True
                  Else
                     bRes = False
                  End If
               End Using
            Catch ex As Exception
            End Try
         End Using
         bExist = bRes
      Catch ex As Exception
         Return False
      End Try
      Return bExist
   End Function

   ' Compact the database after vacuum old data
   Public Sub CompactDb()
      ' VACUUM rebuilds the whole database file and releases the space left by deleted rows.
      ' SQLite refuses it while a transaction is open on the connection. Any error, such as the
      ' file being locked, is silently ignored.
      Try
         Using conn As New SQLiteConnection(DataConnString)
            Try
               conn.Open()
               Using command As New SQLiteCommand With {
                  .CommandText = "VACUUM ",
                  .Connection = conn
               }
                  command.ExecuteNonQuery()
               End Using
            Catch ex As Exception
            End Try
         End Using

      Catch ex As Exception
      End Try
   End Sub

   Public Sub AddItem(ByVal list As System.Collections.IList,
                   ByVal type As Type,
                   ByVal valueMember As String,
                   ByVal displayMember As String,
                   ByVal displayText As String)
      ' Builds a placeholder entry with the type's parameterless constructor, puts displayText in
      ' the display property and -1 in the value property, and inserts it at the top of the list.
      ' The -1 is a boxed Integer, so the value property must accept an Integer. A property name
      ' that doesn't exist makes GetProperty return Nothing and the call throw. Example: ("ID",
      ' "Name", "(Select)") on StateOrProvinceInfo puts {ID = -1, Name = "(Select)"} first.
      Dim blankObject As Object = Activator.CreateInstance(type)
      type.GetProperty(displayMember).SetValue(blankObject, displayText, Nothing)
      type.GetProperty(valueMember).SetValue(blankObject, -1, Nothing)
      list.Insert(0, blankObject)
   End Sub

   ' Display tutorial message
   Public Function DisplayTutorial() As Boolean
      ' Reads hasTutorials from the first Preparer row SQLite returns, since the query has no
      ' WHERE clause. Only the text "True" gives True. Unlike CheckOptionToEfile, any error here
      ' returns False and shows no message.
      Dim res As Boolean = False

      Try
         Dim sqlCommand As String = "SELECT hasTutorials from Preparer;"
         Dim dt As DataTable = GetDetails(sqlCommand)
         Dim bOK As String = dt.Rows(0)("hasTutorials").ToString()

         If bOK = "True" Then
            res = True
         Else
            res = False
         End If

      Catch ex As Exception
      End Try

      Return res
   End Function

   ' Display Golden Master message - 2021.1.1
   Public Sub GoldeMasterMessage(ByRef form As String)
      ' The form argument is used as the message box caption.
      MsgBox("This tax form will be available in an upcoming release.", vbInformation, form)
   End Sub

   ' Display Golden Master message - 2021.1.1
   Public Sub NotReleasedPrintOption()
      MsgBox("Pre-printed option will be available in an upcoming release.", vbInformation, "Print Tax Form")
   End Sub

   ' This is a procedure to clean up the temp folder -    Added 2/2020
   Public Function CleanUpTempFolder() As Boolean
      ' Deletes the .xlsx, .tmp and .PDF files directly in TempFolderPath, plus any .db file whose
      ' path contains "Test.db", and then every subfolder with all of its contents. The first
      ' failure, such as a locked file, stops the sweep, leaves the remaining items in place and
      ' returns False.
      Try
         ' A three-character extension pattern such as "*.tmp" also matches longer extensions like
         ' ".tmpx", and the EndsWith filter drops those. EndsWith is case-sensitive, so "a.pdf"
         ' matches the "*.PDF" pattern but fails EndsWith(".PDF") and is kept.
         For Each fileName As String In Directory.GetFiles(TempFolderPath, "*.xlsx").Where(Function(item) item.EndsWith(".xlsx"))
            File.Delete(fileName)
         Next fileName

         For Each fileName As String In Directory.GetFiles(TempFolderPath, "*.tmp").Where(Function(item) item.EndsWith(".tmp"))
            File.Delete(fileName)
         Next fileName

         For Each fileName As String In Directory.GetFiles(TempFolderPath, "*.db").Where(Function(item) item.Contains("Test.db"))
            File.Delete(fileName)
         Next fileName

         For Each fileName As String In Directory.GetFiles(TempFolderPath, "*.PDF").Where(Function(item) item.EndsWith(".PDF"))
            File.Delete(fileName)
         Next fileName

         ' Subfolders are removed recursively, so nothing nested under the temp folder survives a
         ' successful run.
         Dim dirs As String() = Directory.GetDirectories(TempFolderPath)

         For Each dir As String In dirs
            Directory.Delete(dir, True)
         Next


      Catch

         Return False
      End Try

      Return True
   End Function

   ''' <summary>
   ''' Sends a GET request with a new HttpClient and blocks on Result until the response arrives.
   ''' Only a final status of 200 or 202 gives True; redirects are followed by the default handler
   ''' before the status is checked. DNS failures, refused connections and the client's default
   ''' 100-second timeout all end in the empty Catch and return False.
   ''' </summary>
   Private Shared Function IsValidUri(ByRef uri As Uri) As Boolean
      Dim result As Boolean = False

      Try
         Using client = New HttpClient()
            Dim uriResult As Uri = uri
            Dim response = client.GetAsync(uriResult).Result

            Select Case response.StatusCode
               Case HttpStatusCode.OK
                  result = True
               Case HttpStatusCode.Accepted
                  result = True
               Case Else
                  result = False
            End Select
         End Using
      Catch ex As Exception
      End Try

      Return result
   End Function

   'This function will be done different way for other OS.
   Public Function IsInternetConnected() As Boolean

      ' The https address is tried first and the http one only if that fails. Because each probe
      ' can wait for the full client timeout, a machine with no connection can block the calling
      ' thread through two timeouts.
      Dim uriHttps As Uri = New Uri(HttpsToTest)
      Dim uriHttp As Uri = New Uri(HttpToTest)

      If IsValidUri(uriHttps) Then
         Return True
      ElseIf IsValidUri(uriHttp) Then
         Return True
      Else
         Return False
      End If
   End Function

   '35437 added function to disable e-Fle for next tax season during grace period
   Public Function IsEfileSeasonEnding() As Boolean
      ' Returns True only once the current time is on or after the first season day and the
      ' whole-day gap to the last day is negative. DateTime.Parse(Now) converts the current time
      ' to text and back, which drops fractions of a second. Before the first day the result is
      ' False.
      Dim bRes As Boolean = False
      Dim dCurrentDate As DateTime = DateTime.Parse(Now)
      Dim dFirstDay As DateTime = DateTime.Parse(FirstDayOfEFile)
      Dim dLastDay As DateTime = DateTime.Parse(LastDayOfEFile)

      If dCurrentDate >= dFirstDay Then
         ' TimeSpan.Days truncates toward zero. At 15:00 on the last day the gap is -15 hours, so
         ' Days is 0 and the result is still False. Only from midnight after the last day does
         ' Days reach -1 and the result turn True.
         Dim iDateDay = (dLastDay - dCurrentDate).Days

         If iDateDay >= 0 Then
            bRes = False
         ElseIf iDateDay < 0 Then
            bRes = True
         End If
      End If

      bRes = bRes
      Return bRes
   End Function

   ' 35437 -  to display e-file information if user logged in
   Public Sub EfileSeasonDuration()
      Dim App As String
      Dim dt As DataTable = GetDetails(QueryBuilder.GetPreparer)
      MsgBox("E-Filing season of tax year " + SoftwareTaxYear.ToString + " begins " & FirstDayOfEFileString & " and ends " &
             LastDayOfEFileString & "." & Microsoft.VisualBasic.vbCrLf & Microsoft.VisualBasic.vbCrLf &
             "You need to log in directly from the e-file site to get to your account.",
             vbInformation,
             "Reminder")
      Dim version As String = dt.Rows(0)("ProductKey").ToString()

      If Not String.IsNullOrEmpty(GetEFile1Site(version)) Then
         App = GetEFile1Site(dt.Rows(0)("ProductKey").ToString())
      Else
         App = "https://" + dt.Rows(0)("PartnerSite").ToString()
      End If

      WebApiCall.OpenSite(App)

   End Sub

   Public Function SaveDataPathLocation() As Boolean

      Dim bRes As Boolean = False
      Dim regKey As RegistryKey
      ' The key lives under HKEY_CURRENT_USER, named after SoftwareTitle, so
      ' GetApplicationSettings must have set the title first. The key is opened writable or
      ' created if absent, and DataPath is set to CurrentDbPath. Any registry error returns False.
      Dim path As String = "Software\LanraNix, Inc.\" + SoftwareTitle + "\"

      Try
         regKey = Registry.CurrentUser.OpenSubKey(path, True)
         If regKey Is Nothing Then
            regKey = Registry.CurrentUser.CreateSubKey(path)
         End If
         regKey.SetValue("DataPath", CurrentDbPath)
         regKey.Close()

         bRes = True
      Catch ex As Exception
         bRes = False
      End Try
      Return bRes
   End Function

   ''' <summary>
   ''' Clears both the registration and e-file popup flags on Preparer row 1. The result is True
   ''' only when UpdateDetails reports at least one changed row, so a missing row and a swallowed
   ''' SQL error both give False.
   ''' </summary>
   Public Function ResetReg() As Boolean
      Try

         Dim query As String = "UPDATE Preparer SET IsRegistered = 0, IsEfilePopUp = 0 WHERE PreparerEntityId = 1;"
         Dim i As Integer = UpdateDetails(query)
         If i > 0 Then
            Return True
         Else
            Return False
         End If
      Catch ex As Exception
         Return False
      End Try

   End Function

   ''' <summary>
   ''' Reads the URL key of the given section from the ini at EfileQaPath. A missing file, an absent
   ''' key (ReadValue's "No Key" default) or any error all produce an empty string, which callers
   ''' treat as "no test site".
   ''' </summary>
   Private Function GetTestWebSite(ByVal section As String) As String
      'this is to get a website link that is configured in efile.ini file
      Dim res As String = String.Empty

      Try
         'check if .ini file is existed
         If Not File.Exists(EfileQaPath) Then
            res = String.Empty
            Return res
         End If

         Dim url As String = ReadValue(section, "URL", EfileQaPath)

         If Not String.IsNullOrEmpty(url) Then
            res = url
         End If

         If url = "No Key" Then
            res = String.Empty
         End If
      Catch ex As Exception
         res = String.Empty
      End Try

      Return res
   End Function

   'slightly different ReadValue method
   Private Function ReadIniValue(ByVal iniPath As String, ByVal section As String) As String
      ' The section argument is ignored. The method returns the text after the first "=" on the
      ' first line whose key, uppercased, is "URL" in any section. Split breaks at every "=", so
      ' "URL=a=b" yields "a". Padding is not trimmed, so " URL = x" is not matched. A bare "URL"
      ' line with no "=" throws IndexOutOfRangeException.
      Dim lines = File.ReadAllLines(iniPath)
      Dim result As String = String.Empty

      For Each line In lines
         Dim item = line.Split("="c)

         If item(0).ToUpper() = "URL" Then
            result = item(1)
            Exit For
         End If
      Next

      Return result
   End Function

   ' modified matching all case
   Public Function ReadValue(ByVal section As String, ByVal key As String, ByVal iniPath As String) As String
      ' GetPrivateProfileString copies at most Capacity - 1 characters plus a terminator. With a
      ' capacity of 20, values longer than 19 characters come back cut short; the section names
      ' this class reads are shorter than that.
      Dim returnString As New System.Text.StringBuilder(20)

      GetPrivateProfileString(section, key, "No Key", returnString,
                                 returnString.Capacity, iniPath)
      Return returnString.ToString()
   End Function

   ' Build a web site address for e-file dynamically
   Public Function GetEFile1Site(ByRef productkey As String) As String
      ' Maps the ini's "E-file" URL value to a site address. Each comparison calls GetTestWebSite
      ' again, so the file can be read up to five times. Any unrecognised value gives an empty
      ' string, which EfileSeasonDuration takes as a signal to use the production partner site.
      Dim sites As String

      Try
         If GetTestWebSite("E-file") = "PROD_TEST" Then
            sites = WebProdTest
         ElseIf GetTestWebSite("E-file") = "EDQA_TEST" Then
            sites = WebEdqaTest
         ElseIf GetTestWebSite("E-file") = "EDDEV_TEST" Then
            sites = WebEddevTest
            ' This assignment changes the instance's BaseUrlQaProd for every later use, not only
            ' for this call.
            BaseUrlQaProd = BaseUrlDev
         ElseIf GetTestWebSite("E-file") = "EDQA_REALKEY" Then
            ' Looks up the QA-enabled partner site for the product key and swaps its production
            ' domain for the matching QA domain. The forms domain is checked first, and only one
            ' substitution is made.
            sites = GetEdqaSite(productkey)

            If Not String.IsNullOrEmpty(sites) Then
               If sites.Contains("forms.example") Then
                  sites = sites.Replace("forms.example", "formsqa.example")
               ElseIf sites.Contains("efile.example") Then
                  sites = sites.Replace("efile.example", "efileqa.example")
               End If
            End If

            If Not String.IsNullOrEmpty(sites) AndAlso Not sites.Contains("https") Then
               sites = "https://" + sites
            End If
         ElseIf GetTestWebSite("E-file") = "DEVQA" Then
            sites = DevQaSite
         Else
            sites = String.Empty
         End If

         sites = sites

      Catch ex As Exception
         Return String.Empty
      End Try

      Return sites
   End Function

   Private Function GetEdqaSite(ByVal key) As String
      Dim site As String = String.Empty

      Try
         ' Replace doubles each single quote, so a key containing an apostrophe stays inside the
         ' SQL string literal. Only rows flagged IsAvailableQA = 'Yes' are considered.
         Dim sqlCommand As String = "Select PartnerSite FROM SoftwareProductKey WHERE CodeNumber = '" & Replace(CStr(key), "'", "''") & "' AND IsAvailableQA = 'Yes';"
         Dim dt As DataTable = GetDetails(sqlCommand)

         If dt Is Nothing Then
            site = String.Empty
         Else
            ' When no row matches, Rows(0) throws, the empty Catch swallows it, and the empty
            ' string set at the start is returned.
            site = dt.Rows(0)("PartnerSite").ToString()
         End If
         dt.Clear()

      Catch ex As Exception
      End Try

      site = site
      Return site
   End Function

   ' Determine a web service exist - needed for check internet connection
   Public Function IsWebServiceExist() As Boolean
      Dim bRes As Boolean = False
      ' True only means the test-site ini file exists; its contents are not read.
      If System.IO.File.Exists(EfileQaPath) Then
         bRes = True
      End If

      Return bRes
   End Function

   Public Sub CheckEfileInfoExist()
      ' The file is created only when it is absent. CreateEfileInfo writes nothing unless the
      ' account exists, so a missing file is attempted again on the next call.
      If Not System.IO.File.Exists(EfileInfoPath) Then
         CreateEfileInfo(EfileInfoPath)
      End If
   End Sub

   ' save the email address to Preparer table - Project X
   Public Sub UpdatePreparerEmail(ByRef email As String)
      ' Single quotes in the email are doubled so the value stays a valid SQL literal.
      Dim query As String = "UPDATE Preparer SET PreparerEmail = '" + Replace(email, "'", "''") + "' WHERE PreparerEntityId = 1;"
      UpdateDetails(query)
   End Sub

   ' save the partner site to Preparer table - Project X - US: 12898
   Public Sub UpdatePartnerSite()
      ' The outer UPDATE has no WHERE clause, so every Preparer row is rewritten. Rows whose email
      ' is empty or NULL fail the subquery's condition, the subquery returns no row, and their
      ' PartnerWebsite becomes NULL.
      Dim query As String = "UPDATE Preparer SET PartnerWebsite = " _
                            + "(select SoftwareProductKey.PartnerSite From SoftwareProductKey " + Microsoft.VisualBasic.vbCrLf _
                            + "                  WHERE SoftwareProductKey.CodeNumber = Preparer.ProductKey AND Preparer.PreparerEmail <> '');"

      UpdateDetails(query)
   End Sub

   ' create the text file contain the login information for e-file 1
   Private Sub CreateEfileInfo(ByRef filename As String)

      ' Opens the file in append mode and writes the user name and e-file site only when
      ' isAccountCreated reads "True". Each call adds another block, but CheckEfileInfoExist only
      ' calls this while the file is absent. Errors are shown in a message box titled "E-file
      ' Account".
      Try
         Dim sqlCommand As String = "Select * FROM Preparer WHERE PreparerEntityId = 1;"
         Dim dt As DataTable = GetDetails(sqlCommand)
         Dim pre As String = dt.Rows(0)("PreparerEmail").ToString()
         Dim partnerSite As String = dt.Rows(0)("PartnerWebsite").ToString()

         If dt.Rows(0)("isAccountCreated").ToString() = "True" Then
            Using writer As StreamWriter = New StreamWriter(filename, True)
               writer.WriteLine("Your E-file Account Information")
               writer.WriteLine("")
               writer.WriteLine("User Name:   " + pre)
               writer.WriteLine("E-file site: " + partnerSite)
               writer.WriteLine("")
               writer.WriteLine("-----------------------------------------")
            End Using
         End If

         dt.Clear()

      Catch ex As Exception
         MsgBox(ex.Message, vbExclamation, "E-file Account")
      End Try
   End Sub

   ''' <summary>
   ''' Builds a summary only when both the email and the partner website are non-empty; otherwise it
   ''' returns the "not created" notice. If reading the preparer row throws, the method returns an
   ''' empty string, which is different from both of those results.
   ''' </summary>
   Public Function RetrieveEfileAccount() As String
      Dim result As String = String.Empty

      Try
         Dim sqlCommand As String = "Select * FROM Preparer WHERE PreparerEntityId = 1;"
         Dim dt As DataTable = GetDetails(sqlCommand)
         Dim pre As String = dt.Rows(0)("PreparerEmail").ToString()
         Dim partnerSite As String = dt.Rows(0)("PartnerWebsite").ToString()

         If Not String.IsNullOrEmpty(pre) AndAlso
            Not String.IsNullOrEmpty(partnerSite) Then
            result = "Your E-file Account Information: " + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf
            result += "User Name:  " + pre + Microsoft.VisualBasic.vbCrLf
            result += "E-file site:  " + partnerSite + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf
            result += "Location:  " + EfileInfoPath + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf
         Else
            If result.Trim() = String.Empty Then
               result = "You have not created an E-file account yet."
            End If
         End If

         dt.Clear()
      Catch
         ' do nothing
      End Try

      Return result
   End Function

   Public Sub CreateSqLiteTables()
   End Sub

   ''' <summary>
   ''' CreateExportPayerTable below is the matching builder for the table this checks.
   ''' </summary>
   Public Function CheckExportTable() As Boolean
      Dim bRes As Boolean = True
      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.CheckExportTable())

         ' A query that fails inside GetDetails (no export table) gives a table with no columns.
         If dt Is Nothing OrElse dt.Columns.Count = 0 Then
            bRes = False
         End If

      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   Public Sub DeleteExportPayer()

   End Sub

   ''' <summary>
   ''' The table is created first, then the export flag on business entities is reset, so the new
   ''' table starts with no entity marked as exported.
   ''' </summary>
   Public Sub CreateExportPayerTable()
      UpdateDetails(QueryBuilder.CreateExportPayer())

      ' reset all the exports to NOT TRUE 
      UpdateDetails(QueryBuilder.ResetBusinessEntityExport())
   End Sub

   Public Sub UpdateSqLiteViews()
   End Sub

   ' create new test websites for development - QA ACA version
   Public Sub UpdateTestSites()
   End Sub

   ' 29105
   Public Function CheckTableProductKeys() As Boolean
      Dim result As Boolean = True

      Try
         Dim tableLength As Integer = TotalColumns("SoftwareProductKey")

         If tableLength = 5 Then
            result = False
         End If
      Catch ex As Exception
         result = False
      End Try

      result = result
      Return result
   End Function

   ' create more columns for table 1098
   Public Function CheckTable1098() As Boolean
      ' Same pattern as the product-key check: exactly 29 columns in IrsFormData1098 gives False,
      ' and any other count, including 0 for a missing table, gives True.
      Dim bRes As Boolean = True
      Dim tableLength As Integer = 0

      Try
         tableLength = TotalColumns("IrsFormData1098")

         If tableLength = 29 Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   ' create more columns for table 1099
   Public Sub CreateTable1098()
   End Sub

   Public Function CheckTable1099B() As Boolean
      Dim bRes As Boolean = True

      Try
         ' GetDetails turns query errors into an empty table, so only a Nothing result or an
         ' exception gives False here. The same holds for the 1099-PATR, 1095-C, 1094-C, version,
         ' option-to-e-file and state-id checks below.
         Dim dt As DataTable = GetDetails(QueryBuilder.Check1099Btable())

         If dt Is Nothing Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   Public Sub CreateTable1099B()
      Try
         ' The view script runs after the table change, so the view can refer to columns the first
         ' script adds. Errors from either script are ignored.
         UpdateDetails(QueryBuilder.ModifyTable1099B())

         UpdateDetails(QueryBuilder.ModifyViewDetails1099B())
      Catch

      End Try
   End Sub

   ' Add new D2S field in table 1099G - 2021.1.1
   Public Function CheckD2SinTable1099G() As Boolean
      ' Each marker-column check in this group asks DbUtils.CheckIfColumnExists about one column
      ' of one form table. The matching Add method runs the QueryBuilder script for that table.
      Dim res As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormData1099G", "IsStateFiling1")

      Return res
   End Function

   Public Function CheckNewFieldInTable1099G() As Boolean
      Dim res As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormData1099G", "AmtFamilyLeave")

      Return res
   End Function

   Public Sub AddD2StoTable1099G()
      Try
         ' UpdateDetails already swallows SQL errors, so this Catch only sees exceptions thrown
         ' while QueryBuilder builds the script. The same applies to the other Add methods in this
         ' group.
         UpdateDetails(QueryBuilder.AddD2StoTable1099G())
      Catch
      End Try
   End Sub

   Public Sub AddNewFieldToTable1099G()
      Try
         UpdateDetails(QueryBuilder.AddNewFieldToTable1099G())
      Catch
      End Try
   End Sub

   Public Function CheckNewFieldInTable1099Misc() As Boolean
      Dim bRes As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormData1099Misc", "AmtCashTips")

      Return bRes
   End Function

   Public Sub AddNewFieldsToTable1099Misc()
      Try
         UpdateDetails(QueryBuilder.AddNewFieldsToTable1099Misc())
      Catch
      End Try
   End Sub

   Public Function CheckNewFieldInTable1099Nec() As Boolean
      Dim bRes As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormData1099Nec", "AmtCashTips")

      Return bRes
   End Function

   Public Sub AddNewFieldsToTable1099Nec()

      Try
         UpdateDetails(QueryBuilder.AddNewFieldsToTable1099Nec())
      Catch

      End Try
   End Sub

   Public Function CheckNewFieldInTable1099R() As Boolean
      Dim bRes As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormData1099R", "IsTrumpAccount")

      Return bRes
   End Function

   Public Sub AddNewFieldToTable1099R()
      Try
         UpdateDetails(QueryBuilder.AddNewFieldToTable1099R())

      Catch

      End Try
   End Sub

   Public Function CheckNewFieldInTable1099S() As Boolean
      Dim bRes As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormData1099S", "AmtCashProceeds")

      Return bRes
   End Function

   ''' <summary>
   ''' Creates the temporary 1099-S totals table, ignoring any error.
   ''' </summary>
   Public Sub CreateTemp1099StotalsTable()
      Try
         UpdateDetails(QueryBuilder.CreateTemp1099StotalsTable())
      Catch ex As Exception

      End Try
   End Sub

   Public Sub AddNewFieldToTable1099S()
      Try
         UpdateDetails(QueryBuilder.AddNewFieldToTable1099S())

      Catch

      End Try
   End Sub

   Public Function CheckTTOCinTableW2() As Boolean
      Dim bRes As Boolean = DbUtils.CheckIfColumnExists(DataConnString, "IrsFormDataW2", "TTOC1")

      Return bRes
   End Function

   Public Sub AddNewFieldsToTableW2()
      Try
         UpdateDetails(QueryBuilder.AddNewFieldsToTableW2())
      Catch
      End Try
   End Sub

   ' Add new fields - 2021.1.1
   Public Sub AddNewFieldsToTableW2C()

      Try
         ' update the database before launch
         UpdateDetails(QueryBuilder.AddNewFieldsToTableW2C())

      Catch

      End Try
   End Sub

   ' 2021.1.1, "Name" column in the Payer table will have both the names - "BusinessName" and "AnotherBusinessName" for filers for SelfCompliance
   Public Sub ArrangePayerNameIfSelfComp()
      ' Runs on every launch from UpdateDatabaseBeforeLaunch, so this script is applied again on
      ' each start.
      UpdateDetails(QueryBuilder.ArrangePayerNameIfSelfComp)
   End Sub

   Public Sub ModifyTable1099INT()
   End Sub

   Public Sub Create1099Ltctable()
   End Sub

   Public Function CheckTable1099Patr() As Boolean
      Dim bRes As Boolean = True
      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.Check1099PatrTable())

         If dt Is Nothing Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   Public Sub ModifyTable1099Patr()
   End Sub

   Public Sub ModifyView5498()

   End Sub

   Public Sub ModifyTotalsView()
   End Sub

   ' ACA: to modify table 1095C
   Public Function Check1095Table() As Boolean
      Dim bRes As Boolean = True
      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.Check1095Ctable())

         If dt Is Nothing Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   ' ACA
   Public Sub Create1095Tables()
      ' The 1095-C table is created before its view, which selects from it.
      UpdateDetails(QueryBuilder.CreateTable1095C())
      UpdateDetails(QueryBuilder.CreateView1095C())
   End Sub

   ' update to add the new state ids to the state id status table
   Public Sub UpdateTableWithStateId()
   End Sub

   ' a temp solution
   ' update to add the new state id number to Tax table
   Public Sub RetrieveTaxTableWithStateId()
      ' update the state ids to Tax table
      UpdateDetails(QueryBuilder.UpdateTaxTableWithStateId())

      'the source data is not accurate in terms of state id number
      'so we have to update manually here
      'for QA 2023.1.4 release, 2024-05-28
      DeleteBlankBusinessEntityPayer()
      ' After state ids are copied into the tax table and blank payer entities are deleted,
      ' direct-filing rows are removed for five states, null state values are reset, and the
      ' Kentucky id is updated. Only then are the per-form state ids saved.
      RemoveArizonaDirectFiling()
      RemoveConnecticutDirectFiling()
      RemoveMarylandDirectFiling()
      RemoveIdahoDirectFiling()
		RemoveMassachusettsFiling()

      ' clean the database
      ResetStateNullValues()
      ' update KY state ID to 749888-016
      UpdateKentuckyID()

      ' RemoveBlankStateId runs once before the first save and again after each form's save, so
      ' blanks produced by one form's copy are cleared before the next form is processed. Return
      ' values are ignored throughout.
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.SaveW2StateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099RStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099BStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099DivStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099GStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099IntStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099MiscStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.SaveW2GStateId, Nothing)
      DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)


      ' Runs last, so it sees the state ids written by every save above.
      CleanupStateIdTable()

   End Sub

   Public Sub Update1099NecAlignment()
      Try
         Dim sqlCommand As String = "Select * FROM FormAlignment;"
         Dim dt As DataTable = GetDetails(sqlCommand)

         ' Adds the 1099-NEC alignment only when FormAlignment holds exactly 33 rows; any other
         ' count skips it. A missing table gives an empty result with 0 rows, which also skips the
         ' insert.
         If dt.Rows.Count = 33 Then
            UpdateDetails(QueryBuilder.Create1099NecAlignment())
         End If
      Catch ex As Exception
         MsgBox(ex.Message)
      End Try
   End Sub

   Public Sub FillUpDeadLines()
      ' Fills the deadline data; UpdateDatabaseBeforeLaunch calls this on every launch.
      UpdateDetails(QueryBuilder.FillUpDeadLines())
   End Sub

   ' 1095B
   Public Function Check1094Table() As Boolean
      Dim bRes As Boolean = True
      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.Check1094Ctable())

         If dt Is Nothing Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   Public Sub Create1094Tables()
      UpdateDetails(QueryBuilder.CreateTable1094C())
   End Sub

   Public Function IsExistedVersion() As Boolean
      Dim bResult As Boolean = True

      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.IsExistedVersion())

         If dt Is Nothing Then
            bResult = False
         End If
      Catch ex As Exception
         bResult = False
      End Try

      Return bResult
   End Function

   Public Sub CreateTitleVersionInSetting()
      ' Runs the QueryBuilder script that creates the title-version setting; IsExistedVersion
      ' above is the matching check.
      UpdateDetails(QueryBuilder.CreateTitleVersionInSetting())
   End Sub

   ' check if the software version is different from the Preparer table
   Public Function IsDifferentVersion(ByRef softwareversion As String) As Boolean
      ' Compares the TitleVersion of the first row, exactly, with the given text. An empty result
      ' returns False. Any exception, including a Nothing table, returns True, so a read failure
      ' counts as a version change.
      Dim bRes As Boolean = False

      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.GetTitleVersion())

         If dt.Rows.Count > 0 Then
            If dt.Rows(0)("TitleVersion").ToString = softwareversion Then
               bRes = False
            Else
               bRes = True
            End If
         End If
      Catch ex As Exception
         bRes = True
      End Try

      Return bRes
   End Function

   ' update the software version in Preparer table
   Public Function UpdateTitleVersion(ByRef version As String) As String
      Try
         ' The version is bound as a parameter, so its text needs no quoting. Any error is ignored
         ' and Nothing is returned.
         Dim param(1) As SQLiteParameter
         param(0) = New SQLiteParameter("@TitleVersion", version)
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateTitleVersion, param)
      Catch ex As Exception

      End Try

      Return Nothing
   End Function

   ' removing blank records (recipient and filers) from the Payerbusinessentity - 2024.1.1
	Public Shared Function DeleteBlankBusinessEntityPayer() As String
		Try
			DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteBlankPayerBusinessEntity, Nothing)
		Catch ex As Exception
		End Try

		Return Nothing
	End Function
   ' removing recipients that does not match with the payer - 2024.1.1
   Public Shared Function DeleteUnMatchedRecipients() As String
      Try
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteUnMatchedRecipients, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

   'removing Arizona direct filing records - because state mandates us to remove
   Public Shared Function RemoveArizonaDirectFiling() As String
      Try
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveArizonaFiling, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

   ' removing Connecticut direct filing records - 2024.1.1
   Public Shared Function RemoveConnecticutDirectFiling() As String
      Try
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveConnecticutFiling, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

   ' removing Maryland direct file records
   Public Shared Function RemoveMarylandDirectFiling() As String
      Try
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveMarylandFiling, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

   ' removing Idaho direct file records
   Public Shared Function RemoveIdahoDirectFiling() As String
      Try
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveIdahoFiling, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

	' removing Massachusetts filing records
	Public Shared Function RemoveMassachusettsFiling() As String
		' Called from both UpdateDatabaseBeforeLaunch and RetrieveTaxTableWithStateId, so this
		' removal can run twice on one launch.
		Try
			DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveMassachusettsFiling, Nothing)
		Catch ex As Exception
		End Try

		Return Nothing
	End Function

	' clean up the database
	Public Shared Function ResetStateNullValues() As String
      Try
         ' RetrieveTaxTableWithStateId runs this after the direct-filing removals and before the
         ' per-form state-id saves.
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.ResetStateNullValues, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

   ' update KY ID No - State ID - based on requirement
   Public Shared Function UpdateKentuckyID() As String

      ' update W2 data
      Try
         ' Applies the QueryBuilder Kentucky id update, ignoring any error.
         DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateKentuckyID, Nothing)
      Catch ex As Exception
      End Try

      Return Nothing
   End Function

   ' check if the Option to efile table is created
   Public Function IsExistedOptionToEfile() As Boolean
      Dim bResult As Boolean = True

      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.IsExistedOptionToEfile())

         If dt Is Nothing Then
            bResult = False
         End If
      Catch ex As Exception
         bResult = False
      End Try

      Return bResult
   End Function

   Public Sub CreateOptionToEfilePreparer()
      ' IsExistedOptionToEfile is the matching check for the Preparer option this script creates.
      UpdateDetails(QueryBuilder.CreateOptionToEfilePreparer())

   End Sub

   ' to split the insured name into two separate parts in Excel 1099LTC form
   Public Sub SplitInsured1099Ltc()
   End Sub

   ' check if the state ids have been fixed in StateId table yet
   Public Function CheckStateIdStatus() As Boolean
      Dim bRes As Boolean = True

      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.CheckStateIdStatus())

         If dt Is Nothing Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

	''' <summary>
	''' Reads the distinct (StateCode, StateId, FilerId) triples from the StateCode table. When
	''' there are any, it runs the QueryBuilder state-id table script and inserts one record per
	''' triple with status "Fixed". An empty source skips the script entirely, and every error is
	''' swallowed.
	''' </summary>
	Public Sub CleanupStateIdTable()
		Try
			Dim dt As DataTable
			Dim getStateIdList As String = "SELECT Distinct StateCode, StateId, FilerId FROM StateCode;"

			dt = GetDetails(getStateIdList)
			If dt.Rows.Count > 0 Then
				UpdateDetails(QueryBuilder.CreateNewStateIdTable())

				Dim state, stateid, filerid As String

				For i As Integer = 0 To dt.Rows.Count - 1
					state = dt.Rows(i)("StateCode").ToString()
					stateid = dt.Rows(i)("StateId").ToString()
					' The trim happens after SQL's DISTINCT, so FilerId "12" and "12 " survive as
					' two triples and produce two records with the same trimmed id.
					filerid = dt.Rows(i)("FilerId").ToString().Trim()

					Dim param(5) As SQLiteParameter

					param(0) = New SQLiteParameter("@statecode", state)
					param(1) = New SQLiteParameter("@stateid", stateid)
					param(2) = New SQLiteParameter("@filerid", filerid)
					param(3) = New SQLiteParameter("@status", "Fixed")

					DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateNewStateIdRecords, param)

				Next
			End If
		Catch
		End Try

	End Sub
	' this is for TopDomain
	Public Function CheckTopDomainTable() As Boolean
      ' Unlike the Nothing-based checks, this one returns False when the query returns no rows. A
      ' Nothing table throws on Rows, which is caught and also gives False.
      Dim bRes As Boolean = True

      Try
         Dim dt As DataTable = GetDetails(QueryBuilder.ChecktopDomainTable())

         If dt.Rows.Count = 0 Then
            bRes = False
         End If
      Catch ex As Exception
         bRes = False
      End Try

      Return bRes
   End Function

   Public Sub CreateTopDomainList()

   End Sub

   ' to backup the database before using label feature
   Public Sub BackupDatabasePriorUpdate()
      Try
         ' Replace removes every ".db" in CurrentDb, not just the final extension.
         Dim tempDbName As String = Replace(CurrentDb, ".db", "")

         Dim backuprestore As BackupRestoreVm = New BackupRestoreVm()
         Dim sVersion As String = "v." & My.Application.Info.Version.Major & "." &
                                          My.Application.Info.Version.Minor & "." &
                                          My.Application.Info.Version.Build & "." &
                                          My.Application.Info.Version.Revision


         'check if a backup folder is existed
         If Not Directory.Exists(backuprestore.BackupPath) Then
            Directory.CreateDirectory(backuprestore.BackupPath)
         End If

         Dim backupDbPath As String = tempDbName & "_" & sVersion & "_" & DateTime.Now.ToString("MMddyyyyHHmm") & ".bak"

         ' backup db
         backuprestore.BackupDb(backuprestore.BackupPath + "\" + backupDbPath)
      Catch

      End Try
   End Sub

   Private Function TotalColumns(ByVal tableName As String) As Integer
      Dim total As Integer = 0

      Try
         Dim pragma As String = String.Format("PRAGMA table_info({0})", tableName)
         Dim tblTemp As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, pragma, Nothing).Tables(0)
         total = tblTemp.Rows.Count
         tblTemp.Dispose()

      Catch

      End Try

      Return total
   End Function

   ' check the web site name
   Public Function IsQAUpdateSite() As Boolean
      Try
         ' True only when the ini's "Update" section has URL exactly "QA_UPDATE"; a missing file
         ' or key gives False.
         If GetTestWebSite("Update") = "QA_UPDATE" Then
            Return True
         Else
            Return False
         End If
      Catch ex As Exception
         Return False
      End Try
   End Function

   ' check the web site
   Public Function IsQAPrint() As Boolean
      Try
         ' True only when the ini's "Print" section has URL exactly "QA_PRINT".
         If GetTestWebSite("Print") = "QA_PRINT" Then
            Return True
         Else
            Return False
         End If
      Catch ex As Exception
         Return False
      End Try
   End Function

   'Obtain the width of the combobox dropdowns when opened
   Public Function DropDownWidth(myCombo As ComboBox) As Integer
      ' Measures each item's display text in the combo's font and adds the vertical scrollbar
      ' width, so the longest entry is not clipped when the scrollbar shows. An empty combo gives
      ' just the scrollbar width. Example: items of 80 and 120 pixels with a 17-pixel scrollbar
      ' give 137.
      Dim maxWidth As Integer = 0, temp As Integer = 0
      For Each obj In myCombo.Items
         temp = TextRenderer.MeasureText(myCombo.GetItemText(obj), myCombo.Font).Width
         If temp > maxWidth Then
            maxWidth = temp
         End If
      Next
      Return maxWidth + SystemInformation.VerticalScrollBarWidth
   End Function
#End Region

#Region "   Nested Classes"

   Public Class PayerIdList
      Public Property ID() As Integer
   End Class

   ''' <summary>
   ''' The row shape GetData converts lkupStateOrProvince rows into, one instance per row.
   ''' </summary>
   Public Class StateOrProvinceInfo
      Public Property ID() As Integer
      Public Property CountryCode() As String
      Public Property StateOrProvinceCode() As String
      Public Property Name() As String
      Public Property IRSStateCode() As String
   End Class
#End Region
End Class
