' Keeps per-filer state ID numbers in a StateCode table and copies them onto tax form records.
' Save, update, delete and the three lookups each call a stored procedure, with parameters taken
' from the properties or from arguments. UpdateStateIdTaxForms instead runs UPDATE ... FROM joins
' against each form table directly. Save and update collect exceptions into the dictionary they
' return, Delete shows them in a message box, and the lookups let them reach the caller.
Imports System.Data.SqlClient
Imports LanraNix.Utilities

Public Class StateCodeVM
    Inherits _BaseVM

    Public Property StateCode As String
    Public Property StateID As String
    ''' <summary>
    ''' Filer key sent to the save, update and GetStateCode procedures; GetStateByStateCode takes
    ''' its own argument of the same name instead.
    ''' </summary>
    Public Property Filerld As Integer
    ''' <summary>
    ''' Row key used only by Delete.
    ''' </summary>
    Public Property SId As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Calls SaveStateCode with the filer, code and ID properties. The confirmation box appears
    ''' only when the call reports more than zero affected rows; zero rows gives neither a message
    ''' nor an error. An exception is stored under one fixed key, so the dictionary holds at most
    ''' one entry and is empty on success.
    ''' </summary>
    Public Function SaveStateCode() As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)
        Try

            Dim prmArray(3) As SqlParameter

            prmArray(1) = New SqlParameter("@FilerId", Filerld)
            prmArray(2) = New SqlParameter("@StateCode", StateCode)
            prmArray(3) = New SqlParameter("@StateID", StateID)
            Dim Opvalue = LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveStateCode", prmArray)
            If Opvalue > 0 Then
                MsgBox("State ID  saved.", MsgBoxStyle.OkOnly, "State ID")
            End If
        Catch ex As Exception
            errors.Add("StateID Save Exception", ex.Message)
        End Try
        Return errors
    End Function
    ''' <summary>
    ''' Same flow as SaveStateCode, through the UpdateStateCode procedure and with its own error
    ''' key.
    ''' </summary>
    Public Function UpdateStateCode() As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)
        Try
            Dim prmArray(3) As SqlParameter
            prmArray(1) = New SqlParameter("@FilerId", Filerld)
            prmArray(2) = New SqlParameter("@StateCode", StateCode)
            prmArray(3) = New SqlParameter("@StateID", StateID)
            Dim Opvalue = LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "UpdateStateCode", prmArray)
            If Opvalue > 0 Then
                MsgBox("State ID  updated.", MsgBoxStyle.OkOnly, "State ID")
            End If
        Catch ex As Exception
            errors.Add("StateID Update Exception", ex.Message)
        End Try
        Return errors
    End Function

    ''' <summary>
    ''' Copies StateCode.StateId onto every record of each form table where the record's
    ''' RecipientIrsFormDataId equals the StateCode FilerId and its upper-cased state column equals
    ''' StateCode, so a state of 'ca' matches the code 'CA'. The inner joins leave records without a
    ''' match unchanged. Each form's two state slots are handled by separate statements, except W2G,
    ''' which has one slot. The statements run one by one with no Catch, so an exception propagates
    ''' and leaves the earlier tables already updated.
    ''' </summary>
    Public Function UpdateStateIdTaxForms() As String

        Dim strQuery As String
        strQuery = "update tax SET tax.StateIdNo1 = st.StateId from IrsFormData1099b tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateIdNo2 = st.StateId from IrsFormData1099b tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        strQuery = "update tax SET tax.StateIdNo1 = st.StateId from IrsFormData1099Div tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateIdNo2 = st.StateId from IrsFormData1099Div tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        strQuery = "update tax SET tax.StateIdNo1 = st.StateId from IrsFormData1099G tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateIdNo2 = st.StateId from IrsFormData1099G tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        strQuery = "update tax SET tax.StateIdNo1 = st.StateId from IrsFormData1099INT tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateIdNo2 = st.StateId from IrsFormData1099INT tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        ' 1099-MISC stores the ID in PayerStateCode01 and PayerStateCode02, matched on StateCode01
        ' and StateCode02 rather than State1 and State2.
        strQuery = "update tax SET tax.PayerStateCode01 = st.StateId from IrsFormData1099Misc tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.StateCode01) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.PayerStateCode02 = st.StateId from IrsFormData1099Misc tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.StateCode02) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        strQuery = "update tax SET tax.StateIdNo1 = st.StateId from IrsFormData1099OID tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateIdNo2 = st.StateId from IrsFormData1099OID tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        strQuery = "update tax SET tax.StateIdNo1 = st.StateId from IrsFormData1099R tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateIdNo2 = st.StateId from IrsFormData1099R tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.State2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

        ' W2 copies into StateId1 and StateId2, matched on StateCode1 and StateCode2; W2G has a
        ' single slot, matching StateName and filling StateId.
        strQuery = "update tax SET tax.StateId1 = st.StateId from IrsFormDataW2 tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.StateCode1) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateId2 = st.StateId from IrsFormDataW2 tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.StateCode2) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)
        strQuery = "update tax SET tax.StateId = st.StateId from IrsFormDataW2G tax inner join StateCode st on tax.RecipientIrsFormDataId = st.FilerId AND UPPER(tax.StateName) = st.StateCode"
        LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strQuery)

    End Function

    ''' <summary>
    ''' Deletes by SId through DeleteStateCodeBySId. When the row count is positive, it shows a
    ''' confirmation through MyMsg.xMsgBox and stores the reply in StringUtil.RetVar; zero rows
    ''' shows nothing. Exceptions are shown, not returned.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim result As String
            Dim prmArray(1) As SqlParameter
            prmArray(1) = New SqlParameter("@SId", SId)
            Dim Opvalue = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteStateCodeBySId", prmArray)
            If Opvalue > 0 Then
                result = "State ID deleted."
                Dim msgType As MyMsg.FlagType = MyMsg.FlagType.mtDashBoard_4Forms_w_S
                Dim default1 As MyMsg.DefaultButton = MyMsg.DefaultButton.mDBNo_1
                StringUtil.RetVar = MyMsg.xMsgBox(result, "State ID", msgType, default1, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Returns the first result table of GetStateCode for the Filerld property.
    ''' </summary>
    Public Function GetStateCode() As DataTable
        Dim prmArray(1) As SqlParameter
        prmArray(1) = New SqlParameter("@FilerID", Filerld)
        Dim ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetStateCode", prmArray)
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Uses the Filerld argument, which shadows the property of the same name, so the property's
    ''' value plays no part here.
    ''' </summary>
    Public Function GetStateByStateCode(ByVal Scode As String, ByVal Filerld As Integer) As DataTable
        Dim prmArray(2) As SqlParameter
        prmArray(1) = New SqlParameter("@StateCode", Scode)
        prmArray(2) = New SqlParameter("@Filerld", Filerld)
        Dim ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetSateByStateCode", prmArray)
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Looks up by state code alone, with no filer parameter, so the results are not limited to one
    ''' filer.
    ''' </summary>
    Public Function GetStateIDByStateCode(ByVal StateCode As String) As DataTable
        Dim prmArray(1) As SqlParameter
        prmArray(1) = New SqlParameter("@StateCode", StateCode)
        Dim ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetStateIDByStateCode", prmArray)
        Return ds.Tables(0)
    End Function

End Class
