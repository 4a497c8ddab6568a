''' <summary>
''' Declares what popup view models must implement to link payers, recipients, e-file, state-id,
''' business-entity and form-alignment data from a file location into DataTables, and holds their
''' shared tables and filer list. Each LinkPrevious method fills a caller's table passed ByRef and
''' returns a string; the payer, business-entity and state-id versions also take the location ByRef,
''' so an override may rewrite the caller's path. The Dt fields start as empty tables, so derived
''' code can read their Rows before loading. CreateBusinessEntity comes in four scopes, one payer,
''' all payers, one payer's recipients or all recipients, each returning a Boolean.
''' </summary>
Public MustInherit Class BaseFormPopupVm
    Inherits BaseVm

    Protected CurrFilerVm As FilerVm
    Protected Filers As List(Of FilerVm) = New List(Of FilerVm)

    Protected DtPayers As DataTable = New DataTable
    Protected DtRecipients As DataTable = New DataTable
    Protected DtRecipientsPerPayer As DataTable = New DataTable
    Protected DtEfile As DataTable = New DataTable
    Protected DtStateId As DataTable = New DataTable
    Protected DtAccounts As DataTable = New DataTable
    Protected DtBusinessEntity As DataTable = New DataTable

    Protected DtViewPayers As DataTable = New DataTable
    Protected DtViewRecipients As DataTable = New DataTable
    Protected DtViewBusinessEntity As DataTable = New DataTable
    Protected DtFormAlignments As DataTable = New DataTable

    Public MustOverride Function LinkPreviousBusinessEntity(ByRef fileLocation As String, ByRef businessEntities As DataTable) As String
    Public MustOverride Function LinkPreviousPayers(ByRef fileLocation As String, ByRef payers As DataTable) As String
    Public MustOverride Function LinkPreviousRecipients(fileLocation As String, ByRef recipients As DataTable) As String
    Public MustOverride Function LinkPreviousEfile(fileLocation As String, ByRef efile As DataTable) As String
    Public MustOverride Function ListOfRecipientsPerPayer(payerId As String, ByRef recipientList As DataTable) As String
    Public MustOverride Function LinkPreviousStateId(ByRef fileLocation As String, ByRef stateId As DataTable) As String
    Public MustOverride Function LinkPreviousFormAlignment(fileLocation As String, ByRef formAlignment As DataTable) As String

    Public MustOverride Function IsSqliteDb(filename As String) As Boolean
    Public MustOverride Function PayerExist(payerid As String) As Boolean
    Public MustOverride Function ArrangeColumns() As String
    Public MustOverride Function UpdateViewTempFilers() As Integer
    Public MustOverride Function DisplayPriorYearLocation() As String

    Public MustOverride Sub ResetBusinessEntityDescription()
    Public MustOverride Function CreateBusinessEntitySinglePayer(ByRef payerid As String) As Boolean
    Public MustOverride Function CreateBusinessEntityAllPayers() As Boolean
    Public MustOverride Function CreateBusinessEntityRecipientsOfOnePayer(ByRef payerid As String) As Boolean
    Public MustOverride Function CreateBusinessEntityAllRecipients() As Boolean

    Public MustOverride Sub CreateEfileAccountforPreparer()

    Public MustOverride Sub UpdateFormAlignments()
    Public MustOverride Sub UpdateStateOrProvince()

    Public MustOverride Sub GetPayerList()
    Public MustOverride Function CheckIsRegistration() As String

End Class
