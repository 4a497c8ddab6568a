Public Class DbUpdateVm
    Public Event ValueChanged(sender As Object, e As ValueEventArgs)

    Public Class ValueEventArgs
        Inherits EventArgs

        Public Value As Integer
    End Class

    Protected Sub OnValueChanged(e As ValueEventArgs)

        ' Here we are raising an event of our own defined with ValueEventArgs parameters

        RaiseEvent ValueChanged(Me, e)

    End Sub

    Public CurrMdiHostVm As MdiHostVm = New MdiHostVm

    ''' <summary>
    ''' The result of UpdateTask is always String.Empty, so it is not used.
    ''' </summary>
    Public Sub Update()
        Dim result = UpdateTask()
    End Sub

    Public Function UpdateTask() As String

        Dim currentVersion = "v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision

        CurrMdiHostVm.UpdateDatabaseBeforeLaunch(currentVersion)

        Return String.Empty

    End Function
End Class
