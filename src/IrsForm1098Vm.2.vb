' Loads, saves and deletes one recipient's 1098 form record in the SQLite data file through
' DbUtils, using SQL text taken from QueryBuilder. RecipientId, TransId and CurrFilerId choose the
' record and filer, so the caller sets them before Delete, UpdateTaxData, IsPrinted1098 or
' IsEfiled1098; RetrieveTaxData fills CurrFilerId. The retrieve and status methods share the
' DtFiler and DtTax tables, clearing them and then replacing them with each new query result.
' After a delete or a non-void save, UpdateTax1096 rebuilds the filer's 1096 summary row. Most
' errors appear in a message box; UpdateTaxData returns them in its dictionary instead.
Imports LanraNix.TaxSoftware.DataAccess
Imports LanraNix.Utilities

Public Class IrsForm1098Vm
    Inherits BaseIrsFormVm

    ''' <summary>
    ''' Together with TransId, this keys the single 1098 record that Delete, IsPrinted1098,
    ''' IsEfiled1098 and UpdateTaxData work on.
    ''' </summary>
    Public RecipientId As Integer
    Public TransId As String
    Public CurrFilerId As Integer

    ''' <summary>
    ''' A voided record is still written by UpdateTaxData, but the save message and the 1096
    ''' recalculation are skipped.
    ''' </summary>
    Public Property IsVoid As Boolean
    Public Property IsCorrected As Boolean
    Public Property AccountNumber As String
    Public Property Mortage As String
    Public Property OutStandingMor As String
    Public Property OriginationDate As String
    Public Property RefundOverpaid As String
    Public Property MortgageIns As String
    Public Property PointPaid As String
    Public Property HasSameAddress As Boolean
    Public Property PropetyDescription1 As String
    Public Property PropetyDescription2 As String
    Public Property PropetyDescription3 As String
    Public Property PropetyDescription4 As String
    Public Property MortgagedNum As String
    Public Property Other1 As String
    Public Property Other2 As String
    Public Property AcquisitionDate As String
    ' The older Excel import (ExcelImport1098Vm) and its validator (Form1098Validator) check these.
    Public Property Origination As String
    ''' <summary>
    ''' Along with Origination, these three address fields are not among the values UpdateTaxData
    ''' writes.
    ''' </summary>
    Public Property PropertyAddress1 As String
    Public Property PropertyAddress2 As String
    Public Property PropertyAddress3 As String

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub

    ''' <summary>
    ''' The 1096 summary is recalculated only when at least one row was removed. The method returns
    ''' an empty string every time, and failures appear only in a message box.
    ''' </summary>
    Public Overrides Function Delete() As String

        Try

            Dim params(3) As SQLite.SQLiteParameter
            params(1) = New SQLite.SQLiteParameter("@ClientId", TransId)
            params(2) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
            Dim result As Integer = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTaxForm1098, params)
            If result > 0 Then
                MsgBox(QueryBuilder.TaxformDeleted, vbApplicationModal + vbOKOnly, "1098")
                UpdateTax1096()

            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1098")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' On failure the cleared DtFiler is returned, so the caller gets an empty table rather than
    ''' the previous filer's rows.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try

            DtFiler.Clear()
            Dim params(1) As SQLite.SQLiteParameter
            params(0) = New SQLite.SQLiteParameter("@FilerId", filerId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetFilerInfo, params).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1098")
        End Try

        Return DtFiler
    End Function

    ''' <summary>
    ''' CurrFilerId is set before the query runs, so a later save or 1096 update uses this filer
    ''' even if the query fails.
    ''' </summary>
    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try

            DtTax = New DataTable()
            CurrFilerId = filerId
            Dim params = New SQLite.SQLiteParameter() {
                New SQLite.SQLiteParameter("@FilerId", filerId),
                New SQLite.SQLiteParameter("@RecipientId", recipId),
                New SQLite.SQLiteParameter("@ClientId", transaction)
            }

            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.Retrieve1098, params).Tables(0)
        Catch ex As Exception
            ' DtTax was replaced by a new table above, so this Clear always works on a table that
            ' exists.
            DtTax.Clear()
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1098")
        End Try

        Return DtTax
    End Function

    ''' <summary>
    ''' Returns the IsPrinted column of the first row as text. If no row matches, Rows(0) throws and
    ''' the result is "False". The form argument is used only as the message box title, and DtFiler
    ''' is overwritten.
    ''' </summary>
    Public Function IsPrinted1098(ByRef form As String) As String
        Try

            DtFiler.Clear()

            Dim params(2) As SQLite.SQLiteParameter
            params(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
            params(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IsPrinted1098, params).Tables(0)
            Return DtFiler.Rows(0).Item("IsPrinted").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, form)
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as IsPrinted1098 but reads the IsEFile column. It also replaces DtFiler,
    ''' so any filer data loaded earlier is lost.
    ''' </summary>
    Public Function IsEfiled1098(ByRef form As String) As String
        Try

            DtFiler.Clear()

            Dim params(2) As SQLite.SQLiteParameter
            params(0) = New SQLite.SQLiteParameter("@ClientId", TransId)
            params(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)

            DtFiler = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.IseFiled1098, params).Tables(0)
            Return DtFiler.Rows(0).Item("IsEFile").ToString()
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, form)
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Reuses DtTax, so this replaces whatever RetrieveTaxData loaded.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try

            DtTax.Clear()
            Dim params(2) As SQLite.SQLiteParameter
            params(0) = New SQLite.SQLiteParameter("@FilerId", filerId)
            params(1) = New SQLite.SQLiteParameter("@RecipientId", recipId)

            DtTax = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientByFilerAndRecipient, params).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1098")
        End Try

        Return DtTax
    End Function

    ''' <summary>
    ''' Returns an empty dictionary on success, or a single "Database Update Exception" entry
    ''' holding the error message.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim dict = New Dictionary(Of String, String)
        Dim result = 0
        ' The new ClientId is the recipient's highest existing transaction plus one. For example,
        ' a maximum of "4" gives 5, and no earlier record gives 1. It is computed even when
        ' editing, but in that case it is replaced by TransId.
        Dim trans = DataAccess.GetMaxTransaction("IrsFormData1098", RecipientId)
        If String.IsNullOrWhiteSpace(trans) Then
            trans = 1
        Else
            trans = Int32.Parse(trans) + 1
        End If

        Dim edit As Boolean = False

        Try

            If Not String.IsNullOrWhiteSpace(TransId) Then
                edit = True
                trans = TransId
            End If

            ' Every save writes IsPrinted and IsEFile as 0 and IsFinished as 1, whether the record
            ' is new or edited.
            Dim params(30) As SQLite.SQLiteParameter
            params(1) = New SQLite.SQLiteParameter("@RecipientId", RecipientId)
            params(2) = New SQLite.SQLiteParameter("@AmtMortgageInterest", Mortage)
            params(3) = New SQLite.SQLiteParameter("@AmtOutstanding", OutStandingMor)
            params(4) = New SQLite.SQLiteParameter("@AmtOverPaid", RefundOverpaid)
            params(5) = New SQLite.SQLiteParameter("@AmtInsurance", MortgageIns)
            params(6) = New SQLite.SQLiteParameter("@AmtPointPaid", PointPaid)
            params(10) = New SQLite.SQLiteParameter("@PropertyDesc1", PropetyDescription1)
            params(11) = New SQLite.SQLiteParameter("@PropertyDesc2", PropetyDescription2)
            params(12) = New SQLite.SQLiteParameter("@PropertyDesc3", PropetyDescription3)
            params(13) = New SQLite.SQLiteParameter("@PropertyDesc4", PropetyDescription4)
            params(14) = New SQLite.SQLiteParameter("@NumberOfMortgage", MortgagedNum)
            params(15) = New SQLite.SQLiteParameter("@Other1", Other1)
            params(16) = New SQLite.SQLiteParameter("@Other2", Other2)
            params(17) = New SQLite.SQLiteParameter("@IsSameAddress", HasSameAddress)
            params(18) = New SQLite.SQLiteParameter("@IsVoid", IsVoid)
            params(19) = New SQLite.SQLiteParameter("@OriginationDate", OriginationDate)
            params(20) = New SQLite.SQLiteParameter("@TaxYear", SoftwareTaxYear)
            params(21) = New SQLite.SQLiteParameter("@IsPrinted", 0)
            params(22) = New SQLite.SQLiteParameter("@ClientId", trans)
            params(23) = New SQLite.SQLiteParameter("@IsEFile", 0)
            params(24) = New SQLite.SQLiteParameter("@IsFinished", 1)
            params(25) = New SQLite.SQLiteParameter("@IsCorrected", IsCorrected)
            params(0) = New SQLite.SQLiteParameter("@AccountNumber", AccountNumber)
            params(26) = New SQLite.SQLiteParameter("@FilerId", CurrFilerId)
            params(27) = New SQLite.SQLiteParameter("@AcquisitionDate", AcquisitionDate)
            ' edit was set only when TransId is non-blank, which decides between the insert and
            ' update statements.
            If Not edit Then
                result = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1098, params)
            Else
                result = DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1098, params)
            End If
            'not the void record
            If result > 0 AndAlso Not IsVoid Then
                ' UpdateBoolean1098 runs with no parameters, before the 1096 summary is rebuilt
                ' for CurrFilerId.
                MsgBox(QueryBuilder.TaxformSaved, vbApplicationModal + vbOKOnly, "1098")
                Dim paras As SQLite.SQLiteParameter() = Nothing
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean1098, paras)
                UpdateTax1096()

            End If
        Catch ex As Exception
            ' Because the exception is stored rather than shown, the caller has to check the
            ' dictionary to learn the save failed.
            dict.Add("Database Update Exception", ex.Message)
        End Try

        Return dict

    End Function

    ''' <summary>
    ''' Decides from the filer's current 1098 records whether that filer's 1096 row should be
    ''' deleted, updated or created.
    ''' </summary>
    Private Sub UpdateTax1096()
        Try

            Dim paras As SQLite.SQLiteParameter() = {New SQLite.SQLiteParameter("@FilerId", CurrFilerId)}
            Dim sql As String
            ' Runs before CalculateTemp10961098 so the temporary 1096 figures are computed after
            ' this step, scoped to CurrFilerId.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTemp1096)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CalculateTemp10961098, paras)

            ' CompFedId in the view is matched against CurrFilerId. No rows means the filer has no
            ' 1098 forms left, so the 1096 entry flagged IsFiled1098 is removed.
            sql = "Select * From viewForm1098PerRecipientPerFiler WHERE CompFedId = " & CurrFilerId
            Dim dtForm1098 = DbUtils.ExecuteSqLiteDataset(DataConnString, sql).Tables(0)

            If dtForm1098.Rows.Count = 0 Then
                sql = QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1098")
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, sql)
            Else
                ' A filer that already has a 1096 row flagged for 1098 gets that row updated;
                ' otherwise a new one is created.
                Dim query = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1098 = 1"
                Dim dt1096 = DbUtils.ExecuteSqLiteDataset(DataConnString, query).Tables(0)
                If dt1096.Rows.Count > 0 Then
                    sql = QueryBuilder.Update1096("IsFiled1098")
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, sql)
                Else
                    sql = QueryBuilder.Create1096("IsFiled1098")
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, sql)
                End If
            End If

        Catch ex As Exception
            ' The error is not rethrown, so the calling Delete or UpdateTaxData still reports its
            ' own success.
            MsgBox(ex.Message, vbApplicationModal + vbOKOnly, "1098")

        End Try
    End Sub

End Class
