''' <summary>The program's launch reads the look-up lists and the payers from the data file.</summary>
Public Class LaunchTests
    Implements IDisposable

    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()

    ''' <summary>
    ''' Shared so that the other test classes add their payers the same way.
    ''' </summary>
    Public Shared Function AddPayer(host As MdiHostVm, name As String, ein As String) As FilerVm
        Dim payer As New FilerVm(host, 0)
        payer.EntityName1 = name
        payer.TaxId = ein
        payer.OfficeLocationCode = "01"
        payer.ContactPerson = "Pat Lee"
        ' Only this bracketed phone format passes validation; the PayersTests reject
        ' "555-123-4567".
        payer.Phone.Number = "(555) 123-4567"
        payer.EntityAddress = New AddressInfo With {.AddressLine1 = "1 Main St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78701", .CountryCode = "US"}
        ' Update returns its validation errors, so an empty result means the payer was saved.
        Assert.Empty(payer.Update())
        Return payer
    End Function

    <Fact>
    Public Sub LaunchReadsListsAndPayers()
        ' The payers are saved through a separate host, so the second host can only learn of them
        ' by reading the data file.
        Dim setup As New MdiHostVm()
        AddPayer(setup, "Acme Supply", "12-3456780")
        AddPayer(setup, "Blue Harbor", "27-1234567")

        Dim host As New MdiHostVm()
        Assert.Equal("lslink", host.GetApplicationSettings())
        host.GetData()
        Assert.Contains(host.ListOfCountries, Function(c) c.Code = "US")
        Assert.Contains(host.ListOfStatesOrProvinces, Function(s) s.StateOrProvinceCode = "TX")
        ' GetFilers returns the number of payers it read.
        Assert.Equal(2, host.GetFilers())
        ' Each payer is listed as its office location code, " | " and its name.
        Assert.Equal({"01 | Acme Supply", "01 | Blue Harbor"}, host.Filers.Select(Function(f) f.LocationAndName).ToArray())

        ' A look-up row that cannot be read is reported, not listed as an empty entry.
        _data.Query("UPDATE lkupCountry SET Name = NULL WHERE Code = 'US'")
        ' ThrowsAny also accepts types derived from ArgumentException.
        Assert.ThrowsAny(Of ArgumentException)(Sub() host.GetData())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
