' Backs the W-3 transmittal screen: string properties hold the form's entry fields, three
' retrieval methods fill the DtFiler, DtTax and DtTaxStates tables from the SQLite database using
' QueryBuilder statements, and UpdateTaxData writes edited fields back. RetrieveTaxData and
' RetrieveTaxStates take the same filing-method flag and translate it the same way before binding
' it as @IsNotEfile. RetrieveTaxStates runs a fixed sequence of statements over temporary
' state-total rows before reading them. Retrieval failures show a message box and return the table
' as it stands, while save failures come back as dictionary entries.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.ViewModel.Base
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class IrsFormW3Vm
    Inherits BaseIrsFormVm

#Region "Variables"

#End Region

#Region "Properties"

    Public Property ControlNo As String
    Public Property Wages As String
    Public Property FedTax As String
    Public Property SsWages As String
    Public Property SsTax As String
    Public Property MedicareWagesTips As String
    Public Property MedicareTax As String
    Public Property SsTips As String
    Public Property AllocatedTips As String
    Public Property DependentCareBenefits As String
    Public Property NonqualifiedPlans As String
    Public Property DeferredCompensation As String
    Public Property ThirdPartySickPay As String
    Public Property IncomeBySickPay As String
    Public Property StateCode As String
    Public Property StateId As String
    Public Property StateWages As String
    Public Property StateIncome As String
    Public Property LocalWages As String
    Public Property LocalIncome As String
    Public Property ContactPerson As String
    Public Property PhoneNum As String
    Public Property OfficeOnly As String
    Public Property FaxNum As String
    Public Property Email As String
    Public Property IsThirdPartySickPay As Boolean
    Public Property KindOfPayer As String
    Public Property KindOfEmployer As String
    Public Property TotalW2 As String
    Public Property Establishment As String
    Public Property OtherEin As String
    ''' <summary>
    ''' Filled by RetrieveTaxStates and returned from it; keeps its previous contents if that call
    ''' fails before the final query assigns it.
    ''' </summary>
    Public Property DtTaxStates As DataTable

#End Region

