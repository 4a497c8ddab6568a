' Backs up and restores the local SQL database, or copies its data file directly. BackupLocalDb
' and RestoreLocalDb each clear the connection pools and put a new connection and command into the
' shared fields. They then run one T-SQL batch with the file path passed as a parameter. On a
' caught failure they show a message box and return an empty string. A successful restore is
' followed by a database update task.
Imports System.Data.SqlClient

Public Class BackupRestoreVm
    Inherits _BaseVM

    Private _sqlCmd As SqlCommand
    Private _sqlConn As SqlConnection
    Private _strCmd As String = Nothing
    Private _strConn As String = Nothing
    ''' <summary>
    ''' Default backup folder under the application directory.
    ''' </summary>
    Public BackupPath As String = My.Application.Info.DirectoryPath & "\DbBackup"


    '******************************** "Backup and Restore Database Methods **********************************
    ''' <summary>
    ''' Copies the data file to backupFile, before a version update changes it.
    ''' </summary>
    Public Sub BackupDb(ByVal backupFile As String)
        ' Passing True overwrites an existing file at backupFile.
        System.IO.File.Copy(BaseVm.CurrentDbPath, backupFile, True)
    End Sub

    Public Function BackupLocalDb(ByRef backupDb As String) As String
         Dim strMsg As String = String.Empty
         Dim backupFile As String = backupDb
        _strConn = DbConnString
        ' Clearing the pools keeps idle pooled connections from holding sessions on the database.
        System.Data.SqlClient.SqlConnection.ClearAllPools()
         _sqlConn = New SqlConnection(_strConn)
         ' The database name is concatenated inside brackets, but the target file goes through a
         ' parameter. NOINIT appends to an existing backup set rather than overwriting it. STATS =
         ' 10 reports progress every ten percent.
         _strCmd = "BACKUP DATABASE [" & GetLocalDataPath() & "] TO DISK= @BackupFile WITH NOFORMAT, NOINIT, NAME = N'" & GetLocalDataPath() & "-Full Database Back', SKIP, NOREWIND, NOUNLOAD, STATS = 10"
        _sqlCmd = New SqlCommand(_strCmd, _sqlConn)
        ' A Nothing path is sent as an empty string.
        _sqlCmd.Parameters.AddWithValue("@BackupFile", If(backupFile, String.Empty))
        Try
            System.Data.SqlClient.SqlConnection.ClearAllPools()

            _sqlConn.Open()
            _sqlCmd.ExecuteNonQuery()

        Catch exception As ApplicationException
            MsgBox(exception.Message)
            _sqlConn.Close()
            ' An empty return string signals failure, since the success message is only built
            ' after the try block.
            Return strMsg
        Catch AccessViolationException As System.AccessViolationException
            MsgBox(AccessViolationException.Message)
            _sqlConn.Close()
            Return strMsg
        Catch sqlException As SqlException
            MsgBox(sqlException.Message)
            _sqlConn.Close()
            Return strMsg
        End Try

        strMsg = "Database backup successful: " & backupFile
        _sqlConn.Close()
        Return strMsg
    End Function

    Public Function RestoreLocalDb(ByRef filename As String) As String
        Dim strMsg As String = String.Empty

        _strConn = DbConnString
        System.Data.SqlClient.SqlConnection.ClearAllPools()
         _sqlConn = New SqlConnection(_strConn)

        ' Switching to master moves the session off the target database. Single_User with
        ' immediate rollback drops other connections so REPLACE can overwrite the database.
        ' Multi_User then reopens access.
        _strCmd = "USE master " & "ALTER DATABASE [" & GetLocalDataPath() & "] " & "SET single_User WITH Rollback Immediate " & "RESTORE DATABASE [" & GetLocalDataPath() & "] " & "FROM DISK = @RestoreFile WITH REPLACE " & "ALTER DATABASE [" & GetLocalDataPath() & "] SET Multi_User"

        _sqlCmd = New SqlCommand(_strCmd, _sqlConn)
        Try

            _sqlConn.Open()
            _sqlCmd = New SqlCommand(_strCmd, _sqlConn)
            _sqlCmd.Parameters.AddWithValue("@RestoreFile", If(filename, String.Empty))
            _sqlCmd.ExecuteNonQuery()
        Catch exception As ApplicationException
            MsgBox(exception.Message)
            _sqlConn.Close()
            Return strMsg
        Catch AccessViolationException As System.AccessViolationException
            MsgBox(AccessViolationException.Message)
            _sqlConn.Close()
            Return strMsg
        Catch sqlException As SqlException
            MsgBox(sqlException.Message)
            ' A failure mid-batch can leave the database in single-user mode, so access is reset
            ' before returning.
            SetLocalDbMultiUser()
            _sqlConn.Close()
            Return strMsg
        End Try

        _sqlConn.Close()
        ' Runs only after a successful restore, before success is reported.
        Dim dbu As New Forms.Popups.DbUpdateVm
        dbu.UpdateTask()

        strMsg = "Database restore successful."
        Return strMsg


    End Function

    Private Sub SetLocalDbMultiUser()
        Try
            ' The connection is reopened if closed. SqlExceptions are swallowed so the original
            ' error stays the one shown.
            If _sqlConn.State <> ConnectionState.Open Then _sqlConn.Open()
            Using cmd As New SqlCommand("USE master ALTER DATABASE [" & GetLocalDataPath() & "] SET Multi_User", _sqlConn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqlException
        End Try
    End Sub

    Private Function GetLocalDataPath() As String
        ' For example, "TFP for 2017" selects DatalocalpathTfp, and any unmatched name falls back
        ' to DatalocalpathAca.
        If SoftwareName = "LaserLink for 2017" Then
            Return DatalocalpathLsl
        Else
            If SoftwareName = "TFP for 2017" Then
                Return DatalocalpathTfp
            Else
                Return DatalocalpathAca
            End If
        End If
    End Function

End Class
