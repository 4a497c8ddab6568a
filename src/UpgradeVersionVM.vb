' Saves a new product key and title for the preparer and resets the account and registration
' fields. The method returns an empty string on success and an error message otherwise.
Imports System.Data.SqlClient
Public Class UpgradeVersionVM
    Inherits _BaseVM

    Public Function UpdateProductKey(ByRef key As String, ByRef title As String, Optional ByRef email As String = "") As String
        Dim result As String = String.Empty
        Try
            Dim sqlCommandText As String
            Dim _cmd As New SqlCommand()
            ' Only the row with PreparerEntityId 1 changes. The account, registration and install
            ' fields are cleared, so the preparer must register again.
            sqlCommandText = "UPDATE Preparer SET ProductKey = @key, ProductName = @title, PreparerEmail = @email, UserId = '', PartnerWebsite = '', IsAccountCreated = 'False', IsRegistered = 'False', InstallGuid = NULL, IsUsed = NULL, ErrorLink = '' WHERE PreparerEntityId = 1"
            _Context.Database.Connection.Open()
            _cmd.Connection = _Context.Database.Connection
            _cmd.CommandText = sqlCommandText
            ' A Nothing argument is sent as an empty string, so the parameter is never left
            ' without a value.
            _cmd.Parameters.AddWithValue("@key", If(key, String.Empty))
            _cmd.Parameters.AddWithValue("@title", If(title, String.Empty))
            _cmd.Parameters.AddWithValue("@email", If(email, String.Empty))
            ' If no row is affected, for example when entity 1 does not exist, the method reports
            ' the same error as a thrown exception.
            If _cmd.ExecuteNonQuery() > 0 Then
                result = String.Empty
            Else
                result = "Error occurs when saving the Product Key."
            End If

        Catch ex As Exception
            result = "Error occurs when saving the Product Key."
        Finally
            ' The connection closes on every path, including when Open itself failed.
            _Context.Database.Connection.Close()
        End Try
        Return result
    End Function

End Class
