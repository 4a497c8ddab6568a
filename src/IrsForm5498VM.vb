' Backs the IRS Form 5498 screen. Its properties hold one form's box values, mostly as strings,
' and its methods move them to and from the database through stored procedures. RecipientId and
' TransId together pick a form row, and TransId is sent as @ClientId. UpdateTaxData treats an
' empty TransId as a new form and derives the next ClientId itself. The retrieve methods refill
' the base class's DtFiler and DtTax tables and return them, so RetrieveTaxData and
' RetrieveRecipientData overwrite each other's result. Depending on the method, errors are shown
' in a message box, returned as text, or collected in a dictionary.
Imports System.Text
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data.SqlClient

Public Class IrsForm5498VM
    Inherits _BaseIrsFormVM

#Region "Members"
    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As New StringBuilder

    Private _RecipientId As Integer

#Region "Properties"
    Public Property RecipientId As Integer
        Get
            Return _RecipientId
        End Get
        Set(value As Integer)
            _RecipientId = value
        End Set
    End Property

    Private _TransId As String

    ''' <summary>
    ''' Holds the form's ClientId as text. UpdateTaxData saves as an edit when this is non-blank,
    ''' and as a new form with a generated id when it is blank.
    ''' </summary>
    Public Property TransId As String
        Get
            Return _TransId
        End Get
        Set(value As String)
            _TransId = value
        End Set
    End Property
    Private Property FormTableName As String = "IrsFormData5498"
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean

    'payer information
    Public Property AccountNumber As String
    ''' <summary>
    ''' Amounts are kept as text and passed to SaveForm5498 as they stand, with no parsing here.
    ''' </summary>
    Public Property AmtIraContributions As String
    Public Property AmtRollover As String
    Public Property AmtRothIraConversion As String
    Public Property AmtRecharacterized As String
    Public Property AmtFairMarket As String
    Public Property AmtLifeInsurance As String

    'Transaction
    Public Property IsIRA As Boolean
    Public Property IsSEP As Boolean
    Public Property IsSIMPLE As Boolean
    Public Property IsRothIRA As Boolean
    Public Property AmtSEP As String
    Public Property AmtSIMPLE As String
    Public Property AmtRothIRA As String
    Public Property IsRMD As Boolean
    Public Property DateRMD As String
    Public Property AmtRMD As String
    Public Property AmtPostponed As String
    Public Property YearPostponed As String
    Public Property CodePostponed As String
    Public Property AmtRepayments As String
    Public Property CodeRepayments As String
    Public Property AmtAssetFairMarket As String
    Public Property CodeAsset As String
#End Region

#End Region

    Public Sub New(CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub


#Region " OPERATIONS "

#Region "Write"

#End Region

    ''' <summary>
    ''' Removes the form row matched by TransId and RecipientId. Only failure returns text: the
    ''' exception message, after showing it. A successful or zero-row delete falls through with no
    ''' Return and yields Nothing. The confirmation box appears only when the procedure reports at
    ''' least one affected row.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try

            Dim sp = New SqlParameter() _
                   {
                       New SqlParameter("@FormTable", FormTableName),
                       New SqlParameter("@ClientId", TransId),
                       New SqlParameter("@RecipientId", RecipientId),
                       Nothing
                   }
            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", sp) > 0 Then

                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "5498", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try

    End Function
#End Region

