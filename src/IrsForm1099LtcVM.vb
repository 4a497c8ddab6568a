Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Text
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
''' <summary>
''' View Model for 1099 LTC Form
''' </summary>
''' <remarks></remarks>
Public Class IrsForm1099LtcVM
    Inherits _BaseIrsFormVM

#Region "Global Variables for storing tax forms fields' value of 1099 LTC"

    ''' <summary>
    ''' Current Recipient Model
    ''' </summary>
    ''' <remarks></remarks>
    Private _CurrentRecipientVM As RecipientVM

    ''' <summary>
    ''' string builder variable to build SQL Query
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property strSQL As New StringBuilder

    ''' <summary>
    ''' Recipient Id
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RecipientId As Integer

    ''' <summary>
    ''' Id of transaction
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TransId As String

    ''' <summary>
    ''' Name of the table
    ''' </summary>
    ''' <remarks></remarks>
    Private Property FormTableName As String = "IrsFormData1099LTC"


    ' Modified on 1/13/2011 to support Void, Finished or Corrected functionality

    ''' <summary>
    ''' specify whether form is void or not
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsVoid As Boolean

    ''' <summary>
    ''' specify whether form is finishild or not
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsFinished As Boolean

    ''' <summary>
    ''' specify whether form is corrected or not
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsCorrected As Boolean


    ''' <summary>
    ''' Claims a specified benefit from an insurance company
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AccountNumber As String

    ''' <summary>
    ''' specifies whether or not the contract or policy is a qualified Long Term Care Insurance Contract under section 7702B(b)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsQualifiedContract As String
    ''' <summary>
    ''' This check box flag starts True and is separate from IsQualifiedContract, which is the value
    ''' UpdateTaxData saves.
    ''' </summary>
    Private _checkIsQualifiedContract As Boolean = True
    Public Property checkIsQualifiedContract As Boolean
        Get
            Return _checkIsQualifiedContract
        End Get
        Set(value As Boolean)
            _checkIsQualifiedContract = value
        End Set
    End Property

    ''' <summary>
    ''' Gross Amount of Benefits
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AmtGrossBenefits As String = "Null"


    ''' <summary>
    ''' Amount of Death Benefits contained in the reported amount
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AmtDeathBenefits As String = "Null"

    ''' <summary>
    ''' specify whether or not the contract or policy pays or reimburses a per diem in the form of pre-determined amount
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsPerDiem As String
    Private _checkIsPerDiem As Boolean = True
    Public Property checkIsPerDiem As Boolean
        Get
            Return _checkIsPerDiem
        End Get
        Set(value As Boolean)
            _checkIsPerDiem = value
        End Set
    End Property
    ''' <summary>
    ''' specify whether or not any payment from this policy or contract is a reimbursement
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsReimbursed As String
    Private _checkIsReimbursed As Boolean = True
    Public Property checkIsReimbursed As Boolean
        Get
            Return _checkIsReimbursed
        End Get
        Set(value As Boolean)
            _checkIsReimbursed = value
        End Set
    End Property

    ''' <summary>
    ''' Insured's TIN (SSN)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property InsuredTaxId As String

    ''' <summary>
    ''' first line of the insured's name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property InsuredName1 As String = "Null"

    ''' <summary>
    ''' second line of the insured's name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property InsuredName2 As String = "Null"

    ''' <summary>
    ''' mailing street address (including apt. no.)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property InsuredAddress1 As String = "Null"

    ''' <summary>
    ''' mailing address (e.g. city, state, or province, country, ZIP or foreign postal code)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property InsuredAddress2 As String = "Null"

    ''' <summary>
    ''' Chronically Ill
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsChronically As Boolean
    ''' <summary>
    ''' The saved value is IsChronically; this check box flag is not sent to the database.
    ''' </summary>
    Private _checkIsChronically As Boolean = True
    Public Property checkIsChronically As Boolean
        Get
            Return _checkIsChronically
        End Get
        Set(value As Boolean)
            _checkIsChronically = value
        End Set
    End Property

    ''' <summary>
    ''' Terminally Ill
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsTerminally As Boolean
    ''' <summary>
    ''' The saved value is IsTerminally; this check box flag is not sent to the database.
    ''' </summary>
    Private _checkIsTerminally As Boolean = True
    Public Property checkIsTerminally As Boolean
        Get
            Return _checkIsTerminally
        End Get
        Set(value As Boolean)
            _checkIsTerminally = value
        End Set
    End Property

    ''' <summary>
    ''' Date Certified
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DateCertified As String = "Null"

#End Region

#Region "Constructor..."
    ''' <summary>
    ''' 1099LTC form VM constructor
    ''' </summary>
    ''' <param name="CurrentRecipientVM">RecipientVM reference</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes this recipient's form, identified by TransId and RecipientId, from the
    ''' IrsFormData1099LTC table.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim Params(3) As SqlParameter
            Params(0) = New SqlParameter("@FormTable", FormTableName)
            Params(1) = New SqlParameter("@ClientId", TransId)
            Params(2) = New SqlParameter("@RecipientId", RecipientId)
            ' The confirmation appears only when the procedure reports at least one affected row.
            ' Deleting a form that has no rows gives no message.
            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", Params) > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-LTC", MyMsg.FlagType.vbOKOnly + MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbDefaultButton1, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch err As Exception
            ' Errors are shown to the user and not rethrown.
            MsgBox(err.Message)
            Return err.Message
        End Try

    End Function

#End Region

#Region "Retrieve FilerId,Last Name,First Name,Middle Initial, and Suffix from database"

    ''' <summary>
    ''' compares retrieved filer's values with list of values to filter records
    ''' </summary>
    ''' <param name="filerId">filer's id to be used for comparison</param>
    ''' <remarks></remarks>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' On failure the filer table stays empty and callers get Nothing.
            DtFiler.Clear()

            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", params).Tables(0)
            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
