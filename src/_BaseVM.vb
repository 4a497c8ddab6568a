Imports LanraNix.TaxSoftware.Enums

''' <summary>
''' Base of the older view models. It works on the same data file and folders as BaseVm, so the
''' shared settings below are BaseVm's own. The data operations do nothing unless a subclass
''' overrides them.
''' </summary>
Public MustInherit Class _BaseVM
    Inherits _Base

    Private _SoftwareName As String = SoftwareTitle
    Private _IsDirty As Boolean

    Public Shared Property SoftwareTitle As String
        Get
            Return BaseVm.SoftwareTitle
        End Get
        Set(value As String)
            BaseVm.SoftwareTitle = value
        End Set
    End Property

    Public Shared Property SoftwareTaxYear As Integer
        Get
            Return BaseVm.SoftwareTaxYear
        End Get
        Set(value As Integer)
            BaseVm.SoftwareTaxYear = value
        End Set
    End Property

    Public Shared ReadOnly Property DataConnString As String
        Get
            Return Base.DataConnString
        End Get
    End Property

    ''' <summary>
    ''' The data file of each edition; all editions keep their data in the one file.
    ''' </summary>
    Protected ReadOnly Property DatalocalpathAca As String
        Get
            Return BaseVm.CurrentDbPath
        End Get
    End Property

    Protected ReadOnly Property DatalocalpathLsl As String
        Get
            Return BaseVm.CurrentDbPath
        End Get
    End Property

    Protected ReadOnly Property DatalocalpathTfp As String
        Get
            Return BaseVm.CurrentDbPath
        End Get
    End Property

    Public Property SoftwareVersion As ApplicationPermissionEnum = ApplicationPermissionEnum.MyTest

    ''' <summary>
    ''' Copied from SoftwareTitle when the instance is built.
    ''' </summary>
    Public ReadOnly Property SoftwareName As String
        Get
            Return _SoftwareName
        End Get
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal bDirty As Boolean)
            _IsDirty = bDirty
        End Set
    End Property

    Public Overridable Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    Public Overridable Function CancelEdit() As String
        Return String.Empty
    End Function

    Public Overridable Function Add() As String
        Return String.Empty
    End Function

    Public Overridable Function Delete() As String
        Return String.Empty
    End Function

    Public Overridable Function GetData() As String
        Return String.Empty
    End Function

    Public Overridable Function GetData(ByVal id As Integer) As String
        Return String.Empty
    End Function

    Public Overridable Function Update() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

End Class
