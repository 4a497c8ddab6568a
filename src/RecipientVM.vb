' Manages one recipient of a filer: it loads the recipient from the entity context or from stored
' procedures, edits it through inherited properties, and writes it back. GetData fills the view
' model from the context and resets its form dictionary. Update validates, copies fields into a
' BusinessEntity and a Recipient, checks for a duplicate TIN and name through a stored procedure,
' then saves. Delete removes either the recipient row or all of its forms. DtTax is shared state:
' both RetrieveRecipientData overloads replace it, and GiveRecipientData reads its first row.
' Update, Delete and GetCountry read ParentFilerVm, so it must be set first, as the three-argument
' constructor does.
Imports LanraNix.TaxSoftware.EfileService
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Model.Resources

Public Class RecipientVM
    Inherits BaseBusinessEntityVm
    ''' <summary>
    ''' Shared result buffer. Each RetrieveRecipientData call clears it and then replaces it with
    ''' the first table returned by the stored procedure.
    ''' </summary>
    Public DtTax As New DataTable
    Public FormType As String

    ''' <summary>
    ''' Owning filer. Its Id scopes new recipients and the duplicate check, and its Recipients list
    ''' receives newly saved recipients. The parameterless constructor leaves it Nothing.
    ''' </summary>
    Public Property ParentFilerVm As FilerVm

    'string defined for validation 
    Public checkFirstName As String
    Public checkLasttName As String
    Public checkCompanyName As String
    Public checkTaxid As String


    Public Sub New()
    End Sub
    ''' <summary>
    ''' The parent must be assigned before GetData runs, because later Update and Delete calls
    ''' depend on it.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM, ByVal currentFilerVm As FilerVm, ByVal recipientId As Integer)
        ParentFilerVm = currentFilerVm
        GetData(recipientId)
    End Sub


    ''' <summary>
    ''' Runs the stored procedure for one filer and recipient pair and returns the refreshed DtTax.
    ''' If the call fails, the message is shown in a box and the function returns Nothing.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipientId As Integer, ByRef filerId As Integer, ByRef baseForm As _BaseIrsFormVM) As DataTable
        Try
            DtTax.Clear()
            Dim objParam(2) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            objParam(1) = New SqlClient.SqlParameter("@RecipientId", recipientId)

            Dim m_dsTaxField As DataSet
            m_dsTaxField = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", objParam)

            DtTax = m_dsTaxField.Tables(0)
            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same query as the function overload, but the result is only left in DtTax, for
    ''' GiveRecipientData to read.
    ''' </summary>
    Public Sub RetrieveRecipientData(ByRef recipientId As Integer, ByRef filerId As Integer)
        Try
            DtTax.Clear()
            Dim objParam(2) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            objParam(1) = New SqlClient.SqlParameter("@RecipientId", recipientId)

            Dim m_dsTaxField As DataSet
            m_dsTaxField = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", objParam)

            DtTax = m_dsTaxField.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up recipients by tax id alone, with no filer filter, and returns the first result
    ''' table. On an exception it shows the message and returns Nothing.
    ''' </summary>
    Public Function GetRecipientByTaxId(ByRef taxId As String)
        Try

            Dim objParam(1) As SqlClient.SqlParameter
            objParam(0) = New SqlClient.SqlParameter("@RecipientTaxId", taxId)

            Dim m_dsTaxField As DataSet
            m_dsTaxField = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByRecipientTaxId", objParam)
            Return m_dsTaxField.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Builds a detached RecipientVM from the first row of DtTax. The stored tax id is decrypted,
    ''' and the person names and address columns are copied. When no row matches, the returned
    ''' object is empty.
    ''' </summary>
    Public Function GiveRecipientData(ByRef recipientId As Integer, ByRef filerId As Integer) As RecipientVM
        RetrieveRecipientData(recipientId, filerId)


        Dim reciData As New RecipientVM
        If DtTax.Rows.Count > 0 Then


            reciData.TaxId = Utilities.DataEncryption.Decrypt(DtTax.Rows(0).Item("TaxId").ToString())
            reciData.PersonNameFirst = DtTax.Rows(0).Item("PersNameFirst").ToString()
            reciData.PersonNameMiddle = DtTax.Rows(0).Item("PersNameMiddle").ToString()
            reciData.PersonNameLast = DtTax.Rows(0).Item("PersNameLast").ToString()
            reciData.PersonNameSuffix = DtTax.Rows(0).Item("PersNameSuffix").ToString()

            ' A new RecipientVM may have no address object, so one is created before its fields
            ' are set.
            If reciData.EntityAddress Is Nothing Then reciData.EntityAddress = New AddressInfo
            reciData.EntityAddress.AddressLine1 = DtTax.Rows(0).Item("AddressStreetLine1").ToString()
            reciData.EntityAddress.AddressLine2 = DtTax.Rows(0).Item("AddressStreetLine2").ToString()
            reciData.EntityAddress.City = DtTax.Rows(0).Item("AddressCity").ToString()
            reciData.EntityAddress.StateOrProvince = DtTax.Rows(0).Item("AddressStateOrProvince").ToString()
            reciData.EntityAddress.PostalCode = DtTax.Rows(0).Item("AddressPostalCode").ToString()
            reciData.EntityAddress.CountryCode = DtTax.Rows(0).Item("AddressCountryCode").ToString()
        End If
        Return reciData
    End Function

    ''' <summary>
    ''' Returns -1 without adding anything when this form type already holds a form whose Id is -1,
    ''' so at most one such form exists per type.
    ''' </summary>
    Public Function AddNewIrsForm(ByVal irsFormTypeParam As TaxSoftware.Enums.IrsFormType) As Integer
        If Me.DictOfIrsForms.ContainsKey(irsFormTypeParam) Then
            If Me.DictOfIrsForms(irsFormTypeParam).Any(Function(ByVal f) f.Id = -1) Then Return -1
        End If
        ' Ensures a list exists for the type, so the Concat below always has a source.
        If Not Me.DictOfIrsForms.ContainsKey(irsFormTypeParam) Then Me.DictOfIrsForms.Add(irsFormTypeParam, New List(Of _BaseIrsFormVM))
        Try
            Select Case irsFormTypeParam
                Case Enums.IrsFormType._1099Misc
                    Dim newForm As New IrsForm1099miscVM(Me)
                    ' The dictionary values are IEnumerable, so the new form is appended by
                    ' building a fresh list rather than calling Add. Only 1099-MISC forms are
                    ' created; other types leave the list unchanged.
                    Me.DictOfIrsForms(irsFormTypeParam) = Me.DictOfIrsForms(irsFormTypeParam).Concat(New _BaseIrsFormVM() {newForm}).ToList()


            End Select
        Catch ex As Exception
        End Try
    End Function

    Public Overrides Function CancelEdit() As String

    End Function

    ''' <summary>
    ''' Loads the recipient's BusinessEntity through the Recipients set. When it is found, the
    ''' method copies names, contact data and the decrypted tax id, then empties the form dictionary
    ''' through GetIrsForms. It returns True even when no recipient matches, in which case nothing
    ''' changes.
    ''' </summary>
    Public Overrides Function GetData(ByVal recipientId As Integer) As String
        Dim recipient As BusinessEntity
        recipient = _Context.Recipients.Where(Function(r) r.Id = recipientId).Select(Function(f) f.BusinessEntity).SingleOrDefault
        If recipient IsNot Nothing Then
            Me.Id = recipientId
            Me.BusinessEntityId = recipient.Id
            Me.ControlId = recipient.ControlId
            Me.Email = recipient.EMail
            Me.EntityName1 = recipient.EntityName1
            Me.EntityName2 = recipient.EntityName2
            Me.IsTaxIdSsn = recipient.IsTaxIdSSN
            Me.TaxId = Utilities.DataEncryption.Decrypt(recipient.TaxId)
            Me.PersonNameFirst = recipient.PersNameFirst
            Me.PersonNameLast = recipient.PersNameLast
            Me.PersonNameMiddle = recipient.PersNameMiddle
            Me.PersonNameSuffix = recipient.PersNameSuffix
            Me.EntityAddress = New AddressInfo(recipient)
            Me.Phone = New PhoneNumberVM With {
            .Number = recipient.Phone}
            Me.GetIrsForms()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Validation errors stop the save before any entity is touched or the tax id is encrypted.
    ''' </summary>
    Public Overrides Function Update() As Dictionary(Of String, String)
        Dim errors As Dictionary(Of String, String) = IsValid()
        If errors.Count > 0 Then
            Return errors
        End If

        Dim businessEntity As BusinessEntity
        Dim recipient As Recipient
        Dim parentFiler = _Context.Filers.SingleOrDefault(Function(f) f.Id = Me.ParentFilerVm.Id)

        ' An Id of 0 means a new recipient. New entities are linked to the parent filer and to
        ' each other, so one save inserts both.
        If Me.Id <> 0 Then
            businessEntity = _Context.BusinessEntities.SingleOrDefault(Function(be) be.Id = Me.BusinessEntityId)
            recipient = _Context.Recipients.SingleOrDefault(Function(r) r.Id = Me.Id)
        Else
            businessEntity = New BusinessEntity
            recipient = New Recipient With {.FilerId = ParentFilerVm.Id}
            recipient.BusinessEntity = businessEntity
            recipient.Filer = parentFiler
        End If

        If businessEntity Is Nothing OrElse recipient Is Nothing Then
            errors.Add("Programmer_BusinessEntity", String.Format("Method '{0}'.Update() : the Business Entity or Recipient was not set (newly created or retrieved from the database).", NameOf(RecipientVM)))
            Return errors
        End If


        ' Description is written both as the filer's recipient number and as the entity
        ' description.
        recipient.FilerRecipientNumber = Me.Description
        businessEntity.AddressCity = Me.EntityAddress.City
        businessEntity.AddressCountryCode = Me.EntityAddress.CountryCode
        businessEntity.AddressPostalCode = Me.EntityAddress.PostalCode
        businessEntity.AddressStateOrProvince = Me.EntityAddress.StateOrProvince
        businessEntity.AddressStreetLine1 = Me.EntityAddress.AddressLine1
        businessEntity.AddressStreetLine2 = Me.EntityAddress.AddressLine2
        businessEntity.EntityName2 = LTrim(Me.EntityName2)
        businessEntity.TaxId = Utilities.DataEncryption.Encrypt(Me.TaxId)
        businessEntity.Description = Me.Description
        ' The SSN flag is recomputed from the tax id rather than trusted. For example,
        ' "12-3456789" has 10 characters and gives False with type "C", while "123-45-6789" has 11
        ' characters and gives True with type "P". "APPLIED FOR" also gives False.
        If Trim(Me.TaxId).Length = 10 Or Me.TaxId = "APPLIED FOR" Then
            Me.IsTaxIdSsn = False
        Else
            Me.IsTaxIdSsn = True
        End If
        businessEntity.IsTaxIdSSN = Me.IsTaxIdSsn
        businessEntity.EntityType = If(Me.IsTaxIdSsn, "P", "C")
        businessEntity.PersNameFirst = Me.PersonNameFirst
        businessEntity.PersNameMiddle = Me.PersonNameMiddle
        businessEntity.PersNameLast = Me.PersonNameLast
        businessEntity.PersNameSuffix = Me.PersonNameSuffix
        businessEntity.Phone = Me.Phone.Number
        businessEntity.EMail = Me.Email
        businessEntity.ControlId = Me.ControlId
        businessEntity.CompOfficeCode = Me.OfficeLocationCode

        'following code added for validation of duplicate combination of First name  or LastName and Taxid

        TaxId = Utilities.DataEncryption.Encrypt(Me.TaxId)

        Dim objParam(5) As SqlClient.SqlParameter
        objParam(0) = New SqlClient.SqlParameter("@TaxId", Me.TaxId)
        objParam(1) = New SqlClient.SqlParameter("@FirstName", Me.PersonNameFirst)
        objParam(2) = New SqlClient.SqlParameter("@LastName", Me.PersonNameLast)
        objParam(3) = New SqlClient.SqlParameter("@CompanyName", Me.EntityName2)
        objParam(4) = New SqlClient.SqlParameter("@FilerId", Me.ParentFilerVm.Id)

        Dim dtRecipientEntityId As DataSet

        dtRecipientEntityId = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", objParam)

        ' There are three outcomes. If a matching row exists and checkSave is "save", the
        ' duplicate is reported and nothing is saved. If checkSave is "return", the method exits
        ' without saving. Otherwise the changes are saved.
        If dtRecipientEntityId.Tables(0).Rows.Count > 0 And checkSave = "save" Then
            MsgBox("The TIN and the Name are currently in use. Please try another.", MsgBoxStyle.Exclamation, "Recipient Data")
            errors.Add("DupeRecord", "The TIN and the Name are currently in use. Please try another.")

        ElseIf checkSave = "return" Then
            TaxId = Utilities.DataEncryption.Decrypt(TaxId)
            Return errors

        Else

            ' A new recipient is added to the context and to the parent's list only here, so a
            ' rejected duplicate never reaches either one.
            If Me.Id = 0 AndAlso recipient IsNot Nothing Then
                _Context.Recipients.Add(recipient)
                Me.EntityName2 = LTrim(Me.EntityName2)
                Me.ParentFilerVm.Recipients.Add(Me)
            End If

            Try
                _Context.SaveChanges()
                ' After SaveChanges, the saved entities carry their keys, which are copied back so
                ' later updates take the existing-record path.
                Me.Id = recipient.Id
                Me.BusinessEntityId = businessEntity.Id
            Catch ex As Exception
                errors.Add("Programmer_Exception", String.Format("Changes not saved due to an error :: {0}", ex.Message))
                TaxId = Utilities.DataEncryption.Decrypt(TaxId)
                Return errors
            End Try
        End If

        TaxId = Utilities.DataEncryption.Decrypt(TaxId)
        ' The dirty flag is cleared only when the update produced no errors.
        If errors.Count = 0 Then Me.IsDirty = False

        Return errors
    End Function
    ''' <summary>
    ''' Returns True when the code is found. For the ACA edition it asks a stored procedure;
    ''' otherwise it searches the state or province lookup table. Any exception yields False.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As Boolean
        Try

            Dim facultyUserNotExists As String
            'Changes are made for ACA efile
            If ParentFilerVm.SoftwareVersion = Enums.ApplicationPermissionEnum.ACAE Then
                Dim objParam(1) As SqlClient.SqlParameter
                objParam(0) = New SqlClient.SqlParameter("@CountryCode", CountryCode)
                Dim dstaxTab As DataSet
                dstaxTab = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetACACountryName", objParam)
                If dstaxTab.Tables(0).Rows.Count > 0 Then
                    Return True
                End If

            Else
                facultyUserNotExists = (From form In _Context.lkupStateOrProvinces
                                        Where (form.StateOrProvinceCode = CountryCode)
                                        Select form.Name).FirstOrDefault

                If Not String.IsNullOrEmpty(facultyUserNotExists.ToString()) Then

                    Return True

                End If
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function Delete() As String
        ' The business entity of this recipient, and any business entity that is also used as a
        ' filer, decide how the record is removed.
        Dim aBusinessEntity As BusinessEntity = _Context.BusinessEntities.FirstOrDefault(Function(be) be.Recipients.Any(Function(r) r.Id = Me.Id))
        Dim aEmployee As Recipient = _Context.Recipients.FirstOrDefault(Function(r) r.Id = Me.Id)
        Dim aBusinessEntityByEmployee As BusinessEntity = If(aBusinessEntity Is Nothing, Nothing, _Context.BusinessEntities.FirstOrDefault(Function(be) be.Filers.Any(Function(f) f.FilerEntityId = aBusinessEntity.Id)))
        Try
            If aEmployee IsNot Nothing And aBusinessEntity IsNot Nothing Then
                ' When the entity is not also a filer's entity, a stored procedure removes all
                ' forms for the recipient. When it is, only the Recipient row is removed, so the
                ' shared entity stays.
                If aBusinessEntityByEmployee Is Nothing Then
                    Dim objParam(1) As SqlClient.SqlParameter
                    objParam(0) = New SqlClient.SqlParameter("@RecipientId", aEmployee.Id)
                    Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "DeleteAllFormByRecipient", objParam)
                Else
                    _Context.Recipients.Remove(aEmployee)
                End If
                _Context.SaveChanges()
                ' The parent list is updated only after the database save succeeds. An empty
                ' string signals success.
                ParentFilerVm.DeleteRecipient(Me)
                Return String.Empty
            Else
                Return "Delete Recipient unsuccessful"
            End If



        Catch ex As Exception
            ' Failures come back as text that includes the inner exception message and the stack
            ' trace, instead of being thrown.
            Return String.Format("Exception: {0}{1}{1}Inner Exception Message: {2}{1}{1}Stack Trace: {3}", ex.Message, vbCrLf, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty), ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' When SoftwareName equals one specific product string, the 1095C validation rules apply;
    ''' otherwise the general recipient rules are used.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim validator = New RecipientAndFilerValidator()
        If Me.SoftwareName = "2017 ACA Software by LanraNix" Then
            Return validator.RecipientValid(Me, "1095C")
        Else
            Return validator.RecipientValid(Me)
        End If

    End Function
    ''' <summary>
    ''' Starts with an empty form dictionary. GetData calls this, so a freshly loaded recipient
    ''' holds no forms until AddNewIrsForm adds them.
    ''' </summary>
    Public Overrides Function GetIrsForms() As String
        Me.DictOfIrsForms = New Dictionary(Of Enums.IrsFormType, IEnumerable(Of _BaseIrsFormVM))
    End Function
End Class
