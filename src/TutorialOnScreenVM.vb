' Reads and sets the tutorial display flag on the Preparer table through an MdiHostVM that each
' instance creates for itself. CheckTutorial reads the flag, and UpdateDisplayTutorial writes a
' new value back.
Imports LanraNix.TaxSoftware.Enums

Public Class TutorialOnScreenVM

    Private _CurrMdiHostVm As MdiHostVM = New MdiHostVM
    ''' <summary>
    ''' Public help addresses exposed for the tutorial screen.
    ''' </summary>
    Public HowToUseACA As String = "https://help.example/entries/83079189-How-to-Use-ACA-software"
    Public HowToUseSoftware As String = "https://help.example/entries/83008349-How-To-Use-Your-Tax-Software-Video"
    Public CreateEmployee As String = "https://help.example/entries/82904595-How-to-Create-an-ACA-Form"
    Public CreateRecipient As String = "http://help.example/entries/50796995-How-to-create-Recipients"
    Private Property CurrMdiHostVm() As MdiHostVM
        Get
            Return _CurrMdiHostVm
        End Get
        Set(value As MdiHostVM)
            _CurrMdiHostVm = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False if the Preparer query throws, including when it returns no rows, because
    ''' Rows(0) then fails. The exception message is shown to the user.
    ''' </summary>
    Public Function CheckTutorial() As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim strMsg As String = String.Empty
            Dim sqlCommand As String = "SELECT hasTutorials from Preparer"

            ' Only the first row is checked. The test is an exact text match, so a stored "true"
            ' or "1" counts as False.
            If CurrMdiHostVm.GetDetails(sqlCommand).Rows(0)("hasTutorials").ToString() = "True" Then
                bReturn = True
            Else
                bReturn = False
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return bReturn

    End Function

    Public Sub UpdateDisplayTutorial(ByRef bShow As String)
        ' Doubling single quotes keeps the value inside the SQL string literal. There is no WHERE
        ' clause, so every Preparer row gets the new value.
        Dim sqlCommand As String = ("UPDATE Preparer SET hasTutorials = '" & Replace(bShow, "'", "''") & "'")
        CurrMdiHostVm.UpdateDetails(sqlCommand)
    End Sub
End Class
