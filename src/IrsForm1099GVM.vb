' Backs the 1099-G input form. Box values are kept as text properties, filer, recipient and saved
' form rows are loaded through stored procedures, and the form is saved or deleted for one
' recipient. A caller sets RecipientId, sets TransId to edit an existing form or leaves it empty
' for a new one, fills the box properties, then calls UpdateTaxData. A successful save writes the
' form number back into TransId, so later saves update that same form. Retrieval methods show
' failures in a message box, while UpdateTaxData returns them in a dictionary.
#Region "Imports"

Imports System.Text
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities

#End Region

#Region "IrsForm1099GVM class"

''' <summary>
''' This Class performs the IrsForm 1099G Input form related operations
''' </summary>


Public Class IrsForm1099GVM
    Inherits _BaseIrsFormVM


#Region "Variables"

#Region "Variables Declaration"

    Private _CurrentRecipientVM As RecipientVM
    Private _strSQL As StringBuilder
    ''' <summary>
    ''' Recipient whose 1099-G rows are read, saved or deleted. It is also the filter used to find
    ''' the next form number in UpdateTaxData.
    ''' </summary>
    Private _RecipientId As Int32
    ''' <summary>
    ''' Form number, sent as the ClientId parameter. When empty or whitespace, UpdateTaxData creates
    ''' a new form. When set, it edits the form with this number. A successful save fills it in.
    ''' </summary>
    Private _TransId As String
    Private _FormTableName As String
    Private _IsVoid As Boolean
    Private _IsFinished As Boolean
    Private _IsCorrected As Boolean
    Private _AccountNumber As String
    ''' <summary>
    ''' Box amounts and flags are held as text and passed unchanged as stored procedure parameters
    ''' by UpdateTaxData, with no numeric parsing here.
    ''' </summary>
    Private _AmtUnemployment As String
    Private _AmtStateRefunds As String
    Private _Box2TaxYear As String
    Private _AmtFederalTax As String
    Private _AmtRTAA As String
    Private _AmtGrants As String
    Private _AmtAgriculture As String
    Private _IsTradeIncome As String
    Private _AmtMarketGain As String
    ''' <summary>
    ''' State1 and StateIDNo1 are overwritten by RetrievePayerData from the filer's first state code
    ''' row. State2, StateIDNo2 and both withholding values are only set by callers.
    ''' </summary>
    Private _State1 As String
    Private _State2 As String
    Private _StateIDNo1 As String
    Private _StateIDNo2 As String
    Private _StateTaxWithheld1 As String
    Private _StateTaxWithheld2 As String
    Private _ExsitingCount As Integer
    Private _RowinExcelCount As Int32


#End Region

#Region "Properties"

    Protected Property strSQL() As StringBuilder
        Get
            Return _strSQL
        End Get
        Set(ByVal value As StringBuilder)
            _strSQL = value
        End Set
    End Property

    Public Property RecipientId() As Int32
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Int32)
            _RecipientId = value
        End Set
    End Property

    Public Property TransId() As String
        Get
            Return _TransId
        End Get
        Set(ByVal value As String)
            _TransId = value
        End Set
    End Property

    Private Property FormTableName() As String
        Get
            Return _FormTableName
        End Get
        Set(ByVal value As String)
            _FormTableName = value
        End Set
    End Property

    Public Property IsVoid() As Boolean
        Get
            Return _IsVoid
        End Get
        Set(ByVal value As Boolean)
            _IsVoid = value
        End Set
    End Property

    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Public Property IsCorrected() As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(ByVal value As Boolean)
            _IsCorrected = value
        End Set
    End Property

    Public Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal value As String)
            _AccountNumber = value
        End Set
    End Property

    Public Property AmtUnemployment() As String
        Get
            Return _AmtUnemployment
        End Get
        Set(ByVal value As String)
            _AmtUnemployment = value
        End Set
    End Property

    Public Property AmtStateRefunds() As String
        Get
            Return _AmtStateRefunds
        End Get
        Set(ByVal value As String)
            _AmtStateRefunds = value
        End Set
    End Property

    Public Property Box2TaxYear() As String
        Get
            Return _Box2TaxYear
        End Get
        Set(ByVal value As String)
            _Box2TaxYear = value
        End Set
    End Property

    Public Property AmtFederalTax() As String
        Get
            Return _AmtFederalTax
        End Get
        Set(ByVal value As String)
            _AmtFederalTax = value
        End Set
    End Property

    Public Property AmtRTAA() As String
        Get
            Return _AmtRTAA
        End Get
        Set(ByVal value As String)
            _AmtRTAA = value
        End Set
    End Property

    Public Property AmtGrants() As String
        Get
            Return _AmtGrants
        End Get
        Set(ByVal value As String)
            _AmtGrants = value
        End Set
    End Property

    Public Property AmtAgriculture() As String
        Get
            Return _AmtAgriculture
        End Get
        Set(ByVal value As String)
            _AmtAgriculture = value
        End Set
    End Property

    Public Property IsTradeIncome() As String
        Get
            Return _IsTradeIncome
        End Get
        Set(ByVal value As String)
            _IsTradeIncome = value
        End Set
    End Property

    Public Property AmtMarketGain() As String
        Get
            Return _AmtMarketGain
        End Get
        Set(ByVal value As String)
            _AmtMarketGain = value
        End Set
    End Property

    Public Property State1() As String
        Get
            Return _State1
        End Get
        Set(ByVal value As String)
            _State1 = value
        End Set
    End Property

    Public Property State2() As String
        Get
            Return _State2
        End Get
        Set(ByVal value As String)
            _State2 = value
        End Set
    End Property

    Public Property StateIDNo1() As String
        Get
            Return _StateIDNo1
        End Get
        Set(ByVal value As String)
            _StateIDNo1 = value
        End Set
    End Property

    Public Property StateIDNo2() As String
        Get
            Return _StateIDNo2
        End Get
        Set(ByVal value As String)
            _StateIDNo2 = value
        End Set
    End Property

    Public Property StateTaxWithheld1() As String
        Get
            Return _StateTaxWithheld1
        End Get
        Set(ByVal value As String)
            _StateTaxWithheld1 = value
        End Set
    End Property

    Public Property StateTaxWithheld2() As String
        Get
            Return _StateTaxWithheld2
        End Get
        Set(ByVal value As String)
            _StateTaxWithheld2 = value
        End Set
    End Property

    Public Property ExsitingCount As Integer
        Get
            Return _ExsitingCount
        End Get
        Set(ByVal value As Integer)
            _ExsitingCount = value
        End Set
    End Property

    Public Property RowinExcelCount As Integer
        Get
            Return _RowinExcelCount
        End Get
        Set(ByVal value As Integer)
            _RowinExcelCount = value
        End Set
    End Property

#End Region

#End Region


#Region "Constructor"

    ''' <summary>
    ''' Constructor
    ''' </summary>

    Public Sub New(CurrentRecipientVM As RecipientVM)
        ' The recipient view model goes to the base constructor. This class never assigns its own
        ' _CurrentRecipientVM field.
        MyBase.New(CurrentRecipientVM)
        strSQL = New StringBuilder
        ' Fixes the table name used by Delete and RetrieveTaxData, which both rely on stored
        ' procedures shared across form types.
        FormTableName = "IrsFormData1099G"
    End Sub

