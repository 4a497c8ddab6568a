' Reads and writes the Preparer table's hasTutorials flag through an MdiHostVm, and holds the
' help-page strings and header suffix used by the on-screen tutorial.
Imports LanraNix.TaxSoftware.Enums

Public Class TutorialOnScreenVm

    Private Property CurrMdiHostVm As New MdiHostVm

    Public Function CheckTutorial() As Boolean
        Dim tutBoolean As Boolean = False
        Try
            Dim strQuery As String = "SELECT hasTutorials from Preparer;"
            Dim result = CurrMdiHostVm.GetDetails(strQuery)

            ' Only the first row is read, and the flag is on only when its text is exactly "True".
            ' An empty table makes Rows(0) throw, so the catch shows the message and False is
            ' returned.
            If result.Rows(0)("hasTutorials").ToString = "True" Then
                tutBoolean = True
            Else
                tutBoolean = False
            End If
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try

        Return tutBoolean
    End Function

    Public Sub UpdateDisplayTutorial(ByRef bShow As String)
        ' The statement has no WHERE clause, so every Preparer row gets this value. Single quotes
        ' are doubled so the text stays one SQL literal.
        Dim sql As String = "UPDATE Preparer SET hasTutorials = '" & Replace(bShow, "'", "''") & "'"
        CurrMdiHostVm.UpdateDetails(sql)
    End Sub

    Public HowToUseAca As String = "https://support.vendor.example/hc/en-us/articles/43253494736027"
    Public HowToUseSoftware As String = "https://support.vendor.example/hc/en-us/articles/43252586890523"
    Public CreateEmployee As String = "https://support.vendor.example/hc/en-us/articles/210237986"
    Public CreateRecipient As String = "https://support.vendor.example/hc/en-us/articles/210240286"
    Public RegisterSite As String = "http://www.vendor.example/html/register.html"
    Public SupportSite As String = "https://support.vendor.example/hc/en-us"
    Public TutorialHeader As String = " - On-Screen Instructions"

End Class
