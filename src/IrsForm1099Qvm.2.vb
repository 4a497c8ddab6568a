' Loads, saves and deletes 1099-Q records for one recipient in a SQLite database, and keeps the
' filer's 1096 summary row in step with them. Lookups return DataTables held in the inherited
' DtFiler and DtTax, and errors are shown in a message box instead of being thrown.
' RetrieveTaxData stores the filer id in CurrFilerId, which UpdateTaxData writes with each row and
' UpdateTax1096 uses to rebuild the summary, so it has to run before a save or delete. An empty
' TransId makes UpdateTaxData insert a new row and then keep the new id, so later saves update
' that row. Only a save or delete that changes rows triggers the 1096 refresh.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class IrsForm1099Qvm
    Inherits BaseIrsFormVm
    Public Property ExsitingCount As Integer
    Public Property RowinExcelCount As Integer
    ''' <summary>
    ''' Starts with an empty entry, followed by six distribution descriptions.
    ''' </summary>
    Public Property DistrCodeList As String() = {"", "Distributions (including transfers)", "Excess contributions plus earnings taxable in the calendar year", "Excess contributions plus earnings taxable in the prior calendar year", "Disability", "Death", "Prohibited transaction"}
    Public Property RecipientId As Integer
    ''' <summary>
    ''' ClientId of the form row being edited. Empty means the form has not been saved yet, and
    ''' Delete and IsPrinted1099Q match on it.
    ''' </summary>
    Public Property TransId As String
    ''' <summary>
    ''' Set by RetrieveTaxData and read by both the save and the 1096 refresh. If RetrieveTaxData
    ''' has not run, it stays 0.
    ''' </summary>
    Public Property CurrFilerId As Integer
    Public Property IsVoid As Boolean
    Public Property IsFinished As Boolean
    Public Property IsCorrected As Boolean

    Public Property AccountNumber As String
    ''' <summary>
    ''' The amounts and flag fields are kept as text and passed to the query parameters unchanged.
    ''' </summary>
    Public Property AmtGrossDistribution As String
    Public Property AmtEarnings As String
    Public Property AmtBasis As String
    Public Property AmtFair As String
    Public Property DistributionCode As String
    Public Property IsTrustee As String
    Public Property IsPrivate As String
    Public Property IsState As String
    Public Property IsCoverdell As String
    Public Property IsBeneficiary As String

    Public Sub New(currentRecipientVm As RecipientVm)
        MyBase.New(currentRecipientVm)

    End Sub

    ''' <summary>
    ''' Removes the row that matches TransId and RecipientId. The 1096 summary is rebuilt only when
    ''' at least one row was deleted. The function returns an empty string in every path.
    ''' </summary>
    Public Overrides Function Delete() As String
        Try
            Dim sqParms1099Q(3) As SQLiteParameter
            sqParms1099Q(1) = New SQLiteParameter("@ClientId", TransId)
            sqParms1099Q(2) = New SQLiteParameter("@RecipientId", RecipientId)
            Dim rows = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTaxForm1099Q, sqParms1099Q)
            If rows > 0 Then
                MsgBox(QueryBuilder.Taxformdeleted, MsgBoxStyle.OkOnly, "1099-Q")

                'When 1099Q deleted after update 1096 table with proper record count.
                UpdateTax1096()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-Q")
        End Try
        Return String.Empty
    End Function

    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        Try
            ' DtFiler is emptied first. If the query then fails, the caller gets the emptied
            ' table.
            DtFiler.Clear()
            Dim sqParms0(1) As SQLiteParameter
            sqParms0(0) = New SQLiteParameter("@FilerId", filerId)
            DtFiler = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetFilerInfo, sqParms0).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-Q")
        End Try
        Return DtFiler
    End Function

    Public Function GetCountry(countryCode As String) As String
        Try
            ' When no country matches, FirstOrDefault yields Nothing and ToString throws. The
            ' Catch then returns the code itself, so callers always get some text.
            Return (From form In Context.lkupCountries
                           Where form.Code = countryCode
                           Select form.Name).FirstOrDefault.ToString()
        Catch
            Return countryCode
        End Try
    End Function

    Public Function RetrieveTaxData(ByRef recipId As Integer, ByRef filerId As Integer, ByRef transaction As String) As DataTable
        Try
            DtTax.Clear()
            ' Remembering the filer here is what ties the later save and 1096 refresh to this
            ' filer.
            CurrFilerId = filerId
            Dim sqParms1(3) As SQLiteParameter
            sqParms1(0) = New SQLiteParameter("@RecipientId", recipId)
            sqParms1(1) = New SQLiteParameter("@FilerId", filerId)
            sqParms1(2) = New SQLiteParameter("@ClientId", transaction)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.Retrieve1099Q, sqParms1).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-Q")
        End Try
        Return DtTax
    End Function

    Public Function RetrieveRecipientData(ByRef recipId As Integer, ByRef filerId As Integer) As DataTable
        Try
            ' This shares DtTax with RetrieveTaxData, so calling it replaces the tax rows loaded
            ' there.
            DtTax.Clear()
            Dim sqParms1(2) As SQLiteParameter
            sqParms1(0) = New SQLiteParameter("@FilerId", filerId)
            sqParms1(1) = New SQLiteParameter("@RecipientId", recipId)
            DtTax = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientByFilerAndRecipient, sqParms1).Tables(0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-Q")
        End Try
        Return DtTax
    End Function
    Public Function IsPrinted1099Q(ByRef form As String) As String
        Dim result As String = "False"
        Try
            Dim dtFlag As DataTable
            Dim sqParms(2) As SQLiteParameter
            sqParms(0) = New SQLiteParameter("@ClientId", TransId)
            sqParms(1) = New SQLiteParameter("@RecipientId", RecipientId)
            dtFlag = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.IsPrinted1099Q, sqParms).Tables(0)
            ' Reads the flag from the first row. If no row exists, Rows(0) throws and the Catch
            ' returns "False" after showing the message.
            result = dtFlag.Rows(0)("IsPrinted").ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, form)
            result = "False"
        End Try
        Return result
    End Function


    Public Function UpdateTaxData() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)()
        Try
            Dim rowsAffected = 0
            ' Sorting by length and then by text gives the numeric maximum of digit-only ids. For
            ' example, with "9" and "10", "10" comes first, so the new id becomes 11. If the
            ' recipient has no rows, the id starts at 1.
            Dim irsFormId = (From form In Context.IrsFormData1099Q
                            Where form.RecipientId = RecipientId
                            Order By form.ClientId.Length Descending, form.ClientId Descending
                            Select form.ClientId).Take(1).FirstOrDefault()
            If String.IsNullOrWhiteSpace(irsFormId) Then
                irsFormId = 1
            Else
                irsFormId = Integer.Parse(irsFormId) + 1
            End If

            Dim IsUpdate As Boolean = False
            ' A non-empty TransId means the form already exists. The computed id is discarded, and
            ' the existing row is updated under its own ClientId.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                IsUpdate = True
                irsFormId = TransId
            End If
            Dim sqParms1099Q(20) As SQLiteParameter

            sqParms1099Q(0) = New SQLiteParameter("@AccountNumber", AccountNumber)
            sqParms1099Q(1) = New SQLiteParameter("@AmtGrossDistribution", AmtGrossDistribution)
            sqParms1099Q(2) = New SQLiteParameter("@AmtEarnings", AmtEarnings)
            sqParms1099Q(3) = New SQLiteParameter("@AmtBasis", AmtBasis)
            sqParms1099Q(4) = New SQLiteParameter("@IsTrustee", IsTrustee)
            sqParms1099Q(5) = New SQLiteParameter("@IsPrivate", IsPrivate)
            sqParms1099Q(6) = New SQLiteParameter("@IsState", IsState)
            sqParms1099Q(7) = New SQLiteParameter("@IsCoverdell", IsCoverdell)
            sqParms1099Q(8) = New SQLiteParameter("@AmtFair", AmtFair)
            sqParms1099Q(9) = New SQLiteParameter("@DistributionCode", DistributionCode)
            sqParms1099Q(10) = New SQLiteParameter("@IsBeneficiary", IsBeneficiary)
            ' Every save clears the e-file and printed flags and marks the form finished, whatever
            ' they were before.
            sqParms1099Q(11) = New SQLiteParameter("@IsEFIle", 0)
            sqParms1099Q(12) = New SQLiteParameter("@IsCorrected", IsCorrected)
            sqParms1099Q(13) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
            sqParms1099Q(14) = New SQLiteParameter("@IsFinished", 1)
            ' The same id is used as the key on insert and as the match on update.
            sqParms1099Q(15) = New SQLiteParameter("@ClientId", irsFormId)
            sqParms1099Q(16) = New SQLiteParameter("@RecipientId", RecipientId)
            sqParms1099Q(17) = New SQLiteParameter("@IsVoid", IsVoid)
            sqParms1099Q(18) = New SQLiteParameter("@IsPrinted", 0)
            sqParms1099Q(19) = New SQLiteParameter("@FilerId", CurrFilerId)
            If Not IsUpdate Then
                rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Q, sqParms1099Q)
                ' Keeping the new id makes the next save on this instance take the update path
                ' instead of inserting a duplicate.
                If rowsAffected > 0 Then TransId = irsFormId.ToString()
            Else
                rowsAffected = DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateForm1099Q, sqParms1099Q)
            End If

            ' A voided form is still written, but it shows no saved message and does not rebuild
            ' the 1096 summary.
            If rowsAffected > 0 AndAlso Not IsVoid Then
                MsgBox(QueryBuilder.Taxformsaved, MsgBoxStyle.OkOnly, "1099-Q")

                'When 1099Q saved after update 1096 table with proper record count.
                UpdateTax1096()


            End If
        Catch ex As Exception
            ' An empty dictionary means success. A failure is returned under this key instead of
            ' being shown.
            result.Add("Database Update Exception", ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' While 1099-Q saved after updated the 1096 table proper record count.
    ''' It will work only when save form 1096 triggered automatically when save 1099-Q Form.
    ''' Insert or updated 1096 table.
    ''' Deleted 1096 table if no record found.
    ''' </summary>
    Private Sub UpdateTax1096()
        ' The steps run in order: clear the temp table, fill it for this filer, then decide
        ' whether the 1096 row is deleted, updated or created.
        Try
            Dim sQuery As String

            'Delete temp 1096 table
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTemp1096)

            'Insert temp table for calculate 1099-Q records
            Dim sqInsParms0(0) As SQLiteParameter
            ' The same parameter array is reused for the delete of the 1096 row below.
            sqInsParms0(0) = New SQLiteParameter("@FilerId", CurrFilerId)

            'Insert record to temp 1096 table
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CalculateTemp10961099Q, sqInsParms0)

            'Retrieve tax data
            sQuery = "Select * From viewForm1099qPerRecipientPerFiler WHERE CompFedId = " & CurrFilerId

            ' When the view has no 1099-Q rows for this filer, which can happen after the last
            ' form is deleted, the filer's 1099-Q 1096 record is removed.
            If DbUtils.ExecuteSqLiteDataset(DbConnString, sQuery).Tables(0).Rows.Count = 0 Then
                'Delete 1096 record when no 1099-Q record is left
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.DeleteTax1096(CurrFilerId, "IsFiled1099Q"), sqInsParms0)
            Else
                ' Checks whether a 1096 row already flagged for 1099-Q exists, so that the summary
                ' is updated instead of inserted a second time.
                sQuery = "Select * From IrsFormData1096 WHERE FilerId = " & CurrFilerId & " AND IsFiled1099Q = 1"
                If DbUtils.ExecuteSqLiteDataset(DbConnString, sQuery).Tables(0).Rows.Count > 0 Then
                    ' Update1096 and Create1096 get no filer parameter. They run right after the
                    ' temp table was rebuilt for CurrFilerId.
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Update1096("IsFiled1099Q"))
                Else
                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Create1096("IsFiled1099Q"))
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "1099-Q")
        End Try


    End Sub

End Class