#End Region


#Region "Methods"

#Region "Deletes a record from the Forms DB"

    ''' <summary>
    ''' Deletes the form identified by TransId and RecipientId. On an exception it shows the message
    ''' and returns it. Otherwise no message text is returned.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim strSuccessMsg As String

            Dim cmdParams(3) As SqlClient.SqlParameter
            cmdParams(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            cmdParams(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            cmdParams(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            ' A row count of zero means nothing matched, and the user then sees no confirmation.
            Dim iRows As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", cmdParams)
            If iRows > 0 Then
                strSuccessMsg = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(strSuccessMsg, "1099-G", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Get the Payer Info"

    ''' <summary>
    ''' Get the Payer (Filer) Data from the database
    ''' </summary>

    Public Overloads Function RetrievePayerData(ByRef filerId As Int32) As DataTable
        Try
            ' Clears the shared filer table before it is replaced, so stale filer rows are not
            ' left behind if the query fails before reassignment.
            DtFiler.Clear()

            Dim cmdParams(1) As SqlClient.SqlParameter
            cmdParams(0) = New SqlClient.SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", cmdParams).Tables(0)
            ' The filer's state code and state ID pre-fill the first state slot of the form. With
            ' no rows, both are blanked so values from an earlier filer do not carry over.
            Dim stateCode As New StateCodeVM
            stateCode.Filerld = filerId
            If stateCode.GetStateCode.Rows.Count > 0 Then
                State1 = stateCode.GetStateCode().Rows(0)("StateCode").ToString.Trim
                StateIDNo1 = stateCode.GetStateCode().Rows(0)("StateID").ToString.Trim
            Else
                State1 = String.Empty
                StateIDNo1 = String.Empty
            End If
            Return DtFiler
        Catch ex As Exception
            ' After the message box the function falls through without a Return, so callers get
            ' Nothing instead of a table.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Maps a country code to its display name through the lkupCountries lookup. For an unknown
    ''' code, FirstOrDefault yields Nothing and the ToString call throws. The catch then returns the
    ''' code itself, so "XX" comes back as "XX".
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            Return (From form In _Context.lkupCountries Where form.[Code] = CountryCode Select form.Name).FirstOrDefault.ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function

#End Region

