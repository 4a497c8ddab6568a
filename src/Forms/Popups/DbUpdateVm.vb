' Runs a SQL update script against the configured database on a worker thread, while the calling
' thread reports progress through ValueChanged. Update polls the worker once a second and reports
' 0, 20, 40, 60 or 80, and then 100 once the worker is done. UpdateTask runs the pending script
' file when it exists, then renames it with a timestamp and hides it. When there is no pending
' file, it reruns the script in the folder whose name sorts last. Script errors are caught inside
' UpdateTask, so progress still reaches 100 when a script fails.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities


Namespace Forms.Popups
	Public Class DbUpdateVm

		Public Sub New()
			MyBase.New()
        End Sub

		''' <summary>
		''' UpdateTask may point this at a file already in the folder, so it is kept on the instance
		''' rather than rebuilt per call.
		''' </summary>
		Private path As String = ConstantString.UpdateScriptFilePath & ConstantString.UpdateScriptFileName
		Public Sub Update()
			Dim t As Thread = New Thread(New ThreadStart(AddressOf UpdateTask))
			Dim e As New ValueEventArgs
			t.Start()
			Dim progress As Integer = 0
			' Each pass sleeps one second. If the worker has stopped, the pass reports 100 and
			' exits; otherwise it reports the current step and adds 20. After the pass that
			' reports 80, progress is 100 and the loop ends.
			Do
				Thread.Sleep(1000)
				If t.ThreadState = ThreadState.Stopped Then
					e.Value = 100
					OnValueChanged(e)
					Exit Do
				Else
					e.Value = progress
					OnValueChanged(e)
					progress = progress + 20
				End If

			Loop While progress <= 80

			' The value is still 80 only when the worker outlived all five steps: progress reached 100
			' and the loop condition failed. It waits for the worker before reporting 100.
			If e.Value = 80 Then
                t.Join()
				e.Value = 100
				OnValueChanged(e)

			End If

		End Sub

		Public Sub UpdateTask()


            ' ToString on the configuration entry gives its connection string. A missing
            ' TaxSoftwareConnection entry makes this line throw before any file is touched.
            Dim connStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString()
			If File.Exists(path) Then
				Dim file As New FileInfo(path)
				Dim sr As StreamReader = file.OpenText()
				Dim script As String = sr.ReadToEnd
                Try
                    DBUtils.ExecuteLongQuery(connStr, script)
                Catch ex As Exception
					Dim err As String = ex.Message
                End Try
				sr.Close()

				' Deletes every file in the script folder whose name is longer than the pending
				' script's name, which includes earlier UpdateScript_ archives. The file just run
				' has exactly that length, so it survives and is then renamed to UpdateScript_
				' plus a yyyyMMddHHmmss stamp.
				Dim DirInfo As DirectoryInfo = New DirectoryInfo(ConstantString.UpdateScriptFilePath)
				Dim Files() As System.IO.FileSystemInfo = DirInfo.GetFileSystemInfos()
				For Each tempFile As System.IO.FileSystemInfo In Files
					If tempFile.Name.Length > ConstantString.UpdateScriptFileName.Length Then
						tempFile.Delete()
					End If

				Next


				file.MoveTo(ConstantString.UpdateScriptFilePath & "UpdateScript_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".sql")
				file.Attributes = FileAttributes.Hidden
			Else
                Dim DirInfo As DirectoryInfo = New DirectoryInfo(ConstantString.UpdateScriptFilePath)
                Dim Files() As System.IO.FileSystemInfo = DirInfo.GetFileSystemInfos()
                ' With several files, the name that sorts last is taken. For archives named
                ' UpdateScript_ plus yyyyMMddHHmmss, that is the newest stamp. An empty folder
                ' ends the task without running anything.
                If Files.Length > 1 Then

                    path = Files.OrderByDescending(Function(tempFile) tempFile.Name).FirstOrDefault().FullName
                Else

                    If Files.Length <= 0 Then

                        Exit Sub

                    End If
                    path = Files.FirstOrDefault().FullName
                End If


                Dim file As New FileInfo(path)
				Dim sr As StreamReader = file.OpenText()
				Dim script As String = sr.ReadToEnd
                Try
                    DBUtils.ExecuteLongQuery(connStr, script)
                Catch ex As Exception
                    Dim err As String = ex.Message
                End Try
                sr.Close()
            End If


        End Sub

		''' <summary>
		''' Carries the progress percentage. Update reuses one instance for every event it raises,
		''' so a handler that keeps it will see its Value change later.
		''' </summary>
		Public Class ValueEventArgs
			Inherits EventArgs
			Public Value As Integer
		End Class

        Public Event ValueChanged(ByVal sender As Object, ByVal e As ValueEventArgs)

		Protected Sub OnValueChanged(ByVal e As ValueEventArgs)
			RaiseEvent ValueChanged(Me, e)
		End Sub

	End Class

End Namespace
