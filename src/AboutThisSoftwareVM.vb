' Declares a view model whose constructor takes a permission value but stores nothing.
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Enums

Public Class AboutThisSoftwareVM
    Inherits _BaseVM

    Sub New(applicationPermission As ApplicationPermissionEnum)


    End Sub

End Class
