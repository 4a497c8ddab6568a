' Stores and reads two Preparer flags, IsTestPrint and isCorrectMessage, through a privately
' created MdiHostVm, writing the given text and reading it back as a Boolean.
Imports LanraNix.Utilities

Public Class PopupMessageVm


    Public Sub New()
        'NOP;
    End Sub

    Private Property CurrMdiHostVm As MdiHostVm = New MdiHostVm

    Public Sub UpdateTestPrintMsg(ByRef bShow As String)
        ' With no WHERE clause, every Preparer row is set; single quotes are doubled, so O'Neil
        ' becomes 'O''Neil' in the SQL and stays one literal.
        Dim query As String = "UPDATE Preparer SET IsTestPrint = '" & Replace(bShow, "'", "''") & "';"
        CurrMdiHostVm.UpdateDetails(query)
    End Sub

    Public Sub UpdateCorrectMsg(ByRef bShow As String)
        Dim query As String = "UPDATE Preparer SET isCorrectMessage = '" & Replace(bShow, "'", "''") & "';"
        CurrMdiHostVm.UpdateDetails(query)
    End Sub

    Public Function CheckTestPrint() As Boolean
        Dim bResult As Boolean = False
        Try
            Dim query As String = "SELECT IsTestPrint from Preparer;"
            Dim dt As DataTable = CurrMdiHostVm.GetDetails(query)
            ' Only the exact text True reads as True; true, 1 or no row gives False, the last
            ' because Rows(0) throws into the empty Catch.
            If dt.Rows(0)("IsTestPrint").ToString = "True" Then
                bResult = True
            Else
                bResult = False
            End If
        Catch ex As Exception

        End Try
        Return bResult
    End Function

    Public Function CheckCorrection() As Boolean
        Dim bResult As Boolean = False
        Try
            Dim query As String = "SELECT isCorrectMessage from Preparer"
            Dim dt As DataTable = CurrMdiHostVm.GetDetails(query)
            If dt.Rows(0)("isCorrectMessage").ToString = "True" Then
                bResult = True
            Else
                bResult = False
            End If
        Catch ex As Exception
        End Try
        Return bResult
    End Function


End Class
