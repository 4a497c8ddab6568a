' Exposes the MDI host's filer list to payer views; GetData reloads the list from the host when
' the host reports filers.
Imports System.ComponentModel

Public Class MasterPayersVm
    Inherits _BaseVM

    Public Event RefreshData()

    Public Property Filers As BindingList(Of FilerVm)

    Private ReadOnly _currMdiHostVm As MdiHostVM

    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
        Filers = _currMdiHostVm.Filers
    End Sub

    ''' <summary>
    ''' There are no rules to check, so this always reports no errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return (New Dictionary(Of String, String))
    End Function

    Public Overrides Function GetData() As String
        If _currMdiHostVm.GetFilers > 0 Then
            Filers = _currMdiHostVm.Filers
        End If
    End Function
End Class