#Region "Methods"

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
    End Sub

    ''' <summary>
    ''' Returns Nothing without touching the database, so no W-3 row is removed through this view
    ''' model.
    ''' </summary>
    Public Overrides Function Delete() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears DtFiler, reloads it with the first table of the GetFilerInfo result for the given
    ''' filer, and returns it; on an exception the user sees the message and gets the cleared table
    ''' back. filerId is ByRef but only read.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            'Retrieve data for Payer's info to display in associated views
            DtFiler.Clear()
            Dim parameters = New SQLiteParameter() {
                New SQLiteParameter("@FilerId", filerId),
                Nothing
            }
            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, parameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal,
                          "W-3")
        End Try
        Return DtFiler
    End Function

    Public Function RetrieveTaxData(ByRef filerId As Integer, ByRef notEfileFiling As Integer,
                                    ByRef stateCodeName As String, ByRef stateTaxId As String) As DataTable
        Try
            'Retrieve data for Employment info to display in associated views
            Dim isNotEfile As Integer
            ' Swaps 1 and 0 and leaves any other value unchanged, so 1 gives 0, 0 gives 1 and 2
            ' stays 2.
            If notEfileFiling = 1 Then
                isNotEfile = notEfileFiling - 1
            ElseIf notEfileFiling = 0 Then
                isNotEfile = notEfileFiling + 1
            Else
                isNotEfile = notEfileFiling
            End If
            DtTax.Clear()
            Dim dsTax As DataSet
            Dim parameters = New SQLiteParameter() {
                New SQLiteParameter("@FilerId", filerId),
                New SQLiteParameter("@IsNotEfile", isNotEfile),
                New SQLiteParameter("@StateCode", stateCodeName),
                New SQLiteParameter("@StateId", stateTaxId),
                Nothing
            }
            ' A state code of "X" or empty runs the filer-wide queries; any other code, such as
            ' "NY", selects CreateFormW3ForState, which binds @StateCode and @StateId.
            If stateCodeName = "X" OrElse stateCodeName = "" Then
                ' Only a flag of 2 uses the query without a filing-method filter; every other
                ' value uses the ByMethod query with the swapped flag.
                If notEfileFiling <> 2 Then
                    dsTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetW3TaxDataByFilerByMethod, parameters)
                Else
                    dsTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetW3TaxDataByFiler, parameters)
                End If
            Else
                dsTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CreateFormW3ForState, parameters)
            End If
            ' Only the first table of the result set is kept.
            DtTax = dsTax.Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal,
                          "W-3")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' Rebuilds the state totals and returns them by running, in order, a delete of temporary rows,
    ''' an insert of initial total rows, a collect of the filer's state data, a sum, a write of the
    ''' sums into the total rows, and a final read.
    ''' </summary>
    Public Function RetrieveTaxStates(ByRef filerId As Integer, ByRef notEfileFiling As Integer)

        Try
            'Retrieve data for Employment info to display in associated views
            Dim isNotEfile As Integer
            If notEfileFiling = 1 Then
                isNotEfile = notEfileFiling - 1
            ElseIf notEfileFiling = 0 Then
                isNotEfile = notEfileFiling + 1
            Else
                isNotEfile = notEfileFiling
            End If

            Dim parameters = New SQLiteParameter() {
                New SQLiteParameter("@FilerId", filerId),
                New SQLiteParameter("@IsNotEfile", isNotEfile),
                Nothing
            }
            ' Runs with no parameters, clearing temporary state rows left by an earlier call.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTempStateData, Nothing)
            'Create initial Total state records
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateInitalTotalStateData, parameters)
            'Collect State Data
            If isNotEfile <> 2 Then
                ' Reached for any flag other than 2; because the swap leaves 2 unchanged, this
                ' branches the same way as RetrieveTaxData.
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CollectStateDataByFilerByMethod, parameters)
            Else
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CollectStateDataByFiler, parameters)
            End If
            'Calculate State Data
            Dim statedata As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CalculateTotalStateData, Nothing).Tables(0)
            ' Only the first row of the calculated totals is read, so an empty result throws and
            ' the catch shows the message; the sums travel as strings into the update parameters.
            Dim stateWages As String = statedata.Rows(0).Item("StateWages").ToString
            Dim stateTax As String = statedata.Rows(0).Item("StateTax").ToString
            Dim localWages As String = statedata.Rows(0).Item("LocalWages").ToString
            Dim localTax As String = statedata.Rows(0).Item("LocalTax").ToString
            Dim stateTotalParameters = New SQLiteParameter() {
                New SQLiteParameter("@StateWages", stateWages),
                New SQLiteParameter("@StateTax", stateTax),
                New SQLiteParameter("@LocalWages", localWages),
                New SQLiteParameter("@LocalTax", localTax),
                Nothing
            }
            ' Writes the sums into the total rows created earlier, before GetW3TaxStatesByFiler
            ' reads them back.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateInitalTotalStateData, stateTotalParameters)
            Dim dsTaxStates As DataSet = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetW3TaxStatesByFiler, parameters)
            DtTaxStates = dsTaxStates.Tables(0)
            ' The blanking and zeroing below change only the returned DataTable; nothing is
            ' written back to the database.
            If DtTaxStates.Rows.Count = 2 Then
                If (DtTaxStates.Rows(0).Item("StateCode").ToString = "X") Then 'If total state code == X and only one state record exists then retrieve data for total state code == "" records
                    DtTaxStates.Rows(0).Item("StateCode") = String.Empty
                    DtTaxStates.Rows(0).Item("StateWages") = 0
                    DtTaxStates.Rows(0).Item("StateTax") = 0
                    DtTaxStates.Rows(0).Item("LocalWages") = 0
                    DtTaxStates.Rows(0).Item("LocalTax") = 0
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal,
                          "W-3")
        End Try
        Return DtTaxStates
    End Function
    ''' <summary>
    ''' Saves the contact, control number, sick-pay, payer and employer-kind fields for this form's
    ''' Id under the parent filer; of the amount properties only ThirdPartySickPay and
    ''' IncomeBySickPay are bound. Returns an empty dictionary on success or when nothing is saved.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim xmsg As String
        Dim retErrors = New Dictionary(Of String, String)
        Try
            ' An Id of -1 skips the update entirely, with no message and no error entry.
            If (Id <> -1) Then
                Dim parameters As SQLiteParameter()
                'Update W-3 and state data
                parameters = New SQLiteParameter() {
                    New SQLiteParameter("@EmployerContactPerson", ContactPerson),
                    New SQLiteParameter("@EmployerPhoneNum", PhoneNum),
                    New SQLiteParameter("@OfficeOnly", OfficeOnly),
                    New SQLiteParameter("@EmployerFaxNum", FaxNum),
                    New SQLiteParameter("@EmployerEmailAddress", Email),
                    New SQLiteParameter("@ControlNo", ControlNo),
                    New SQLiteParameter("@IsSickPay", IsThirdPartySickPay),
                    New SQLiteParameter("@KindOfPayer", KindOfPayer),
                    New SQLiteParameter("@KindOfEmployer", KindOfEmployer),
                    New SQLiteParameter("@Establishment", Establishment),
                    New SQLiteParameter("@ThirdPartySickPay", ThirdPartySickPay),
                    New SQLiteParameter("@AmtThirdPartyIncomeTax", IncomeBySickPay),
                    New SQLiteParameter("@OtherEIN", OtherEin),
                    New SQLiteParameter("@Id", Id),
                    New SQLiteParameter("@FilerId", CurrRecipientVm.ParentFilerVm.Id),
                    Nothing
                }
                ' The confirmation appears only when at least one row changed; zero affected rows
                ' returns silently.
                If DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateFormW3, parameters) > 0 Then
                    xmsg = "Tax form saved."
                    StringUtil.RetVar = MyMsg.XMsgBox(xmsg, "W-3", MyMsg.FlagType.ftAppInfo, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
                End If
            End If
        Catch ex As Exception
            ' At most one entry is added per call, so the fixed key cannot collide.
            retErrors.Add("Database Update Exception", ex.Message)
        End Try
        Return retErrors
    End Function


#End Region

End Class
