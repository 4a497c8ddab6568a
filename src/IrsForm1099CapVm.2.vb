' Backs the 1099-CAP form screen for one recipient. It loads payer, recipient and form rows from a
' SQLite database through DbUtils and QueryBuilder, saves the form as a new or updated row, and
' deletes it. After any save or delete that changes rows, UpdateTax1096 rebuilds the filer's 1096
' summary so its 1099-CAP flag matches whether any 1099-CAP forms remain. TransId, RecipientId and
' CurrFilerId are the shared state tying these calls together, and CurrFilerId is filled by
' RetrieveTaxData, so that call should come before saving or deleting. Database errors are mostly
' shown in message boxes rather than thrown.
Imports System.Data.SQLite
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports System.Data.Entity

Public Class IrsForm1099CapVm :Inherits BaseIrsFormVm
    Private _RecipientId As Integer
    Public Property RecipientId() As Integer
        Get
            Return _RecipientId
        End Get
        Set(value As Integer)
            _RecipientId = value
        End Set
    End Property
    ''' <summary>
    ''' Client key of the form row. Empty or whitespace means the form has not been saved yet, and
    ''' UpdateTaxData fills it after a successful insert.
    ''' </summary>
    Private _TransId As String
    Public Property TransId() As String
        Get
            Return _TransId
        End Get
        Set(value As String)
            _TransId = value
        End Set
    End Property
    ''' <summary>
    ''' Filer whose 1096 summary is refreshed after a save or delete. Within this class only
    ''' RetrieveTaxData assigns it.
    ''' </summary>
    Private _CurrFilerId As Integer
    Public Property CurrFilerId() As Integer
        Get
            Return _CurrFilerId
        End Get
        Set(value As Integer)
            _CurrFilerId = value
        End Set
    End Property
    Private _FormTableName As String
    Private Property FormTableName() As String
        Get
            Return _FormTableName
        End Get
        Set(value As String)
            _FormTableName = value
        End Set
    End Property
    Private _IsVoid As Boolean
    Public Property IsVoid() As Boolean
        Get
            Return _IsVoid
        End Get
        Set(value As Boolean)
            _IsVoid = value
        End Set
    End Property
    Private _IsFinished As Boolean
    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(value As Boolean)
            _IsFinished = value
        End Set
    End Property
    Private _IsCorrected As Boolean
    Public Property IsCorrected() As Boolean
        Get
            Return _IsCorrected
        End Get
        Set(value As Boolean)
            _IsCorrected = value
        End Set
    End Property
    Private _AccountNumber As String
    Public Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
        Set(value As String)
            _AccountNumber = value
        End Set
    End Property
    Private _ExchangeDate As String
    Public Property ExchangeDate() As String
        Get
            Return _ExchangeDate
        End Get
        Set(value As String)
            _ExchangeDate = value
        End Set
    End Property
    ''' <summary>
    ''' Amount and share values are kept as text and passed to the database unchanged, with no
    ''' parsing or validation here.
    ''' </summary>
    Private _AmtAggregate As String
    Public Property AmtAggregate() As String
        Get
            Return _AmtAggregate
        End Get
        Set(value As String)
            _AmtAggregate = value
        End Set
    End Property
    Private _NumberOfShares As String
    Public Property NumberOfShares() As String
        Get
            Return _NumberOfShares
        End Get
        Set(value As String)
            _NumberOfShares = value
        End Set
    End Property
    Private _StockClass As String
    Public Property StockClass() As String
        Get
            Return _StockClass
        End Get
        Set(value As String)
            _StockClass = value
        End Set
    End Property
    Private _Description1 As String
    Public Property Description1() As String
        Get
            Return _Description1
        End Get
        Set(value As String)
            _Description1 = value
        End Set
    End Property
    Private _Description2 As String
    Public Property Description2() As String
        Get
            Return _Description2
        End Get
        Set(value As String)
            _Description2 = value
        End Set
    End Property
    ''' <summary>
    ''' The recipient view model goes to the base class, and the table name set here is what Delete
    ''' later sends.
    ''' </summary>
    Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)
        FormTableName = "IrsFormData1099CAP"
    End Sub

    ''' <summary>
    ''' Deletes the row matched by TransId and RecipientId. Only when at least one row is removed
    ''' does it confirm and rebuild the 1096 summary. Errors are shown in a message box, and the
    ''' return value is always an empty string.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(3) {}
            sqlParameters(0) = New SQLiteParameter("@FormTable", FormTableName)
            sqlParameters(1) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(2) = New SQLiteParameter("@RecipientId", RecipientId)
            If DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm1099Cap, sqlParameters) > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, MsgBoxStyle.OkOnly, "1099-CAP")
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-CAP")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Clears the current DtFiler first, so callers still holding the previous table see it
    ''' emptied, then points DtFiler at the new query result.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' On failure the cleared, empty table is returned.
            DtFiler.Clear()
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(1) {}
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-CAP")
        End Try
        Return DtFiler
    End Function
    Public Function GetCountry(countryCode As String) As String
        Try
            ' If no country matches, FirstOrDefault yields Nothing and ToString throws, so the
            ' catch returns the code itself. Any query error ends the same way.
            Return Context.lkupCountries.Where(Function(form) form.Code = countryCode).Select(Function(form) form.Name).FirstOrDefault().ToString()

        Catch ex As Exception
            Return countryCode
        End Try
    End Function
    ''' <summary>
    ''' Loads the form rows for this recipient, filer and client key into DtTax and records filerId
    ''' in CurrFilerId for later 1096 updates. DtTax is shared with RetrieveRecipientData, so each
    ''' call replaces the table the other returned.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            CurrFilerId = filerId
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(3) {}
            sqlParameters(0) = New SQLiteParameter("@RecipientId", recipId)
            sqlParameters(1) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve1099Cap, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-CAP")
        End Try
        Return DtTax
    End Function
    ''' <summary>
    ''' The form argument is only used as the message box title. With no matching row or any error,
    ''' the result is "False".
    ''' </summary>
    Public Function IsPrinted1099Cap(ByRef form As String) As String
        Dim result As String
        Try
            Dim dtFlag As DataTable
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(2) {}
            sqlParameters(0) = New SQLiteParameter("@ClientId", TransId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted1099Cap, sqlParameters).Tables(0)
            ' A database null becomes an empty string through ToString rather than "False".
            result = dtFlag.Rows(0).Item("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, form)
            result = "False"
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Uses the same DtTax field as RetrieveTaxData but leaves CurrFilerId unchanged.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            DtTax.Clear()
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(2) {}
            sqlParameters(0) = New SQLiteParameter("@FilerId", filerId)
            sqlParameters(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqlParameters).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-CAP")
        End Try
        Return DtTax
    End Function

    ''' <summary>
    ''' Inserts or updates the form from the current property values. It returns an empty dictionary
    ''' on success, or one entry keyed "Database Update Exception" holding the error message.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim errors = New Dictionary(Of String, String)
        Try
            Dim key As String
            Dim counter As Integer

            ' Finds this recipient's largest ClientId by sorting on length first and then on text,
            ' so numeric keys compare by value. With "9" and "10", length puts "10" first and the
            ' next key becomes 11.
            key = Context.IrsFormData1099Cap.Where(Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()
            ' With no earlier form the key starts at 1. A non-numeric ClientId makes Integer.Parse
            ' throw, and that message ends up in the returned error dictionary.
            If String.IsNullOrWhiteSpace(key) Then
                key = 1
            Else
                key = Integer.Parse(key) + 1
            End If

            Dim isExisting As Boolean = False
            ' A non-empty TransId marks an existing form, so isExisting becomes True, the update query
            ' runs and TransId is kept as the key. Otherwise the create query runs with the key
            ' computed above.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                isExisting = True
                key = TransId
            End If

            ' The create and update queries receive the same parameter set. The e-file and printed
            ' flags are always written as 0 and the finished flag as 1, whatever the properties
            ' hold.
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(16) {}
            sqlParameters(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            sqlParameters(1) = New SQLiteParameter("@ExchangeDate", ExchangeDate)
            sqlParameters(2) = New SQLiteParameter("@AmtAggregate", AmtAggregate)
            sqlParameters(3) = New SQLiteParameter("@NumberOfShares", NumberOfShares)
            sqlParameters(4) = New SQLiteParameter("@StockClass", StockClass)
            sqlParameters(5) = New SQLiteParameter("@Desc1", Description1)
            sqlParameters(6) = New SQLiteParameter("@Desc2", Description2)
            sqlParameters(7) = New SQLiteParameter("@IsEFIle", 0)
            sqlParameters(8) = New SQLiteParameter("@IsCorrected", IsCorrected)
            sqlParameters(9) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
            sqlParameters(10) = New SQLiteParameter("@IsFinished", 1)
            sqlParameters(11) = New SQLiteParameter("@ClientId", key)
            sqlParameters(12) = New SQLiteParameter("@RecipientId", RecipientId)
            sqlParameters(13) = New SQLiteParameter("@IsVoid", IsVoid)
            sqlParameters(14) = New SQLiteParameter("@IsPrinted", 0)
            sqlParameters(15) = New SQLiteParameter("@FilerId", CurrFilerId)

            If (Not isExisting) Then
                counter = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Cap, sqlParameters)
                ' TransId is set only after a row was inserted, so a later save of the same form
                ' takes the update branch instead of inserting again.
                If counter > 0 Then TransId = key.ToString()

            Else
                counter = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm1099Cap, sqlParameters)

            End If

            ' A voided form is still written, but no confirmation is shown and the 1096 summary is
            ' not refreshed.
            If counter > 0 AndAlso Not IsVoid Then
                MsgBox(QueryBuilder.Taxformsaved, MsgBoxStyle.OkOnly, "1099-CAP")
                UpdateTax1096()
            End If

        Catch ex As Exception
            errors.Add("Database Update Exception", ex.Message)
        End Try
        Return errors
    End Function

    ''' <summary>
    ''' Rebuilds the 1096 summary for CurrFilerId. It clears the temporary 1096 data, recalculates
    ''' it from the 1099-CAP forms, then checks the per-recipient view for this filer.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try
            Dim sqlParameters() As SQLiteParameter = New SQLiteParameter(0) {}
            sqlParameters(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            Dim query As String

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096, Nothing)

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10961099Cap, sqlParameters)

            query = "Select * From viewForm1099CapPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId

            ' With no 1099-CAP forms left for the filer, its 1099-CAP 1096 record is deleted.
            ' Otherwise an existing 1096 row flagged IsFiled1099Cap = 1 is updated, and if there
            ' is none a new one is created.
            If DbUtils.ExecuteSqLiteDataset(DbConnString, query, Nothing).Tables(0).Rows.Count = 0 Then
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Cap"), Nothing)

            Else
                Dim filedQuery As String = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Cap = 1;"
                If DbUtils.ExecuteSqLiteDataset(DbConnString, filedQuery, Nothing).Tables(0).Rows.Count > 0 Then
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled1099Cap"), Nothing)

                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled1099Cap"), Nothing)

                End If
            End If

        Catch ex As Exception
            ' Failures are only shown to the user. The save or delete that triggered this refresh
            ' has already run and is not undone here.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-CAP")
        End Try
    End Sub

End Class
