' Holds one 1099-OID form for one recipient as string fields and moves it to and from SQL Server
' through stored procedures. RetrievePayerData loads the filer and fills in the first state code
' and state ID. RetrieveTaxData and RetrieveRecipientData both write to the shared DtTax table, so
' whichever runs last replaces the other's result. The caller sets the properties and calls
' UpdateTaxData, which picks or keeps a ClientId, saves the form and stores that id in TransId.
' Delete then uses TransId and RecipientId to remove the form.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms

Public Class IrsForm1099oidVM
  Inherits LanraNix.TaxSoftware.ViewModel._BaseIrsFormVM
#Region "            Data Elements              "
  Private _CurrentRecipientVM As RecipientVM
  Dim _strSQL As New StringBuilder

  Private _RecipientId As Integer
  Private _TransId As String
  Private Property FormTableName As String = "IrsFormData1099OID"
  Private _IsVoid As Boolean
  Private _IsFinished As Boolean
  Private _IsCorrected As Boolean
  Private _AccountNumber As String
  ''' <summary>
  ''' These two flags are kept as strings and passed to the save procedure unchanged.
  ''' </summary>
  Private _IsFATCA As String
  Private _IsSecondTaxIdNoticed As String
  ''' <summary>
  ''' Amount and description fields start as the literal text "Null", so a field the caller never
  ''' sets is sent to SaveForm1099OID as that text. _AmtFederalTax and the state code and state ID
  ''' fields have no initial value and are sent as Nothing.
  ''' </summary>
  Private _AmtOriginalIssue As String = "Null"
  Private _AmtPeriodicInterest As String = "Null"
  Private _AmtPenalty As String = "Null"
  Private _AmtFederalTax As String
  Private _AmtMaketDiscount As String = "Null"
  Private _AmtAcquisition As String = "Null"
  Private _Description1 As String = "Null"
  Private _Description2 As String = "Null"
  Private _AmtUsTreasury As String = "Null"
  Private _AmtExpenses As String = "Null"
  Private _AmtBondPremium As String = "Null"
  Private _AmtExemptOID As String = "Null"
  Private _State1 As String
  Private _State2 As String
  Private _StateIDNo1 As String
  Private _StateIDNo2 As String
  Private _StateTaxWithheld1 As String = "Null"
  Private _StateTaxWithheld2 As String = "Null"

#End Region

