' Keeps one filer's state ID for one state code in the SQLite database and pushes it into that
' filer's stored 1099 and W-2 form rows. Callers set Filerld, StateCode and StateId first, then
' call SaveStateCode or UpdateStateCode to write the ID record, and UpdateStateIdTaxForms to copy
' the ID into every form row filed under that state. Delete works from SId instead, and the Get
' methods read one result table through QueryBuilder queries. Save and Update report failures as
' dictionary entries and Delete reports them in a message box, so none of these three throws to
' the caller.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class StateCodeVm
    Inherits BaseVm
    Public Property FilerEin As String
    Public Property StateCode As String
    Public Property StateId As String
    Public Property Filerld As Integer
    ''' <summary>
    ''' Key of the row that Delete removes; no other method reads it.
    ''' </summary>
    Public Property SId As Integer
    Public Property StateIdErrorTitle As String = " State ID"
    Public Property StateIdErrorMsg As String = "Please enter a valid Payer’s State Number."
    ''' <summary>
    ''' Text for callers validating a Kentucky ID: a six-digit number becomes nine digits once three
    ''' leading zeros are added.
    ''' </summary>
    Public Property KentuckyIDErrorMsg As String = "Please enter a valid Payer’s State ID number. " & vbCrLf & "If your number has six digits, add three leading zeros to the beginning of the State ID number."
    ''' <summary>
    ''' Saves the state ID of the filer for the state code
    ''' </summary>
    Public Function SaveStateCode() As Dictionary(Of String, String)
        Dim validationIssue As New Dictionary(Of String, String)
        Dim queryParams As SQLiteParameter() = New SQLiteParameter(3) {}
        Try
            ' The query text from QueryBuilder must use these three names, since SQLite binds
            ' parameters by name here.
            queryParams(1) = New SQLiteParameter("@FilerId", Filerld)
            queryParams(2) = New SQLiteParameter("@StateCode", StateCode)
            queryParams(3) = New SQLiteParameter("@StateId", StateId)
            Dim i As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, LanraNix.Utilities.QueryBuilder.SaveStateCode, queryParams)
            If (i > 0) Then
                MsgBox($"{StateCode} State ID saved.", MsgBoxStyle.ApplicationModal, "State ID")
            End If

        Catch ex As Exception
            ' Any exception becomes a single entry under this key, so the caller checks Count
            ' rather than catching.
            validationIssue.Add("StateID Save Error", ex.Message)
        End Try

        Return (validationIssue)
    End Function
    ''' <summary>
    ''' Updates the state ID of the filer for the state code
    ''' </summary>
    Public Function UpdateStateCode() As Dictionary(Of String, String)
        Dim validationIssue As New Dictionary(Of String, String)
        Dim queryParams As SQLiteParameter() = New SQLiteParameter(3) {}
        Try
            queryParams(1) = New SQLiteParameter("@FilerId", Filerld)
            queryParams(2) = New SQLiteParameter("@StateCode", StateCode)
            queryParams(3) = New SQLiteParameter("@StateId", StateId)
            Dim i As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, LanraNix.Utilities.QueryBuilder.UpdateStateCode, queryParams)
            If (i > 0) Then
                MsgBox($"{StateCode} State ID updated.", MsgBoxStyle.ApplicationModal, "State ID")
            End If

        Catch ex As Exception
            validationIssue.Add("StateID Update Error", ex.Message)
        End Try

        Return (validationIssue)
    End Function
    ''' <summary>
    ''' Update State Id
    ''' </summary>
    Public Function UpdateStateIdTaxForms() As String
        Dim query As String = $"UPDATE IrsFormData1099b SET 
                StateIdNo1 = @StateId WHERE IrsFormData1099b.State1 = @StateCode AND IrsFormData1099b.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        query = $"UPDATE IrsFormData1099b SET 
                StateIdNo2 = @StateId WHERE IrsFormData1099b.State2 = @StateCode AND IrsFormData1099b.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        query = $"UPDATE IrsFormData1099Div SET 
                StateIdNo1 = @StateId WHERE IrsFormData1099Div.State1 = @StateCode AND IrsFormData1099Div.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099Div SET 
                StateIdNo2 = @StateId WHERE IrsFormData1099Div.State2 = @StateCode AND IrsFormData1099Div.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099G SET 
                StateIdNo1 = @StateId WHERE IrsFormData1099G.State1 = @StateCode AND IrsFormData1099G.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099G SET 
                StateIdNo2 = @StateId WHERE IrsFormData1099G.State2 = @StateCode AND IrsFormData1099G.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099Int SET 
                StateIdNo1 = @StateId WHERE IrsFormData1099Int.State1 = @StateCode AND IrsFormData1099Int.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099Int SET 
                StateIdNo2 = @StateId WHERE IrsFormData1099Int.State2 = @StateCode AND IrsFormData1099Int.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        ' The 1099-MISC and 1099-NEC tables keep the state code in StateCode01/02 and the ID in
        ' PayerStateCode01/02, unlike the other forms.
        query = $"UPDATE IrsFormData1099Misc SET 
                PayerStateCode01 = @StateId WHERE IrsFormData1099Misc.StateCode01 = @StateCode AND IrsFormData1099Misc.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099Misc SET 
                PayerStateCode02 = @StateId WHERE IrsFormData1099Misc.StateCode02 = @StateCode AND IrsFormData1099Misc.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())


        query = $"UPDATE IrsFormData1099Nec SET 
                PayerStateCode01 = @StateId WHERE IrsFormData1099Nec.StateCode01 = @StateCode AND IrsFormData1099Nec.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        query = $"UPDATE IrsFormData1099Nec SET 
                PayerStateCode02 = @StateId WHERE IrsFormData1099Nec.StateCode02 = @StateCode AND IrsFormData1099Nec.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        query = $"UPDATE IrsFormData1099R SET 
                StateIdNo1 = @StateId WHERE IrsFormData1099R.State1 = @StateCode AND IrsFormData1099R.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        query = $"UPDATE IrsFormData1099R SET 
                StateIdNo2 = @StateId WHERE IrsFormData1099R.State2 = @StateCode AND IrsFormData1099R.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        query = $"UPDATE IrsFormDataW2 SET 
                StateId1 = @StateId WHERE IrsFormDataW2.StateCode1 = @StateCode AND IrsFormDataW2.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())
        query = $"UPDATE IrsFormDataW2 SET 
                StateId2 = @StateId WHERE IrsFormDataW2.StateCode2 = @StateCode AND IrsFormDataW2.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        ' W-2G has a single state slot, matched on StateName.
        query = $"UPDATE IrsFormDataW2g SET 
                StateId = @StateId WHERE IrsFormDataW2g.StateName = @StateCode AND IrsFormDataW2g.RecipientIrsFormDataId = {Filerld}"
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, query, StateIdQueryParams())

        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds new parameter objects on each call, so each UPDATE above gets its own pair. A Nothing
    ''' StateId or StateCode is sent as an empty string, which then matches only rows whose state
    ''' column holds an empty string.
    ''' </summary>
    Private Function StateIdQueryParams() As SQLiteParameter()
        Return New SQLiteParameter() {New SQLiteParameter("@StateId", If(StateId, String.Empty)), New SQLiteParameter("@StateCode", If(StateCode, String.Empty))}
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function
    ''' <summary>
    ''' Delete operation for state code
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim queryParams As SQLiteParameter() = New SQLiteParameter(1) {}
            ' The delete query is keyed only by @SId, so SId must be set before the call; Filerld
            ' and StateCode play no part.
            queryParams(0) = New SQLiteParameter("@SId", Me.SId)
            Dim i As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, LanraNix.Utilities.QueryBuilder.DeleteStateCodeBySId, queryParams)
            If (i > 0) Then
                ' The result of the message box is kept in StringUtil.RetVar.
                StringUtil.RetVar = MyMsg.XMsgBox("State ID deleted.", "State ID", MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
            Return (String.Empty)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "State ID")
            Return (String.Empty)
        End Try
    End Function
    ''' <summary>
    ''' Get# StateTaxData
    ''' </summary>
    Public Function GetStateTaxData() As DataTable
        Dim queryParams As SQLiteParameter() = New SQLiteParameter(1) {}
        queryParams(1) = New SQLiteParameter("@FilerID", Filerld)
        Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetStateTaxData, queryParams)
        Return (data.Tables(0))
    End Function
    ''' <summary>
    ''' Get the state code
    ''' </summary>
    Public Function GetStateCode() As DataTable
        Dim queryParams As SQLiteParameter() = New SQLiteParameter(1) {}
        queryParams(1) = New SQLiteParameter("@FilerID", Filerld)
        Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetStateCode, queryParams)
        Return (data.Tables(0))
    End Function
    ''' <summary>
    ''' Get States by state code
    ''' </summary>
    Public Function GetStateByStateCode(scode As String, id As Integer) As DataTable
        Dim queryParams As SQLiteParameter() = New SQLiteParameter(2) {}
        queryParams(1) = New SQLiteParameter("@StateCode", scode)
        queryParams(2) = New SQLiteParameter("@Filerld", id)
        Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetSateByStateCode, queryParams)
        Return (data.Tables(0))
    End Function
    ''' <summary>
    ''' Get state by state code 
    ''' </summary>
    Public Function GetStateIdByStateCode(scode As String) As DataTable
        Dim queryParams As SQLiteParameter() = New SQLiteParameter(1) {}
        queryParams(1) = New SQLiteParameter("@StateCode", scode)
        Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetStateIdByStateCode, queryParams)
        Return (data.Tables(0))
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
