' Reads e-file report data through two stored procedures. Each takes a SqlParameter array and runs
' against the DBConnString that the class inherits. The payer query for a form type always passes
' the e-file flag as 1. The employee query decrypts each row's TIN in place before it returns the
' table. Any error is shown in a message box, and the function then ends without returning a
' table.
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class EfileReportVm
    Inherits _BaseVM

    Public Property CurrMdiHostVm() As MdiHostVM

    Public Function GetFilterByFormType(ByRef FormType As String) As DataTable
        Try
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@FormType", FormType)
            params(1) = New SqlParameter("@IsEfile", 1)

            Return DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetPayerByFormType", params).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function GetEmployeeEfileByFilter(ByRef FormType As String, ByRef FilterId As String) As DataTable
        Try
            Dim params(3) As SqlParameter
            params(0) = New SqlParameter("@FormType", FormType)
            params(1) = New SqlParameter("@FilterId", FilterId)

            Dim dt As DataTable
            dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetEmployeeEfileByFilter", params).Tables(0)

            ' Each row is overwritten, so callers get plain TIN text, not the stored encrypted
            ' values.
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim TIN = DataEncryption.Decrypt(dt.Rows(i)("TIN").ToString())
                dt.Rows(i)("TIN") = TIN
            Next

            Return dt
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


End Class