#Region "       Properties              "
  Protected Property strSQL As StringBuilder
  Get
    Return _strSQL
  End Get
  Set(value As StringBuilder)
    _strSQL = value
  End Set
  End Property

  Public Property RecipientId As Integer
  Get
    Return _RecipientId
  End Get
  Set(value As Integer)
    _RecipientId = value
  End Set
  End Property

  Public Property TransId As String
  Get
    Return _TransId
  End Get
  Set(value As String)
    _TransId = value
  End Set
  End Property

  Public Property IsVoid As Boolean
  Get
    Return _IsVoid
  End Get
  Set(value As Boolean)
    _IsVoid = value
  End Set
  End Property

  Public Property IsFinished As Boolean
  Get
    Return _IsFinished
  End Get
  Set(value As Boolean)
    _IsFinished = value
  End Set
  End Property

  Public Property IsCorrected As Boolean
  Get
    Return _IsCorrected
  End Get
  Set(value As Boolean)
    _IsCorrected = value
  End Set
  End Property

  Public Property AccountNumber As String
  Get
    Return _AccountNumber
  End Get
  Set(value As String)
    _AccountNumber = value
  End Set
  End Property

  Public Property IsFATCA As String
  Get
    Return _IsFATCA
  End Get
  Set(value As String)
    _IsFATCA = value
  End Set
  End Property

  Public Property IsSecondTaxIdNoticed As String
  Get
    Return _IsSecondTaxIdNoticed
  End Get
  Set(value As String)
    _IsSecondTaxIdNoticed = value
  End Set
  End Property

  Public Property AmtOriginalIssue As String
  Get
    Return _AmtOriginalIssue
  End Get
  Set(value As String)
    _AmtOriginalIssue = value
  End Set
  End Property

  Public Property AmtPeriodicInterest As String
  Get
    Return _AmtPeriodicInterest
  End Get
  Set(value As String)
    _AmtPeriodicInterest = value
  End Set
  End Property

  Public Property AmtPenalty As String
  Get
    Return _AmtPenalty
  End Get
  Set(value As String)
    _AmtPenalty = value
  End Set
  End Property

  Public Property AmtFederalTax As String
  Get
    Return _AmtFederalTax
  End Get
  Set(value As String)
    _AmtFederalTax = value
  End Set
  End Property

  Public Property AmtMaketDiscount As String
  Get
    Return _AmtMaketDiscount
  End Get
  Set(value As String)
    _AmtMaketDiscount = value
  End Set
  End Property

  Public Property AmtAcquisition As String
  Get
    Return _AmtAcquisition
  End Get
  Set(value As String)
    _AmtAcquisition = value
  End Set
  End Property

  Public Property Description1 As String
  Get
    Return _Description1
  End Get
  Set(value As String)
    _Description1 = value
  End Set
  End Property

  Public Property Description2 As String
  Get
    Return _Description2
  End Get
  Set(value As String)
    _Description2 = value
  End Set
  End Property

  Public Property AmtUsTreasury As String
  Get
    Return _AmtUsTreasury
  End Get
  Set(value As String)
    _AmtUsTreasury = value
  End Set
  End Property

  Public Property AmtExpenses As String
  Get
    Return _AmtExpenses
  End Get
  Set(value As String)
    _AmtExpenses = value
  End Set
  End Property

  Public Property AmtBondPremium As String
  Get
    Return _AmtBondPremium
  End Get
  Set(value As String)
    _AmtBondPremium = value
  End Set
  End Property

  Public Property AmtExemptOID As String
  Get
    Return _AmtExemptOID
  End Get
  Set(value As String)
    _AmtExemptOID = value
  End Set
  End Property

  Public Property State1 As String
  Get
    Return _State1
  End Get
  Set(value As String)
    _State1 = value
  End Set
  End Property

  Public Property State2 As String
  Get
    Return _State2
  End Get
  Set(value As String)
    _State2 = value
  End Set
  End Property

  Public Property StateIDNo1 As String
  Get
    Return _StateIDNo1
  End Get
  Set(value As String)
    _StateIDNo1 = value
  End Set
  End Property

  Public Property StateIDNo2 As String
  Get
    Return _StateIDNo2
  End Get
  Set(value As String)
    _StateIDNo2 = value
  End Set
  End Property

  Public Property StateTaxWithheld1 As String
  Get
    Return _StateTaxWithheld1
  End Get
  Set(value As String)
    _StateTaxWithheld1 = value
  End Set
  End Property

  Public Property StateTaxWithheld2 As String
  Get
    Return _StateTaxWithheld2
  End Get
  Set(value As String)
    _StateTaxWithheld2 = value
  End Set
  End Property


#End Region

