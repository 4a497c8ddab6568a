' Builds the payer and recipient drop-down lists for the report screen. A ReportsVm borrows the
' host view model passed to its constructor, shares that host's filer list and runs every SQL
' string through the host's GetDetails. PayerList and RecipientList each turn a form label into a
' table or view name, query SQLite, put a row with Id 0 at the top and bind the resulting
' DataTable to a ComboBox. RecipientList reads its payer argument as a numeric filer id, the kind
' of value PayerList binds as the combo value. Both methods report errors in a message box and
' return an empty string.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Holds the host reference, the last loaded DataTables and a set of display labels used by the
''' report screen.
''' </summary>
Public Class ReportsVm
    Inherits BaseVm


    ''' <summary>
    ''' The constructor that takes a host sets this to the host's own BindingList. Because it is a
    ''' reference, items added or removed there show up here as well.
    ''' </summary>
    Private _Filers As BindingList(Of FilerVm)
    Public Property Filers As BindingList(Of FilerVm)
        Get
            Return _Filers
        End Get
        Set(value As BindingList(Of FilerVm))
            _Filers = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as a fresh default instance. Only the host-taking constructor replaces it, so the
    ''' other constructor queries through this default object.
    ''' </summary>
    Private _CurrMdiHostVm As MdiHostVm = New MdiHostVm
    Private Property CurrMdiHostVm() As MdiHostVm
        Get
            Return _CurrMdiHostVm
        End Get
        Set(value As MdiHostVm)
            _CurrMdiHostVm = value
        End Set
    End Property

    ''' <summary>
    ''' The host must be stored before Filers is read, because Filers is copied from CurrMdiHostVm.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        CurrMdiHostVm = currentMdiHostVm
        Me.Filers = CurrMdiHostVm.Filers

    End Sub
    ''' <summary>
    ''' Each PayerList or RecipientList call replaces the matching table with the one GetDetails
    ''' returns. Until then it is an empty table with no columns.
    ''' </summary>
    Protected DtPayers As DataTable = New DataTable
    Protected DtRecipients As DataTable = New DataTable
    Protected DtRecipientsPerPayer As DataTable = New DataTable
    ''' <summary>
    ''' PayerList and RecipientList write the same text as string literals rather than reading these
    ''' fields, so editing a field here does not change what the combos show.
    ''' </summary>
    Public AllRecipients As String = "All Recipients"
    Public AllEmployees As String = "All Employees"
    Public NoneRecipient As String = "None"
    Public AllPayers As String = "All Payers"
    Public AllEmployers As String = "All Companies"
    Public SelectRecipient As String = "Select Recipient(s)"
    Public SelectPayer As String = "Select Payer"
    Public SelectSortOption As String = "Select Sort Option"
    Public SelectTaxForm As String = "Select Form"
    Public MasterReport As String = "List of Payers Report"
    Public RecipientsReport As String = "List of Recipients Report"
    Public PayerRecipientInfo As String = "Payer/Recipient Report"
    Public SummaryReport As String = "Summary Report"
    Public TotalsReport As String = "Totals Report"

    Private _CurrentFilerVm As FilerVm
    Public Property CurrentFilerVm As FilerVm
        Get
            Return _CurrentFilerVm
        End Get
        Set(value As FilerVm)
            _CurrentFilerVm = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves CurrMdiHostVm as the default instance and Filers as Nothing, so Filers is empty after
    ''' this constructor.
    ''' </summary>
    Public Sub New(applicationPermission As ApplicationPermissionEnum)
    End Sub

    ''' <summary>
    ''' Each BaseVm override in this class throws NotImplementedException, so a caller that reaches
    ''' one through the base type gets that exception.
    ''' </summary>
    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Fills cb with payers. An empty or unlisted taxform lists every payer; a listed form adds a
    ''' FINISHED column and keeps only payers with a finished return of that form.
    ''' </summary>
    Public Function PayerList(cb As ComboBox, Optional ByRef taxform As String = "") As String
        ' Any exception raised from here down to the binding ends in the Catch, which shows its
        ' message and leaves cb as it was.
        Try
            ' The form label must exactly match one of the literals below to pick a table. An
            ' empty string, "Select Form" or any unlisted label leaves tableName empty, and that
            ' switches the query to the unfiltered payer list. The labels are distinct, so at most
            ' one If matches.
            Dim tableName As String = String.Empty
            If taxform = "Select Form" Then
                tableName = String.Empty
            End If
            If taxform = "1098" Then
                tableName = "IrsFormData1098"
            End If
            If taxform = "1098-E" Then
                tableName = "IrsFormData1098E"
            End If
            If taxform = "1098-T" Then
                tableName = "IrsFormData1098t"
            End If
            If taxform = "1095-B" Then
                tableName = "IrsFormData1095B"
            End If
            If taxform = "1095-C" Then
                tableName = "IrsFormData1095C"
            End If
            If taxform = "1099-A" Then
                tableName = "IrsFormData1099A"
            End If
            If taxform = "1099-B" Then
                tableName = "IrsFormData1099b"
            End If
            If taxform = "1099-C" Then
                tableName = "IrsFormData1099c"
            End If
            If taxform = "1099-CAP" Then
                tableName = "IrsFormData1099Cap"
            End If
            If taxform = "1099-DIV" Then
                tableName = "IrsFormData1099Div"
            End If
            If taxform = "1099-G" Then
                tableName = "IrsFormData1099G"
            End If
            If taxform = "1099-INT" Then
                tableName = "IrsFormData1099Int"
            End If
            If taxform = "1099-LTC" Then
                tableName = "IrsFormData1099Ltc"
            End If
            If taxform = "1099-MISC" Then
                tableName = "IrsFormData1099Misc"
            End If
            If taxform = "1099-NEC" Then
                tableName = "IrsFormData1099Nec"
            End If
            If taxform = "1099-OID" Then
                tableName = "IrsFormData1099Oid"
            End If
            If taxform = "1099-PATR" Then
                tableName = "IrsFormData1099Patr"
            End If
            If taxform = "1099-Q" Then
                tableName = "IrsFormData1099Q"
            End If
            If taxform = "1099-R" Then
                tableName = "IrsFormData1099R"
            End If
            If taxform = "1099-S" Then
                tableName = "IrsFormData1099S"
            End If
            If taxform = "1099-SA" Then
                tableName = "IrsFormData1099Sa"
            End If
            If taxform = "3921" Then
                tableName = "IrsFormData3921"
            End If
            If taxform = "3922" Then
                tableName = "IrsFormData3922"
            End If
            If taxform = "5498" Then
                tableName = "IrsFormData5498"
            End If
            If taxform = "5498-ESA" Then
                tableName = "IrsFormData5498Esa"
            End If
            If taxform = "5498-SA" Then
                tableName = "IrsFormData5498Sa"
            End If
            If taxform = "W-2" Then
                tableName = "IrsFormDataW2"
            End If
            If taxform = "W-2G" Then
                tableName = "IrsFormDataW2g"
            End If


            ' The query starts from recipients and uses inner joins, so a payer shows up only if
            ' it has at least one Recipient row. DISTINCT folds duplicate payer rows into one. The
            ' label reads as office code, then "  |  ", then first and last name, then entity
            ' name. CompOfficeCode and EntityName1 are not wrapped in ifnull, so a NULL in either
            ' makes the whole label NULL in SQLite.
            Dim strGetPayers As String = $"SELECT distinct Filer.Id AS Id, 
                    FilerEntity.CompOfficeCode  || '  |  ' || Trim(ifnull(FilerEntity.PersNameFirst, '') || ' ' || ifnull(FilerEntity.PersNameLast, ''))  || ' ' || 
                    FilerEntity.EntityName1  AS LocationAndName "
            If (tableName <> "") Then
                ' FINISHED is added only when a form table is joined. Since the WHERE clause keeps
                ' IsFinished = 1, every returned row carries 1 there.
                strGetPayers &= ", tb.IsFinished AS FINISHED "

            End If

            strGetPayers &= $"FROM BusinessEntity AS RecipientEntity INNER JOIN
                         Recipient ON RecipientEntity.Id = Recipient.RecipientEntityId INNER JOIN
                         Filer ON Recipient.FilerId = Filer.Id INNER JOIN
                         BusinessEntity AS FilerEntity ON Filer.FilerEntityId = FilerEntity.Id "

            ' Joining the form table on RecipientId and keeping only finished rows narrows the
            ' list to payers with a finished return of that form. Without a form, no WHERE clause
            ' is added.
            If (tableName <> "") Then
                strGetPayers &= $"INNER JOIN {tableName} As tb On Recipient.Id = tb.RecipientId
                    WHERE tb.IsFinished = 1;"
            End If
            DtPayers = CurrMdiHostVm.GetDetails(strGetPayers)


            ' A row with Id 0 stands for every payer. Its label follows the host's
            ' SoftwareVersion: "All Companies" for Employer and "All Payers" otherwise.
            Dim allRows As DataRow = DtPayers.NewRow
            allRows("Id") = 0
            If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.Employer Then
                allRows("LocationAndName") = "All Companies"
            Else
                allRows("LocationAndName") = "All Payers"
            End If


            ' Putting the row at index 0 makes it the first entry in the bound list.
            DtPayers.Rows.InsertAt(allRows, 0)

            ' The value and display members are set before DataSource here. RecipientList sets
            ' them in the opposite order.
            cb.ValueMember = "Id"
            cb.DisplayMember = "LocationAndName"
            cb.DataSource = DtPayers

        Catch ex As Exception
            ' On failure the method still returns String.Empty, so the return value never signals
            ' an error.
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lists the recipients of one payer for cb, either straight from Recipient and BusinessEntity
    ''' or from a per-form view when a listed form label is given.
    ''' </summary>
    Public Function RecipientList(ByRef payer As String, cb As ComboBox, Optional ByRef taxform As String = "") As String
        Try
            ' The label-to-view mapping uses exact literals, like PayerList. An unlisted or empty
            ' label leaves tableName empty, which selects the direct Recipient query.
            Dim tableName As String = String.Empty
            If taxform = "Select Form" Then
                tableName = String.Empty
            End If
            If taxform = "1095-C" Then
                tableName = "viewForm1095CPerRecipientPerFiler"
            End If
            If taxform = "1095-B" Then
                tableName = "viewForm1095BPerRecipientPerFiler"
            End If
            If taxform = "1098" Then
                tableName = "viewForm1098PerRecipientPerFiler"
            End If
            If taxform = "1098-E" Then
                tableName = "viewForm1098ePerRecipientPerFiler"
            End If
            If taxform = "1098-T" Then
                tableName = "viewForm1098tPerRecipientPerFiler"
            End If
            If taxform = "1099-A" Then
                tableName = "viewForm1099aPerRecipientPerFiler"
            End If
            If taxform = "1099-B" Then
                tableName = "viewForm1099bPerRecipientPerFiler"
            End If
            If taxform = "1099-C" Then
                tableName = "viewForm1099cPerRecipientPerFiler"
            End If
            If taxform = "1099-CAP" Then
                tableName = "viewForm1099CapPerRecipientPerFiler"
            End If
            If taxform = "1099-DIV" Then
                tableName = "viewForm1099divPerRecipientPerFiler"
            End If
            If taxform = "1099-G" Then
                tableName = "viewForm1099gPerRecipientPerFiler"
            End If
            If taxform = "1099-INT" Then
                tableName = "viewForm1099intPerRecipientPerFiler"
            End If
            If taxform = "1099-LTC" Then
                tableName = "viewForm1099LtcPerRecipientPerFiler"
            End If
            If taxform = "1099-MISC" Then
                tableName = "viewForm1099miscPerRecipientPerFiler"
            End If
            If taxform = "1099-NEC" Then
                tableName = "viewForm1099necPerRecipientPerFiler"
            End If
            If taxform = "1099-OID" Then
                tableName = "viewForm1099OidPerRecipientPerFiler"
            End If
            If taxform = "1099-PATR" Then
                tableName = "viewForm1099PatrPerRecipientPerFiler"
            End If
            If taxform = "1099-Q" Then
                tableName = "viewForm1099qPerRecipientPerFiler"
            End If
            If taxform = "1099-R" Then
                tableName = "viewForm1099rPerRecipientPerFiler"
            End If
            If taxform = "1099-S" Then
                tableName = "viewForm1099sPerRecipientPerFiler"
            End If
            If taxform = "1099-SA" Then
                tableName = "viewForm1099SaPerRecipientPerFiler"
            End If
            If taxform = "3921" Then
                tableName = "viewForm3921PerRecipientPerFiler"
            End If
            If taxform = "3922" Then
                tableName = "viewForm3922PerRecipientPerFiler"
            End If
            If taxform = "5498" Then
                tableName = "viewForm5498PerRecipientPerFiler"
            End If
            If taxform = "5498-ESA" Then
                tableName = "viewForm5498EsaPerRecipientPerFiler"
            End If
            If taxform = "5498-SA" Then
                tableName = "viewForm5498SaPerRecipientPerFiler"
            End If
            If taxform = "W-2" Then
                tableName = "viewFormW2PerRecipientPerFiler"
            End If
            If taxform = "W-2G" Then
                tableName = "viewFormW2gPerRecipientPerFiler"
            End If

            Dim strGetRecipientsForPayer As String

            Dim payerId As Long = 0
            ' TryParse leaves payerId at 0 when payer is not a whole number. For example, "12"
            ' gives 12, while "" or "abc" gives 0, which then filters on id 0.
            Long.TryParse(payer, payerId)

            ' Without a form, rows are filtered by Recipient.FilerId and the id is
            ' RecipientEntityId. With a view, rows are filtered by CompFedId and the id is PERSID.
            ' In both cases the label is the tax id, " | ", then the name parts.
            If tableName = String.Empty Then
                strGetRecipientsForPayer = $"Select recip.RecipientEntityId As Id, ifnull(bus.TaxId, '') || ' | ' || ifnull(bus.EntityName2, '') ||  ' ' || ifnull(bus.PersNameFirst, '') || ' ' || ifnull(bus.PersNameLast, '') as TaxIdAndName from Recipient recip inner join BusinessEntity bus on recip.RecipientEntityId = bus.id where recip.FilerId = {payerId}"
            ElseIf tableName = "viewFormW2PerRecipientPerFiler" Or tableName = "viewForm1095BPerRecipientPerFiler" Then
                ' These two views are read without R_NAME2. Each field is wrapped in ifnull, since in
                ' SQLite a NULL operand makes the whole concatenation NULL.
                strGetRecipientsForPayer = $"Select {tableName}.PERSID AS Id, ifnull({tableName}.R_SSN, '') || ' | ' || ifnull({tableName}.R_FNAME, '') || ' ' || ifnull({tableName}.R_LNAME, '') AS TaxIdAndname FROM {tableName} Where CompFedId = {payerId}"
            Else
                ' Every field is wrapped in ifnull so that one missing name part does not turn the
                ' label into NULL.
                strGetRecipientsForPayer = $"Select {tableName}.PERSID AS Id, ifnull({tableName}.R_SSN, '') || ' | ' || ifnull({tableName}.R_NAME2, '') || ' ' || ifnull({tableName}.R_FNAME, '') || ' ' || ifnull({tableName}.R_LNAME, '') AS TaxIdAndname FROM {tableName} Where CompFedId = {payerId}"
            End If


            ' Replaces the previous per-payer table. The loop below rewrites labels in this new
            ' table in place.
            DtRecipientsPerPayer = CurrMdiHostVm.GetDetails(strGetRecipientsForPayer)

            ' Each label is split at "|". The first part is the stored tax id plus the trailing
            ' space from " | ". If that part is empty or a single space, meaning no tax id, only
            ' the text after the bar is kept, for example " | First Last" becomes " First Last".
            ' Otherwise that part is decrypted and substituted back into the label with Replace.
            For r As Integer = 0 To DtRecipientsPerPayer.Rows.Count - 1
                Dim taxIdName = DtRecipientsPerPayer.Rows(r)("TaxIdAndName").ToString
                Dim taxIdAndNameParts() As String = taxIdName.Split({"|"c}, StringSplitOptions.None)
                If (String.IsNullOrEmpty(taxIdAndNameParts(0).ToString()) Or taxIdAndNameParts(0).ToString() = " ") Then
                    DtRecipientsPerPayer.Rows(r)("TaxIdAndName") = taxIdAndNameParts(1)
                Else
                    Dim decryptedTaxId As String = DataEncryption.Decrypt(taxIdAndNameParts(0))
                    DtRecipientsPerPayer.Rows(r)("TaxIdAndName") = DtRecipientsPerPayer.Rows(r)("TaxIdAndName").ToString().Replace(taxIdAndNameParts(0), decryptedTaxId)
                End If
            Next

            ' The top row always has Id 0. It says "All Employees" for Employer or "All
            ' Recipients" when recipients were found, and "None" when the query returned no rows.
            ' The count is checked before the row is inserted.
            Dim allRows As DataRow = DtRecipientsPerPayer.NewRow
            If DtRecipientsPerPayer.Rows.Count > 0 Then
                allRows("Id") = 0
                If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.Employer Then
                    allRows("TaxIdAndName") = "All Employees"
                Else
                    allRows("TaxIdAndName") = "All Recipients"
                End If
            Else
                allRows("Id") = 0
                allRows("TaxIdAndName") = "None"
            End If
            DtRecipientsPerPayer.Rows.InsertAt(allRows, 0)
            ' DataSource is bound before the value and display members are set.
            cb.DataSource = DtRecipientsPerPayer
            cb.ValueMember = "Id"
            cb.DisplayMember = "TaxIdAndName"

        Catch ex As Exception
            ' Any failure, including in the decrypt step, stops the loop at that row, leaves cb
            ' with its previous binding and shows only the message text.
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function
End Class
