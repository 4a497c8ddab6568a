''' <summary>
''' IsValidPassword first rejects null, blank or shorter-than-8 input, then uses regex lookaheads
''' requiring at least one uppercase letter, one lowercase letter, one digit and one of # ! @ $,
''' with total length 8 to 256 and no newline characters, since the dot does not match them.
''' "Passw0rd!" passes, while "passw0rd!" fails for lacking an uppercase letter, and any exception
''' during matching counts as failure. CanUpdateEmail is True only when a file exists at the
''' inherited EfileQaPath.
''' </summary>
Public Class LogInVm
    Inherits BaseVm

#Region "Methods"

    Public Function IsValidPassword(password As String) As Boolean

        If (String.IsNullOrWhiteSpace(password) OrElse (password.Length < 8)) Then
            Return False
        End If

        Dim regex As String = "^(?=.*?[A-Z])(?=.*?[a-z])(?=.*?[0-9])(?=.*?[#!@$]).{8,256}$"
        Try
            Dim pass As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(regex)

            If pass.IsMatch(password) = False Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function
    Public Function CanUpdateEmail() As Boolean
        If System.IO.File.Exists(EfileQaPath) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Class
