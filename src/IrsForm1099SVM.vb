' Holds the fields of one 1099-S form for a recipient and moves them to and from the database
' through stored procedures, with one query that looks up country names. The retrieve methods fill
' the shared DtFiler and DtTax tables and return them. UpdateTaxData and Delete find the form by
' RecipientId and TransId, which callers set before calling. A successful save writes the chosen
' client id back into TransId, so a later save or delete reaches the same row.
Imports LanraNix.Utilities
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Public Class IrsForm1099SVM
    Inherits _BaseIrsFormVM

#Region "Properties"

    Private _CurrentRecipientVM As RecipientVM
    Protected Property strSQL As New Text.StringBuilder
    'Recipient Id to be used by all unches of all forms.
    Public Property RecipientId As Integer
    ''' <summary>
    ''' Client id of the form being edited; when it is empty, UpdateTaxData creates a new form with
    ''' the next free id.
    ''' </summary>
    Public Property TransId As String
    Private Property FormTableName As String = "IrsFormData1099S"

    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean

    ''' <summary>
    ''' Box values are held as text and passed to the save procedure without any conversion in this
    ''' class.
    ''' </summary>
    Public Property AccountNumber As String
    Public Property ClosingDate As String
    Public Property AmtGrossProceeds As String
    Public Property Description1 As String
    Public Property Description2 As String
    Public Property Description3 As String
    Public Property IsServices As String
    Public Property IsForeigner As String
    Public Property AmtRealEstateTax As String

#End Region
#Region "Constructors"

    Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub
#End Region
#Region "Methods"

    ''' <summary>
    ''' Returns the country name for a code. When no row matches, FirstOrDefault gives Nothing and
    ''' ToString throws, so the catch returns the code itself, as it does for any query failure.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            Return (From form In _Context.lkupCountries
                    Where form.Code = CountryCode
                    Select form.Name).FirstOrDefault.ToString()

        Catch ex As Exception
            Return CountryCode

        End Try

    End Function

    ''' <summary>
    ''' Removes the form that matches TransId and RecipientId. The confirmation shows only when the
    ''' procedure reports affected rows; on an error the message is shown and also returned.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim Params(3) As SqlParameter
            Params(0) = New SqlParameter("@FormTable", FormTableName)
            Params(1) = New SqlParameter("@ClientId", TransId)
            Params(2) = New SqlParameter("@RecipientId", RecipientId)

            If (DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure,
                               "DeleteFormByRecipient", Params) > 0) Then
                RetVar = MyMsg.xMsgBox("Tax form deleted.", "1099-S")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message

        End Try

    End Function


    Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' Clearing first leaves DtFiler empty rather than holding old rows when the procedure
            ' call fails; on success it is replaced by the first result table.
            DtFiler.Clear()
            Dim Params(1) As SqlParameter
            Params(0) = New SqlParameter("@FilerId", filerId)
            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                             "GetFilerInfo", Params).Tables(0)
            Return DtFiler

        Catch ex As Exception
            ' On failure the error is shown and the function ends without a Return, so callers get
            ' Nothing.
            MsgBox(ex.Message)

        End Try
    End Function

    Function RetrieveTaxData(ByRef RecipientId As Integer,
                                ByRef FilerId As Integer, ByRef Transaction As String) As DataTable

        Try
            DtTax.Clear()
            Dim Params(3) As SqlParameter
            Params(0) = New SqlParameter("@RecipientId", RecipientId)
            Params(1) = New SqlParameter("@FilerId", FilerId)
            Params(2) = New SqlParameter("@ClientId", Transaction)
            Params(3) = New SqlParameter("@FormTable", FormTableName)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                           "RetrieveTaxData", Params).Tables(0)

            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Function

    Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable

        Try
            ' Reuses DtTax, so this result replaces whatever RetrieveTaxData last loaded into the
            ' same shared table.
            DtTax.Clear()
            Dim Params(2) As SqlParameter
            Params(0) = New SqlParameter("@FilerId", FilerId)
            Params(1) = New SqlParameter("@RecipientId", RecipientId)
            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure,
                                            "GetRecipientByFilerAndRecipient", Params).Tables(0)

            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Function

#End Region

    'This function needs RecipientId (set it before
    'calling this function).
    Function UpdateTaxData() As Dictionary(Of String, String)
        Dim results As New Dictionary(Of String, String)
        Try
            ' The next client number comes from this recipient's highest existing ClientId: if the top
            ' one is "4", the new form is saved as "5"; with no forms it starts at "1".
            Dim TID As String = (From form In _Context.IrsFormData1099S
                                Where form.RecipientId = Me.RecipientId
                                Order By form.ClientId.Length Descending, form.ClientId Descending
                                Take 1
                                Select form.ClientId).FirstOrDefault()
            ' Ordering by length before text ranks "10" above "9", so the parse gets the
            ' numerically highest id; an id that is not a number would throw here and end in the
            ' catch below.
            If String.IsNullOrWhiteSpace(TID) Then
                TID = "1"
            Else
                TID = CStr(Integer.Parse(TID) + 1)
            End If

            Dim isEdit As Boolean = False
            ' An existing TransId marks an edit and overrides the computed id, so the procedure
            ' updates that form instead of inserting a new one.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isEdit = True
                TID = TransId
            End If
            Dim Params(18) As SqlParameter
            Params(1) = New SqlParameter("@AccountNumber", AccountNumber)
            Params(2) = New SqlParameter("@ClosingDate", ClosingDate)
            Params(3) = New SqlParameter("@AmtGrossProceeds", AmtGrossProceeds)
            Params(4) = New SqlParameter("@Description1", Description1)
            Params(5) = New SqlParameter("@Description2", Description2)
            Params(6) = New SqlParameter("@Description3", Description3)
            Params(7) = New SqlParameter("@IsServices", IsServices)
            Params(8) = New SqlParameter("@IsForeigner", IsForeigner)
            Params(9) = New SqlParameter("@AmtRealEstateTax", AmtRealEstateTax)
            Params(10) = New SqlParameter("@IsEFIle", False)
            Params(11) = New SqlParameter("@IsCorrected", IsCorrected)
            Params(12) = New SqlParameter("@TaxYear", SoftwareTaxYear)
            ' Every save marks the form finished, not printed and not e-filed, whatever the
            ' IsFinished property holds.
            Params(13) = New SqlParameter("@IsFinished", "True")
            Params(14) = New SqlParameter("@ClientId", TID)
            Params(15) = New SqlParameter("@RecipientId", RecipientId)
            Params(16) = New SqlParameter("@IsVoid", IsVoid)
            Params(17) = New SqlParameter("@IsPrinted", "False")
            Params(18) = New SqlParameter("@IsEdit", isEdit)
            If (DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure,
                                                "SaveForm1099S", Params) > 0) Then
                ' Keeping the id lets later saves and deletes reach the row just written.
                TransId = TID
                ' Saving a voided form skips the confirmation box.
                If Not IsVoid Then
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "1099-S")

                End If
            End If

        Catch ex As Exception
            ' Errors are collected in the dictionary rather than shown, so an empty dictionary
            ' means the save ran without an exception.
            results.Add("Database Update Exception", ex.Message)


        End Try

        Return results
    End Function


End Class