#Region "Get the Tax Data Detail"

    ''' <summary>
    ''' Get the Tax Data from the database
    ''' </summary>

    Public Overloads Function RetrieveTaxData(ByRef RecipientId As Int32, ByRef FilerId As Int32, ByRef Transaction As String) As DataTable
        ' Loads the saved 1099-G row for one recipient, filer and form number. The Transaction
        ' argument is passed as @ClientId.
        Try
            DtTax.Clear()

            Dim cmdParams() As SqlClient.SqlParameter = {New SqlClient.SqlParameter("@RecipientId", RecipientId),
                                                         New SqlClient.SqlParameter("@FilerId", FilerId),
                                                         New SqlClient.SqlParameter("@ClientId", Transaction),
                                                         New SqlClient.SqlParameter("@FormTable", FormTableName)
                                                        }

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", cmdParams).Tables(0)

            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get the Recipient Data from the database
    ''' </summary>

    Public Overloads Function RetrieveRecipientData(ByRef RecipientId As Int32, ByRef FilerId As Int32) As DataTable
        Try
            ' Uses the same DtTax table as RetrieveTaxData, so calling either method replaces the
            ' result the other left there.
            DtTax.Clear()

            Dim cmdParams(2) As SqlClient.SqlParameter
            cmdParams(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            cmdParams(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", cmdParams).Tables(0)

            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

#End Region

#Region "Updates Tax Form Data"

    ''' <summary>
    ''' Inserts or updates one 1099-G row through SaveForm1099G. The returned dictionary is empty on
    ''' success. On any exception it holds a single "Database Update Exception" entry with the
    ''' message, so callers test its count.
    ''' </summary>
    Public Overloads Function UpdateTaxData() As Dictionary(Of String, String)

        Dim methodResult As New Dictionary(Of String, String)()


        Try
            ' The next form number is the highest ClientId among this recipient's 1099-G rows plus
            ' one, or 1 when there are none. For example, a top value of "3" gives "4".
            Dim TransactionId As String = (From form In _Context.IrsFormData1099G Where form.RecipientId = Me.RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault()
            If (String.IsNullOrWhiteSpace(TransactionId)) Then
                ' Assigning the integer stores the text "1". If the stored ClientId is not
                ' numeric, Integer.Parse throws and the exception ends up in the returned
                ' dictionary.
                TransactionId = 1
            Else
                TransactionId = Integer.Parse(TransactionId) + 1
            End If
            Dim IsEdit As Boolean = False
            ' An existing TransId takes precedence over the computed number. The stored procedure
            ' is then told through @IsEdit to update rather than insert.
            If (Not String.IsNullOrWhiteSpace(Me.TransId)) Then
                IsEdit = True
                TransactionId = Me.TransId
            End If
            Dim param(33) As System.Data.SqlClient.SqlParameter
            param(1) = New SqlClient.SqlParameter("@AccountNumber", AccountNumber)
            param(2) = New SqlClient.SqlParameter("@AmtUnemployment", AmtUnemployment)
            param(3) = New SqlClient.SqlParameter("@AmtStateRefunds", AmtStateRefunds)
            param(4) = New SqlClient.SqlParameter("@Box2TaxYear", Box2TaxYear)
            param(5) = New SqlClient.SqlParameter("@AmtFederalTax", AmtFederalTax)
            param(6) = New SqlClient.SqlParameter("@AmtRTAA", AmtRTAA)
            param(7) = New SqlClient.SqlParameter("@AmtGrants", AmtGrants)
            param(8) = New SqlClient.SqlParameter("@AmtAgriculture", AmtAgriculture)
            param(9) = New SqlClient.SqlParameter("@IsTradeIncome", IsTradeIncome)
            param(10) = New SqlClient.SqlParameter("@AmtMarketGain", AmtMarketGain)
            param(11) = New SqlClient.SqlParameter("@State1", State1)
            param(12) = New SqlClient.SqlParameter("@State2", State2)
            param(13) = New SqlClient.SqlParameter("@StateIDNo1", StateIDNo1)
            param(14) = New SqlClient.SqlParameter("@StateIDNo2", StateIDNo2)
            param(15) = New SqlClient.SqlParameter("@StateTaxWithheld1", StateTaxWithheld1)
            param(16) = New SqlClient.SqlParameter("@StateTaxWithheld2", StateTaxWithheld2)
            ' E-file and printed flags are always sent as not set, and IsFinished is always sent
            ' as "True", whatever the IsFinished property holds.
            param(25) = New SqlClient.SqlParameter("@IsEFIle", False)
            param(26) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            param(27) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            param(28) = New SqlClient.SqlParameter("@IsFinished", "True")
            param(29) = New SqlClient.SqlParameter("@ClientId", TransactionId)
            param(30) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            param(31) = New SqlClient.SqlParameter("@IsVoid", IsVoid)
            param(32) = New SqlClient.SqlParameter("@IsPrinted", "False")
            param(33) = New SqlClient.SqlParameter("@IsEdit", IsEdit)
            Dim i As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099G", param)
            ' Storing the saved number in TransId makes the next UpdateTaxData call an edit of
            ' this form instead of creating another one.
            If i > 0 Then TransId = TransactionId
            If (i > 0) Then
                ' Saves made while IsVoid is set complete without a confirmation message.
                If (Not IsVoid) Then
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, Title:="1099-G")
                End If
            End If
        Catch ex As Exception
            methodResult.Add("Database Update Exception", ex.Message)
        End Try

        ' The caller also gets the empty dictionary when the procedure reports zero rows, so a
        ' zero-row save cannot be told apart from success by the result alone.
        Return methodResult
    End Function
#End Region

#End Region
End Class

#End Region