#Region "        Subs and Functions              "
  ''' <summary>
  ''' Only passes the recipient view model to the base class, so every field here starts at its
  ''' declared default.
  ''' </summary>
  Public Sub New(CurrentRecipientVM As RecipientVM)
    MyBase.New(CurrentRecipientVM)

  End Sub
  ''' <summary>
  ''' Returns ex.Message if an exception is thrown, and Nothing otherwise. The confirmation box
  ''' appears only when the procedure reports at least one affected row, so deleting nothing shows
  ''' no message.
  ''' </summary>
  Public Overrides Function Delete() As String
    Try
      Dim message As String
      Dim Params(3) As SqlParameter
      Params(0) = New SqlParameter("@FormTable", FormTableName)
      Params(1) = New SqlParameter("@ClientId", TransId)
      Params(2) = New SqlParameter("@RecipientId", RecipientId)
      If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", Params) > 0 Then
        message = "Tax form deleted."
        StringUtil.RetVar = MyMsg.xMsgBox(message, "1099-OID", MyMsg.FlagType.mmsgInformation, MyMsg.DefaultButton.DefaultButton3,
                      0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
      End If
    Catch ex As Exception
      MsgBox(ex.Message)
      Return ex.Message
    End Try

  End Function

  ''' <summary>
  ''' Clears DtFiler and then replaces it with the first table from GetFilerInfo. State1 and
  ''' StateIDNo1 are taken from the filer's first state-code row. On an exception it shows the
  ''' message and returns Nothing.
  ''' </summary>
  Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
    Try
      DtFiler.Clear()
      Dim Params(1) As SqlParameter
      Params(0) = New SqlParameter("@FilerId", filerId)
      DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", Params).Tables(0)
      Dim objStateCode As New StateCodeVM
      objStateCode.Filerld = filerId
      ' GetStateCode is called again for each access, so the check and the two reads are three
      ' separate lookups. A filer with no rows gets empty strings, and those reach the save as
      ' blanks.
      If objStateCode.GetStateCode().Rows.Count > 0 Then
        State1 = objStateCode.GetStateCode().Rows(0).Item("StateCode").ToString.Trim()
        StateIDNo1 = objStateCode.GetStateCode().Rows(0).Item("StateID").ToString.Trim()
      Else
        State1 = String.Empty
        StateIDNo1 = String.Empty
      End If

      Return DtFiler
    Catch ex As Exception
      MsgBox(ex.Message)
    End Try

  End Function

  Public Function GetCountry(CountryCode As String) As String
    Try
      ' If no country matches, FirstOrDefault yields Nothing and ToString throws. The catch then
      ' returns the input unchanged, so an unknown code "XX" comes back as "XX". A database error
      ' gives the same result.
      Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString()
    Catch ex As Exception
      Return CountryCode
    End Try
  End Function

  ''' <summary>
  ''' The ByRef arguments are only read. The result is the first table from RetrieveTaxData,
  ''' filtered by recipient, filer, ClientId and this form's table. On an exception it shows the
  ''' message and returns Nothing.
  ''' </summary>
  Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
    Try
      DtTax.Clear()
      Dim Params(3) As SqlParameter
      Params(0) = New SqlParameter("@RecipientId", RecipientId)
      Params(1) = New SqlParameter("@FilerId", FilerId)
      Params(2) = New SqlParameter("@ClientId", Transaction)
      Params(3) = New SqlParameter("@FormTable", FormTableName)
      DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", Params).Tables(0)

      Return DtTax

    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Stores its result in DtTax, so a table returned earlier by RetrieveTaxData is overwritten. On
  ''' an exception it returns Nothing after showing the message.
  ''' </summary>
  Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
    Try
      DtTax.Clear()
      Dim Params(2) As SqlParameter
      Params(0) = New SqlParameter("@FilerId", FilerId)
      Params(1) = New SqlParameter("@RecipientId", RecipientId)
      DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", Params).Tables(0)

      Return DtTax

    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns an empty dictionary on success. Any exception, including a failed parse of a stored
  ''' ClientId, becomes the single entry "Database Update Exception". The message box is shown only
  ''' on a successful, non-void save.
  ''' </summary>
  Public Function UpdateTaxData() As Dictionary(Of String, String)
    Dim errorList As New Dictionary(Of String, String)

    Try
      Dim isExistingTaxRecord As Boolean
      ' Sorting by length before value gives the largest numeric id among digit-only ClientIds.
      ' With "9" and "10", string order alone would pick "9", but the longer "10" sorts first.
      Dim strClientId As String = (From form In _Context.IrsFormData1099Oid
                                   Where form.RecipientId = RecipientId
                                   Order By form.ClientId.Length Descending, form.ClientId Descending
                                   Take 1
                                   Select form.ClientId).FirstOrDefault()

      ' The new id is one more than the highest existing id, or "1" for the recipient's first
      ' form. For example, "10" becomes "11" through an implicit Integer-to-String conversion.
      If String.IsNullOrWhiteSpace(strClientId) Then
        strClientId = 1
      Else
        strClientId = Integer.Parse(strClientId) + 1
      End If

      isExistingTaxRecord = False

      ' A non-blank TransId means the form was already saved or loaded. Its ClientId replaces the
      ' computed one and @IsEdit becomes True, so the save targets that record.
      If Not (String.IsNullOrWhiteSpace(TransId)) Then
        isExistingTaxRecord = True
        strClientId = TransId
      End If

      Dim Params(33) As SqlParameter
      Dim message As String

      Params(1) = New SqlParameter("@AccountNumber", AccountNumber)
      Params(2) = New SqlParameter("@IsFATCA", IsFATCA)
      Params(3) = New SqlParameter("@IsSecondTaxIdNoticed", IsSecondTaxIdNoticed)
      Params(4) = New SqlParameter("@AmtOriginalIssue", AmtOriginalIssue)
      Params(5) = New SqlParameter("@AmtPeriodicInterest", AmtPeriodicInterest)
      Params(6) = New SqlParameter("@AmtPenalty", AmtPenalty)
      Params(7) = New SqlParameter("@AmtFederalTax", AmtFederalTax)
      Params(8) = New SqlParameter("@AmtMaketDiscount", AmtMaketDiscount)
      Params(9) = New SqlParameter("@AmtAcquisition", AmtAcquisition)
      Params(10) = New SqlParameter("@Description1", Description1)
      Params(11) = New SqlParameter("@Description2", Description2)
      Params(12) = New SqlParameter("@AmtUsTreasury", AmtUsTreasury)
      Params(13) = New SqlParameter("@AmtExpenses", AmtExpenses)
      Params(14) = New SqlParameter("@AmtBondPremium", AmtBondPremium)
      Params(15) = New SqlParameter("@AmtExemptOID", AmtExemptOID)
      Params(16) = New SqlParameter("@State1", State1)
      Params(17) = New SqlParameter("@State2", State2)
      Params(18) = New SqlParameter("@StateIDNo1", StateIDNo1)
      Params(19) = New SqlParameter("@StateIDNo2", StateIDNo2)
      Params(20) = New SqlParameter("@StateTaxWithheld1", StateTaxWithheld1)
      Params(21) = New SqlParameter("@StateTaxWithheld2", StateTaxWithheld2)

      ' These status values are fixed rather than taken from properties. @IsEFIle is always False,
      ' @IsFinished is always "True" whatever the IsFinished property holds, and @IsPrinted is
      ' always "False".
      Params(22) = New SqlParameter("@IsEFIle", False)
      Params(23) = New SqlParameter("@IsCorrected", IsCorrected)
      Params(24) = New SqlParameter("@TaxYear", SoftwareTaxYear)
      Params(25) = New SqlParameter("@IsFinished", "True")

      Params(26) = New SqlParameter("@ClientId", strClientId)
      Params(27) = New SqlParameter("@RecipientId", RecipientId)
      Params(28) = New SqlParameter("@IsVoid", IsVoid)
      Params(29) = New SqlParameter("@IsPrinted", "False")
      Params(30) = New SqlParameter("@IsEdit", isExistingTaxRecord)


      ' Writing strClientId back to TransId means a second call on the same instance takes the
      ' edit path with the same id. For example, a first save creates "3", and a later save passes
      ' "3" with @IsEdit True.
      If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099OID", Params) > 0 Then
        TransId = strClientId
        ' Voiding reuses this save, so the confirmation is suppressed to avoid reporting a voided
        ' form as saved.
        If Not (IsVoid) Then  'not show if we are voiding.
          message = "Tax form saved."
          MsgBox(message, , "1099-OID")
        End If
      End If
    Catch ex As Exception
      ' The error is returned to the caller instead of being shown, unlike the retrieval methods,
      ' which show theirs in a message box.
      errorList.Add("Database Update Exception", ex.Message)
    End Try

    Return errorList
  End Function


#End Region

End Class
