' Loads and saves 1094-B filer data in a SQLite database for one filer. Each Retrieve method
' stores the filer id in FormFilerId and refills one inherited table (DtFiler, DtTax or DtRecip)
' from a query keyed by @FilerId. UpdateTaxData later binds that stored id with TotalFormCount and
' ContactTitle, so a Retrieve call must come before a save. strMsg carries the last save message
' between calls and also decides whether a save inserts or updates. GetCountry maps a country code
' to its name through the lookup context.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports System.Text
Public Class IrsForm1094BVM:Inherits _BaseIrsFormVM
    Private Property FormTableName As String = "IrsFormData1094b"
    Public Property TotalFormCount As Integer
    Public Property ContactTitle As String
    Public Property FILING As String
    Public Property FormFilerId As String
    ''' <summary>
    ''' Set to "Tax form saved." after a successful write; UpdateTaxData tests for this exact text,
    ''' so changing the wording changes its insert-or-update choice.
    ''' </summary>
    Public Property strMsg As String
    Protected Property strSQL As StringBuilder = New StringBuilder

    Public Sub New(currentRecipientVm As RecipientVM)
        MyBase.New(currentRecipientVm)
    End Sub
    Public Function GetCountry(CountryCode As String) As String
        ' An unknown code makes FirstOrDefault return Nothing, so an empty name is returned.
        Dim countryName = (From form In _Context.lkupCountries
                Where form.Code = CountryCode
                Select form.Name).FirstOrDefault()
        Return If(countryName Is Nothing, String.Empty, countryName.ToString)
    End Function
    '*************************************************************************************************************************************
    '1094
    '*************************************************************************************************************************************
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Dim Prms() As SQLiteParameter
        Try

            ' Kept as text so UpdateTaxData can bind it as @FilerId without the caller passing the
            ' id again.
            FormFilerId = filerId.ToString()

            DtFiler.Clear()
            ReDim Prms(1)
            Prms(0) = New SQLiteParameter("@FilerId", filerId.ToString)
            DtFiler = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetFilerInfo, Prms).Tables(0)
            ' On any exception the message is shown and the function ends without a Return, so the
            ' caller gets Nothing.
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function RetrieveTaxData(ByRef FilerId As Integer) As DataTable
        Dim Prms() As SQLiteParameter
        Try
            FormFilerId = FilerId.ToString()
            DtTax.Clear()
            ReDim Prms(1)
            Prms(0) = New SQLiteParameter("@FilerId", FilerId.ToString)
            ' On any exception this shows the message and returns Nothing.
            DtTax = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.Get1094TaxData, Prms).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function RetrieveTotalFormCount(ByRef FilerId As Integer) As DataTable
        Dim Prms() As SQLiteParameter
        Try
            FormFilerId = FilerId.ToString()
            DtRecip.Clear()
            ReDim Prms(1)
            Prms(0) = New SQLiteParameter("@FilerId", FilerId.ToString)
            ' On any exception this shows the message and returns Nothing.
            DtRecip = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetTotalFormCountFrom1095B, Prms).Tables(0)
            ' The count is not copied into TotalFormCount here; the caller reads it from the
            ' returned table.
            Return DtRecip
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim Prms() As SQLiteParameter
        Dim retval As MsgBoxResult
        Dim OutMessage As String = String.Empty

        Dim RetErrors As New Dictionary(Of String, String)
        Try
            ' Chooses update over insert when tax rows were loaded or an earlier save on this
            ' instance succeeded. For example, with DtTax empty and strMsg empty the Else branch
            ' runs CreateForm1094B; once that succeeds strMsg matches, so the next call runs
            ' Update1094B even though DtTax was not reloaded.
            If DtTax.Rows.Count > 0 Or strMsg = "Tax form saved." Then

                ReDim Prms(3)
                Prms(0) = New SQLiteParameter("@TotalFormCount", TotalFormCount)
                Prms(1) = New SQLiteParameter("@ContactTitle", ContactTitle)
                Prms(2) = New SQLiteParameter("@FilerId", FormFilerId)
                ' The result is treated as an affected-row count; when nothing is written, no
                ' message is shown, strMsg keeps its value and an empty dictionary is returned.
                If DBUtils.ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.Update1094B, Prms) > 0 Then
                    strMsg = "Tax form saved."
                    OutMessage = strMsg
                    retval = MyMsg.xMsgBox(OutMessage, "1094B", MyMsg.FlagType.confirmationIcon Or
                                                      MyMsg.FlagType.okCancel,
                                                      MyMsg.DefaultButton.SecondButton, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
                    strMsg = OutMessage
                    ' The OK/Cancel answer is not returned; it is left in StringUtil.RetVar for
                    ' the caller to read.
                    StringUtil.RetVar = retval
                End If
            Else
                ReDim Prms(3)
                Prms(0) = New SQLiteParameter("@TotalFormCount", TotalFormCount)
                Prms(1) = New SQLiteParameter("@ContactTitle", ContactTitle)
                Prms(2) = New SQLiteParameter("@FilerId", FormFilerId)
                If DBUtils.ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.CreateForm1094B, Prms) > 0 Then
                    strMsg = "Tax form saved."
                    OutMessage = strMsg
                    retval = MyMsg.xMsgBox(OutMessage, "1094-B", MyMsg.FlagType.confirmationIcon Or
                                                      MyMsg.FlagType.okCancel,
                                                      MyMsg.DefaultButton.SecondButton, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
                    strMsg = OutMessage
                    StringUtil.RetVar = retval
                End If
            End If
        Catch ex As Exception
            ' The dictionary is new on each call, so it holds at most this one entry, and an empty
            ' result means no exception occurred.
            RetErrors.Add("Database Update Exception", ex.Message)
        End Try
        Return RetErrors
    End Function
End Class
