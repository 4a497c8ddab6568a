''' <summary>
''' The program's start: what the desktop shell does when it launches, through the view models,
''' with the results printed instead of shown.
''' </summary>
Module Program

    ''' <summary>
    ''' GetApplicationSettings runs before BaseVm.SoftwareTitle is printed, and the version check
    ''' runs before registration and data loading.
    ''' </summary>
    Sub Main()
        Dim host As New MdiHostVm()

        Dim edition As String = host.GetApplicationSettings()
        Console.WriteLine("Edition: " & edition)
        Console.WriteLine("Title: " & BaseVm.SoftwareTitle)

        Dim version As Version = GetType(MdiHostVm).Assembly.GetName().Version
        Dim currentVersion As String = "v" & version.Major & "." & version.Minor & "." & version.Build & "." & version.Revision
        If host.IsDifferentVersion(currentVersion) Then
            ' The backup is taken before DbUpdateVm changes the data file, so a copy from before
            ' the update exists.
            host.BackupDatabasePriorUpdate()
            Dim updater As New DbUpdateVm()
            updater.Update()
            Console.WriteLine("Data file updated to " & currentVersion)
        End If

        Console.WriteLine("Registered: " & host.CheckRegistration())

        ' GetData fills the country and state lists counted below. GetFilers must run before
        ' Filers is read.
        host.GetData()
        Console.WriteLine("Countries: " & host.ListOfCountries.Count)
        Console.WriteLine("States and provinces: " & host.ListOfStatesOrProvinces.Count)

        host.GetFilers()
        Console.WriteLine("Payers: " & host.Filers.Count)
        For Each payer As FilerVm In host.Filers
            Console.WriteLine("Payer: " & payer.LocationAndName)
        Next
    End Sub

End Module
