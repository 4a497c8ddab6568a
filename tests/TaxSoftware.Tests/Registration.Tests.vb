Imports System.Windows.Forms

''' <summary>Registration stays in force; about box, deadlines, tutorial flag and the look-up lists.</summary>
Public Class RegistrationTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new instance of the class, so each one works on its own copy of the data
    ''' file, and the program's path points at that copy.
    ''' </summary>
    Private ReadOnly _data As New DataFile()
    ''' <summary>
    ''' Answers any modal box the code opens so that a test never waits on one, and records the
    ''' texts of those boxes.
    ''' </summary>
    Private ReadOnly _boxes As New MessageBoxes()

    <Fact>
    Public Sub RegistrationAnswersAsTheCodeDecides()
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        Assert.Equal("True", host.CheckRegistration())   ' a new preparer row is created
        Assert.Equal("False", host.CheckRegistration())  ' the new preparer is not registered

        Directory.CreateDirectory(Path.GetDirectoryName(host.RegisterFile))
        ' The check must refuse an empty register file. The assertions after it expect "False" and
        ' expect the file to be gone, so the check deletes a file it refuses.
        File.WriteAllText(host.RegisterFile, "")
        Assert.Equal("False", host.CheckRegistration())
        Assert.False(File.Exists(host.RegisterFile))
        Assert.True(host.ResetReg())
    End Sub

    <Fact>
    Public Sub ProductKeysNotInTheKeyTableAreRefused()
        Dim host As New MdiHostVm()
        host.CheckRegistration()
        Dim registration As New RegistrationVm()
        ' No row of the key table holds this key. The registration view model refuses it with
        ' False, and the upgrade view model with an empty string.
        Assert.False(registration.ValidateProductKey("ABCD-1234", BaseVm.SoftwareTitle))
        Assert.Equal("", New UpgradeVersionVm().ValidateProductKey("ABCD-1234", BaseVm.SoftwareTitle))

        ' UpdateProductKey answers an empty string even for a refused key. The about box then
        ' reads the key and the partner joined by a bar.
        Assert.Equal("", registration.UpdateProductKey("ABCD-1234", "LSL", "Title", "partner.example"))
        Assert.Equal("ABCD-1234|partner.example", New AboutThisSoftwareVm(host).GetSoftwareProductKey())
        ' After CheckProductKey fails, the ProductKey of the preparer row is blank, so
        ' registration still answers "False".
        Assert.False(registration.CheckProductKey())
        Assert.Equal("", _data.Query("SELECT ProductKey FROM Preparer").Rows(0)(0).ToString())
        Assert.Equal("False", host.CheckRegistration())
    End Sub

    <Fact>
    Public Sub DeadlinesTutorialAndLookups()
        Dim host As New MdiHostVm()
        host.CheckRegistration()
        Dim grid As New DataGridView()
        ' The same grid is bound again for each edition, and every binding must carry at least one
        ' deadline row.
        For Each edition In {"lslink", "taxright", "aca"}
            Call New DeadLinesVm(host).DisplayDeadLines(edition, grid)
            Assert.NotEmpty(CType(grid.DataSource, DataTable).Rows)
        Next

        Dim tutorial As New TutorialOnScreenVm()
        ' The tutorial flag is stored as text. CheckTutorial and the host's DisplayTutorial read
        ' the same setting, so each one sees the value written just before it.
        tutorial.UpdateDisplayTutorial("False")
        Assert.False(tutorial.CheckTutorial())
        tutorial.UpdateDisplayTutorial("True")
        Assert.True(host.DisplayTutorial())

        ' These look-up lists come from the copied data file. TX and CA are known codes and ZZ is
        ' not. ON appears as a Canadian province and never as a US state.
        Assert.True(DataAccess.StateExisted("TX"))
        Assert.False(DataAccess.StateExisted("ZZ"))
        Assert.True(DataAccess.ACACountryExisted("CA"))
        Assert.False(DataAccess.ACACountryExisted("ZZ"))
        Assert.Equal("Ontario", BaseIrsFormVm.GetStateProvinceName("ON"))
        Assert.Contains(DataAccess.IRSCountryList().AsEnumerable(), Function(r) r("Code").ToString() = "CA")
        Assert.Contains(DataAccess.CanadaProvinceList().AsEnumerable(), Function(r) r(0).ToString() = "ON")
        Assert.DoesNotContain(DataAccess.USStateList().AsEnumerable(), Function(r) r(0).ToString() = "ON")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops answering boxes first, then clears the connection pools of the data file and
        ' deletes its folder.
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