#Region "Database"
    ''' <summary>
    ''' Replaces DtFiler with the first table from GetFilerInfo and returns it. The table is cleared
    ''' first, so if the call fails DtFiler is left empty rather than holding an earlier filer. On
    ''' failure the message is shown and Nothing is returned.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            'Clear the table in case this is not the first request
            DtFiler.Clear()

            Dim sp = New SqlParameter() _
                    {
                        New SqlParameter("@FilerId", filerId),
                        Nothing
                    }

            'Fill the table
            MyBase.DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", sp).Tables(0)

            'Return list

            Return MyBase.DtFiler

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Maps a country code to its name from lkupCountries. When no row matches, FirstOrDefault
    ''' gives Nothing and ToString throws, so the catch returns the input unchanged: looking up "ZZ"
    ''' with no such code returns "ZZ".
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Return _Context.lkupCountries _
                 .Where(Function(form) form.Code = CountryCode) _
                 .Select(Function(form) form.Name).FirstOrDefault.ToString

        Catch
            Return CountryCode
        End Try
    End Function

    ''' <summary>
    ''' Loads the 5498 row for this recipient, filer and ClientId into DtTax, where Transaction is
    ''' the ClientId. It clears and replaces the table and returns Nothing on failure, as
    ''' RetrievePayerData does.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            'Clear the table in case this is not the first request
            DtTax.Clear()

            Dim sp = New SqlParameter() _
                    {
                        New SqlParameter("@RecipientId", RecipientId),
                        New SqlParameter("@FilerId", FilerId),
                        New SqlParameter("@ClientId", Transaction),
                        New SqlParameter("@FormTable", FormTableName)
                    }

            'Fill the table
            MyBase.DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", sp).Tables(0)

            Return MyBase.DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Retrieves recipient information 
    ''' </summary>
    ''' <param name="RecipientId"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        ' Writes into DtTax, the same table RetrieveTaxData uses, so calling one replaces the
        ' other's result. The table is cleared before the query, so a failed call leaves it empty.
        Try
            'Clear the table in case this is not the first request
            DtTax.Clear()

            Dim sp = New SqlParameter() _
                     {
                         New SqlParameter("@FilerId", FilerId),
                         New SqlParameter("@RecipientId", RecipientId),
                         Nothing
                     }

            'Get the return value
            MyBase.DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", sp).Tables(0)

            'Return dt
            Return MyBase.DtTax
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Update the tax data in the database
    ''' </summary>
    ''' <remarks></remarks>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim ErrorDictionary As New Dictionary(Of String, String)
        ' Finds the highest ClientId used for this recipient. Sorting by length first makes digit
        ' strings compare numerically: of "9" and "10", "10" is longer and comes first, where a
        ' plain text sort would pick "9".
        Dim TransId = (From form In _Context.IrsFormData5498
            Where form.RecipientId = Me.RecipientId
            Order By form.ClientId.Length Descending, form.ClientId Descending
            Take 1
            Select form.ClientId).FirstOrDefault


        ' With no earlier form the id is "1"; otherwise it is the highest id plus one, so "10"
        ' becomes "11". The local TransId is a string, so the integer is converted back to text.
        ' Integer.Parse runs outside the Try, so a non-numeric stored ClientId throws to the
        ' caller instead of landing in the dictionary.
        If String.IsNullOrWhiteSpace(TransId) Then
            TransId = 1
        Else
            TransId = Integer.Parse(TransId) + 1
        End If
        Dim bEdit As Boolean = False
        Try
            ' Me.TransId is the property, shadowed by the local of the same name. A set property
            ' means an existing form, so its id replaces the generated one and @IsEdit tells the
            ' procedure to update.
            If Not String.IsNullOrWhiteSpace(Me.TransId) Then
                bEdit = True
                TransId = Me.TransId
            End If


            ' Each save sends fixed flags: finished, not printed and not e-filed, plus the current
            ' SoftwareTaxYear. All other values come from the properties.
            Dim sp = New SqlParameter() _
                    {
                            New SqlParameter("@AccountNumber", AccountNumber),
                            New SqlParameter("@AmtIraContributions", AmtIraContributions),
                            New SqlParameter("@AmtRollover", AmtRollover),
                            New SqlParameter("@AmtRothIraConversion", AmtRothIraConversion),
                            New SqlParameter("@AmtRecharacterized", AmtRecharacterized),
                            New SqlParameter("@AmtFairMarket", AmtFairMarket),
                            New SqlParameter("@AmtLifeInsurance", AmtLifeInsurance),
                            New SqlParameter("@IsIRA", IsIRA),
                            New SqlParameter("@IsSEP", IsSEP),
                            New SqlParameter("@IsSIMPLE", IsSIMPLE),
                            New SqlParameter("@IsRothIRA", IsRothIRA),
                            New SqlParameter("@AmtSEP", AmtSEP),
                            New SqlParameter("@AmtSIMPLE", AmtSIMPLE),
                            New SqlParameter("@AmtRothIRA", AmtRothIRA),
                            New SqlParameter("@IsRMD", IsRMD),
                            New SqlParameter("@DateRMD", DateRMD),
                            New SqlParameter("@AmtRMD", AmtRMD),
                            New SqlParameter("@AmtPostponed", AmtPostponed),
                            New SqlParameter("@YearPostponed", YearPostponed),
                            New SqlParameter("@CodePostponed", CodePostponed),
                            New SqlParameter("@AmtRepayments", AmtRepayments),
                            New SqlParameter("@CodeRepayments", CodeRepayments),
                            New SqlParameter("@AmtAssetFairMarket", AmtAssetFairMarket),
                            New SqlParameter("@CodeAsset", CodeAsset),
                            New SqlParameter("@IsEFIle", False),
                            New SqlParameter("@IsCorrected", IsCorrected),
                            New SqlParameter("@TaxYear", SoftwareTaxYear),
                            New SqlParameter("@IsFinished", "True"),
                            New SqlParameter("@ClientId", TransId),
                            New SqlParameter("@RecipientId", RecipientId),
                            New SqlParameter("@IsVoid", IsVoid),
                            New SqlParameter("@IsPrinted", "False"),
                            New SqlParameter("@IsEdit", bEdit)
                    }

            ' The "saved" box shows only when at least one row was affected and the form is not
            ' void.
            If DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm5498", sp) > 0 Then
                If Not IsVoid Then
                    MsgBox("Tax form saved.", , "5498")
                End If

            End If
        Catch ex As Exception
            ' Failure is reported as a single entry under a fixed key, so an empty dictionary
            ' means success.
            ErrorDictionary.Add("Database Update Exception", ex.Message)
        End Try

        Return ErrorDictionary
    End Function
#End Region
End Class
