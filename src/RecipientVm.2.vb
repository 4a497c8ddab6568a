' Loads, validates, saves and deletes one recipient of a filer in the SQLite data store, keeping
' its fields in properties inherited from BaseBusinessEntityVm. GetData fills those properties
' from the first row of a recipient query held in the shared DtTax table, decrypting the tax id,
' and then resets the form dictionary. Update validates the recipient, normalizes it, encrypts the
' tax id and checks for a duplicate TIN and name. It then either updates the existing business
' entity or inserts a new entity, links it to the filer and writes it into the W-2C data.
' ParentFilerVm must be set before GetData, Update or Delete, because each of them reads its Id.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class RecipientVm
    Inherits BaseBusinessEntityVm

    ''' <summary>The data table for recipient data</summary>
    Public DtTax As New Data.DataTable
    Public FormType As String

    ''' <summary>Get and set value for the parent filer view model</summary>
    ''' <value>The parent filer view model.</value>
    Public Property ParentFilerVm As FilerVm

    ''' <summary>
    ''' Leaves ParentFilerVm as Nothing, so it has to be assigned before any method that reads
    ''' ParentFilerVm.Id is called.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal currentMdiHostVm As MdiHostVm,
                   ByVal currentFilerVm As FilerVm,
                   ByVal recipientId As Integer)
        ' Has to come before GetData, because GetData passes ParentFilerVm.Id to the recipient
        ' query.
        ParentFilerVm = currentFilerVm
        GetData(recipientId)
    End Sub


    ''' <summary>
    ''' Returns the rows that match both the filer and the recipient id. If the query throws, a
    ''' message box is shown and the method returns the table DtTax held before the call, which is
    ''' now cleared of rows.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipientId As Integer, ByRef filerId As Integer, ByRef baseForm As BaseIrsFormVm) As Data.DataTable
        Try

            DtTax.Clear()

            Dim sqlParameter(2) As SQLiteParameter

            sqlParameter(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameter(1) = New SQLiteParameter("@RecipientId", recipientId)
            ' The query result's first table becomes the new DtTax. The previous table is not
            ' refilled.
            Dim ds As Data.DataSet = Utilities.DbUtils.ExecuteSqLiteDataset(DataConnString, Utilities.QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameter)
            DtTax = ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, 0 + 0 + 0, "Recipient Data")
        End Try
        Return DtTax
    End Function


    ''' <summary>
    ''' Works like RetrieveRecipientData but runs the recipient-list query and returns nothing.
    ''' Callers read the result from DtTax, as GetData does.
    ''' </summary>
    Public Sub RetrieveRecipientList(ByRef recipientId As Integer, ByRef filerId As Integer)
        Try
            DtTax.Clear()
            Dim sqlParameter(2) As SQLiteParameter

            sqlParameter(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameter(1) = New SQLiteParameter("@RecipientId", recipientId)
            Dim ds As Data.DataSet = Utilities.DbUtils.ExecuteSqLiteDataset(DataConnString, Utilities.QueryBuilder.GetRecipientListByFilerAndRecipient, sqlParameter)
            DtTax = ds.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, 0 + 0 + 0, "Recipient Data")
        End Try
    End Sub


    ''' <summary>
    ''' The TIN is encrypted before the query so it can be compared with the encrypted values that
    ''' Update stores. A busId below 1, such as 0 for an unsaved entity, searches by tax id alone,
    ''' and any other value searches by business id. On an exception a message box is shown and a
    ''' new DataTable with no columns is returned.
    ''' </summary>
    Function GetRecipientByTaxId(ByRef tin As String, ByRef busId As Integer)
        Dim ds As New Data.DataSet
        Try
            Dim sqlParameter(2) As SQLiteParameter

            sqlParameter(0) = New SQLiteParameter("@RecipientTaxId", Utilities.DataEncryption.Encrypt(tin))
            sqlParameter(1) = New SQLiteParameter("@Id", busId)

            If busId < 1 Then
                ds = Utilities.DbUtils.ExecuteSqLiteDataset(DataConnString, Utilities.QueryBuilder.GetRecipientByRecipientTaxId, sqlParameter)
            Else
                ds = Utilities.DbUtils.ExecuteSqLiteDataset(DataConnString, Utilities.QueryBuilder.GetRecipientByBusinessId, sqlParameter)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, 0 + 0 + 0, "Recipient Data")
            Return New Data.DataTable
        End Try
        Return ds.Tables(0)
    End Function

    Public Overrides Function CancelEdit() As String
    End Function


    ''' <summary>Get the data m method.</summary>

    ''' <param name="recipientId">Identifier for the recipient.</param>
    ''' <returns>The data.</returns>
    Public Overrides Function GetData(ByVal recipientId As Integer) As String
        ' Only the first row is used. If no row matches, every property keeps its current value,
        ' but the form dictionary is still reset below.
        RetrieveRecipientList(recipientId, ParentFilerVm.Id)
        If DtTax.Rows.Count > 0 Then
            Id = recipientId
            ' BusinessEntityId comes from the row's Id column, while Id keeps the recipient id
            ' that was passed in. Update and Delete rely on both values.
            BusinessEntityId = DtTax.Rows(0).Item("Id")
            TaxId = DataEncryption.Decrypt(DtTax.Rows(0).Item("TaxId").ToString())
            PersonNameFirst = DtTax.Rows(0).Item("PersNameFirst").ToString()
            PersonNameMiddle = DtTax.Rows(0).Item("PersNameMiddle").ToString()
            PersonNameLast = DtTax.Rows(0).Item("PersNameLast").ToString()
            PersonNameSuffix = DtTax.Rows(0).Item("PersNameSuffix").ToString()
            EntityName2 = DtTax.Rows(0).Item("EntityName2").ToString()
            AddressLine1 = DtTax.Rows(0).Item("AddressStreetLine1").ToString()
            AddressLine2 = DtTax.Rows(0).Item("AddressStreetLine2").ToString()
            City = DtTax.Rows(0).Item("AddressCity").ToString()
            StateOrProvince = DtTax.Rows(0).Item("AddressStateOrProvince").ToString()
            PostalCode = DtTax.Rows(0).Item("AddressPostalCode").ToString()
            CountryCode = DtTax.Rows(0).Item("AddressCountryCode").ToString()
            ControlId = DtTax.Rows(0).Item("ControlId").ToString()
            Phone.Number = DtTax.Rows(0).Item("Phone").ToString()
            Email = DtTax.Rows(0).Item("Email").ToString()
            ' The stored flag is read back as text and converted with CBool.
            IsTaxIdSsn = CBool(DtTax.Rows(0).Item("IsTaxIdSsn").ToString())

        End If
        GetIrsForms()
        Return True
    End Function


    ''' <summary>Updates the data.</summary>

    ''' <returns>A dictionary.</returns>
    Public Overrides Function Update() As Dictionary(Of String, String)
        Dim ds As Data.DataSet

        ' The same parameterless statement runs again after each write below and at the start of
        ' Delete.
        Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateNullValueBusinessEntity, Nothing)
        ' Validation runs on the plain-text values, before any normalization or encryption, and
        ' any error stops the save with nothing written.
        Dim errorList = IsValid()
        If errorList.Count > 0 Then
            Return errorList
        End If
        ' Only a six-character postal code loses its hyphens. For example, "12345-" becomes
        ' "12345", while "12345-6789" is stored unchanged.
        If PostalCode.Length = 6 Then
            PostalCode = PostalCode.Replace("-", String.Empty)
        End If

        ' A trimmed tax id of exactly ten characters, such as 12-3456789, or the text "APPLIED
        ' FOR" clears IsTaxIdSsn. An eleven-character 123-45-6789 sets it.
        If (TaxId.Trim().Length = 10) Or TaxId = "APPLIED FOR" Then
            IsTaxIdSsn = False
        Else
            IsTaxIdSsn = True
        End If

        ' From here to the end of the method TaxId holds the encrypted value, so the duplicate
        ' check, the stored Description and the W-2C row all get ciphertext; the early returns
        ' below restore the plain value first.
        TaxId = Utilities.DataEncryption.Encrypt(TaxId)

        Dim sqlParameterN(5) As SQLiteParameter
        sqlParameterN(0) = New SQLiteParameter("@TaxId", TaxId)
        sqlParameterN(1) = New SQLiteParameter("@FirstName", PersonNameFirst)
        sqlParameterN(2) = New SQLiteParameter("@LastName", PersonNameLast)
        sqlParameterN(3) = New SQLiteParameter("@CompanyName", EntityName2)
        sqlParameterN(4) = New SQLiteParameter("@FilerId", ParentFilerVm.Id)

        ' An empty EntityName2 selects the query without the second name. Both queries receive the
        ' same parameter array.
        If String.IsNullOrEmpty(EntityName2) Then
            ds = Utilities.DbUtils.ExecuteSqLiteDataset(DataConnString, Utilities.QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlParameterN)
        Else
            ds = Utilities.DbUtils.ExecuteSqLiteDataset(DataConnString, Utilities.QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, sqlParameterN)
        End If

        ' The checks run in order. In "save" mode any match is a duplicate, even the recipient's
        ' own row. Otherwise a match is a duplicate only if it belongs to a different business
        ' entity. "return" mode then stops without writing anything. Each early return decrypts
        ' TaxId again so the property holds plain text.
        If ds.Tables(0).Rows.Count > 0 And CheckSave = "save" Then

            errorList.Add("DupeRecord", "The TIN and the Name are currently in use. Please try another.")
            TaxId = DataEncryption.Decrypt(TaxId)
            Return errorList
        ElseIf ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)("Id") <> BusinessEntityId Then
            errorList.Add("DupeRecord", "The TIN and the Name are currently in use. Please try another.")
            TaxId = DataEncryption.Decrypt(TaxId)
            Return errorList
        ElseIf CheckSave = "return" Then
            TaxId = DataEncryption.Decrypt(TaxId)
            Return errorList
        End If

        ' The row-count test in the first parentheses is true for any count, so this branch runs
        ' whenever BusinessEntityId is non-zero. It also runs when the first matching row's Id
        ' equals BusinessEntityId.
        If BusinessEntityId <> 0 AndAlso (ds.Tables(0).Rows.Count > 0 Or ds.Tables(0).Rows.Count = 0) OrElse
            (ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)("Id") = BusinessEntityId) Then
            Dim sqlParameter(17) As SQLiteParameter

            sqlParameter(0) = New SQLiteParameter("@name2", EntityName2)
            sqlParameter(1) = New SQLiteParameter("@IsTaxIdSsn", IsTaxIdSsn)
            sqlParameter(2) = New SQLiteParameter("@taxId", TaxId)
            sqlParameter(3) = New SQLiteParameter("@AddressStreetLine1", AddressLine1)
            sqlParameter(4) = New SQLiteParameter("@AddressStreetLine2", AddressLine2)
            sqlParameter(5) = New SQLiteParameter("@AddressCity", City)
            sqlParameter(6) = New SQLiteParameter("@AddressStateOrProvince", StateOrProvince)
            sqlParameter(7) = New SQLiteParameter("@AddressCountryCode", CountryCode)
            sqlParameter(8) = New SQLiteParameter("@AddressPostalCode", PostalCode)
            sqlParameter(9) = New SQLiteParameter("@Phone", Phone.Number)
            sqlParameter(10) = New SQLiteParameter("@LastName", PersonNameLast)
            sqlParameter(11) = New SQLiteParameter("@FirstName", PersonNameFirst)
            sqlParameter(12) = New SQLiteParameter("@MiddleInitial", PersonNameMiddle)
            sqlParameter(13) = New SQLiteParameter("@Suffix", PersonNameSuffix)
            sqlParameter(14) = New SQLiteParameter("@ControlId", ControlId)
            sqlParameter(15) = New SQLiteParameter("@EMail", Email)
            sqlParameter(16) = New SQLiteParameter("@Id", BusinessEntityId)

            ' The count of affected rows decides whether the stored description is refreshed.
            Dim i As Integer = Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateRecipientBusinessEntity, sqlParameter)
            Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateNullValueBusinessEntity, Nothing)


            If i > 0 Then
                ' The parts are joined with single spaces and trimmed before they are stored.
                ' Empty names at the end therefore leave no trailing spaces, although an empty
                ' first name still leaves two spaces in the middle.
                Me.Description = TaxId & " " & PersonNameFirst & " " & PersonNameLast & " " & EntityName2
                Dim sqlParameter1(2) As SQLiteParameter
                sqlParameter1(0) = New SQLiteParameter("@RecipientEntityId", BusinessEntityId)
                sqlParameter1(1) = New SQLiteParameter("@FullName", Me.Description.Trim)
                Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateDescriptionOfRecipient, sqlParameter1)
            End If
            MyMsg.FlushMemory()
        ElseIf BusinessEntityId = 0 Then

            ' Builds the same field set as the update, but without an Id, and with a fixed entity
            ' type and the second name as the last parameter.
            Dim sqlParameters(17) As SQLiteParameter

            sqlParameters(0) = New SQLiteParameter("@EntityType", "P")
            sqlParameters(1) = New SQLiteParameter("@IsTaxIdSsn", IsTaxIdSsn)
            sqlParameters(2) = New SQLiteParameter("@taxId", TaxId)
            sqlParameters(3) = New SQLiteParameter("@AddressStreetLine1", AddressLine1)
            sqlParameters(4) = New SQLiteParameter("@AddressStreetLine2", AddressLine2)
            sqlParameters(5) = New SQLiteParameter("@AddressCity", City)
            sqlParameters(6) = New SQLiteParameter("@AddressStateOrProvince", StateOrProvince)
            sqlParameters(7) = New SQLiteParameter("@AddressCountryCode", CountryCode)
            sqlParameters(8) = New SQLiteParameter("@AddressPostalCode", PostalCode)
            sqlParameters(9) = New SQLiteParameter("@Phone", Phone.Number)
            sqlParameters(10) = New SQLiteParameter("@LastName", PersonNameLast)
            sqlParameters(11) = New SQLiteParameter("@FirstName", PersonNameFirst)
            sqlParameters(12) = New SQLiteParameter("@MiddleInitial", PersonNameMiddle)
            sqlParameters(13) = New SQLiteParameter("@Suffix", PersonNameSuffix)
            sqlParameters(14) = New SQLiteParameter("@ControlId", ControlId)
            sqlParameters(15) = New SQLiteParameter("@EMail", Email)
            sqlParameters(16) = New SQLiteParameter("@name2", EntityName2)

            Dim j As Integer = Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.NewRecipientBusinessEntity, sqlParameters)

            Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateNullValueBusinessEntity, Nothing)
            MyMsg.FlushMemory()

            If j > 0 Then
                ' The insert does not return the new key, so the new entity is looked up again by
                ' its names and encrypted tax id. If that lookup comes back empty, no recipient
                ' link is created and BusinessEntityId stays 0.
                Dim newlyCreatedRecipientEntityId = DataAccess.GetNewlyCreatedID(PersonNameFirst, PersonNameLast, EntityName2, TaxId)
                If Not String.IsNullOrEmpty(newlyCreatedRecipientEntityId) Then
                    Dim sqlParameter(3) As SQLiteParameter
                    Dim recipientEntityId = newlyCreatedRecipientEntityId
                    Me.Description = TaxId & " " & PersonNameFirst & " " & PersonNameLast & " " & EntityName2
                    sqlParameter(0) = New SQLiteParameter("@RecipientId", recipientEntityId)
                    sqlParameter(1) = New SQLiteParameter("@FilerId", ParentFilerVm.Id)
                    sqlParameter(2) = New SQLiteParameter("@Description", Me.Description.Trim)
                    ' Links the new entity to this filer. Only when this link succeeds does the
                    ' object take the new BusinessEntityId and join the parent's Recipients
                    ' collection.
                    Dim k As Integer = Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.NewRecipient, sqlParameter)
                    If k > 0 Then
                        BusinessEntityId = recipientEntityId
                        ParentFilerVm.Recipients.Add(Me)
                    End If
                End If
            End If


            ''Update the recipient info in W-2C.
            Try
                ' Because this branch starts with BusinessEntityId at 0, the W-2C copy runs only
                ' when the insert, the lookup and the link all succeeded.
                If (BusinessEntityId <> Nothing) Then
                    Dim sqlParameterInsert(15) As SQLiteParameter

                    sqlParameterInsert(0) = New SQLiteParameter("@Corr_SSN", TaxId)
                    sqlParameterInsert(1) = New SQLiteParameter("@Corr_FirstName", PersonNameFirst)
                    sqlParameterInsert(2) = New SQLiteParameter("@Corr_MI", PersonNameMiddle)
                    sqlParameterInsert(3) = New SQLiteParameter("@Corr_LastName", PersonNameLast)
                    sqlParameterInsert(4) = New SQLiteParameter("@Corr_Suffix", PersonNameSuffix)
                    sqlParameterInsert(5) = New SQLiteParameter("@Address1", AddressLine1)
                    sqlParameterInsert(6) = New SQLiteParameter("@Address2", AddressLine2)
                    sqlParameterInsert(7) = New SQLiteParameter("@AddressCity", City)
                    sqlParameterInsert(8) = New SQLiteParameter("@AddressStateOrProvince", StateOrProvince)
                    sqlParameterInsert(9) = New SQLiteParameter("@AddressCountryCode", CountryCode)
                    sqlParameterInsert(10) = New SQLiteParameter("@AddressPostalCode", PostalCode)
                    sqlParameterInsert(11) = New SQLiteParameter("@RecipientId", BusinessEntityId)
                    sqlParameterInsert(12) = New SQLiteParameter("@FilerId", ParentFilerVm.Id)

                    Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateRecipientInfoW2C, sqlParameterInsert)

                End If
            Catch ex As Exception
                ' The entity and recipient rows written above stay in place. The error is returned
                ' with TaxId decrypted, and IsDirty is left unchanged.
                errorList.Add("Programmer_Exception", $"Changes not saved due to an error :: {ex.Message}")
                TaxId = DataEncryption.Decrypt(TaxId)
                Return errorList
            End Try

        End If

        TaxId = DataEncryption.Decrypt(TaxId)
        ' Reached only after a successful pass. It also follows a new-recipient save that created
        ' no link, which then returns an empty error list.
        IsDirty = False

        Return errorList
    End Function


    ''' <summary>
    ''' For the ACA software version the code is checked against the ACA country list, and for any
    ''' other version against the state list. Any exception, including a ParentFilerVm that is
    ''' Nothing, yields False.
    ''' </summary>
    Public Function GetCountry(ByVal code As String) As Boolean
        Try
            If ParentFilerVm.SoftwareVersion = ApplicationPermissionEnum.ACASW Then
                Return DataAccess.ACACountryExisted(code)
            Else
                Return DataAccess.StateExisted(code)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The ids are captured before the deletes run. Forms are deleted by the recipient Id, then the
    ''' filer link and the business entity are deleted by BusinessEntityId, and finally the
    ''' recipient is removed from the parent filer.
    ''' </summary>
    Public Overrides Function Delete() As String
        Dim recipientId = Id
        Dim entityId = BusinessEntityId
        Dim filerId = ParentFilerVm.Id
        Try

            Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.UpdateNullValueBusinessEntity, Nothing)

            Dim sqlParameter1(1) As SQLiteParameter
            sqlParameter1(0) = New SQLiteParameter("@RecipientEntityId", recipientId)
            Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.DeleteAllFormsOfRecipient, sqlParameter1)

            Dim sqlParameter(2) As SQLiteParameter
            sqlParameter(0) = New SQLiteParameter("@RecipientEntityId", entityId)
            sqlParameter(1) = New SQLiteParameter("@FilerId", filerId)
            Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.DeleteRecipientRecord, sqlParameter)

            Dim sqlParameter2(1) As SQLiteParameter
            sqlParameter2(0) = New SQLiteParameter("@BusinessEntityId", entityId)
            Utilities.DbUtils.ExecuteSqLiteNonQuery(DataConnString, Utilities.QueryBuilder.DeleteRecipientBusinessEntity, sqlParameter2)
            ParentFilerVm.DeleteRecipient(Me)
            ' An empty string means success. If any statement throws, the message, inner message
            ' and stack trace are returned, ParentFilerVm.DeleteRecipient is not called, and
            ' statements that already ran are not undone here.
            Return String.Empty
        Catch ex As Exception
            Return $"Exception: {ex.Message}{vbCrLf}{vbCrLf}Inner Exception Message: {ex.InnerException?.Message}{vbCrLf}{vbCrLf}Stack Trace: {ex.StackTrace}"
        End Try
    End Function

    ''' <summary>Query if this object is valid.</summary>
    ''' <returns>The dictionary containing the errors.</returns>
    Public Overrides Function IsValid() As Dictionary(Of String, String)

        Dim validator As New FilerAndRecipientValidator
        Dim errorList As Object
        ' ACA builds validate the recipient against the 1095C form type, and every other build
        ' passes Nothing. The validator's result is cast to the error dictionary that Update
        ' checks.
        If SoftwareName.Contains("ACA Software") Then
            errorList = validator.RecipientValid(Me, "1095C")
        Else
            errorList = validator.RecipientValid(Me, Nothing)
        End If
        Return CType(errorList, Dictionary(Of String, String))
    End Function


    ''' <summary>Gets irs forms.</summary>
    ''' <returns>The irs forms.</returns>
    Public Overrides Function GetIrsForms() As String
        Dim errorMessage As String = String.Empty


        ' Each call replaces the form dictionary with an empty one. Because GetData calls this
        ' method, every load starts with no forms attached.
        DictOfIrsForms = New Dictionary(Of IrsFormType, IEnumerable(Of BaseIrsFormVm))()
        Return errorMessage
    End Function

End Class
