Imports System.Reflection
Imports System.Windows.Forms

' The view models share static state (the data file path, the settings), so the test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A private copy of the built data file for one test class: the program's path (BaseVm.CurrentDbPath) and the
''' settings' |DataDirectory| both point at it.
''' </summary>
Public Class DataFile
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "taxsoftware-tests", Guid.NewGuid().ToString("N"))
    Public ReadOnly FilePath As String = Path.Combine(Folder, "Database", "DataFile", BaseVm.CurrentDb)

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "DataFile", BaseVm.CurrentDb), FilePath)
        BaseVm.CurrentDbPath = FilePath
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
    End Sub

    ''' <summary>Runs SQL on the copy, for arranging rows and for reading what the code stored.</summary>
    Public Function Query(sql As String) As DataTable
        Using conn As New SQLite.SQLiteConnection("Data Source=" & FilePath)
            conn.Open()
            Using da As New SQLite.SQLiteDataAdapter(sql, conn)
                Dim dt As New DataTable()
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLite.SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Answers the modal message boxes the code opens while it is alive (a Windows Forms timer ticks inside the box's
''' modal loop), and keeps their texts.
''' </summary>
Public Class MessageBoxes
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Private ReadOnly _timer As New Timer() With {.Interval = 20}
    ' Boxes another thread opens are answered on that thread (a Windows Forms timer ticks only on its own). The answer is
    ' posted, not waited for: one posted to a box that closes first may never run, and waiting for it would stop all later
    ' answers. A posted answer that runs after Dispose does nothing.
    Private _disposed As Boolean
    Private ReadOnly _workerBoxes As New Threading.Timer(AddressOf AnswerOnWorkers, Nothing, 50, 50)

    Public Sub New()
        AddHandler _timer.Tick, AddressOf Answer
        _timer.Start()
    End Sub

    Private Sub AnswerOnWorkers(state As Object)
        Try
            For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.InvokeRequired).ToList()
                box.BeginInvoke(New EventHandler(AddressOf Answer), box, EventArgs.Empty)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        If _disposed Then Return
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso Not f.InvokeRequired AndAlso f.DialogResult = DialogResult.None).ToList()
            Dim textField As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Texts.Add(If(textField Is Nothing, box.Text, CStr(textField.GetValue(box))))
            box.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
        _timer.Stop()
        _timer.Dispose()
        _workerBoxes.Dispose()
    End Sub
End Class
