' Checks and stores software product keys. ValidateProductKey looks up a code and title pair in
' SoftwareProductKey and reports the partner site and title. UpdateProductKey builds a display
' title from the product name and SoftwareTaxYear. It then writes the key details into the
' Preparer row whose PreparerEntityId is 1, using parameterized SQL through DbUtils and
' DataConnString. It returns an empty string on success and an error message otherwise.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Data.SQLite

Public Class UpgradeVersionVm
    Inherits BaseVm

    Public CurrMdiHostVm As New MdiHostVm
    ''' <summary>
    ''' Both the key and the title must match. A hit returns "PartnerSite,SoftwareTitle", for
    ''' example "siteA,TaxRight", and no hit returns an empty string.
    ''' </summary>
    Public Function ValidateProductKey(ByRef key As String, ByRef title As String) As String
        Dim productKey As String
        Dim strQuery As String = "SELECT CodeNumber, PartnerSite, SoftwareTitle FROM SoftwareProductKey WHERE CodeNumber = '" & Replace(key, "'", "''") & "' And SoftwareTitle = '" & Replace(title, "'", "''") & "';"
        Dim result = CurrMdiHostVm.GetDetails(strQuery)
        If (result.Rows.Count > 0) Then
            productKey = result.Rows(0)("PartnerSite").ToString() & "," & result.Rows(0)("SoftwareTitle").ToString
        Else
            productKey = ""
        End If
        Return productKey
    End Function

    Public Function UpdateProductKey(ByRef key As String, ByRef title As String, ByRef website As String, ByRef email As String) As String
        Dim updateResult As String = String.Empty

        Dim softwareTitle As String
        ' The checks run in order, so a title containing both "LSL" and "TR" becomes LaserLink.
        ' Any title with neither becomes ACA.
        If (title.Contains("LSL")) Then
            softwareTitle = "LaserLink for " & SoftwareTaxYear.ToString
        ElseIf title.Contains("TR") Then
            softwareTitle = "TaxRight for " & SoftwareTaxYear.ToString
        Else
            softwareTitle = "ACA for " & SoftwareTaxYear.ToString
        End If

        Try
            Dim Qry As String
            Dim keyParams As SQLiteParameter()
            ' When the email is empty, PreparerEmail is left out of the update, so the stored
            ' address is kept rather than blanked.
            If (email = String.Empty) Then
                Qry = "UPDATE Preparer SET ProductKey = @ProductKey, SoftwareTitle = @SoftwareTitle, PartnerWebsite = @PartnerWebsite, ProductName = @ProductName "
                keyParams = New SQLiteParameter() {
                    New SQLiteParameter("@ProductKey", key),
                    New SQLiteParameter("@SoftwareTitle", softwareTitle),
                    New SQLiteParameter("@PartnerWebsite", website),
                    New SQLiteParameter("@ProductName", title)
                }
            Else
                Qry = "UPDATE Preparer SET ProductKey = @ProductKey, SoftwareTitle = @SoftwareTitle, PartnerWebsite = @PartnerWebsite, ProductName = @ProductName, PreparerEmail = @PreparerEmail "
                keyParams = New SQLiteParameter() {
                    New SQLiteParameter("@ProductKey", key),
                    New SQLiteParameter("@SoftwareTitle", softwareTitle),
                    New SQLiteParameter("@PartnerWebsite", website),
                    New SQLiteParameter("@ProductName", title),
                    New SQLiteParameter("@PreparerEmail", email)
                }
            End If

            ' Both query texts end with a space so this clause joins cleanly. Only the row with
            ' PreparerEntityId 1 is changed.
            Qry += "WHERE PreparerEntityId = 1;"

            Dim numUpdated = DbUtils.ExecuteSqLiteNonQuery(DataConnString, Qry, keyParams)

            ' An empty result means success. When no row has PreparerEntityId 1, zero rows are
            ' updated, and this returns the same message as an exception.
            If (numUpdated > 0) Then
                updateResult = String.Empty
            Else
                updateResult = "Error occurs when saving the Product Key."
            End If

        Catch ex As Exception
            updateResult = "Error occurs when saving the Product Key."
        End Try

        Return updateResult
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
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

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function
End Class
