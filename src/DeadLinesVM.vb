' Fetches filing deadline rows through the MDI host view model and binds them to a grid,
' optionally narrowed to one software version.
Imports LanraNix.TaxSoftware.Library

Public Class DeadLinesVm
    Inherits _BaseVM
    Private ReadOnly _currMdiHostVm As MdiHostVM

    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub DisplayDeadLines(softwareversion As String, dgv As System.Windows.Forms.DataGridView)

        Dim query = "SELECT * FROM FilingDeadlines "
        ' Version "1" skips the filter and lists every deadline; other versions have quotes
        ' doubled, so O'X becomes O''X.
        If softwareversion <> "1" Then
            query = query & "WHERE SoftwareVersion = '" & Replace(softwareversion, "'", "''") & "';"
        End If
        Dim dt As DataTable = _currMdiHostVm.GetDetails(query)

        dgv.DataSource = dt
        dgv.ClearSelection()

    End Sub
End Class
