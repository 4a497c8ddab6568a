' Base class that gives subclasses a TaxSoftwareDataEntities context created per instance and the
' TaxSoftwareConnection string, read from configuration on each access.
Imports System
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports LanraNix.TaxSoftware.Model
Imports System.Configuration
Imports System.ServiceModel
Imports LanraNix.TaxSoftware.EfileService
Imports LanraNix.Utilities

Public Class _Base
    Protected _Context As New TaxSoftwareDataEntities()

    Protected ReadOnly Property DBConnString() As String
        Get
            Return ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
        End Get
    End Property

End Class