#End Region

#Region "Retrieve necessary data from database"

    ''' <summary>
    ''' This method will search selected Tax Year tax values for the selected recipient ID.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable

        Try
            ' The table is emptied before the query runs. If the query fails, the old rows are
            ' gone and the function returns Nothing.
            DtTax.Clear()

            Dim params(3) As SqlParameter
            params(0) = New SqlParameter("@RecipientId", RecipientId)
            params(1) = New SqlParameter("@FilerId", FilerId)
            params(2) = New SqlParameter("@ClientId", Transaction)
            params(3) = New SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


#End Region

#Region "Retrieve Recipient data"

    ''' <summary>
    ''' This method will search selected Tax Year tax values for the selected recipient ID.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable

        Try
            ' This reuses DtTax, so the table an earlier RetrieveTaxData call returned is emptied
            ' here.
            DtTax.Clear()

            Dim params(2) As SqlParameter
            params(0) = New SqlParameter("@FilerId", FilerId)
            params(1) = New SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", params).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
#End Region

#Region "To update  Tax Data"


    ''' <summary>
    ''' Returns the country name for a code, or the code unchanged when no name is found or the
    ''' lookup fails.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            ' FirstOrDefault gives Nothing for an unknown code, so ToString throws and the Catch
            ' returns the code itself.
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault().ToString()
        Catch
            Return CountryCode
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates this recipient's 1099-LTC through SaveForm1099LTC. Text fields still at
    ''' their defaults are sent as the literal text "Null".
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)
        Try
            ' A new form's ClientId is the recipient's highest stored ClientId plus one, so a stored
            ' "4" gives 5.
            Dim maxNum = (From form In _Context.IrsFormData1099Ltc Where form.RecipientId = RecipientId Select form.ClientId).AsEnumerable().Where(Function(c) Not String.IsNullOrWhiteSpace(c)).OrderByDescending(Function(c) CInt(c)).FirstOrDefault()
            ' No earlier form for this recipient, so numbering starts at 1. maxNum is a String here,
            ' so the number is stored as text.
            If String.IsNullOrWhiteSpace(maxNum) Then
                maxNum = 1
            Else
                maxNum = CInt(maxNum) + 1
            End If
            Dim bEdit As Boolean = False
            ' A non-empty TransId means an existing form is being edited. Its own ClientId
            ' replaces the computed one, and @IsEdit tells the procedure to update rather than
            ' insert.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                bEdit = True
                maxNum = TransId
            End If
            ' The bound is the last index, so (22) holds 23 parameters, filled from 0 to 22.
            Dim params(22) As SqlParameter
            params(0) = New SqlParameter("@AccountNumber", AccountNumber)
            params(1) = New SqlParameter("@IsQualifiedContract", IsQualifiedContract)
            params(2) = New SqlParameter("@AmtGrossBenefits", AmtGrossBenefits)
            params(3) = New SqlParameter("@AmtDeathBenefits", AmtDeathBenefits)
            params(4) = New SqlParameter("@IsPerDiem", IsPerDiem)
            params(5) = New SqlParameter("@IsReimbursed", IsReimbursed)
            params(6) = New SqlParameter("@InsuredTaxId", InsuredTaxId)
            params(7) = New SqlParameter("@InsuredName1", InsuredName1)
            params(8) = New SqlParameter("@InsuredName2", InsuredName2)
            params(9) = New SqlParameter("@InsuredAddress1", InsuredAddress1)
            params(10) = New SqlParameter("@InsuredAddress2", InsuredAddress2)
            params(11) = New SqlParameter("@IsChronically", IsChronically)
            params(12) = New SqlParameter("@IsTerminally", IsTerminally)
            params(13) = New SqlParameter("@DateCertified", DateCertified)
            params(14) = New SqlParameter("@IsEFIle", False)
            params(15) = New SqlParameter("@IsCorrected", IsCorrected)
            params(16) = New SqlParameter("@TaxYear", SoftwareTaxYear)
            ' Every save marks the form finished and not printed, whatever the IsFinished property
            ' holds.
            params(17) = New SqlParameter("@IsFinished", "True")
            params(18) = New SqlParameter("@ClientId", maxNum)
            params(19) = New SqlParameter("@RecipientId", RecipientId)
            params(20) = New SqlParameter("@IsVoid", IsVoid)
            params(21) = New SqlParameter("@IsPrinted", "False")
            params(22) = New SqlParameter("@IsEdit", bEdit)


            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099LTC", params) > 0 Then
                TransId = maxNum
                ' Voided forms save without a confirmation message.
                If Not IsVoid Then
                    MsgBox("Tax form saved.", , "1099-LTC")
                End If
            End If
        Catch ex As Exception
            ' Failures are returned to the caller instead of shown here. An empty dictionary means
            ' the save raised no exception.
            errors.Add("Database Update Exception", ex.Message)
        End Try

        Return errors
    End Function

#End Region


End Class
