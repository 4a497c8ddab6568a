' Keeps product registration state on the Preparer table. It uses the _Context inherited from
' _BaseVM both for LINQ queries and as the connection for hand-built SqlCommands.
' ValidateProductKey matches a key and title against SoftwareProductKey. UpdateProductKey and
' HasRegistered write to the preparer whose entity id is 1. Each raw command opens the context's
' connection itself, so the connection must be closed on entry, because Open throws on a
' connection that is already open.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports System.Data.Entity

Public Class RegistrationVM
    Inherits _BaseVM

    Public Sub CheckSoftwareTitle(title As String)
        Dim flag As Boolean = _Context.Preparers.Any(Function(x) x.ProductName = title)

    End Sub

    Public Function CheckProductKey() As Boolean
        Dim flag As Boolean
        ' True when at least one Preparer row holds a product key other than the empty string; an
        ' empty table gives False.
        If _Context.Preparers.Any(Function(x) x.ProductKey <> String.Empty) = False Then
            flag = False
        Else
            flag = True
        End If

        Return flag

    End Function

    Public Function ValidateProductKey(ByRef key As String, ByRef title As String) As Boolean
        Dim checkExistCmd As New SqlCommand()
        Dim checkExistQuery As String

        checkExistQuery = "SELECT CodeNumber FROM SoftwareProductKey WHERE CodeNumber = @CodeNumber And SoftwareTitle = @SoftwareTitle"
        checkExistCmd.CommandText = checkExistQuery
        ' If(...) replaces a Nothing argument with an empty string, so the parameter always
        ' carries a value.
        checkExistCmd.Parameters.AddWithValue("@CodeNumber", If(key, String.Empty))
        checkExistCmd.Parameters.AddWithValue("@SoftwareTitle", If(title, String.Empty))
        checkExistCmd.CommandType = CommandType.Text
        checkExistCmd.Connection = _Context.Database.Connection

        _Context.Database.Connection.Open()
        ' ExecuteScalar returns the first column of the first matching row, or Nothing when no row
        ' matches. VB compares Nothing as equal to String.Empty, so no match leads to False.
        Dim value As String = checkExistCmd.ExecuteScalar()
        _Context.Database.Connection.Close()
        ' For example, a key stored under one title and checked with another title finds no row
        ' and returns False.
        If (value <> String.Empty) Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Function UpdateProductKey(ByRef key As String, ByRef taxversion As String, ByRef title As String, Optional ByRef email As String = "") As String

        Dim rsOutput As String = String.Empty
        Try
            Dim cmd As New SqlCommand()
            Dim Query As String
            ' taxversion is stored in softwaretitle and title in ProductName, so the argument
            ' order decides which column gets which text.
            Query = "UPDATE Preparer SET ProductKey = @ProductKey, softwaretitle = @SoftwareTitle, ProductName = @ProductName, PreparerEmail = @PreparerEmail WHERE PreparerEntityId = 1"

            _Context.Database.Connection.Open()

            cmd.Connection = _Context.Database.Connection
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@ProductKey", If(key, String.Empty))
            cmd.Parameters.AddWithValue("@SoftwareTitle", If(taxversion, String.Empty))
            cmd.Parameters.AddWithValue("@ProductName", If(title, String.Empty))
            cmd.Parameters.AddWithValue("@PreparerEmail", If(email, String.Empty))
            ' If no rows are affected, as when no preparer has entity id 1, the error text is
            ' returned. Success returns an empty string, so callers test for an empty result.
            Dim rs As Integer = cmd.ExecuteNonQuery()
            If rs > 0 Then
                rsOutput = String.Empty
            Else
                rsOutput = "Error occurs when saving the Product Key"
            End If
        Catch ex As Exception

        Finally
            _Context.Database.Connection.Close()
        End Try

        Return rsOutput
    End Function

    Public Sub HasRegistered()
        Try
            Dim cmd As New SqlCommand()
            Dim Query As String
            Query = "UPDATE Preparer SET IsRegistered = 'True' WHERE PreparerEntityId = 1"

            _Context.Database.Connection.Open()
            cmd.Connection = _Context.Database.Connection
            cmd.CommandText = Query
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Closing in Finally leaves the shared connection closed even after an error, so the
            ' next raw command on this context can open it again.
            _Context.Database.Connection.Close()
        End Try

    End Sub


End Class
