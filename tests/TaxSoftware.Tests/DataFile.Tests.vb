Imports LanraNix.TaxSoftware.Enums

''' <summary>The version update and its backup, upkeep, and the prior year's rollover.</summary>
Public Class DataFileTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test works on its own
    ''' DataFile. Query runs SQL on it, and its Folder and FilePath are where MakePriorYearFile
    ''' points the program's globals back to after it has built last year's file.
    ''' </summary>
    Private ReadOnly _data As New DataFile()
    ''' <summary>
    ''' Collects the texts of the message boxes the program shows. Tests clear it after their setup
    ''' and end with Assert.Empty, so a dialog raised by the steps under test fails them.
    ''' </summary>
    Private ReadOnly _boxes As New MessageBoxes()
    Private Shared ReadOnly Version As String = "v" & GetType(MdiHostVm).Assembly.GetName().Version.ToString()

    ''' <summary>The start as TaxSoftware/Program.vb runs it; True when it updated the data file.</summary>
    Private Shared Function Start() As Boolean
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        ' An equal stored version ends the start here, with no backup and no update, which is why
        ' a second Start returns False.
        If Not host.IsDifferentVersion(Version) Then Return False
        ' The backup is taken before the update runs, so it still holds the old TitleVersion that
        ' the first test reads back from it.
        host.BackupDatabasePriorUpdate()
        ' Call is needed to run a method on a New expression as a statement.
        Call New DbUpdateVm().Update()
        Return True
    End Function

    ''' <summary>
    ''' Last year's data file as last year's program left it (named TaxSoftware_2025.db, its preparer titled for
    ''' 2025): two payers, each with a recipient and a state ID.
    ''' </summary>
    Private Function MakePriorYearFile() As String
        Dim folder = Path.Combine(_data.Folder, "LaserLink for 2025")
        ' Mirrors the Database/DataFile layout the program uses, placed under the prior-year
        ' folder.
        Dim built = Path.Combine(folder, "Database", "DataFile", BaseVm.CurrentDb)
        Directory.CreateDirectory(Path.GetDirectoryName(built))
        ' Copies the data file shipped next to the test binaries, so last year's file starts with
        ' the same schema as this year's.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "DataFile", BaseVm.CurrentDb), built)
        ' Points the program at the copy. Every view model created inside the Try writes there
        ' until Finally restores both globals.
        BaseVm.CurrentDbPath = built
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
        Try
            Dim host As New MdiHostVm()
            host.GetApplicationSettings()
            host.CheckRegistration()
            ' Each array holds the payer name, EIN, state code, recipient first name and recipient
            ' TIN, read below as p(0) to p(4).
            For Each p In {({"Acme Supply", "12-3456780", "TX", "Ann", "123-45-6781"}), ({"Blue Harbor", "27-1234567", "CA", "Bob", "123-45-6782"})}
                Dim payer = LaunchTests.AddPayer(host, p(0), p(1))
                Dim recipient As New RecipientVm(Nothing, payer, 0) With {.TaxId = p(4), .PersonNameFirst = p(3), .PersonNameLast = "Stone",
                    .AddressLine1 = "9 Oak Ave", .City = "Dallas", .StateOrProvince = "TX", .PostalCode = "75201", .CountryCode = "US"}
                ' Update returns the validation errors; an empty result means the recipient was
                ' saved.
                Assert.Empty(recipient.Update())
                ' Both payers get the same state ID, so after a rollover a payer's state row is
                ' told apart only by its state code.
                Assert.Empty(New StateCodeVm With {.Filerld = payer.Id, .StateCode = p(2), .StateId = "1234567"}.SaveStateCode())
            Next
            ' Sets the prior file's preparer row; the single-payer rollover expects its e-mail to
            ' be copied into this year's file.
            host.UpdateDetails("UPDATE Preparer SET SoftwareTitle = 'LaserLink for 2025', PreparerFirstName = 'Pat', PreparerEmail = 'pat@example.com';")
        Finally
            BaseVm.CurrentDbPath = _data.FilePath
            AppDomain.CurrentDomain.SetData("DataDirectory", _data.Folder)
            ' Pooled connections keep the file open, so clearing them lets File.Move rename it.
            SQLite.SQLiteConnection.ClearAllPools()
        End Try
        ' The rollover reads last year's file under this name.
        Dim prior = Path.Combine(Path.GetDirectoryName(built), "TaxSoftware_2025.db")
        File.Move(built, prior)
        ' Dialogs raised while building last year's file are not the concern of the tests.
        _boxes.Texts.Clear()
        Return prior
    End Function

    ''' <summary>The rollover window's first steps: last year's file read into the work tables; answers the payers.</summary>
    Private Shared Function Link(rollover As RolloverDataVm, prior As String) As DataTable
        Dim entities, payers, recipients, efile, stateIds, alignments As DataTable
        ' The counts come back as strings. The 4 entities are the two payers plus their two
        ' recipients, and below there are 2 of each kind.
        Assert.Equal("4", rollover.LinkPreviousBusinessEntity(prior, entities))
        Assert.Equal("2", rollover.LinkPreviousPayers(prior, payers))
        Assert.Equal("2", rollover.LinkPreviousRecipients(prior, recipients))
        ' Last year's file has no e-file account, so the e-file link reports nothing.
        Assert.Equal("", rollover.LinkPreviousEfile(prior, efile))
        rollover.LinkPreviousStateId(prior, stateIds)
        rollover.LinkPreviousFormAlignment(prior, alignments)
        ' The state ID and alignment links are not checked. ArrangeColumns runs after all six
        ' reads and before any Create call uses the work tables.
        rollover.ArrangeColumns()
        Return payers
    End Function

    <Fact>
    Public Sub StartUpdatesAnOlderDataFileOnceAfterABackup()
        ' Makes the data file look older: an earlier TitleVersion, a missing view and an empty
        ' deadline table, each of which the update must restore.
        _data.Query("INSERT INTO Setting (SoftwareId, TitleVersion) VALUES (1, 'v25.1.0.1'); DROP VIEW viewForm1099NecPerRecipientPerFiler; DELETE FROM FilingDeadlines;")
        ' BackupPath is built with backslashes; replacing them gives a path that works where "/"
        ' is the directory separator.
        Dim backups = New BackupRestoreVm().BackupPath.Replace("\", "/")
        ' Files already in the backup folder are noted, so the one this start adds is found by
        ' Except.
        Dim before = If(Directory.Exists(backups), Directory.GetFiles(backups), {})

        Assert.True(Start())
        Dim backup = Directory.GetFiles(backups).Except(before).Single()
        Try
            Assert.Matches("TaxSoftware_2026_" & Text.RegularExpressions.Regex.Escape(Version.Insert(1, ".")) & "_\d{12}\.bak$", backup)
            Using conn As New SQLite.SQLiteConnection("Data Source=" & backup)
                conn.Open()
                Assert.Equal("v25.1.0.1", New SQLite.SQLiteCommand("SELECT TitleVersion FROM Setting", conn).ExecuteScalar())
            End Using
        Finally
            ' Releases the pooled connection on the backup so that it can be deleted.
            SQLite.SQLiteConnection.ClearAllPools()
            File.Delete(backup)
        End Try
        ' Querying the view succeeds only if the update recreated it.
        Assert.Equal(0, _data.Query("SELECT * FROM viewForm1099NecPerRecipientPerFiler").Rows.Count)
        ' The update refilled the emptied deadline table with 60 rows.
        Assert.Equal(60L, _data.Query("SELECT COUNT(*) FROM FilingDeadlines").Rows(0)(0))
        Assert.Equal(Version, _data.Query("SELECT TitleVersion FROM Setting").Rows(0)(0))

        ' The stamped version now equals Version, so nothing more is backed up or run, and no
        ' dialog appears.
        Assert.False(Start())
        Assert.Empty(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub UpdateScriptRunsOnTheDataFileAndIsArchived()
        ' The folder path must already end with a separator, since the two parts are joined
        ' without one.
        Dim script = ConstantString.UpdateScriptFilePath & ConstantString.UpdateScriptFileName
        File.WriteAllText(script, "INSERT INTO FormAlignment (AlignmentMeasure) VALUES ('1099-NEC;1 Line;2 Column;0 Line');")
        Dim progress As New List(Of Integer)
        Dim updater As New Forms.Popups.DbUpdateVm()
        ' Records each progress value; the update must end at 100.
        AddHandler updater.ValueChanged, Sub(sender, e) progress.Add(e.Value)
        Try
            updater.Update()
            Assert.Equal(100, progress.Last())
            Assert.Equal(1, _data.Query("SELECT * FROM FormAlignment WHERE AlignmentMeasure LIKE '1099-NEC;1 Line%'").Rows.Count)
            Assert.False(File.Exists(script))
            ' The script was archived under a name with a fourteen-digit stamp, and Single proves
            ' it is the only file left in the folder.
            Assert.Matches("UpdateScript_\d{14}\.sql$", Directory.GetFiles(ConstantString.UpdateScriptFilePath).Single())
        Finally
            ' Removes the archive so that a later test starts with an empty script folder.
            For Each archived In Directory.GetFiles(ConstantString.UpdateScriptFilePath)
                File.Delete(archived)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub PriorYearRollsOverOnePayer()
        Dim prior = MakePriorYearFile()
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        host.CheckRegistration()
        ' This payer's EIN is in this year's file before the rollover, so PayerExist must report
        ' this payer and not the other one.
        LaunchTests.AddPayer(host, "Blue Harbor", "27-1234567")
        Dim rollover As New RolloverDataVm()
        Assert.Equal("NoAction", rollover.CheckLastYearDataImport())   ' no 2025 install where the program looks

        Dim payers = Link(rollover, prior)
        ' For each EIN, takes the payer row whose TaxIdAndName starts with it (a DataTable.Select
        ' LIKE prefix). The first id belongs to the payer that is not yet in this year's file.
        Dim companyIds = {"12-3456780", "27-1234567"}.Select(Function(ein) payers.Select("TaxIdAndName LIKE '" & ein & "*'").Single()("CompanyId").ToString()).ToArray()
        Assert.True(rollover.PayerExist(companyIds(1)))   ' already in this year's file
        Assert.False(rollover.PayerExist(companyIds(0)))
        Dim acme = companyIds(0)
        ' Creates only that payer, then its one recipient, the e-file account and the Setting row,
        ' in the order the rollover window calls them.
        rollover.CreateBusinessEntitySinglePayer(acme)
        Dim recipients As DataTable = Nothing
        Assert.Equal("1", rollover.ListOfRecipientsPerPayer(acme, recipients))
        rollover.CreateBusinessEntityRecipientsOfOnePayer(acme)
        rollover.CreateEfileAccountforPreparer()
        rollover.UpdatePriorYearImportWhenExit(prior, "Yes")

        ' The two filers are the payer added here and the one imported.
        Assert.Equal(2, host.GetFilers())
        Dim imported = host.Filers.Single(Function(f) f.EntityName1 = "Acme Supply")
        Assert.Equal({"12-3456780", "1 Main St", "TX"}, {imported.TaxId, imported.EntityAddress.AddressLine1, imported.EntityAddress.StateOrProvince})
        Assert.Equal({"Ann"}, _data.Query("SELECT b.PersNameFirst FROM Recipient r JOIN BusinessEntity b ON b.Id = r.RecipientEntityId WHERE r.FilerId = " & imported.Id).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Equal({"TX", "1234567"}, _data.Query("SELECT StateCode, StateId FROM StateCode WHERE FilerId = " & imported.Id).Rows(0).ItemArray)
        Assert.Equal("pat@example.com", _data.Query("SELECT PreparerEmail FROM Preparer").Rows(0)(0))
        ' The status and the path of last year's file are stored, and CheckLastYearDataImport then
        ' still answers NoAction.
        Assert.Equal({"Imported", prior}, _data.Query("SELECT Status, PriorVersion_DirectoryName FROM Setting").Rows(0).ItemArray)
        Assert.Equal("NoAction", rollover.CheckLastYearDataImport())
        ' The work table is emptied when the rollover ends.
        Assert.Equal(0L, _data.Query("SELECT COUNT(*) FROM TempFiler").Rows(0)(0))
        Assert.Empty(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub PriorYearPayersRolledOverOneAtATimeEachKeepTheirStateId()
        Dim prior = MakePriorYearFile()
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        host.CheckRegistration()
        Dim rollover As New RolloverDataVm()
        Dim payers = Link(rollover, prior)
        ' ToArray takes the ids before the loop, so creating payers cannot change the sequence
        ' being walked.
        For Each id In payers.Rows.Cast(Of DataRow).Select(Function(r) r("CompanyId").ToString()).ToArray()
            rollover.CreateBusinessEntitySinglePayer(id)
        Next

        ' Both payers, created one call at a time, end with their own state code.
        Assert.Equal({"CA", "TX"}, _data.Query("SELECT s.StateCode FROM StateCode s JOIN Filer f ON f.Id = s.FilerId ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Empty(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub PriorYearRollsOverAllPayers()
        Dim prior = MakePriorYearFile()
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        host.CheckRegistration()
        Dim rollover As New RolloverDataVm()
        ' Its answer is ignored here; it runs first, as the window does.
        rollover.CheckLastYearDataImport()
        ' No payer table exists before the rollover creates one.
        Assert.False(rollover.PayerTableExist())

        Link(rollover, prior)
        rollover.CreateBusinessEntityAllPayers()
        rollover.CreateBusinessEntityAllRecipients()
        rollover.UpdatePriorYearImportWhenExit(prior, "Yes")

        Assert.True(rollover.PayerTableExist())
        Assert.Equal(2, host.GetFilers())
        ' Each payer's name is shown after the location "01 | ".
        Assert.Equal({"01 | Acme Supply", "01 | Blue Harbor"}, host.Filers.Select(Function(f) f.LocationAndName).ToArray())
        ' Only recipients joined to a filer count, so each payer brought its one recipient.
        Assert.Equal(2L, _data.Query("SELECT COUNT(*) FROM Recipient r JOIN Filer f ON f.Id = r.FilerId").Rows(0)(0))
        Assert.Equal({"CA", "TX"}, _data.Query("SELECT s.StateCode FROM StateCode s JOIN Filer f ON f.Id = s.FilerId ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Equal("Imported", _data.Query("SELECT Status FROM Setting").Rows(0)(0))
        Assert.Empty(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub IsSqliteDbTellsADataFileFromOtherFiles()
        Dim rollover As New RolloverDataVm()
        ' A text file is given a data-file name, to show that the check reads the file's content
        ' rather than its name.
        Dim text = Path.Combine(_data.Folder, "TaxSoftware_2025.db")
        File.WriteAllText(text, "Company,Person")
        Assert.True(rollover.IsSqliteDb(_data.FilePath))
        Assert.False(rollover.IsSqliteDb(text))
        ' A missing file gives False, not an exception.
        Assert.False(rollover.IsSqliteDb(Path.Combine(_data.Folder, "missing.db")))
    End Sub

    <Fact>
    Public Sub CleanUpTempFolderEmptiesTempButKeepsTheRegistrationMarker()
        Dim saved = BaseVm.TempFolderPath
        ' Needs a trailing separator, because names are joined to the path by concatenation below.
        BaseVm.TempFolderPath = Path.Combine(_data.Folder, "Temp") & Path.DirectorySeparatorChar
        Try
            Directory.CreateDirectory(Path.Combine(BaseVm.TempFolderPath, "Preview"))
            ' Includes a file inside a subfolder, to check that subfolders are removed too.
            For Each name In {"Import.xlsx", "Print.tmp", "EfileTest.db", "Copy B.PDF", "Preview/1099-NEC.pdf", "Registration.txt"}
                File.WriteAllText(BaseVm.TempFolderPath & name, "x")
            Next
            Assert.True(New MdiHostVm().CleanUpTempFolder())
            ' GetFileSystemEntries lists folders as well, so this proves the Preview folder is
            ' gone and only the marker is left.
            Assert.Equal({"Registration.txt"}, Directory.GetFileSystemEntries(BaseVm.TempFolderPath).Select(Function(f) Path.GetFileName(f)))
        Finally
            ' Restores the global for other tests even when an assertion fails.
            BaseVm.TempFolderPath = saved
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
