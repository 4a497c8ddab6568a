' Holds the values of one 1098 tax form for a recipient and moves them between the screen and the
' database through stored procedures. Retrieval methods fill the inherited DtFiler and DtTax
' tables and return them. UpdateTaxData writes the form through SaveForm1098, and Delete removes
' it through DeleteFormByRecipient. Both use the RecipientId and TransId fields, so these must be
' set first. A blank TransId turns a save into an insert with a newly computed ClientId. Load and
' delete failures are shown in a message box, while save failures come back in a dictionary.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Public Class IrsForm1098VM
    Inherits _BaseIrsFormVM
    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As System.Text.StringBuilder = New System.Text.StringBuilder()
    ''' <summary>
    ''' Identifies the recipient whose 1098 row is read, saved or deleted. Delete, the ClientId
    ''' lookup in UpdateTaxData and the save parameters all filter on it.
    ''' </summary>
    Public RecipientId As Integer
    ''' <summary>
    ''' ClientId of the form row being edited or deleted. When blank, UpdateTaxData treats the save
    ''' as new and computes the next ClientId itself.
    ''' </summary>
    Public TransId As String
    Dim _IsVoid As Boolean
    Dim _IsCorrected As Boolean
    Public Property IsVoid() As Boolean
        Get
            Return Me._IsVoid
        End Get
        Set(ByVal value As Boolean)
            Me._IsVoid = value
        End Set
    End Property
    Public Property IsCorrected() As Boolean
        Get
            Return Me._IsCorrected
        End Get
        Set(ByVal value As Boolean)
            Me._IsCorrected = value
        End Set
    End Property
#Region "Form Fields"
    ''' <summary>
    ''' Form values are kept as strings and passed as-is as parameter values, so amounts and the
    ''' origination date are not parsed or checked anywhere in this class.
    ''' </summary>
    Dim _Mortage As String
    Dim _OutStandingMor As String
    Dim _Origination As String
    Dim _RefundOverpaid As String
    Dim _MortgageIns As String
    Dim _PointPaid As String
    Dim _HasSameAddress As Boolean
    Dim _PropertyAddress1 As String
    Dim _PropertyAddress2 As String
    Dim _PropertyAddress3 As String
    Dim _PropetyDescription1 As String
    Dim _PropetyDescription2 As String
    Dim _PropetyDescription3 As String
    Dim _PropetyDescription4 As String
    Dim _MortgagedNum As String
    Dim _Other1 As String
    Dim _Other2 As String
    Dim _AccountNumber As String

    Public Property Mortage() As String
        Get
            Return Me._Mortage
        End Get
        Set(ByVal value As String)
            Me._Mortage = value
        End Set
    End Property
    Public Property OutStandingMor() As String
        Get
            Return Me._OutStandingMor
        End Get
        Set(ByVal value As String)
            Me._OutStandingMor = value
        End Set
    End Property
    Public Property Origination() As String
        Get
            Return Me._Origination
        End Get
        Set(ByVal value As String)
            Me._Origination = value
        End Set
    End Property
    Public Property RefundOverpaid() As String
        Get
            Return Me._RefundOverpaid
        End Get
        Set(ByVal value As String)
            Me._RefundOverpaid = value
        End Set
    End Property
    Public Property MortgageIns() As String
        Get
            Return Me._MortgageIns
        End Get
        Set(ByVal value As String)
            Me._MortgageIns = value
        End Set
    End Property
    Public Property PointPaid() As String
        Get
            Return Me._PointPaid
        End Get
        Set(ByVal value As String)
            Me._PointPaid = value
        End Set
    End Property
    Public Property HasSameAddress() As Boolean
        Get
            Return Me._HasSameAddress
        End Get
        Set(ByVal value As Boolean)
            Me._HasSameAddress = value
        End Set
    End Property
    Public Property PropertyAddress1() As String
        Get
            Return Me._PropertyAddress1
        End Get
        Set(ByVal value As String)
            Me._PropertyAddress1 = value
        End Set
    End Property
    Public Property PropertyAddress2() As String
        Get
            Return Me._PropertyAddress2
        End Get
        Set(ByVal value As String)
            Me._PropertyAddress2 = value
        End Set
    End Property
    Public Property PropertyAddress3() As String
        Get
            Return Me._PropertyAddress3
        End Get
        Set(ByVal value As String)
            Me._PropertyAddress3 = value
        End Set
    End Property
    Public Property PropetyDescription1() As String
        Get
            Return Me._PropetyDescription1
        End Get
        Set(ByVal value As String)
            Me._PropetyDescription1 = value
        End Set
    End Property
    Public Property PropetyDescription2() As String
        Get
            Return Me._PropetyDescription2
        End Get
        Set(ByVal value As String)
            Me._PropetyDescription2 = value
        End Set
    End Property
    Public Property PropetyDescription3() As String
        Get
            Return Me._PropetyDescription3
        End Get
        Set(ByVal value As String)
            Me._PropetyDescription3 = value
        End Set
    End Property
    Public Property PropetyDescription4() As String
        Get
            Return Me._PropetyDescription4
        End Get
        Set(ByVal value As String)
            Me._PropetyDescription4 = value
        End Set
    End Property
    Public Property MortgagedNum() As String
        Get
            Return Me._MortgagedNum
        End Get
        Set(ByVal value As String)
            Me._MortgagedNum = value
        End Set
    End Property
    Public Property Other1() As String
        Get
            Return Me._Other1
        End Get
        Set(ByVal value As String)
            Me._Other1 = value
        End Set
    End Property
    Public Property Other2() As String
        Get
            Return Me._Other2
        End Get
        Set(ByVal value As String)
            Me._Other2 = value
        End Set
    End Property
    Public Property AccountNumber() As String
        Get
            Return Me._AccountNumber
        End Get
        Set(ByVal value As String)
            Me._AccountNumber = value
        End Set
    End Property
