' Loads a filer's payer details, 1094-B tax data and 1095-B form count from SQLite by filer id,
' and saves the count and contact title as a 1094-B record. Each retrieve method stores the id in
' FormFilerId, which UpdateTaxData later binds as @FilerId, so a retrieve must run before saving.
' UpdateTaxData inserts or updates depending on whether RetrieveTaxData found rows or an earlier
' save in this object succeeded. Retrieval errors are shown in a message box, while save errors
' come back in the returned dictionary.
Imports System.Data.SQLite
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums



Public Class IrsForm1094Bvm
    Inherits BaseIrsFormVm

    Public Property TotalFormCount As Integer
    Public Property ContactTitle As String
    Public Property Filing As String
    Public Property FormFilerId As String

    Public Property StrMsg As String
    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub
    ''' <summary>
    ''' Clears DtFiler, then replaces it with the first table of the query result; if the query
    ''' throws, the message is shown and the cleared table is returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            Me.FormFilerId = filerId

            DtFiler.Clear()

            Dim param2 As SQLiteParameter() = New SQLiteParameter(1) {}
            param2(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetFilerInfo, param2).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1094-B")
        End Try
        Return DtFiler

    End Function
    Public Function RetrieveTaxData(ByRef filerId As Integer) As DataTable
        Try
            Me.FormFilerId = filerId

            DtTax.Clear()

            Dim param2 As SQLiteParameter() = New SQLiteParameter(1) {}
            param2(0) = New SQLiteParameter("@FilerId", filerId)
            ' Rows left in DtTax make UpdateTaxData update the existing record instead of creating
            ' one.
            DtTax = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.Get1094TaxData, param2).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1094-B")
        End Try
        Return DtTax

    End Function
    Public Function RetrieveTotalFormCount(ByRef filerId As Integer) As DataTable
        Try
            Me.FormFilerId = filerId

            DtRecip.Clear()

            Dim param2 As SQLiteParameter() = New SQLiteParameter(1) {}
            param2(0) = New SQLiteParameter("@FilerId", filerId)
            DtRecip = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetTotalFormCountFrom1095B, param2).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "1094-B")
        End Try
        Return DtRecip

    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim _response As New Dictionary(Of String, String)
        Dim param2 As SQLiteParameter()
        Dim reccnt As Integer

        Try
            ' With no stored rows, a record is created; after that StrMsg holds the saved text, so
            ' a second save in the same object takes the update branch when that text equals this
            ' literal.
            If DtTax.Rows.Count > 0 Or StrMsg = "Tax form saved." Then
                param2 = New SQLiteParameter(3) {}
                param2(0) = New SQLiteParameter("@TotalFormCount", Me.TotalFormCount)
                param2(1) = New SQLiteParameter("@ContactTitle", Me.ContactTitle)
                param2(2) = New SQLiteParameter("@FilerId", Me.FormFilerId)

                reccnt = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Update1094B, param2)
                If reccnt > 0 Then MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1094-B")
            Else
                param2 = New SQLiteParameter(3) {}
                param2(0) = New SQLiteParameter("@TotalFormCount", Me.TotalFormCount)
                param2(1) = New SQLiteParameter("@ContactTitle", Me.ContactTitle)
                param2(2) = New SQLiteParameter("@FilerId", Me.FormFilerId)

                reccnt = DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1094B, param2)
                If reccnt > 0 Then
                    StrMsg = QueryBuilder.TaxformSaved
                    MsgBox(QueryBuilder.TaxformSaved, MsgBoxStyle.ApplicationModal, "1094-B")
                End If
            End If
        Catch ex As Exception
            ' An empty dictionary means no exception; callers read failures from this entry rather
            ' than from a message box.
            _response.Add("Database Update Exception", ex.Message)
        End Try
        Return _response
    End Function

End Class
