' Fills Windows Forms combo boxes for the reports screen with payers and with recipients, using
' tables from the host view model's GetDetails. Each list method runs its query, inserts an Id 0
' catch-all row at index 0 whose label depends on the host's SoftwareVersion, and binds the table
' to the given combo. RecipientList takes a payer Id, which typically comes from the payer combo's
' selected value, so PayerList normally runs first. Any exception is shown in a message box and
' swallowed, and both functions end without assigning a return value, so they return Nothing.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities
Public Class ReportsVM
    Inherits _BaseVM
    ''' <summary>
    ''' Set in the constructor to whatever the host's Filers property returns; as a reference type,
    ''' the list object is shared with the host rather than copied.
    ''' </summary>
    Private _Filers As BindingList(Of FilerVm)
    Property Filers As BindingList(Of FilerVm)
        Get
            Return _Filers
        End Get
        Set(ByVal value As BindingList(Of FilerVm))
            _Filers = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as a fresh MdiHostVM but is replaced by the host passed to the first constructor,
    ''' which all queries go through.
    ''' </summary>
    Dim _CurrMdiHostVm As New MdiHostVM
    Private Property CurrMdiHostVm() As MdiHostVM
        Get
            Return _CurrMdiHostVm
        End Get
        Set(ByVal value As MdiHostVM)
            _CurrMdiHostVm = value
        End Set
    End Property
    ''' <summary>
    ''' Order matters here: the host must be stored before Filers is read from it.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        CurrMdiHostVm = currentMdiHostVm
        Filers = CurrMdiHostVm.Filers
    End Sub
    Public Property CurrentFilerVm As FilerVm
    Sub New(ByVal applicationPermission As ApplicationPermissionEnum)
    End Sub
    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As System.Collections.Generic.Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        'method not used- as we need to create multiple datatable base on different query
    End Function
    ''' <summary>
    ''' Replaced on each PayerList call by the table GetDetails returns.
    ''' </summary>
    Protected DtPayers As New DataTable
    Public Function PayerList(ByVal cb As ComboBox) As String
        Try
            ' Each payer label is office code, two spaces, a bar, two spaces, then both entity
            ' names joined by a space, e.g. "C01  |  Name1 Name2".
            Dim QueryString As String = "select filer.Id as Id, bus.CompOfficeCode + '  |  ' + bus.EntityName1 + ' ' + bus.EntityName2 as LocationAndName from filer inner join BusinessEntity bus on filer.FilerEntityId = bus.Id"
            DtPayers = CurrMdiHostVm.GetDetails(QueryString)
            ' The returned table must already have Id and LocationAndName columns, or these
            ' assignments throw and the message box is shown instead.
            Dim dr As DataRow = DtPayers.NewRow()
            dr("Id") = 0
            If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.EfileAccount Then
                dr("LocationAndName") = "All Companies"
            Else
                dr("LocationAndName") = "All Payers"
            End If
            ' Inserted at position 0 so the Id 0 catch-all becomes the combo's first item.
            DtPayers.Rows.InsertAt(dr, 0)
            cb.ValueMember = "Id"
            cb.DisplayMember = "LocationAndName"
            cb.DataSource = DtPayers
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public AllRecipients As String = "All Recipients"
    Public NoneRecipient As String = "None"
    Public AllPayers As String = "All Payers"
    Public SelectRecipient As String = "Select Recipient(s)"
    Public SelectPayer As String = "Select Payer"
    Public SelectSortOption As String = "Select Sort Option"
    Public SelectTaxForm As String = "Select Form"
    Public MasterReport As String = "Master Database Report"
    Public PayerRecipientInfo As String = "Payer/Recipient Report"
    Public SummaryReport As String = "Summary Report"
    Public TotalsReport As String = "Totals Report"
    Protected DtRecipients As New DataTable
    ''' <summary>
    ''' Replaced on each RecipientList call by the table for the chosen payer and form.
    ''' </summary>
    Protected DtRecipientsPerPayer As New DataTable
    ''' <summary>
    ''' payer is parsed as a Long, and non-numeric text gives 0. An empty, unlisted or "Select Form"
    ''' taxform leaves the view name empty, so the general Recipient query is used.
    ''' </summary>
    Public Function RecipientList(ByRef payer As String, ByVal cb As ComboBox, Optional ByRef taxform As String = "") As String
        Try
            Dim TaxRecipientTable As String = String.Empty
            If taxform = "Select Form" Then TaxRecipientTable = String.Empty
            Dim QueryString As String
            If taxform = "1098" Then TaxRecipientTable = "vwTEMP_IrsForm1098PerRecipientPerFiler"
            If taxform = "1098-E" Then TaxRecipientTable = "vwTEMP_IrsForm1098ePerRecipientPerFiler"
            If taxform = "1095-C" Then TaxRecipientTable = "vwTEMP_IrsForm1095CPerRecipientPerFiler"
            If taxform = "1095-B" Then TaxRecipientTable = "vwTEMP_IrsForm1095BPerRecipientPerFiler"
            If taxform = "1098-T" Then TaxRecipientTable = "vwTEMP_IrsForm1098tPerRecipientPerFiler"
            If taxform = "1099-A" Then TaxRecipientTable = "vwTEMP_IrsForm1099aPerRecipientPerFiler"
            If taxform = "1099-B" Then TaxRecipientTable = "vwTEMP_IrsForm1099bPerRecipientPerFiler"
            If taxform = "1099-C" Then TaxRecipientTable = "vwTEMP_IrsForm1099cPerRecipientPerFiler"
            If taxform = "1099-CAP" Then TaxRecipientTable = "vwTEMP_IrsForm1099CapPerRecipientPerFiler"
            If taxform = "1099-DIV" Then TaxRecipientTable = "vwTEMP_IrsForm1099divPerRecipientPerFiler"
            If taxform = "1099-G" Then TaxRecipientTable = "vwTEMP_IrsForm1099gPerRecipientPerFiler"
            If taxform = "1099-INT" Then TaxRecipientTable = "vwTEMP_IrsForm1099intPerRecipientPerFiler"
            If taxform = "1099-LTC" Then TaxRecipientTable = "vwTEMP_IrsForm1099LtcPerRecipientPerFiler"
            If taxform = "1099-MISC" Then TaxRecipientTable = "vwTEMP_IrsForm1099miscPerRecipientPerFiler"
            If taxform = "1099-OID" Then TaxRecipientTable = "vwTEMP_IrsForm1099OidPerRecipientPerFiler"
            If taxform = "1099-PATR" Then TaxRecipientTable = "vwTEMP_IrsForm1099PatrPerRecipientPerFiler"
            If taxform = "1099-Q" Then TaxRecipientTable = "vwTEMP_IrsForm1099qPerRecipientPerFiler"
            If taxform = "1099-R" Then TaxRecipientTable = "vwTEMP_IrsForm1099rPerRecipientPerFiler"
            If taxform = "1099-S" Then TaxRecipientTable = "vwTEMP_IrsForm1099sPerRecipientPerFiler"
            If taxform = "1099-SA" Then TaxRecipientTable = "vwTEMP_IrsForm1099SaPerRecipientPerFiler"
            If taxform = "3921" Then TaxRecipientTable = "vwTEMP_IrsForm3921PerRecipientPerFiler"
            If taxform = "3922" Then TaxRecipientTable = "vwTEMP_IrsForm3922PerRecipientPerFiler"
            If taxform = "5498" Then TaxRecipientTable = "vwTEMP_IrsForm5498PerRecipientPerFiler"
            If taxform = "5498-ESA" Then TaxRecipientTable = "vwTEMP_IrsForm5498EsaPerRecipientPerFiler"
            If taxform = "5498-SA" Then TaxRecipientTable = "vwTEMP_IrsForm5498SaPerRecipientPerFiler"
            If taxform = "W-2" Then TaxRecipientTable = "vwTEMP_IrsFormW2PerRecipientPerFiler"
            If taxform = "W-2G" Then TaxRecipientTable = "vwTEMP_IrsFormW2gPerRecipientPerFiler"
            Dim payerId As Long = 0
            Long.TryParse(payer, payerId)
            ' With no form view, recipients come from Recipient joined to BusinessEntity and
            ' filtered by FilerId; otherwise the per-form view is filtered by CompFedId.
            If TaxRecipientTable = String.Empty Then
                QueryString = "select recip.RecipientEntityId as Id, bus.TaxId + ' | ' + bus.EntityName2 +  ' ' + bus.PersNameFirst + ' ' + bus.PersNameLast as TaxIdAndName from Recipient recip inner join BusinessEntity bus on recip.RecipientEntityId = bus.id where recip.FilerId = " & payerId.ToString()
            ElseIf TaxRecipientTable = "vwTEMP_IrsFormW2PerRecipientPerFiler" Or TaxRecipientTable = "vwTEMP_IrsForm1095BPerRecipientPerFiler" Then
                QueryString = "Select " & TaxRecipientTable & ".PERSID AS Id, " & TaxRecipientTable & ".R_SSN + ' | ' + " & TaxRecipientTable & ".R_FNAME + ' ' + " & TaxRecipientTable & ".R_LNAME AS TaxIdAndname FROM " & TaxRecipientTable & " Where CompFedId = " & payerId.ToString()
            Else
                QueryString = "Select " & TaxRecipientTable & ".PERSID AS Id, " & TaxRecipientTable & ".R_SSN + ' | ' + " & TaxRecipientTable & ".R_NAME2 + ' ' + " & TaxRecipientTable & ".R_FNAME + ' ' + " & TaxRecipientTable & ".R_LNAME AS TaxIdAndname FROM " & TaxRecipientTable & " Where CompFedId = " & payerId.ToString()
            End If
            ' The alias TaxIdAndname still matches the TaxIdAndName lookups below because
            ' DataTable column lookup falls back to a case-insensitive match.
            DtRecipientsPerPayer = CurrMdiHostVm.GetDetails(QueryString)
            For index As Integer = 0 To DtRecipientsPerPayer.Rows.Count - 1
                ' The label is split on the bar, so arr(0) is the tax id text before it, including
                ' the trailing space from ' | '.
                Dim arr As String() = DtRecipientsPerPayer.Rows(index)("TaxIdAndName").ToString().Split("|"c)
                Dim taxid As String = String.Empty
                ' A blank tax id, such as a label of " | Ann Lee", makes arr(0) a single space, so
                ' the label becomes arr(1), " Ann Lee". An entirely empty label stays empty.
                If String.IsNullOrEmpty(arr(0).ToString()) Or arr(0).ToString() = " " Then
                    taxid = String.Empty
                    DtRecipientsPerPayer.Rows(index)("TaxIdAndName") = If(arr.Length > 1, arr(1), String.Empty)
                Else
                    ' Otherwise the stored tax id is decrypted, and every occurrence of the stored
                    ' text in the label is replaced with the decrypted value.
                    taxid = DataEncryption.Decrypt(arr(0))
                    DtRecipientsPerPayer.Rows(index)("TaxIdAndName") = DtRecipientsPerPayer.Rows(index)("TaxIdAndName").ToString().Replace(arr(0), taxid)
                End If
            Next
            ' The catch-all row is always added. It reads "All Employees" or "All Recipients" when
            ' the query returned rows, and "None" when it returned none, so the combo always has
            ' at least one item.
            Dim dr As DataRow = DtRecipientsPerPayer.NewRow()
            If DtRecipientsPerPayer.Rows.Count > 0 Then
                dr("Id") = 0
                If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.EfileAccount Then
                    dr("TaxIdAndName") = "All Employees"
                Else
                    dr("TaxIdAndName") = "All Recipients"
                End If
            Else
                dr("Id") = 0
                dr("TaxIdAndName") = "None"
            End If
            ' At index 0 it comes first, so Id 0 is the value selected by default.
            DtRecipientsPerPayer.Rows.InsertAt(dr, 0)
            ' This method sets DataSource before ValueMember and DisplayMember, whereas PayerList
            ' sets the members first.
            cb.DataSource = DtRecipientsPerPayer
            cb.ValueMember = "Id"
            cb.DisplayMember = "TaxIdAndName"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
End Class
