' Loads a payer's record and per-form-type totals from a SQLite database, and saves contact and
' total fields back. RetrievePayerData and RetrieveTaxData each run one query keyed on @FilerId
' and store the first result table in the shared DtFiler and DtTax tables, which they also return.
' RetrieveTaxData and UpdateTaxData switch on the same exact-match form-type names: one picks a
' totals query, the other picks the filed-flag column passed to Update1096. UpdateTaxData writes
' the contact fields before setting that flag, so the contact properties must be filled first.
' Load errors appear in message boxes; save errors come back in the returned dictionary.
Imports LanraNix.Utilities
Imports System.Data.SQLite
Imports LanraNix.Utilities.QueryBuilder
Public Class IrsForm1096Vm
    Inherits BaseIrsFormVm
    Private _AccountNumber As String
    Public Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal value As String)
            _AccountNumber = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text, not Boolean; the constructor seeds it with the literal word "Null", not
    ''' Nothing.
    ''' </summary>
    Private _IsVoid As String
    Public Property IsVoid() As String
        Get
            Return _IsVoid
        End Get
        Set(ByVal value As String)
            _IsVoid = value
        End Set
    End Property
    Private _IsCorrected As Boolean
    Public Property IsCorrected() As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(ByVal value As Boolean)
            _IsCorrected = value
        End Set
    End Property
    Private _RecipientId As Integer
    Public Property RecipientId() As Integer
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Integer)
            _RecipientId = value
        End Set
    End Property
    Private _TransId As String
    Public Property TransId() As String
        Get
            Return _TransId
        End Get
        Set(ByVal value As String)
            _TransId = value
        End Set
    End Property
    Private _ContactName As String
    Public Property ContactName() As String
        Get
            Return _ContactName
        End Get
        Set(ByVal value As String)
            _ContactName = value
        End Set
    End Property
        Private _ContactNum As String
        Public Property ContactNum() As String
            Get
                Return _ContactNum
            End Get
            Set(ByVal value As String)
                _ContactNum = value
            End Set
        End Property
        Private _ContactEmail As String
    Public Property ContactEmail() As String
        Get
            Return _ContactEmail
        End Get
        Set(ByVal value As String)
            _ContactEmail = value
        End Set
    End Property
        Private _ContactFaxNum As String
        Public Property ContactFaxNum() As String
            Get
                Return _ContactFaxNum
            End Get
            Set(ByVal value As String)
                _ContactFaxNum = value
            End Set
        End Property
        ''' <summary>
        ''' Federal and TotalAmout hold amounts as strings; UpdateTaxData replaces an empty value
        ''' with "0" before it binds them as SQL parameters.
        ''' </summary>
        Private _Federal As String
        Public Property Federal() As String
            Get
                Return _Federal
            End Get
            Set(ByVal value As String)
                _Federal = value
            End Set
        End Property
        Private _TotalAmout As String
        Public Property TotalAmout() As String
            Get
                Return _TotalAmout
            End Get
            Set(ByVal value As String)
                _TotalAmout = value
            End Set
        End Property
    ''' <summary>
    ''' The recipient view model goes to the base class; UpdateTaxData later reads its Id through
    ''' CurrRecipientVm.
    ''' </summary>
    Public Sub New(ByVal currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
        ' Both values are the four-letter text "Null", so a String.IsNullOrEmpty check on them is
        ' False right after construction.
        AccountNumber = "Null"
        IsVoid = "Null"

    End Sub
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clearing first means that if the query throws, the caller gets an emptied table
            ' rather than the previous filer's rows.
            DtFiler.Clear()
                Dim params As SQLiteParameter() = New SQLiteParameter(1) {}
            params(0) = New SQLiteParameter("@FilerId", filerId)
            ' The shared field is replaced by the first table of the returned DataSet, so any
            ' earlier reference to the old table no longer tracks DtFiler.
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, GetFilerInfo, params).Tables(0)
        Catch ex As Exception
            ' Failures are only reported to the user; the function still returns DtFiler, which is
            ' then empty.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Payer Data")
        End Try

        Return DtFiler
    End Function

    ''' <summary>
    ''' formType and getFormType are ByRef because this function may rewrite both, and the caller
    ''' sees the new values.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef formType As String, ByRef filerId As Integer, ByRef getFormType As String) As DataTable
        Try
            Dim query As String = String.Empty
                Dim alternateQuery As String = String.Empty
                ' Each name must match exactly, case included (for example "IrsFormData1098t").
                Select Case formType
                Case "IrsFormData1098"
                    ' Every query builder receives the raw getFormType, before any normalization
                    ' below.
                    query = Get1098DataForAll(getFormType)
                Case "IrsFormData1098E"
                    query = Get1098EDataForAll(getFormType)
                Case "IrsFormData1098t"
                    query = Get1098TDataForAll(getFormType)
                Case "IrsFormData1099A"
                    query = Get1099ADataForAll(getFormType)
                Case "IrsFormData1099b"
                    query = Get1099BDataForAll(getFormType)
                Case "IrsFormData1099c"
                    query = Get1099CDataForAll(getFormType)
                Case "IrsFormData1099Cap"
                    query = Get1099CapDataForAll(getFormType)
                Case "IrsFormData1099Div"
                    query = Get1099DivDataForAll(getFormType)
                Case "IrsFormData1099G"
                    query = Get1099GDataForAll(getFormType)
                Case "IrsFormData1099Int"
                    query = Get1099IntDataForAll(getFormType)
                Case "IrsFormData1099Ltc"
                    query = Get1099LtcDataForAll(getFormType)
                Case "IrsFormData1099Misc"
                    query = Get1099MiscDataForAll(getFormType)
                Case "IrsFormData1099Nec"
                    query = Get1099NecDataForAll(getFormType)
                Case "IrsFormData1099Oid"
                    query = Get1099OidDataForAll(getFormType)
                Case "IrsFormData1099Patr"
                    query = Get1099PatrDataForAll(getFormType)
                Case "IrsFormData1099Q"
                    query = Get1099QDataForAll(getFormType)
                Case "IrsFormData1099R"
                    query = Get1099RDataForAll(getFormType)
                Case "IrsFormData1099S"
                    query = Get1099SDataForAll(getFormType)
                Case "IrsFormData1099Sa"
                    query = Get1099SaDataForAll(getFormType)
                Case "IrsFormData3921"
                    query = Get3921DataForAll(getFormType)
                Case "IrsFormData3922"
                    query = Get3922DataForAll(getFormType)
                Case "IrsFormData5498"
                    query = Get5498DataForAll(getFormType)
                Case "IrsFormData5498Esa"
                    query = Get5498EsaDataForAll(getFormType)
                Case "IrsFormData5498Sa"
                    query = Get5498SaDataForAll(getFormType)
                Case "IrsFormDataW2g"
                    query = GetW2GDataForAll(getFormType)
                Case Else
                    ' An unknown name blanks the caller's formType, which later skips the query so
                    ' an emptied DtTax is returned.
                    formType = String.Empty
            End Select

            ' Any value other than "0" or "1" becomes "2". For example, "5" returns to the caller
            ' as "2", but the query above was already built with "5".
            If getFormType <> "0" AndAlso getFormType <> "1" Then
                alternateQuery = String.Empty
                getFormType = "2"
            End If

            DtTax.Clear()
                Dim params As SQLiteParameter() = New SQLiteParameter(1) {}
                params(0) = New SQLiteParameter("@FilerId", filerId)
                ' The query runs only for a recognized form type; otherwise DtTax stays cleared.
                If Not String.IsNullOrEmpty(formType) Then
                    DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, query, params).Tables(0)
                    ' OrElse keeps Rows(0) from being read on an empty result. A single row whose
                    ' totalForms is 0 is also treated as no data, so the caller sees zero rows in
                    ' both cases.
                    If DtTax.Rows.Count = 0 OrElse DtTax.Rows(0)("totalForms") = 0 Then
                        DtTax.Clear()
                    End If
                End If
        Catch ex As Exception
            ' As in RetrievePayerData, the error is shown and DtTax is returned in whatever state
            ' it reached.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Form 1096")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' An empty dictionary means no error occurred; each failure adds one key with its message.
    ''' Since at most one entry is added per call, keys never collide.
    ''' </summary>
    Public Function UpdateTaxData(ByRef formType As String) As Dictionary(Of String, String)
        Dim results = New Dictionary(Of String, String)()
        ' A missing contact name blocks the whole save, including the filed flag, and is returned
        ' as an error rather than shown.
        If Not String.IsNullOrEmpty(ContactName) Then
            ' VB string equality treats Nothing as equal to String.Empty, so an unset Federal or
            ' TotalAmout also becomes "0".
            Federal = IIf(Federal = String.Empty, "0", Federal)
            TotalAmout = IIf(TotalAmout = String.Empty, "0", TotalAmout)

            Try
                Dim rowsAffected As Integer
                Dim paramsfiler As SQLiteParameter() = New SQLiteParameter(8) {}
                paramsfiler(0) = New SQLiteParameter("@EntityName1", ContactName)
                ' The recipient key comes from CurrRecipientVm.Id, not from this class's
                ' RecipientId property.
                paramsfiler(1) = New SQLiteParameter("@RecipientId", CurrRecipientVm.Id)
                paramsfiler(2) = New SQLiteParameter("@Phone", ContactNum)
                paramsfiler(3) = New SQLiteParameter("@Email", ContactEmail)
                paramsfiler(4) = New SQLiteParameter("@FaxNum", ContactFaxNum)
                paramsfiler(5) = New SQLiteParameter("@Federal", Federal)
                paramsfiler(6) = New SQLiteParameter("@TotalAmout", TotalAmout)
                ' The contact update runs first and is not rolled back if the flag update below
                ' throws.
                rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, UpdateBusiness, paramsfiler)
                ' Each case passes one IsFiled column name to Update1096 with no parameters; an
                ' unlisted formType runs no second statement.
                Select Case formType
                    Case "IrsFormData1098"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1098"), Nothing)
                    Case "IrsFormData1098E"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1098E"), Nothing)
                    Case "IrsFormData1098t"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1098T"), Nothing)
                    Case "IrsFormData1099A"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099A"), Nothing)
                    Case "IrsFormData1099b"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099B"), Nothing)
                    Case "IrsFormData1099c"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099C"), Nothing)
                    Case "IrsFormData1099Cap"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Cap"), Nothing)
                    Case "IrsFormData1099Div"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Div"), Nothing)
                    Case "IrsFormData1099G"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099G"), Nothing)
                    Case "IrsFormData1099Int"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Int"), Nothing)
                    Case "IrsFormData1099Ltc"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Ltc"), Nothing)
                    Case "IrsFormData1099Misc"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Misc"), Nothing)
                    Case "IrsFormData1099Nec"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Nec"), Nothing)
                    Case "IrsFormData1099Oid"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Oid"), Nothing)
                    Case "IrsFormData1099Patr"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Patr"), Nothing)
                    Case "IrsFormData1099Q"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Q"), Nothing)
                    Case "IrsFormData1099R"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099R"), Nothing)
                    Case "IrsFormData1099S"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099S"), Nothing)
                    Case "IrsFormData1099Sa"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled1099Sa"), Nothing)
                    Case "IrsFormData3921"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled3921"), Nothing)
                    Case "IrsFormData3922"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled3922"), Nothing)
                    Case "IrsFormData5498"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled5498"), Nothing)
                    Case "IrsFormData5498Esa"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled5498Esa"), Nothing)
                    Case "IrsFormData5498Sa"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiled5498Sa"), Nothing)
                    Case "IrsFormDataW2g"
                        rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Update1096("IsFiledW2G"), Nothing)
                End Select
                ' rowsAffected holds the count from the last statement run: the flag update for a
                ' known form type, otherwise the contact update. A confirmation appears only when
                ' that count is above zero.
                If rowsAffected > 0 Then
                    StringUtil.RetVar = MyMsg.XMsgBox("Tax form saved.", "1096", MyMsg.FlagType.msbInfo, MyMsg.DefaultButton.msbOk, 0, 0, "", "", "OK", Nothing, 0)
                End If
            Catch ex As Exception
                ' Database errors from either statement end up here, and the rest of the switch is
                ' skipped.
                results.Add("Database Update Exception", ex.Message)
            End Try
        Else
            ' Returned under its own key so the caller can tell a validation failure from a
            ' database one.
            results.Add("Contact Update Exception", "Contact Name is required.")
        End If
        Return results
    End Function


End Class
