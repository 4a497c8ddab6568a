' Checks, validates and stores the product key and registration state kept in the Preparer table,
' matching keys against SoftwareProductKey through a public MdiHostVm. CheckProductKey reads the
' stored key and clears it when it has no match, ValidateProductKey tests a key against a software
' title, UpdateProductKey and HasRegistered write to the Preparer row with PreparerEntityId 1, and
' GetPartnerSite looks up a key's partner site with a parameterized query.
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class RegistrationVm
    Inherits BaseVm


    Public CurrMdiHostVm As MdiHostVm = New MdiHostVm

    Public Property EmailAndKey As String = "Your product key and email have been applied."
    Public Property ProdKeyOnly As String = "Your product key has been applied."


#Region "Methods"

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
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

    Public Function CheckProductKey() As Boolean

        Dim result As Boolean = False
        Try
            ' ProductKey <> '' also leaves out NULL keys, since comparing NULL is never true in
            ' SQL, so the row read below holds text.
            Dim dt As DataTable = CurrMdiHostVm.GetDetails("Select ProductKey FROM Preparer WHERE ProductKey <> '';")
            If dt.Rows.Count > 0 Then 'get product key from preparer table
                Dim ProductKey As String = dt.Rows(0)("ProductKey")
                Dim dtProduct As DataTable = CurrMdiHostVm.GetDetails("SELECT CodeNumber FROM SoftwareProductKey WHERE CodeNumber = '" & Replace(ProductKey, "'", "''") & "';")

                If dtProduct.Rows.Count > 0 Then
                    result = True
                Else
                    ' A stored key with no SoftwareProductKey match is blanked on every Preparer
                    ' row, so the next check finds no key at all.
                    CurrMdiHostVm.UpdateDetails("UPDATE Preparer SET ProductKey = '';")
                    result = False
                End If

            Else
                result = False
            End If

        Catch ex As Exception

        End Try
        ' Any exception leaves result at False, since True is only set after both queries succeed.
        result = result
        Return result

    End Function

    Public Function ValidateProductKey(ByRef key As String, ByRef title As String) As Boolean
        Dim result As Boolean
        ' Key and title must match on the same row; a correct key under another title still
        ' returns False.
        Dim dt As DataTable = CurrMdiHostVm.GetDetails("SELECT CodeNumber FROM SoftwareProductKey WHERE CodeNumber = '" & Replace(key, "'", "''") & "' And SoftwareTitle = '" & Replace(title, "'", "''") & "';")
        If dt.Rows.Count > 0 Then
            result = True
        Else
            result = False
        End If
        result = result
        Return result
    End Function


    Public Function UpdateProductKey(ByRef key As String, ByRef taxversion As String, ByRef title As String, ByRef partnersite As String, Optional ByRef email As String = "") As String

        Dim constr As String = String.Empty
        Try
            Dim query As String
            ' An empty or Nothing email keeps PreparerEmail as it is; taxversion goes to
            ' softwaretitle and title to ProductName.
            If String.IsNullOrEmpty(email) Then

                query = "UPDATE Preparer SET ProductKey = '" & Replace(key, "'", "''") & "', softwaretitle = '" & Replace(taxversion, "'", "''") & "', ProductName = '" & Replace(title, "'", "''") & "', PartnerWebsite = '" & Replace(partnersite, "'", "''") & "' WHERE PreparerEntityId = 1;"
            Else
                query = "UPDATE Preparer SET ProductKey = '" & Replace(key, "'", "''") & "', softwaretitle = '" & Replace(taxversion, "'", "''") & "', ProductName = '" & Replace(title, "'", "''") & "', PartnerWebsite = '" & Replace(partnersite, "'", "''") & "', PreparerEmail = '" & Replace(email, "'", "''") & "' WHERE PreparerEntityId = 1;"
            End If
            Dim i As Integer

            i = CurrMdiHostVm.UpdateDetails(query)

            ' Zero affected rows, as when no Preparer row has PreparerEntityId 1, returns the
            ' error message instead of an empty string.
            If i > 0 Then
                Return String.Empty
            Else
                Return "Error occurs when saving the Product Key"
            End If

        Catch ex As Exception

        End Try
        ' Reached only after an exception, returning constr, still empty, which is the same value
        ' a successful save returns.
        Return constr

    End Function


    Public Sub HasRegistered()
        Try
            CurrMdiHostVm.UpdateDetails("UPDATE Preparer SET IsRegistered = 1 WHERE PreparerEntityId = 1;")
        Catch ex As Exception
            ' A failure is shown as a modal message box titled Registered? instead of being raised
            ' to the caller.
            MsgBox(ex.Message, vbOKOnly + vbApplicationModal, "Registered?")
        End Try

    End Sub

    Public Function GetPartnerSite(ByRef productkey As String) As String
        Dim result As String = String.Empty
        Try

            Dim sqlParam(1) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@CodeNumber", productkey)
            'CodeNumber
            Dim dt As DataTable = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetPartnerSite, sqlParam).Tables(0)
            ' No matching row or any query error leaves result empty, since Rows(0) throws into
            ' the empty Catch.
            result = dt.Rows(0)("PartnerSite").ToString

        Catch ex As Exception

        End Try
        result = result
        Return result
    End Function

#End Region

End Class