#End Region
    Private Property FormTableName As String = "IrsFormData1098"
    ''' <summary>
    ''' Only hands the recipient view model to the base constructor. RecipientId starts at 0 and
    ''' TransId at Nothing until a caller sets them.
    ''' </summary>
    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub
    Public Overrides Function Delete() As String
        Try

            Dim SqlParamAccoount(3) As SqlClient.SqlParameter
            'need to pas  table name as a parameter because all tax forms data is saved in common table and then on print data is mapped to  be printed on main irs form template
            SqlParamAccoount(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            SqlParamAccoount(1) = New SqlClient.SqlParameter("@ClientId", TransId)
            SqlParamAccoount(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            ' A row count of zero means nothing matched, and the method then shows no message at
            ' all.
            Dim RowsAffected As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", SqlParamAccoount)
            If RowsAffected > 0 Then
                Dim msg As String = "Tax form deleted."
                StringUtil.RetVar = MyMsg.xMsgBox(msg, "1098", MyMsg.FlagType.MB_ICONINFORMATION, MyMsg.DefaultButton.MB_DEFBUTTON3)

            End If
        Catch ex As Exception
            ' The error is shown to the user and also returned so the caller can tell that the
            ' delete failed.
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Loads the filer's row through GetFilerInfo into the inherited DtFiler table and returns that
    ''' table. The ByRef argument is only read.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' Clear empties the current DtFiler object before the variable is pointed at a new
            ' table. Any table a caller kept from an earlier call loses its rows too.
            DtFiler.Clear()
            Dim SqlErrorCodeParam(1) As SqlClient.SqlParameter
            SqlErrorCodeParam(0) = New SqlClient.SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", SqlErrorCodeParam).Tables(0)

            Return DtFiler
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Looks up a country name by code in lkupCountries. With no match, FirstOrDefault yields
    ''' Nothing and ToString throws. The Catch then returns the code unchanged, so "XX" comes back
    ''' as "XX".
    ''' </summary>
    Function GetCountry(CountryCode As String) As String
        Try
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
        Catch
            Return CountryCode
        End Try
    End Function
    ''' <summary>
    ''' Fetches the saved 1098 row for this filer, recipient and ClientId into DtTax. The ByRef
    ''' arguments are only read, and this replaces whatever DtTax held from RetrieveRecipientData.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        'Recipients data not available , so added RecipientId
        Try
            Dim SqlParamTax(3) As SqlClient.SqlParameter
            SqlParamTax(0) = New SqlClient.SqlParameter("@FormTable", FormTableName)
            SqlParamTax(1) = New SqlClient.SqlParameter("@FilerId", FilerId)
            SqlParamTax(2) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            SqlParamTax(3) = New SqlClient.SqlParameter("@ClientId", Transaction)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", SqlParamTax).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same DtTax field as RetrieveTaxData. The Clear empties the previously returned
    ''' form-data table before the recipient row is loaded in its place.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        'Recipients data not available , so added RecipientId
        Try
            DtTax.Clear()
            Dim SqlParamTax(1) As SqlClient.SqlParameter
            SqlParamTax(0) = New SqlClient.SqlParameter("@FilerId", FilerId)
            SqlParamTax(1) = New SqlClient.SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", SqlParamTax).Tables(0)
            Return DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Saves the form through SaveForm1098 and returns errors keyed by description. An empty
    ''' dictionary means no exception occurred, even when no row was affected.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errAccs As New Dictionary(Of String, String)
        ' This local TransId hides the public field. Later lines use Me.TransId where they mean
        ' the field. It takes the highest ClientId, ordered by length and then text so numbers sort
        ' by value, among this recipient's 1098 rows.
        Dim TransId As String = (From form In _Context.IrsFormData1098.OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Where(Function(form) form.RecipientId = RecipientId).Take(1) Select form.ClientId).FirstOrDefault

        ' The new ClientId is one more than the highest existing one, or "1" when the recipient
        ' has none. For example, existing "9" and "10" sort with "10" first because it is longer,
        ' giving "11". Integer.Parse sits outside the Try, so a non-numeric ClientId throws to the
        ' caller instead of landing in the dictionary.
        If String.IsNullOrWhiteSpace(TransId) Then
            TransId = 1
        Else
            TransId = Integer.Parse(TransId) + 1
        End If
        Dim editmode As Boolean = False
        Try
            ' A TransId already set on the object means an existing row is being edited. It
            ' overrides the computed ClientId, and @IsEdit tells the procedure to update rather
            ' than insert.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                editmode = True
                TransId = Me.TransId
            End If
            Dim SqlParamRecipient(27) As SqlClient.SqlParameter
            SqlParamRecipient(1) = New SqlClient.SqlParameter("@RecipientId", Me.RecipientId)

            SqlParamRecipient(2) = New SqlClient.SqlParameter("@AmtMortgageInterest", Me.Mortage)
            SqlParamRecipient(3) = New SqlClient.SqlParameter("@AmtOutstanding", Me.OutStandingMor)
            SqlParamRecipient(4) = New SqlClient.SqlParameter("@AmtOverPaid", Me.RefundOverpaid)
            SqlParamRecipient(5) = New SqlClient.SqlParameter("@AmtInsurance", Me.MortgageIns)
            SqlParamRecipient(6) = New SqlClient.SqlParameter("@AmtPointPaid", Me.PointPaid)
            SqlParamRecipient(7) = New SqlClient.SqlParameter("@PropertyAddress1", Me.PropertyAddress1)
            SqlParamRecipient(8) = New SqlClient.SqlParameter("@PropertyAddress2", Me.PropertyAddress2)
            SqlParamRecipient(9) = New SqlClient.SqlParameter("@PropertyAddress3", Me.PropertyAddress3)
            SqlParamRecipient(10) = New SqlClient.SqlParameter("@PropertyDesc1", Me.PropetyDescription1)
            SqlParamRecipient(11) = New SqlClient.SqlParameter("@PropertyDesc2", Me.PropetyDescription2)
            SqlParamRecipient(12) = New SqlClient.SqlParameter("@PropertyDesc3", Me.PropetyDescription3)
            SqlParamRecipient(13) = New SqlClient.SqlParameter("@PropertyDesc4", Me.PropetyDescription4)
            SqlParamRecipient(14) = New SqlClient.SqlParameter("@NumberOfMortgage", Me.MortgagedNum)
            SqlParamRecipient(15) = New SqlClient.SqlParameter("@Other1", Me.Other1)
            SqlParamRecipient(16) = New SqlClient.SqlParameter("@Other2", Me.Other2)
            SqlParamRecipient(17) = New SqlClient.SqlParameter("@IsSameAddress", Me.HasSameAddress)
            SqlParamRecipient(18) = New SqlClient.SqlParameter("@IsVoid", Me.IsVoid)
            SqlParamRecipient(19) = New SqlClient.SqlParameter("@OriginationDate", Me.Origination)

            ' The print, e-file and finished flags are always sent as the fixed strings "False",
            ' "False" and "True", so each save resets the printed and e-filed state.
            SqlParamRecipient(20) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
            SqlParamRecipient(21) = New SqlClient.SqlParameter("@IsPrinted", "False")
            SqlParamRecipient(22) = New SqlClient.SqlParameter("@ClientId", TransId)
            SqlParamRecipient(23) = New SqlClient.SqlParameter("@IsEFIle", "False")
            SqlParamRecipient(24) = New SqlClient.SqlParameter("@IsFinished", "True")
            SqlParamRecipient(25) = New SqlClient.SqlParameter("@IsCorrected", IsCorrected)
            ' AccountNumber goes in slot 0 after the rest. Parameters bind by name, so their array
            ' position does not matter.
            SqlParamRecipient(0) = New SqlClient.SqlParameter("@AccountNumber", Me.AccountNumber)
            SqlParamRecipient(26) = New SqlClient.SqlParameter("@IsEdit", editmode)
            ' The saved message appears only when rows were affected and the form is not void.
            Dim RowsAffected As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1098", SqlParamRecipient)
            If RowsAffected > 0 Then
                If Not IsVoid Then
                    MsgBox("Tax form saved.", , "1098")
                End If

            End If

        Catch exDuplicate As Exception

            ' Any exception from building the parameters or running the save is recorded under
            ' this single key and not shown to the user. The caller decides what to display.
            errAccs.Add("Database Update Exception", exDuplicate.Message)
        End Try
        Return errAccs
    End Function
End Class
