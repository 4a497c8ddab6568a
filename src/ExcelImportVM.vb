' Holds the state for an Excel import screen: the filer being worked on, a list of filers, and two
' data tables for errors and imported rows. The two-argument constructor stores the given filer
' and takes the host view model's Filers value as its own list. Validation always reports no
' errors.
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.Utilities.Helpers
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities.UIHelper

Public Class ExcelImportVM
    Inherits _BaseVM


    Public Event RefreshDataFilers()

    Private _CurrFilerVM As FilerVm

    Private _Filers As System.ComponentModel.BindingList(Of FilerVm)
    ''' <summary>
    ''' The setter accepts Nothing and raises no change notification when the list is replaced.
    ''' </summary>
    Public Property Filers() As System.ComponentModel.BindingList(Of FilerVm)
        Get
            Return _Filers
        End Get
        Set(value As System.ComponentModel.BindingList(Of FilerVm))
            _Filers = value
        End Set
    End Property
    ''' <summary>
    ''' This is protected so derived view models can fill it. It starts as an empty table with no
    ''' columns.
    ''' </summary>
    Protected DtError As New DataTable()

    Protected DtImportedExcel As New DataTable()

    Private _vm As _BaseExcelImport

    Public Sub New()
        'Default Constructor

    End Sub

    ''' <summary>
    ''' currentMdiHostVm is dereferenced, so passing Nothing throws a NullReferenceException.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVM, currentFilerVm As FilerVm)
        _CurrFilerVM = currentFilerVm
        Me.Filers = currentMdiHostVm.Filers
    End Sub

    ''' <summary>
    ''' A new empty dictionary is returned each time.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim hsError = New Dictionary(Of String, String)
        Return hsError
    End Function

    Public Sub ImportExcelFactory()

    End Sub

    Public Overrides Function CancelEdit() As String

        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String

        Return Nothing
    End Function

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

End Class
