' Supplies fixed caption and address strings for an about and product-key screen, and reads the
' stored product key with its partner site. The constructors leave the default MdiHostVm in place
' unless a host is passed in, and GetSoftwareProductKey queries through whichever host is held.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class AboutThisSoftwareVm
    Inherits BaseVm

    Public Sub New(ByVal applicationPermission As ApplicationPermissionEnum)
    End Sub

    ''' <summary>
    ''' Sharing the caller's host means the key lookup below goes through that host rather than
    ''' through the separately created default.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        CurrMdiHostVm = currentMdiHostVm
    End Sub

    Private Property CurrMdiHostVm As MdiHostVm = New MdiHostVm

    Public Property About As String = "About "
    Public Property AcaTitle As String = "ACA Software by LanraNix" '2.3.18 ACA software title taxversion
    Public Property KeyTestEntry As String = "Enter new key to test ..."
    Public Property KeyUpdate As String = "Change Product Key (Access Code)"
    Public Property Address As String = "123 Sample Road"
    Public Property CityStateZip As String = "Anytown, ST 00000"


    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Function GetSoftwareProductKey() As String
        Dim prepdata As DataTable = CurrMdiHostVm.GetDetails(QueryBuilder.GetPreparer)
        ' Only the first row is read, so key ABC with site xyz returns "ABC|xyz", and an empty
        ' result throws at Rows(0).
        Return prepdata.Rows(0)("ProductKey").ToString & "|" & prepdata.Rows(0)("PartnerSite").ToString
    End Function

End Class
