' Reads and writes two display flags, IsTestPrint and isCorrectMessage, on the Preparer table
' through an MdiHostVM that the constructor creates. The update methods write the given text into
' that column of every Preparer row, since the statements have no WHERE clause, with single quotes
' doubled. The check methods read the first row and return True only when the stored text is
' exactly "True".
Imports System.Data.SqlClient

Public Class PopupMessage

    Public Sub New()
        CurrMdiHostVm = New MdiHostVM
    End Sub
    Private Property CurrMdiHostVm() As MdiHostVM

    ' update test print message
    Public Sub UpdateTestPrintMsg(ByRef bShow As String)

        Dim SqlQuery As String
        SqlQuery = "UPDATE Preparer SET IsTestPrint = '" & Replace(bShow, "'", "''") & "'"
        CurrMdiHostVm.UpdateDetails(SqlQuery)
    End Sub

    ' update the Correct Messages
    Public Sub UpdateCorrectMsg(ByRef bShow As String)

        Dim SqlQuery As String
        SqlQuery = "UPDATE Preparer SET isCorrectMessage = '" & Replace(bShow, "'", "''") & "'"
        CurrMdiHostVm.UpdateDetails(SqlQuery)
    End Sub

    Public Function CheckTestPrint() As Boolean
        Dim flag As Boolean = False
        Try
            Dim bCheck As String = String.Empty
            Dim sqlQuery As String = "SELECT IsTestPrint from Preparer"
            Dim dt As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
            ' An empty Preparer table makes Rows(0) throw, and the empty Catch then leaves the
            ' result False.
            If dt.Rows(0)("IsTestPrint").ToString() = "True" Then
                flag = True
            Else
                flag = False
            End If

        Catch ex As Exception

        End Try
        Return flag
    End Function


    Public Function CheckCorrection() As Boolean
        Dim flag As Boolean = False
        Try
            Dim bCheck As String = String.Empty
            Dim sqlQuery As String = "SELECT isCorrectMessage from Preparer"
            Dim dt As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
            ' Follows the same rule as CheckTestPrint: any value other than the exact text "True",
            ' or any read error, gives False.
            If dt.Rows(0)("isCorrectMessage").ToString() = "True" Then
                flag = True
            Else
                flag = False
            End If

        Catch ex As Exception

        End Try
        Return flag
    End Function


End Class
