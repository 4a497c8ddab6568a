''' <summary>
''' Abstract base for popup view models that bring earlier filing data into the current one,
''' extending _BaseVM. It fixes the operations a subclass must supply: loading payers, recipients
''' and e-file records from a file location into caller-supplied DataTables, listing one payer's
''' recipients, and creating business entities for a single payer, for all payers, or for their
''' recipients. The protected filer list and DataTables hold state that these overrides share. No
''' order of calls is enforced here.
''' </summary>
Public MustInherit Class BaseFormPopup
    Inherits _BaseVM
    ''' <summary>
    ''' The filer being worked on, set by subclasses; it starts as Nothing.
    ''' </summary>
    Protected CurrFilerVm As FilerVm
    Protected Filers As New List(Of FilerVm)
    Protected DtPayers As New DataTable
    Protected DtRecipients As New DataTable
     ''' <summary>
     ''' Filled per payer, alongside the table of all recipients.
     ''' </summary>
     Protected DtRecipientsPerPayer As New DataTable
    Protected DtEfile As New DataTable

    Public MustOverride Function LinkPreviousPayers(ByRef accessFileLocation As String, ByRef accessPayers As DataTable) As String
    Public MustOverride Function LinkPreviousRecipients(ByVal accessFileLocation As String, ByRef accessRecipients As DataTable) As String
    Public MustOverride Function LinkPreviousEfile(ByVal accessFileLocation As String, ByRef accessEfile As DataTable) As String
    Public MustOverride Function ListOfRecipientsPerPayer(ByVal payerId As String, ByRef accessRecipientList As DataTable) As String
    Public MustOverride Function PayerExist(ByVal payerid As String) As Boolean
    Public MustOverride Function ArrangeColumns() As String
    Public MustOverride Function DisplayPriorYearLocation() As String
    Public MustOverride Sub ResetBusinessEntityDescription()
    Public MustOverride Function CreateBusinessEntitySinglePayer(ByRef payerid As String) As Boolean
    Public MustOverride Function CreateBusinessEntityAllPayers() As Boolean
    Public MustOverride Function CreateBusinessEntityRecipientsOfOnePayer(ByRef payerid As String) As Boolean
    Public MustOverride Function CreateBusinessEntityAllRecipients() As Boolean
    Public MustOverride Sub CreateEfileAccountforPreparer()
    Public MustOverride Sub UpdateStateOrProvince()
    Public MustOverride Sub GetPayerList()
    Public MustOverride Sub CheckIsRegistration()

End Class
