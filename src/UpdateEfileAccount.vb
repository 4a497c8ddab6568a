Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class UpdateEfileAccount
    Inherits BaseVm

    ''' <summary>
    ''' Binds the five arguments as named SQLite parameters and runs QueryBuilder.UpdatePreparer
    ''' through the BaseVm connection string. None of the ByRef arguments is reassigned, so callers
    ''' see their values unchanged.
    ''' </summary>
    Public Sub CreateNewEfileAccount(ByRef email As String, ByRef website As String, ByRef isCreated As Boolean, ByRef resetPassword As String, ByRef isUsed As Boolean)


        ' The @ names here must match the placeholders in QueryBuilder.UpdatePreparer, or the
        ' values will not bind to the query.
        Dim PreparerParam(5) As SQLiteParameter
        PreparerParam(0) = New SQLiteParameter("@UserEmail", email)
        PreparerParam(1) = New SQLiteParameter("@PartnerWebsite", website)
        PreparerParam(2) = New SQLiteParameter("@IsAccountCreated", isCreated)
        ' The resetPassword argument is stored under the @ErrorLink parameter, not under a
        ' password-named one.
        PreparerParam(3) = New SQLiteParameter("@ErrorLink", resetPassword)
        PreparerParam(4) = New SQLiteParameter("@IsUsed", isUsed)

        ' DataConnString comes from BaseVm. The affected-row count is not checked here, so an
        ' update that matches no row passes silently.
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdatePreparer, PreparerParam)

    End Sub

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

End Class
