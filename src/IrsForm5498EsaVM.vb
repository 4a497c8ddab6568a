' Loads and saves one recipient's 5498-ESA tax form through stored procedures called with
' SqlParameter arrays. The retrieval methods clear and then replace the DtFiler and DtTax tables.
' RetrieveTaxData and RetrieveRecipientData both write to DtTax, so each call empties the table
' that the previous call returned. UpdateTaxData reads the public properties instead of taking
' arguments, so RecipientId, TransId, AccountNumber, ESA, Rollover and the flags must be set
' before it runs. Failures are shown in message boxes, or returned in the case of Delete and
' UpdateTaxData.
Imports LanraNix.Utilities
Imports System.Data.SqlClient

Public Class IrsForm5498EsaVM
    Inherits _BaseIrsFormVM

    Private _CurrentRecipientVM As RecipientVM

    Protected Property strSQL As New System.Text.StringBuilder
    Public Property RecipientId As Integer
    Public Property TransId As String
    Private Property FormTableName As String = "IrsFormData5498Esa"
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean


    Public Property AccountNumber As String
    Public Property ESA As String = "Null"
    Public Property Rollover As String = "Null"

    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer

    Public Sub New(ByVal CurrentRecipientVM As RecipientVM)
        MyBase.New(CurrentRecipientVM)
    End Sub

    Public Overrides Function Delete() As String

        Try
            Dim parms = New SqlParameter(3) {}
            parms(0) = New SqlParameter("@FormTable", FormTableName)
            parms(1) = New SqlParameter("@ClientId", TransId)
            parms(2) = New SqlParameter("@RecipientId", RecipientId)

            Dim rowEffected = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", parms)

            If rowEffected > 0 Then
                StringUtil.RetVar = MyMsg.xMsgBox("Tax form deleted.", "5498-Esa", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try

    End Function
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable

        Try
            ' Clear empties the table object handed out by the last call before the reference is
            ' replaced with a new table.
            DtFiler.Clear()

            Dim parms = New SqlParameter(1) {}
            parms(0) = New SqlParameter("@FilerId", filerId)

            DtFiler = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", parms).Tables(0)

            Return DtFiler

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Function
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            ' A code with no match makes FirstOrDefault return Nothing, so ToString throws. The
            ' Catch then returns the code itself, so an unknown code "XX" comes back as "XX".
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString
        Catch
            Return CountryCode
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable

        Try
            DtTax.Clear()

            Dim parms = New SqlParameter(3) {}
            parms(0) = New SqlParameter("@RecipientId", RecipientId)
            parms(1) = New SqlParameter("@FilerId", FilerId)
            parms(2) = New SqlParameter("@ClientId", Transaction)
            parms(3) = New SqlParameter("@FormTable", FormTableName)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", parms).Tables(0)

            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Function

    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            DtTax.Clear()

            Dim parms = New SqlParameter(2) {}
            parms(0) = New SqlParameter("@FilerId", FilerId)
            parms(1) = New SqlParameter("@RecipientId", RecipientId)

            DtTax = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", parms).Tables(0)

            Return DtTax

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Function

    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim returnErr As New Dictionary(Of String, String)
        Dim TempTransId As String

        ' Orders ClientIds by length first and then by text, so "10" ranks above "9" and the
        ' numeric maximum is chosen from digit strings. The next id adds one, so "10" becomes
        ' "11". A non-numeric id makes Integer.Parse throw outside the Try.
        TempTransId = _Context.IrsFormData5498Esa.Where(Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()
        If String.IsNullOrWhiteSpace(TempTransId) Then
            ' The integer 1 is converted implicitly to the string "1" when the recipient has no
            ' stored forms yet.
            TempTransId = 1
        Else
            TempTransId = CType(Integer.Parse(TempTransId) + 1, String)
        End If

        Dim IsEdit As Boolean = False

        Try

            ' A non-blank TransId means an existing form is being edited. That id replaces the
            ' computed one, and @IsEdit tells the procedure to update the form.
            If Not (String.IsNullOrWhiteSpace(TransId)) Then
                IsEdit = True
                TempTransId = TransId
            End If

            Dim parms = New SqlParameter(33) {}

            parms(1) = New SqlParameter("@AccountNumber", AccountNumber)
            parms(2) = New SqlParameter("@AmtESA", ESA)
            parms(3) = New SqlParameter("@AmtRollover", Rollover)
            parms(4) = New SqlParameter("@IsEFIle", False)
            parms(5) = New SqlParameter("@IsCorrected", IsCorrected)
            parms(6) = New SqlParameter("@TaxYear", SoftwareTaxYear)

            ' Every save sends IsFinished as "True" and IsPrinted as "False", whatever the
            ' IsFinished property holds.
            parms(7) = New SqlParameter("@IsFinished", "True")

            parms(8) = New SqlParameter("@ClientId", TempTransId)
            parms(9) = New SqlParameter("@RecipientId", RecipientId)
            parms(10) = New SqlParameter("@IsVoid", IsVoid)

            parms(11) = New SqlParameter("@IsPrinted", "False")
            parms(12) = New SqlParameter("@IsEdit", IsEdit)

            Dim rowEffected = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm5498ESA", parms)

            If rowEffected > 0 Then
                ' A voided form is saved with no confirmation message.
                If Not IsVoid Then
                    MsgBox("Tax form saved.", , "5498-ESA")
                End If
            End If

        Catch ex As Exception
            ' Callers treat an empty dictionary as success. Any exception comes back under this
            ' single key.
            returnErr.Add("Database Update Exception", ex.Message)
        End Try

        Return returnErr
    End Function
End Class
