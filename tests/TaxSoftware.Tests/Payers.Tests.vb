Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>Payers, recipients, the payer and recipient lists and the payer's state ID numbers.</summary>
Public Class PayersTests
    Implements IDisposable

    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()

    ''' <summary>The host as the program's start leaves it: its settings (the edition's title) read.</summary>
    Private Shared Function NewHost() As MdiHostVm
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        Return host
    End Function

    Private Shared Function NewRecipient(payer As FilerVm, first As String, last As String, ssn As String) As RecipientVm
        ' No host is given, because this recipient is only built to be saved.
        Dim recipient As New RecipientVm(Nothing, payer, 0)
        recipient.TaxId = ssn
        recipient.PersonNameFirst = first
        recipient.PersonNameLast = last
        recipient.AddressLine1 = "9 Oak Ave"
        recipient.City = "Dallas"
        recipient.StateOrProvince = "TX"
        recipient.PostalCode = "75201"
        recipient.CountryCode = "US"
        Return recipient
    End Function

    Private Function AddRecipient(host As MdiHostVm, payer As FilerVm, first As String, last As String, ssn As String) As RecipientVm
        Assert.Empty(NewRecipient(payer, first, last, ssn).Update())
        ' The last name is pasted into the SQL, so each test gives its recipients distinct last
        ' names.
        Dim recipientId = CInt(_data.Query("SELECT r.Id FROM Recipient r JOIN BusinessEntity b ON b.Id = r.RecipientEntityId WHERE b.PersNameLast = '" & last & "'").Rows(0)(0))
        ' A view model rebuilt from the stored Id, with the host, loads the recipient as saved.
        Return New RecipientVm(host, payer, recipientId)
    End Function

    Private Function AddNec(recipient As RecipientVm, amount As String, Optional stateCode As String = Nothing) As IrsForm1099NecVm
        Dim form As New IrsForm1099NecVm(recipient) With {.CurrFilerId = recipient.ParentFilerVm.Id, .RecipientId = recipient.Id, .NonEmployeeCompensation = amount, .StateCode1 = stateCode}
        Assert.Empty(form.UpdateTaxData())
        Return form
    End Function

    <Fact>
    Public Sub PayerIsAddedEditedAndReadBack()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")

        Dim stored = _data.Query("SELECT b.TaxId FROM Filer f JOIN BusinessEntity b ON b.Id = f.FilerEntityId").Rows(0)(0).ToString()
        ' The EIN must not be stored as typed, and DataEncryption.Decrypt must give it back.
        Assert.NotEqual("12-3456780", stored)
        Assert.Equal("12-3456780", DataEncryption.Decrypt(stored))

        Assert.Equal(1, host.GetFilers())
        ' Single also checks that exactly one payer was read.
        Dim listed = host.Filers.Single()
        Assert.Equal({"Acme Supply", "12-3456780", "1 Main St", "Austin", "TX", "78701", "(555) 123-4567"},
                     {listed.EntityName1, listed.TaxId, listed.EntityAddress.AddressLine1, listed.EntityAddress.City, listed.EntityAddress.StateOrProvince, listed.EntityAddress.PostalCode, listed.Phone.Number})

        listed.EntityName1 = "Acme Supply West"
        listed.EntityAddress.City = "El Paso"
        Assert.Empty(listed.Update())
        ' A FilerVm built from an existing Id reads the payer from the data file, and GetPayerData
        ' below is a second way to read it.
        Dim reread As New FilerVm(host, payer.Id)
        Assert.Equal({"Acme Supply West", "El Paso", "12-3456780"}, {reread.EntityName1, reread.EntityAddress.City, reread.TaxId})
        Dim viaProcedure = reread.GetPayerData(payer.Id)
        Assert.Equal({"Acme Supply West", "El Paso", "12-3456780"}, {viaProcedure.EntityName1, viaProcedure.EntityAddress.City, viaProcedure.TaxId})
    End Sub

    <Fact>
    Public Sub PayerIsValidReportsBadZipEinAndPhone()
        Dim payer = LaunchTests.AddPayer(NewHost(), "Acme Supply", "12-3456780")
        payer.EntityAddress.PostalCode = "7870"
        payer.TaxId = "00-3456780"
        payer.Phone.Number = "555-123-4567"
        ' The ZIP has four digits, the EIN starts with "00" and the phone has no brackets. The
        ' messages are expected in EIN, ZIP, phone order.
        Assert.Equal({"The Employer Id (EIN) is not valid.", "Payer's ZIP code is not valid.", "Payer's phone is not valid."}, payer.IsValid().Values.ToArray())

        payer.TaxId = "12-3456780"
        payer.Phone.Number = "(555) 123-4567"
        payer.EntityAddress.CountryCode = "CA"
        payer.EntityAddress.PostalCode = "K1A 0B1"
        ' With country "CA" the postal code is checked in the Canadian form, so "K1A 0B1" passes.
        Assert.Empty(payer.IsValid())
        payer.EntityAddress.PostalCode = "D1A 0B1"
        Assert.Equal("Payer's Postal code is not valid.", payer.IsValid()("Validation_PostalCode"))
    End Sub

    <Fact>
    Public Sub PayerValidatorChecksTheScreensFieldsEmailAndStateIds()
        Dim payer = LaunchTests.AddPayer(NewHost(), "Acme Supply", "12-3456780")
        payer.EntityAddress.City = ""
        Assert.Equal({"Payer's city is required."}, New FilerAndRecipientValidator().PayerValid(payer).Values.ToArray())
        Assert.Empty(New FilerAndRecipientValidator().EmailValid("pat@acme.com"))
        Assert.Equal("The email is not valid.", New FilerAndRecipientValidator().EmailValid("pat@acme")("Validation_Email"))
        Dim validator As New FilerAndRecipientValidator()
        Assert.True(validator.KentuckyID("000123456"))
        ' The test expects "000123456" to pass this check and "123456789" to fail.
        Assert.False(validator.KentuckyID("123456789"))
    End Sub

    <Fact>
    Public Sub EinPrefixMustBeInTheDataFile()
        Dim payer = LaunchTests.AddPayer(NewHost(), "Acme Supply", "12-3456780")
        ' EIN prefixes are checked against lkupEinValidPrefixes, so removing '12' turns this
        ' payer's EIN invalid.
        _data.Query("DELETE FROM lkupEinValidPrefixes WHERE EinPrefix = '12'")
        Assert.Equal("The Employer Id (EIN) is not valid.", payer.IsValid()("Validation_TaxId"))
    End Sub

    <Fact>
    Public Sub PayerDeleteRemovesItsRecipientsAndForms()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        Dim other = LaunchTests.AddPayer(host, "Blue Harbor", "27-1234567")
        AddNec(AddRecipient(host, payer, "Ann", "Lee", "401-22-3333"), "100.00")
        AddNec(AddRecipient(host, other, "Bob", "Ray", "402-22-3333"), "200.00")

        ' The second payer and its recipient's form are there to show that the delete reaches no
        ' further than this payer.
        payer.Delete()

        Assert.DoesNotContain(payer, host.Filers)
        Assert.Equal(0L, _data.Query("SELECT COUNT(*) FROM Filer WHERE Id = " & payer.Id).Rows(0)(0))
        Assert.Equal(0L, _data.Query("SELECT COUNT(*) FROM Recipient WHERE FilerId = " & payer.Id).Rows(0)(0))
        ' Only the other payer's form amount remains.
        Assert.Equal({"200"}, _data.Query("SELECT AmtNonECompensation FROM IrsFormData1099Nec").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToArray())
        Assert.Equal(1, host.GetFilers())
    End Sub

    <Fact>
    Public Sub UpdateTaxFormsLinksTheFormRowsToTheirPayer()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        Dim recipient = AddRecipient(host, payer, "Ann", "Lee", "401-22-3333")
        Assert.Empty(New IrsForm1099DivVm(recipient) With {.CurrFilerId = payer.Id, .RecipientId = recipient.Id, .TotalDividends = "50.00"}.UpdateTaxData())
        ' Clearing the link first means only UpdateTaxForms can set it again.
        _data.Query("UPDATE IrsFormData1099Div SET RecipientIrsFormDataId = NULL")

        payer.UpdateTaxForms(payer.Id)

        Dim row = _data.Query("SELECT RecipientIrsFormDataId, TaxYear FROM IrsFormData1099Div").Rows(0)
        ' The form row is linked to the payer's Id and stamped with BaseVm.SoftwareTaxYear.
        Assert.Equal({payer.Id, BaseVm.SoftwareTaxYear}, {CInt(row(0)), CInt(row(1))})
    End Sub

    <Fact>
    Public Sub RecipientIsAddedEditedAndDeletedWithItsForms()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        Dim recipient = AddRecipient(host, payer, "Ann", "Lee", "401-22-3333")
        Assert.Equal({"401-22-3333", "Ann", "9 Oak Ave", "Dallas"}, {recipient.TaxId, recipient.PersonNameFirst, recipient.EntityAddress.AddressLine1, recipient.City})
        ' The view model holds the SSN as typed, but the stored value must differ from it.
        Assert.NotEqual("401-22-3333", _data.Query("SELECT TaxId FROM BusinessEntity WHERE PersNameLast = 'Lee'").Rows(0)(0))

        recipient.City = "Houston"
        Assert.Empty(recipient.Update())
        ' GetData reloads the payer's Recipients list from the data file.
        payer.GetData(payer.Id)
        Assert.Equal("Houston", payer.Recipients.Single().City)

        AddNec(recipient, "100.00")
        ' Delete returns an empty string on success. It must also remove the recipient's forms and
        ' its BusinessEntity row.
        Assert.Equal(String.Empty, payer.Recipients.Single().Delete())
        Assert.Empty(payer.Recipients)
        Assert.Equal(0L, _data.Query("SELECT COUNT(*) FROM IrsFormData1099Nec").Rows(0)(0))
        Assert.Equal(0L, _data.Query("SELECT COUNT(*) FROM BusinessEntity WHERE PersNameLast = 'Lee'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RecipientWithTheSameTinAndNameIsADuplicate()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        Dim saved = AddRecipient(host, payer, "Ann", "Lee", "401-22-3333")
        Const dupe As String = "The TIN and the Name are currently in use. Please try another."

        Assert.Equal(dupe, NewRecipient(payer, "Ann", "Lee", "401-22-3333").Update()("DupeRecord"))
        ' With 0 the look-up finds the saved recipient, and with its own BusinessEntityId it
        ' excludes that recipient and finds none.
        Assert.Equal(saved.Id, CInt(saved.GetRecipientByTaxId("401-22-3333", 0).Rows(0)("RecipientId")))
        Assert.Equal(0, saved.GetRecipientByTaxId("401-22-3333", saved.BusinessEntityId).Rows.Count)
        saved.checkSave = "save"
        saved.TaxId = "401-22-3333"
        ' With checkSave "save", saving the same TIN again is reported as a duplicate, while
        ' "return" below lets it through.
        Assert.Equal(dupe, saved.Update()("DupeRecord"))
        saved.checkSave = "return"
        saved.TaxId = "401-22-3333"
        Assert.Empty(saved.Update())
        ' The same name with another TIN is not a duplicate, which makes two recipients.
        Assert.Empty(NewRecipient(payer, "Ann", "Lee", "401-22-4444").Update())
        Assert.Equal(2L, _data.Query("SELECT COUNT(*) FROM Recipient").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RecipientTurnedAwayAsADuplicateKeepsItsTinInPlainText()
        Dim payer = LaunchTests.AddPayer(NewHost(), "Acme Supply", "12-3456780")
        Assert.Empty(NewRecipient(payer, "Ann", "Lee", "401-22-3333").Update())
        Dim dupe = NewRecipient(payer, "Ann", "Lee", "401-22-3333")
        Assert.NotEmpty(dupe.Update())
        ' A save turned away as a duplicate must leave the view model's TIN as typed.
        Assert.Equal("401-22-3333", dupe.TaxId)
    End Sub

    <Fact>
    Public Sub RecipientIsValidReportsBadZipAndState()
        Dim payer = LaunchTests.AddPayer(NewHost(), "Acme Supply", "12-3456780")
        Dim recipient = NewRecipient(payer, "Ann", "Lee", "401-22-3333")
        recipient.PostalCode = "7520"
        recipient.StateOrProvince = "ZZ"
        Dim errors = recipient.Update()
        Assert.Contains("Recipient's Zip Code is invalid.", errors.Values)
        Assert.Contains("Recipient's State is not vaild.", errors.Values)
        ' A recipient that fails validation must not be stored.
        Assert.Equal(0L, _data.Query("SELECT COUNT(*) FROM Recipient").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub StateIdIsSavedUpdatedAndDeletedForThePayersForms()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        AddNec(AddRecipient(host, payer, "Ann", "Lee", "401-22-3333"), "100.00", "TX")
        ' The payer's Id goes into the property as it is named, Filerld.
        Dim stateId As New StateCodeVm With {.Filerld = payer.Id, .StateCode = "TX", .StateId = "1234567"}

        Assert.Empty(stateId.SaveStateCode())
        ' UpdateStateIdTaxForms copies the state ID into PayerStateCode01 of the payer's forms
        ' that have that state.
        stateId.UpdateStateIdTaxForms()
        Assert.Equal("1234567", _data.Query("SELECT PayerStateCode01 FROM IrsFormData1099Nec").Rows(0)(0))
        stateId.StateId = "7654321"
        Assert.Empty(stateId.UpdateStateCode())
        stateId.UpdateStateIdTaxForms()
        Assert.Equal("7654321", _data.Query("SELECT PayerStateCode01 FROM IrsFormData1099Nec").Rows(0)(0))
        Dim row = stateId.GetStateTaxData().Rows(0)
        Assert.Equal({"TX", "Texas", "7654321"}, {row("StateCode"), row("StateName"), row("StateId")})
        ' The look-up finds "tx" although the state was saved as "TX".
        Assert.Equal(1, stateId.GetStateByStateCode("tx", payer.Id).Rows.Count)

        ' SId must be taken from the stored row before Delete.
        stateId.SId = CInt(row("SId"))
        stateId.Delete()
        Assert.Equal(0, stateId.GetStateCode().Rows.Count)
        ' Only messages containing "State ID" are compared, which leaves out the form-save
        ' message.
        Assert.Equal({"TX State ID saved.", "TX State ID updated.", "State ID deleted."}, _boxes.Texts.Where(Function(t) t.Contains("State ID")).ToArray())
    End Sub

    <Fact>
    Public Sub DataListShowsRecipientsWithAndWithoutAForm()
        Dim host = NewHost()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        AddNec(AddRecipient(host, payer, "Ann", "Lee", "401-22-3333"), "100.00")
        AddRecipient(host, payer, "Bob", "Ray", "402-22-3333")
        AddRecipient(host, payer, "Cy", "Poe", "403-22-3333")

        Dim list As New DataListVm(host, IrsFormType.NEC)
        ' The grids are placed on a form so that they get a binding context from their parent.
        ' AllowUserToAddRows is off so that no empty new row is added.
        Using without As New DataGridView With {.AllowUserToAddRows = False}, withForm As New DataGridView With {.AllowUserToAddRows = False}, form As New Form()
            form.Controls.AddRange({without, withForm})
            list.PopulateNotFillRecipients(payer.Id, without)
            list.PopulateFilledRecipients(payer.Id, withForm, 0)
            Dim count1 As New Label(), count2 As New Label()
            list.SetRecordCount(without, count1, withForm, count2)
            ' The counts use the singular for one recipient.
            Assert.Equal({"2 recipients", "1 recipient"}, {count1.Text, count2.Text})
            ' The two recipients without a 1099-NEC are listed with the later-added one first.
            Assert.Equal({"403-22-3333", "402-22-3333"}, CType(without.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r("RecipientTIN").ToString()).ToArray())
            Assert.Equal("Lee", CType(withForm.DataSource, DataTable).Rows(0)("RecipientLastName"))
            Call New DataListVm(host, IrsFormType.Employee1095C).PopulateACANotFillRecipients(payer.Id, without)
            ' For the 1095-C list all three recipients count as without a form, the one with a
            ' 1099-NEC as well.
            Assert.Equal(3, CType(without.DataSource, DataTable).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MasterPayersListFollowsTheDataFile()
        Dim host = NewHost()
        Dim payers As New MasterPayersVm(host)
        ' The payer is added through a separate host after the list view model exists, so GetData
        ' must read it from the data file.
        LaunchTests.AddPayer(NewHost(), "Acme Supply", "12-3456780")
        payers.GetData()
        Assert.Equal("01 | Acme Supply", payers.Filers.Single().LocationAndName)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
