' Serves as the abstract base for view models: it inherits Base, implements IRepository and leaves
' every repository operation for subclasses to supply. Shared fields hold application-wide values
' such as the tax year and the folder and database paths, all built from the application's install
' directory when the type is first used. Instance fields are filled from their initializers at
' construction, so values derived from shared state, such as the software name and the e-file
' season message, reflect that state at the moment each instance is created.
Imports System.IO

Imports System.Data.SQLite
Imports System.Text
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public MustInherit Class BaseVm
Inherits Base
Implements IRepository
    Protected Const TimeOutSecondsToSaveData As Integer = 1
    Private _SoftwareVersion As ApplicationPermissionEnum = ApplicationPermissionEnum.MyTest
    Public Shared SoftwareTitle As String

    ''' <summary>
    ''' Copies SoftwareTitle when the instance is constructed; assigning SoftwareTitle later does
    ''' not change an existing instance's name, and an unassigned SoftwareTitle leaves this Nothing.
    ''' </summary>
    Private _SoftwareName As String = SoftwareTitle
    Public Shared BRollover As Boolean
    Public Const CurrentDb$ = "TaxSoftware_2026.db"
    Public BInitial As Boolean
    Public BExit As Boolean
    ''' <summary>
    ''' Path.Combine with a single argument returns it unchanged, so the result is the plain
    ''' concatenation of the install directory and Temp\Registration.txt.
    ''' </summary>
    Public RegisterFile As String = Path.Combine(My.Application.Info.DirectoryPath & "\Temp\Registration.txt")
    Private _IsDirty As Boolean
    Private _PayerHelpTopic As String = "Company0.htm"
    Private _RecipientHelpTopic As String = "Employee0.htm"
    Private _ExcelImportHelpTopic As String = "Import0.htm"
    Private _EfileHelpTopic As String = "Efile0.htm"
    Private _PrintHelpTopic As String = "Printing0.htm"
    Private _ReportHelpTopic As String = "Reports.htm"
    Private _BackupHelpTopic As String = "backup_Restore.htm"
    ''' <summary>
    ''' For a tax year N the text names N as the start year and N + 1 as the end year.
    ''' </summary>
    Private _EfileSeasonMessage As String = "E-Filing for " & SoftwareTaxYear.ToString & " tax forms begins November 1, " & SoftwareTaxYear.ToString & " and ends October 31, " & (SoftwareTaxYear + 1).ToString & ".  You cannot e-file " & SoftwareTaxYear.ToString & " tax forms after this date."
    ''' <summary>
    ''' One Qa id and one other id for each of Laserlink, TR and Aca; each is exposed unchanged
    ''' through the read-only property of the same name without the underscore.
    ''' </summary>
    Private _ProductIdQaLaserlink As Integer = 512
    Private _ProductIdQaTR As Integer = 513
    Private _ProductIdQaAca As Integer = 514
    Private _ProductIdLaserlink As Integer = 59
    Private _ProductIdTR As Integer = 60
    Private _ProductIdAca As Integer = 61

    ''' <summary>
    ''' Shared and writable; each instance's season message captures the value current when that
    ''' instance is built, so a later change reaches only instances created afterwards.
    ''' </summary>
    Public Shared SoftwareTaxYear As Integer = 2026
    Public Shared UserTempPath As String = Path.GetTempPath()
    Public Shared EfileSpreadsheet As String = "EfileData.xlsx"

    ''' <summary>
    ''' Define the ini file for QA Env
    ''' </summary>
    Public Shared EfileQaPath As String = My.Application.Info.DirectoryPath & "\WebService.ini"
    ''' <summary>
    ''' Base.DataConnString reads this field on every call, so reassigning it redirects all later
    ''' DataAccess queries to another database file.
    ''' </summary>
    Public Shared CurrentDbPath As String = My.Application.Info.DirectoryPath & "\Database\DataFile\TaxSoftware_2026.db"

    Public Shared UpdateFolderPath As String = My.Application.Info.DirectoryPath & "\Updates"
    ''' <summary>
    ''' EfileFolderPath, TempFolderPath and CurrentDataFilePath end with a separator so a file name
    ''' can be appended directly; UpdateFolderPath has none and needs one added.
    ''' </summary>
    Public Shared EfileFolderPath As String = Path.Combine(My.Application.Info.DirectoryPath, "EFile\")
    Public Shared CurrentDataFilePath As String = My.Application.Info.DirectoryPath & "\Database\DataFile\"
    Public Shared TempFolderPath As String = Path.Combine(My.Application.Info.DirectoryPath, "Temp\")
    Protected Sub New()
    End Sub

    Public Property SoftwareVersion As ApplicationPermissionEnum
        Get
            Return _SoftwareVersion
        End Get
        Set(value As ApplicationPermissionEnum)
            _SoftwareVersion = value
        End Set
    End Property

    Public ReadOnly Property SoftwareName As String
        Get
            Return _SoftwareName
        End Get
    End Property

    ''' <summary>
    ''' Plain flag with no side effects; nothing in this class sets or reads it, so derived classes
    ''' and callers decide when data counts as changed.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal bDirty As Boolean)
            _IsDirty = bDirty
        End Set
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the Payer
    ''' </summary>
    Public ReadOnly Property PayerHelpTopic As String
        Get
            Return _PayerHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the Recipient
    ''' </summary>
    Public ReadOnly Property RecipientHelpTopic As String
        Get
            Return _RecipientHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the Import Excel
    ''' </summary>
    Public ReadOnly Property ExcelImportHelpTopic As String
        Get
            Return _ExcelImportHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the efile
    ''' </summary>
    Public ReadOnly Property EfileHelpTopic As String
        Get
            Return _EfileHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the Print Forms
    ''' </summary>
    Public ReadOnly Property PrintHelpTopic As String
        Get
            Return _PrintHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the Reports
    ''' </summary>
    Public ReadOnly Property ReportHelpTopic As String
        Get
            Return _ReportHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the helping topic page information for the Backup
    ''' </summary>
    Public ReadOnly Property BackupHelpTopic As String
        Get
            Return _BackupHelpTopic
        End Get
    End Property

    ''' <summary>
    ''' Getting the season message
    ''' </summary>
    Public ReadOnly Property EfileSeasonMessage As String
        Get
            Return _EfileSeasonMessage
        End Get
    End Property

    Public ReadOnly Property ProductIdQaLaserlink As Integer
        Get
            Return _ProductIdQaLaserlink
        End Get
    End Property

    Public ReadOnly Property ProductIdQaTR As Integer
        Get
            Return _ProductIdQaTR
        End Get
    End Property

    Public ReadOnly Property ProductIdQaAca As Integer
        Get
            Return _ProductIdQaAca
        End Get
    End Property

    Public ReadOnly Property ProductIdLaserlink As Integer
        Get
            Return _ProductIdLaserlink
        End Get
    End Property

    Public ReadOnly Property ProductIdTR As Integer
        Get
            Return _ProductIdTR
        End Get
    End Property

    Public ReadOnly Property ProductIdAca As Integer
        Get
            Return _ProductIdAca
        End Get
    End Property

    ''' <summary>
    ''' The e-File Tax Forms available
    ''' </summary>
    Public Avail1098 As Boolean = True
    Public Avail1098T As Boolean = True
    Public Avail1099B As Boolean = True
    Public Avail1099C As Boolean = True
    Public Avail1099Div As Boolean = True
    Public Avail1099Int As Boolean = True
    Public Avail1099Misc As Boolean = True
    Public Avail1099Nec As Boolean = True
    Public Avail1099R As Boolean = True
    Public Avail1099S As Boolean = True
    Public AvailW2 As Boolean = True
    Public Avail1098E As Boolean = True
    Public Avail1099A As Boolean = True
    Public Avail1099G As Boolean = True
    Public Avail1099Patr As Boolean = True
    Public Avail5498 As Boolean = True

    Public AvailW2g As Boolean = True
    Public AvailW2c As Boolean = True
    ''' <summary>
    ''' Unlike the other availability flags, which start True, these two start False.
    ''' </summary>
    Public Avail9594B As Boolean = False
    Public Avail9594C As Boolean = False

    ''' <summary>
    ''' Win32 call that reads one key from a section of an ini-format file into lpReturnedString,
    ''' copying at most nSize characters and falling back to lpDefault when the key is absent; it
    ''' returns the count of characters copied, and Auto lets the runtime pick the ANSI or Unicode
    ''' entry point.
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "kernel32" (
        ByVal lpAppName As String, ByVal lpKeyName As String,
        ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder,
        ByVal nSize As Integer, ByVal lpFileName As String
    ) As Integer

    ''' <summary>
    ''' Spins until a Stopwatch reaches interval milliseconds, calling DoEvents on each pass so the
    ''' form keeps handling messages, which means event handlers may run before Wait returns; a zero
    ''' or negative interval returns at once.
    ''' </summary>
    Public Sub Wait(ByRef interval As Integer)
        Dim sw As New Stopwatch
        sw.Start()
        Do While sw.ElapsedMilliseconds < interval
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Every IRepository member is MustOverride, so each concrete view model must supply
    ''' validation, add, delete, update, cancel and the data reads; the single-id GetData also
    ''' answers IRepository.GetPayeeData.
    ''' </summary>
    Public MustOverride Function IsValid() As Dictionary(Of String, String) Implements IRepository.IsValid

    Public MustOverride Function CancelEdit() As String Implements IRepository.CancelEdit

    Public MustOverride Function Add() As String Implements IRepository.Add

    Public MustOverride Function Delete() As String Implements IRepository.Delete

    Public MustOverride Function GetData() As String Implements IRepository.GetData

    ''' <summary>
    ''' This overload implements IRepository.GetData and IRepository.GetPayeeData.
    ''' </summary>
    Public MustOverride Function GetData(ByVal id As Integer) As String Implements IRepository.GetData, IRepository.GetPayeeData

    Public MustOverride Function GetPayerData(ByVal id As Integer) As String Implements IRepository.GetPayerData

    Public MustOverride Function Update() As Dictionary(Of String, String) Implements IRepository.Update

End Class
