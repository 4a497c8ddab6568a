Imports LanraNix.Utilities
Imports FireFormInterfaces.FireFormTypes
Imports ImportExport.Efile
Imports System.IO

''' <summary>
''' View model for 1099-DIV e-filing. It builds the SQL that lists payers and recipients,
''' decrypts tax IDs in the shared table, and exports the rows to the e-file spreadsheet.
''' </summary>
Public Class EfileTax1099Div
    Inherits BaseVm
    ''' <summary>
    ''' Shared by all instances. Callers fill it with rows from the view queries below,
    ''' Prepare1099Div decrypts it in place, and Efile1099Div empties it.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Holds a copy of Dt for one export. Efile1099Div sets it before calling GetTaxData, which
    ''' reads its first table.
    ''' </summary>
    Private _dataset1 As DataSet

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' US filers of entity type 'C' with uncorrected 1099-DIV forms; isEfiled 0 or 1 filters
    ''' on the e-file flag, any other value lists both.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        ' The name is the first name, last name and EntityName1 joined by spaces, or EntityName1
        ' alone when the first name is empty or NULL. IFNULL keeps a NULL part from turning the
        ' whole SQLite || concatenation into NULL. The joins give one row per uncorrected form,
        ' and GROUP BY collapses them to one row per filer.
        Dim formQuery As String = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099Div frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "
        If isEfiled = 0 Then
            formQuery = formQuery & " And frm.IsEFile = 0 "
        End If
        If isEfiled = 1 Then
            formQuery = formQuery & " And frm.IsEFile = 1 "
        End If
        Return formQuery & " GROUP BY f.Id, EntityName1;"
    End Function

    ''' <summary>
    ''' This appends joins and filters to the text from BaseExcelExport.RecipientsByForm. That base
    ''' query must alias the filer table as f and the recipient as r, because the added text refers
    ''' to f.id and r.Id.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Dim formQuery As String = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData1099Div frm ON r.Id = frm.RecipientId "
        formQuery = formQuery & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
        If isEfiled = 0 Then
            formQuery = formQuery & " And frm.IsEFile = 0 "
        End If
        If isEfiled = 1 Then
            formQuery = formQuery & " And frm.IsEFile = 1 "
        End If
        ' Only these three exact texts choose a name column. Any other value, including Nothing or
        ' a different case such as "last name", orders by bus.TaxId.
        If sort = "First Name" Then
            formQuery = formQuery & " ORDER BY bus.PersNameFirst"
        ElseIf sort = "Last Name" Then
            formQuery = formQuery & " ORDER BY bus.PersNameLast"
        ElseIf sort = "Company Name" Then
            formQuery = formQuery & " ORDER BY bus.EntityName2"
        Else
            formQuery = formQuery & " ORDER BY bus.TaxId"
        End If
        Return formQuery
    End Function

    ''' <summary>
    ''' Selects the view row of one uncorrected form by viewIrs.Id. Rows from this view carry the
    ''' R_SSN, FEDERALID, FilerZip and amount columns that Prepare1099Div and GetTaxData read.
    ''' </summary>
    Public Function Prepare1099DivByRecipients(ByRef formId As String) As String
        Return "select viewIrs.* FROM viewForm1099DivPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId
    End Function

    ''' <summary>
    ''' The filer is matched on the view's CompFedId column. isEfiled is text compared with numbers,
    ''' so VB converts it. "0" and "1" add the filter with a closing semicolon, other numeric text
    ''' adds none, and non-numeric text throws InvalidCastException.
    ''' </summary>
    Public Function Prepare1099DivByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Dim strsql As String = "select viewIrs.* FROM viewForm1099DivPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId
        If isEfiled = 0 Then
            strsql = strsql & " And viewIrs.IsEFile = 0;"
        End If
        If isEfiled = 1 Then
            strsql = strsql & " And viewIrs.IsEFile = 1;"
        End If
        Return strsql
    End Function

    Public Sub ClearDtTable()
        ' Clear drops the rows but keeps the columns, so the next fill reuses the same schema.
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Decrypts the recipient and payer tax IDs in place, once per fill of Dt.
    ''' </summary>
    Public Sub Prepare1099Div()
        For rowCtr As Integer = 0 To Dt.Rows.Count - 1
            ' The decrypted text is written back into the same cell. A DBNull cell is passed to
            ' Decrypt as empty text, because its ToString is empty.
            Dt.Rows(rowCtr)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(rowCtr)("R_SSN").ToString())
            Dt.Rows(rowCtr)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(rowCtr)("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Returns the temp spreadsheet path on success and String.Empty on failure; Dt is empty
    ''' afterwards either way.
    ''' </summary>
    Public Function Efile1099Div() As String
        Try
            ' The rows are copied into a new DataSet and Dt is cleared at once. The shared table
            ' is then free for the next fill while this export reads its own copy.
            _dataset1 = New DataSet
            _dataset1.Tables.Add(Dt.Copy)
            Dt.Clear()
            MyMsg.FlushMemory()

            ' The temp file is named "1099DIV-" plus EfileSpreadsheet inside UserTempPath. The
            ' copy into EfileFolderPath below always uses the fixed name 1099Div_forEfile.xlsx and
            ' overwrites an earlier file.
            Dim fileName As String = Path.Combine(UserTempPath, "1099DIV-" & EfileSpreadsheet)
            Dim records As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count)
            ' GetTaxData logs its error and returns Nothing. It is called once more, and a second
            ' Nothing becomes an exception that the Catch turns into a message box and an empty
            ' result.
            If records Is Nothing Then
                records = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If records Is Nothing Then
                Throw New InvalidOperationException("1099-DIV tax data could not be collected. See the log for details.")
            End If
            ' The records are written to the temp file, which is then copied.
            Call New ExportExcelData().Export(records, fileName, Nothing, Nothing)
            MyMsg.FlushMemory()
            File.Copy(fileName, Path.Combine(EfileFolderPath, "1099Div_forEfile.xlsx"), True)
            _dataset1.Tables(0).Clear()
            Return fileName
        Catch ex As Exception
            ' On failure Dt is cleared here too, since the exception may come before the earlier
            ' Clear. Message, stack trace and inner message are logged.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            Dt.Clear()
            MyMsg.FlushMemory()
            BaseExcelExport.WriteLog("1099-DIV Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' One 1099-DIV record per row; on any error it logs and returns Nothing.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)
        Dim returnList As New List(Of Object)
        ' SoftwareTaxYear must be numeric text that fits in a Short, or Convert.ToInt16 throws
        ' before the Try.
        Dim tyear As Short = Convert.ToInt16(SoftwareTaxYear)
        Try
            For x As Integer = 0 To numberOfForms - 1
                ' numberOfForms must not exceed the copied table's row count, or Rows(x) throws
                ' and the whole list is lost.
                Dim row As DataRow = _dataset1.Tables(0).Rows(x)
                ' The record type is chosen by tax year and the interface name I_1099_DIV, and it
                ' is used late-bound. Each property is set by name, so a property the type lacks
                ' fails only at run time and lands in the Catch.
                Dim rec As Object = GetNewFromInterfaceName(tyear, "I_1099_DIV")
                Dim filerZipCode As String = row("FilerZip").ToString()
                Dim filerCountry As String = String.Empty
                ' "US, 12345" gives the country "US" and the zip "12345".
                If Not String.IsNullOrEmpty(filerZipCode.Trim()) Then
                    filerCountry = Replace(StringUtil.GetLeft(filerZipCode, 4), ", ", "")
                    ' Remove(0, 4) needs at least four characters, so a non-blank value shorter
                    ' than that throws.
                    filerZipCode = filerZipCode.Remove(0, 4)
                End If
                Dim recZipCode As String = row("RecZip").ToString()
                Dim recCountry As String = String.Empty
                If Not String.IsNullOrEmpty(recZipCode.Trim()) Then
                    ' The recipient's zip text is split the same way as the filer's.
                    recCountry = Replace(StringUtil.GetLeft(recZipCode, 4), ", ", "")
                    recZipCode = recZipCode.Remove(0, 4)
                End If
                Dim recState As String = row("RecState").ToString()
                ' A blank RecState is replaced by the RecCity text.
                If String.IsNullOrEmpty(recState.Trim()) Then
                    recState = row("RecCity").ToString()
                End If

                'Payer
                rec.PAYERS_TIN_ = row("FEDERALID").ToString()
                ' Names are trimmed first and then cut to 40 characters.
                rec.PAYERS_firstname_ = StringUtil.GetLeft(row("P_NAME").ToString().Trim(), 40)
                rec.PAYERS_name_1_ = StringUtil.GetLeft(row("P_NAME2").ToString().Trim(), 40)
                rec.PAYERS_street_address_1_ = row("P_ADDRLN1").ToString().Trim()
                rec.PAYERS_street_address_2_ = row("P_ADDRLN2").ToString().Trim()
                rec.PAYERS_city_ = row("FilerCity").ToString().Trim()
                rec.PAYERS_state_ = row("FilerState").ToString().Trim()
                rec.PAYERS_country_ = filerCountry.Trim()
                rec.PAYERS_postal_code_ = filerZipCode.Trim()
                rec.PAYERS_telephone_no_ = row("Phone").ToString()

                'Recipient
                rec.RECIPIENTS_TIN_ = row("R_SSN").ToString()
                ' First and last name are joined, trimmed and then cut to 40 characters. A missing
                ' first name therefore leaves no leading space.
                rec.RECIPIENTS_name_1_ = StringUtil.GetLeft(Trim(row("R_FNAME").ToString() & " " & row("R_LNAME").ToString()), 40)
                rec.RECIPIENTS_businessname_ = StringUtil.GetLeft(row("R_NAME2").ToString().Trim(), 40)
                rec.RECIPIENTS_street_address_1_ = row("RecAddress1").ToString().Trim()
                rec.RECIPIENTS_street_address_2_ = row("RecAddress2").ToString().Trim()
                rec.RECIPIENTS_city_ = row("RecCity").ToString().Trim()
                rec.RECIPIENTS_state_ = recState.Trim()
                rec.RECIPIENTS_country_ = recCountry.Trim()
                rec.RECIPIENTS_postal_code_ = recZipCode.Trim()

                ' CBool of the text accepts "True", "False" or numeric text. An empty or DBNull
                ' cell throws and ends collection for every row.
                rec.VOID_ = CBool(row("IsVoid").ToString())
                rec.CORRECTED_ = CBool(row("IsCorrected").ToString())
                rec.FATCA_filiing_requirement_ = CBool(row("FATCA").ToString())
                rec._2nd_TIN_not_ = CBool(row("TIN_2").ToString())
                rec.Account_number_ = row("ACCT_NO").ToString().Trim()

                'Set IRS data: empty amounts keep the record's default.
                SetAmount(rec, "Total_ordinary_dividends_", row("AmtTotalDividends"))
                SetAmount(rec, "Qualified_dividends_", row("AmtQualifiedDividends"))
                SetAmount(rec, "capital_gain_distr_", row("AmtTotalCapital"))
                SetAmount(rec, "Urecap_Sec_1250_", row("AmtSec1250Gain"))
                SetAmount(rec, "Section_1202_gain_", row("AmtSec1202Gain"))
                SetAmount(rec, "Collectibles_gain_", row("AmtCollectibles"))
                SetAmount(rec, "Section_897_ordinary_dividends_", row("AmtSec897Ordinary"))
                SetAmount(rec, "Section_897_capital_gain_", row("AmtSec897Capital"))
                SetAmount(rec, "Nondividend_distributions_", row("AmtNonDividend"))
                SetAmount(rec, "Federal_tax_withheld_", row("AmtFederalTax"))
                SetAmount(rec, "Section_199A_dividends_", row("AmtSection199A"))
                SetAmount(rec, "Investment_expenses_", row("AmtExpenses"))
                SetAmount(rec, "Foreign_tax_paid_", row("AmtForeignTax"))
                rec.Foreign_country_USPossession_ = row("CountryPossession").ToString().Trim()
                SetAmount(rec, "Cash_liquidation_distributions_", row("AmtCashLiquidation"))
                SetAmount(rec, "Noncash_liquidation_distributions_", row("AmtNonCashLiquidation"))
                SetAmount(rec, "Exempt_Interest_dividends_", row("AmtExemptInterest"))
                SetAmount(rec, "bond_Interest_dividends_", row("AmtBondInterest"))

                ' Two state slots, A and B, each take a state, a state id number and an amount
                ' withheld.
                rec.StatePayers_state_a1_ = row("State1").ToString().Trim()
                rec.StatePayers_state_no_A_ = row("StateIdNo1").ToString().Trim()
                SetAmount(rec, "State_tax_withheld_A_", row("StateTaxWithheld1"))
                rec.StatePayers_state_b1_ = row("State2").ToString().Trim()
                rec.StatePayers_state_no_B_ = row("StateIdNo2").ToString().Trim()
                SetAmount(rec, "State_tax_withheld_B_", row("StateTaxWithheld2"))

                returnList.Add(rec)
            Next
            Return returnList
        Catch ex As Exception
            BaseExcelExport.WriteLog("1099-DIV Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets the named property through CallByName to PrintTaxForms.GetNumber of the value's text.
    ''' </summary>
    Private Shared Sub SetAmount(rec As Object, name As String, value As Object)
        ' A DBNull value has empty text and is skipped, so the record keeps its default. A Nothing
        ' value throws on ToString.
        If Not String.IsNullOrEmpty(value.ToString()) Then
            CallByName(rec, name, CallType.Let, PrintTaxForms.GetNumber(value.ToString()))
        End If
    End Sub

End Class
