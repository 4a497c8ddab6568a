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

End Class
