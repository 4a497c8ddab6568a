' View model for one payer (filer) record, kept in sync with both an Entity Framework context and
' stored procedures. GetData flattens the stored business entity, with its decrypted tax id, into
' this object and loads its recipients. The edited values are checked by IsValid, which trims
' fields in place. Update then copies them back into a new or existing business entity and saves.
' CancelEdit rolls back tracked Filer changes, Delete removes the filer's forms through a stored
' procedure, and the remaining helpers read payer rows into a DataTable, drive combo-box
' autocompletion and run bulk form-table updates.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Model.Validation
Imports LanraNix.Utilities
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.EfileService.Enums
Imports System.Data.Entity
Public Class FilerVm
    Inherits BaseBusinessEntityVm
    Public Property Postal As String = String.Empty
    ''' <summary>
    ''' Holds the first table returned by the GetFilerInfo procedure in RetrievePayerData;
    ''' GetPayerData reads only its first row.
    ''' </summary>
    Public DtFiler As New DataTable()
    Public Property KindOfEmployer As String = String.Empty
    Public Property KindOfPayer As String = String.Empty
    ''' <summary>
    ''' The recipients of this filer, ordered by name once GetData has filled the list; a
    ''' BindingList so list-bound controls see additions and removals.
    ''' </summary>
    Public Property Recipients As New BindingList(Of RecipientVM)()

    Public ReadOnly Property CountOfRecipients As String
        Get
            ' Returned as text rather than as a number.
            Return String.Format("{0}", Recipients.Count.ToString)
        End Get
    End Property

    Public ReadOnly Property LocationAndName As String
        Get
            ' Combines office code and first name as "code | name", for example "NY01 | Smith Co".
            ' It yields an empty string when the first name is blank, even if a location code
            ' exists.
            Return If(Not String.IsNullOrWhiteSpace(EntityName1), String.Format("{0} | {1}", OfficeLocationCode, EntityName1), String.Empty)
        End Get
    End Property

    Public ReadOnly Property FullPayerName As String
        Get
            ' The trim removes the joining space when EntityName2 is empty, so "Smith Co" plus ""
            ' becomes "Smith Co".
            Return String.Format("{0} {1}", EntityName1, EntityName2).Trim()
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The filer is loaded at once, so the object is populated only if a filer with that id exists.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM, ByVal filerId As Integer)
        MyBase.New(currentMdiHostVm)
        Me.GetData(filerId)
    End Sub

    Private Function IsValidNewEntity()
        Return True
    End Function

    ''' <summary>
    ''' A Nothing input is replaced by replacementValue before trimming, so the result is never
    ''' Nothing when the default is used.
    ''' </summary>
    Private Function ReturnTrimmedString(ByVal someValue As String, Optional ByVal replacementValue As String = "") As String
        Return If(someValue, replacementValue).Trim
    End Function

    ''' <summary>
    ''' Returns a map from validation key to user message; an empty map means every required field
    ''' passed. As a side effect it trims the edited fields in place, so the values later saved by
    ''' Update are the trimmed ones.
    ''' </summary>
    Private Function IsValidRequiredFields() As Dictionary(Of String, String)
        Dim entityName As String = "Payer"
        ' The subject word in messages switches from "Payer" to "Company" only when SoftwareName
        ' equals this exact literal.
        If SoftwareName = "2017 ACA Software by LanraNix" Then
            entityName = "Company"
        End If

        Dim result As New Dictionary(Of String, String)
        TaxId = TaxId.Trim
        EntityName1 = ReturnTrimmedString(EntityName1)
        EntityName2 = ReturnTrimmedString(EntityName2)
        OfficeLocationCode = ReturnTrimmedString(OfficeLocationCode)
        EntityAddress.AddressLine1 = ReturnTrimmedString(EntityAddress?.AddressLine1)
        EntityAddress.AddressLine2 = ReturnTrimmedString(EntityAddress?.AddressLine2)
        EntityAddress.StateOrProvince = ReturnTrimmedString(EntityAddress?.StateOrProvince)
        EntityAddress.City = ReturnTrimmedString(EntityAddress?.City)
        EntityAddress.PostalCode = ReturnTrimmedString(EntityAddress?.PostalCode)
        ContactPerson = ReturnTrimmedString(ContactPerson)
        ContactEmail = ContactEmail.Trim
        Fax = Fax.Trim
        Phone.Number = ReturnTrimmedString(Phone?.Number)

        ' An empty tax id is reported as missing; only a non-empty one is checked for format,
        ' using the SSN or EIN rules chosen by IsTaxIdSsn.
        If String.IsNullOrEmpty(TaxId) Then
            result.Add("Validation taxid required", entityName & "'s identification number (EIN) is required.")
        ElseIf Not ValidationTaxId.isValidTaxId(TaxId, IsTaxIdSsn) Then
            result.Add("Validation_TaxId", String.Format("The {0} is not valid.", If(IsTaxIdSsn, "Social Security Number", "Employer Id (EIN)")))
        End If

        If String.IsNullOrEmpty(EntityName1) Then
            result.Add("Validation payername required", entityName & "'s Name is required.")
        End If

        If String.IsNullOrEmpty(OfficeLocationCode) Then
            result.Add("Validation OfficeLocationCode required", entityName & "'s Location Code is required.")
        End If


        ' Every address check is skipped when no address object exists.
        If Not EntityAddress Is Nothing Then

            If String.IsNullOrEmpty(EntityAddress.AddressLine1) Then
                result.Add("Validation_Address", entityName & "'s Address is required.")
            ElseIf If(EntityAddress.AddressLine1, String.Empty).Length < 5 Then
                result.Add("Validation_AddressLine1", entityName & "'s Address is not valid.")
            End If
            ' The country must be a two-letter code, because the postal-code rules below compare
            ' it with "US" and "CA".
            If String.IsNullOrEmpty(EntityAddress.CountryCode) Then
                result.Add("Validation_CountryCode", entityName & "'s country is required.")
            ElseIf If(EntityAddress.CountryCode, String.Empty).Length <> 2 Then
                result.Add("Validation_CountryCode", entityName & "'s country is not valid.")
            End If
            'Additional validations for Address.
            If String.IsNullOrEmpty(EntityAddress.StateOrProvince) Then
                result.Add("Validation StateProvince", entityName & "'s state is required.")
            ElseIf If(EntityAddress.StateOrProvince, String.Empty).Length < 2 Then
                result.Add("Validation_StateOrProvince", entityName & "'s state is not valid.")
            End If
            If String.IsNullOrEmpty(EntityAddress.City) Then
                result.Add("Validation of City", entityName & "'s city is required.")
            ElseIf If(EntityAddress.City, String.Empty).Length < 2 Then
                result.Add("Validation_City", entityName & "'s city is not valid.")
            End If
            If String.IsNullOrEmpty(EntityAddress.PostalCode) Then
                result.Add("Validation of PostalCode", entityName & "'s ZIP code is required.")
            Else

                ' A US ZIP passes if any one of three shapes fits: 10 characters as "12345-6789",
                ' 5 digits "12345", or 6 characters "12345-". Only when all three nested tests
                ' fail is it reported invalid; for example "1234" fails every length test.
                If EntityAddress.CountryCode = "US" Then
                    If If(EntityAddress.PostalCode, String.Empty).Length <> 10 OrElse Not Regex.IsMatch(EntityAddress.PostalCode, "\d{5,5}-\d{4,4}") Then
                        If If(EntityAddress.PostalCode, String.Empty).Length <> 5 OrElse Not Regex.IsMatch(EntityAddress.PostalCode, "\d{5,5}") Then
                            If If(EntityAddress.PostalCode, String.Empty).Length <> 6 OrElse Not Regex.IsMatch(EntityAddress.PostalCode, "\d{5,5}-") Then
                                result.Add("Validation_PostalCode", entityName & "'s ZIP code is not valid.")
                            End If

                        End If
                    End If
                End If
                If (EntityAddress.CountryCode = "CA") Then
                    ' Canadian codes must be at most 7 characters: a permitted first letter,
                    ' digit, letter, optional spaces, then digit, letter, digit. For example "K1A
                    ' 0B1" passes, while "D1A 0B1" fails on the first letter.
                    If (If(EntityAddress.PostalCode, String.Empty).Length > 7 Or Not Regex.IsMatch(EntityAddress.PostalCode, "^[ABCEGHJKLMNPRSTVXY]{1}\d{1}[A-Z]{1} *\d{1}[A-Z]{1}\d{1}$")) Then
                        result.Add("Validation_PostalCode", entityName & "'s Postal code is not valid.")
                    End If
                End If

            End If

            ' A six-character code is stripped of its hyphen, so the accepted US form "12345-" is
            ' stored as "12345"; a six-character code without a hyphen is left unchanged.
            If EntityAddress.PostalCode.Length = 6 Then
                EntityAddress.PostalCode = EntityAddress.PostalCode.Replace("-", "")
            End If

        End If

        ' Accepts only the form "(555) 123-4567": area code in parentheses, one whitespace
        ' character, then seven digits split by a hyphen.
        Dim phoneFormat As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
        Dim phoneRegex As New Regex(phoneFormat)
        If String.IsNullOrEmpty(ContactPerson) Then
            result.Add("Validation of ContactPerson", entityName & "'s Contact Person is required.")
        ElseIf ContactPerson.Length < 2 Then
            result.Add("Validation_ContactPerson", entityName & "'s Contact Person is not valid.")
        End If

        If String.IsNullOrEmpty(Phone.Number) Then
            result.Add("Validation of Number", entityName & "'s phone is required.")
        ElseIf Not (phoneRegex.IsMatch(Phone.Number) Or Phone.Number.Length = 0) Then
            result.Add("Validation_Phone", entityName & "'s phone is not valid.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rolls back pending context changes for entities of type T. New entries are detached so they
    ''' are not inserted, deleted entries are reloaded from the database, and modified entries are
    ''' marked Unchanged so SaveChanges will not write them.
    ''' </summary>
    Private Sub UndoEdit(Of T As Class)()
        ' Rollback changes for all modified objects.
        Dim modifiedItems = (From f In _Context.ChangeTracker.Entries(Of T)() Where f.State <> EntityState.Unchanged)

        ' Rollback changes for new objects.
        For Each itm In From f In modifiedItems Where f.State = EntityState.Added
            itm.State = EntityState.Detached
        Next

        ' Rollback changes for all deleted objects
        For Each itm In From f In modifiedItems Where f.State = EntityState.Deleted
            itm.Reload()
        Next

        ' Rollback changes to any existing objects.
        For Each itm In From f In modifiedItems Where f.State = EntityState.Modified
            itm.State = EntityState.Unchanged
        Next
    End Sub

    Public Overrides Function GetIrsForms() As String
    End Function

    Public Overrides Function GetData(ByVal filerId As Integer) As String
        ' The filer row is found by id, but the object read is its BusinessEntity, which holds all
        ' of the payer fields. SingleOrDefault gives Nothing when no filer matches, and then none
        ' of this object's fields are set.
        Dim thisFiler = (From f In _Context.Filers Where f.Id = filerId Select f.BusinessEntity).SingleOrDefault
        If Not thisFiler Is Nothing Then

            ' Flatten the Filer Info into this object.
            Id = filerId
            BusinessEntityId = thisFiler.Id
            ContactPerson = thisFiler.CompContactName
            Email = thisFiler.EMail
            Fax = thisFiler.Fax
            ContactEmail = thisFiler.CompContactEmail
            EntityName1 = thisFiler.EntityName1
            EntityName2 = thisFiler.EntityName2
            IsTaxIdSsn = thisFiler.IsTaxIdSSN.Value
            ' The tax id is stored encrypted and is decrypted here; Update encrypts it again
            ' before saving.
            TaxId = DataEncryption.Decrypt(thisFiler.TaxId)
            CountryCode = thisFiler.AddressCountryCode
            KindOfEmployer = thisFiler.CompKindOfEmployer
            KindOfPayer = thisFiler.CompKindOfPayer
            OfficeLocationCode = thisFiler.CompOfficeCode
            EntityAddress = New AddressInfo(thisFiler)
            Phone = New PhoneNumberVM With {.Number = thisFiler.Phone}

            ' Get the IDs for all recipients for this Filer and add them to the list.
            Dim recipientIds = (From r In _Context.Recipients
                                Where r.FilerId = filerId
                                Select r.Id).ToList
            Recipients.Clear()
            For Each recipId In recipientIds
                Recipients.Add(New RecipientVM(CurrMdiHostVm, Me, recipId))
            Next

            ' At long last, sort the recipients by name.
            Dim sortedRecipients = Recipients.OrderBy(Function(r) r.CompanyNameOrLastFirstMiddle).ToList
            ' The list is cleared and refilled rather than replaced, so the same BindingList
            ' instance stays bound to any controls that display it.
            Recipients.Clear()
            For Each recip In sortedRecipients
                Recipients.Add(recip)
            Next

            Return True
        End If
    End Function

    ''' <summary>
    ''' Required-field errors are returned first and alone; the new-entity check runs only when they
    ''' all pass and the record has not been saved yet (Id is 0).
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        ' Validate the Filer information.
        Dim resultList = IsValidRequiredFields()
        If resultList.Count > 0 Then
            Return resultList
        End If

        If Id = 0 AndAlso Not IsValidNewEntity() Then
            resultList.Add("ValidNewFiler", "This payer exists already with the same name, tax id and location code.")
        End If

        Return resultList
    End Function

    Public Overrides Function CancelEdit() As String
        UndoEdit(Of LanraNix.TaxSoftware.Model.Filer)()
    End Function

    ''' <summary>
    ''' Validates first and returns the error map without touching the database if anything fails. A
    ''' zero Id selects add mode; otherwise the existing business entity is fetched by
    ''' BusinessEntityId. An empty returned map means the save succeeded.
    ''' </summary>
    Public Overrides Function Update() As Dictionary(Of String, String)
        Dim resultList = IsValid()
        If resultList.Count > 0 Then
            Return resultList
        End If

        Dim isAddMode As Boolean = (Id = 0)
        Dim newFiler As Filer
        Dim thisBe As BusinessEntity
        If isAddMode Then
            thisBe = New BusinessEntity
            newFiler = New Filer
            newFiler.BusinessEntity = thisBe
        Else
            thisBe = (From be In _Context.BusinessEntities Where be.Id = BusinessEntityId).SingleOrDefault
        End If
        ' Reached when an existing filer's BusinessEntityId matches no row; the problem is
        ' reported in the result map instead of being thrown.
        If thisBe Is Nothing Then
            resultList.Add("Programmer_BusinessEntity", String.Format("Method '{0}'.Update() : the Business Entity was not set (newly created or retrieved from the database).", "FilerVM"))
            Return resultList
        End If

        ' Set all modified values.
        With thisBe
            .AddressCity = EntityAddress.City
            .AddressCountryCode = EntityAddress.CountryCode
            .AddressPostalCode = EntityAddress.PostalCode
            .AddressStateOrProvince = EntityAddress.StateOrProvince
            .AddressStreetLine1 = EntityAddress.AddressLine1
            .AddressStreetLine2 = EntityAddress.AddressLine2
            .CompContactName = ContactPerson
            .AddressCountryCode = EntityAddress.CountryCode
            .Phone = Phone.Number
            .CompKindOfEmployer = KindOfEmployer
            .CompKindOfPayer = KindOfPayer
            .CompOfficeCode = OfficeLocationCode
            .CompContactEmail = ContactEmail
            .Fax = Fax
            ' Both the entity's general e-mail and its contact e-mail are written from
            ' ContactEmail.
            .EMail = ContactEmail
            .EntityName1 = EntityName1
            .EntityName2 = EntityName2
            ' Entity type is "P" when the tax id is an SSN and "C" when it is an EIN.
            .EntityType = If(IsTaxIdSsn, "P", "C")
            .IsTaxIdSSN = IsTaxIdSsn
            .TaxId = DataEncryption.Encrypt(Me.TaxId)

            ' In add mode the new Filer, already linked to the new business entity, is added to
            ' the context, and this view model is registered with the host before the save runs.
            If isAddMode AndAlso Not newFiler Is Nothing Then
                ' Create a new Filer using this business entity.
                _Context.Filers.Add(newFiler)
                CurrMdiHostVm.Filers.Add(Me)
            End If

            Try
                _Context.SaveChanges()
                ' Reset all pointers to the proper values when this save completes.
                If isAddMode AndAlso Not newFiler Is Nothing Then
                    ' The database-generated ids become available on the entities only after
                    ' SaveChanges, so they are copied back here so that later updates take the
                    ' edit path.
                    Id = newFiler.Id
                End If

                BusinessEntityId = thisBe.Id
            Catch ex As Exception
                ' A failed save is reported through the result map and IsDirty is left unchanged.
                resultList.Add("Programmer_Exception", String.Format("Changes not saved due to an error :: {0}", ex.Message))
                Return resultList
            End Try
        End With

        IsDirty = False
        Return resultList
    End Function

    ''' <summary>
    ''' Deletes through the DeleteAllFormsByFiler procedure for this filer id, then removes the
    ''' filer from the host and saves the context. Any error is shown in a message box and is not
    ''' passed on to the caller.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim param(1) As SqlParameter
            param(0) = New SqlParameter("@FilerId", Me.Id)
            param(1) = New SqlParameter("@IsDelete", "True")
            DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "DeleteAllFormsByFiler", param)
            CurrMdiHostVm.DeleteFiler(Me)
            _Context.SaveChanges()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function DeleteRecipient(ByVal recipientToDelete As RecipientVM) As String
        Try
            ' Removes the recipient only from this in-memory list; no database call is made here.
            Recipients.Remove(recipientToDelete)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Clears DtFiler and replaces it with the first table from GetFilerInfo. On an error the
    ''' message is shown and DtFiler stays cleared.
    ''' </summary>
    Public Sub RetrievePayerData(ByRef filerId As Integer)
        Try
            Me.DtFiler.Clear()
            Dim htParam(1) As SqlParameter
            htParam(0) = New SqlParameter("@FilerId", filerId)
            Dim dsPayer As DataSet
            dsPayer = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", htParam)
            DtFiler = dsPayer.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a new FilerVm filled from the first row of GetFilerInfo. If no row comes back, an
    ''' unfilled FilerVm is returned with its default values. This object's DtFiler is overwritten
    ''' as a side effect.
    ''' </summary>
    Public Function GetPayerData(ByRef filerId As Integer) As FilerVm
        RetrievePayerData(filerId)
        Dim vmPayer As New FilerVm()
        If Me.DtFiler.Rows.Count > 0 Then

            vmPayer.IsTaxIdSsn = Me.DtFiler.Rows(0)("IsTaxIdSSN").ToString()
            ' The TaxId column is stored encrypted, so it is decrypted as in GetData.
            vmPayer.TaxId = DataEncryption.Decrypt(Me.DtFiler.Rows(0)("TaxId").ToString())
            vmPayer.EntityName1 = Me.DtFiler.Rows(0)("EntityName1").ToString()
            vmPayer.EntityName2 = Me.DtFiler.Rows(0)("EntityName2").ToString()
            ' Address and phone objects are created when missing, so the field assignments below
            ' have a target.
            If vmPayer.EntityAddress Is Nothing Then
                vmPayer.EntityAddress = New AddressInfo()
            End If
            vmPayer.EntityAddress.AddressLine1 = Me.DtFiler.Rows(0)("AddressStreetLine1").ToString()
            vmPayer.EntityAddress.AddressLine2 = Me.DtFiler.Rows(0)("AddressStreetLine2").ToString()
            vmPayer.EntityAddress.City = Me.DtFiler.Rows(0)("AddressCity").ToString()
            vmPayer.EntityAddress.StateOrProvince = Me.DtFiler.Rows(0)("AddressStateOrProvince").ToString()
            vmPayer.EntityAddress.PostalCode = Me.DtFiler.Rows(0)("AddressPostalCode").ToString()
            If vmPayer.Phone Is Nothing Then
                vmPayer.Phone = New PhoneNumberVM()
            End If
            vmPayer.Phone.Number = Me.DtFiler.Rows(0)("Phone").ToString()
            vmPayer.KindOfPayer = Me.DtFiler.Rows(0)("CompKindOfPayer").ToString()
            vmPayer.KindOfEmployer = Me.DtFiler.Rows(0)("CompKindOfEmployer").ToString()
        End If
        Return vmPayer
    End Function

    ''' <summary>
    ''' Skips navigation and deletion keys so the user can move or erase text without the completion
    ''' being typed back in. Otherwise it finds the first item that starts with the typed text,
    ''' fills in the rest and selects that added part, so the next keystroke replaces it. For
    ''' example, typing "Ca" with "California" in the list sets the text to "California" and selects
    ''' the 8 characters after position 2.
    ''' </summary>
    Public Sub AutoCompleteCombo_KeyUp(ByVal cbo As ComboBox, ByVal e As KeyEventArgs)
        ' Handle some special characters, add as needed.
        Select Case e.KeyCode
            Case Keys.Back, Keys.Tab, Keys.Left, Keys.Up, Keys.Right, Keys.Down, Keys.Delete
                Exit Sub
        End Select

        Dim typedValue As String = cbo.Text
        Dim i As Integer = cbo.FindString(typedValue)
        If i >= 0 Then
            Dim listitem = cbo.Items(i)
            Dim thisItemSfx As String = cbo.GetItemText(listitem).Substring(typedValue.Length)

            cbo.Text = typedValue & thisItemSfx
            cbo.SelectionStart = typedValue.Length
            cbo.SelectionLength = thisItemSfx.Length
        End If
    End Sub

    Public Sub AutoCompleteCombo_Leave(ByVal cbo As ComboBox)
        ' FindStringExact returns -1 when no item matches the text exactly, which clears the
        ' selection.
        Dim i = cbo.FindStringExact(cbo.Text)
        cbo.SelectedIndex = i
    End Sub

    ''' <summary>
    ''' Runs one UPDATE per form-data table, setting each row's RecipientIrsFormDataId to the
    ''' FilerId of the recipient it references. Each statement joins on RecipientId and covers every
    ''' row of its table.
    ''' </summary>
    Public Sub UpdateTaxForms(ByRef filerID As Integer)
        Dim query As String = "update IrsFormData1099b as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormData1099Div as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormData1099G as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormData1099INT as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormData1099Misc as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormData1099OID as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormData1099R as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormDataW2 as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
        query = "update IrsFormDataW2G as tax SET RecipientIrsFormDataId = recip.FilerId from Recipient recip where tax.RecipientId = recip.Id"
        DBUtils.ExecuteLongQuery(DBConnString, query)
    End Sub
End Class
