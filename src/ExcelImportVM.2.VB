Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel
Imports LanraNix.TaxSoftware.Enums


Public Class ExcelImportVm
    Inherits BaseVm

    Private _currFilerVm As FilerVm
    Property Filers As BindingList(Of FilerVm)
    Protected DtError As New DataTable
    Protected DtImportedExcel As New DataTable
    Private _vm As BaseExcelImport


    Public Sub New()
    End Sub


    Public Sub New(currentMdiHostVm As MdiHostVm,
                   currentFilerVm As FilerVm)
        _currFilerVm = currentFilerVm
        Filers = currentMdiHostVm.Filers
    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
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

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

End Class
