' Builds SQL query text for choosing 1095-B filers, recipients and per-recipient form rows, and
' turns the rows held in the shared table Dt into form objects written to an Excel workbook for
' electronic filing. The query builders only return strings; running them and loading the results
' into Dt happens outside this class. Prepare1095B decrypts the SSN and federal ID columns of Dt
' in place, so it belongs after Dt is filled and before Efile1095B. Efile1095B copies Dt into a
' private DataSet and empties Dt. It maps each copied row through GetTaxData into an object for
' the "I_1095_B" interface of the software tax year, exports the list to a temp workbook and
' copies that into the e-file folder. A failure is written to the log and shows up as the shared
' BPrintError flag and an empty return string.
Imports System.Collections.Generic
Imports LanraNix.Utilities
Imports System.IO
Imports FireFormInterfaces
Imports ImportExport.Efile
Imports System.Windows.Forms

Public Class EfileTax1095B
    Inherits BaseVm

    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Vm As EfileFormsVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Holds the copy of Dt for one export run. Efile1095B replaces it on every call, and
    ''' GetTaxData reads only its Tables(0), so GetTaxData works only after Efile1095B has set it
    ''' up.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by every instance, so all view models see and clear the same rows. Prepare1095B
    ''' rewrites two of its columns in place, and Efile1095B copies it and then empties it, so it
    ''' must be refilled before another export.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Shared flag set to True by the catch block of Efile1095B; nothing in this class sets it back
    ''' to False, so it stays True for every instance once any export here has failed.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Emptied together with Dt at the start of each export and again when an export fails.
    ''' </summary>
    Protected DtListbox As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Keeps the host view model; CurrFilerVm stays Nothing with this overload.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Keeps the filer view model; _currMdiHostVm stays Nothing with this overload.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    ''' <summary>
    ''' Leaves both references Nothing; the query builders and the export path in this class do not
    ''' read either one.
    ''' </summary>
    Public Sub New()
    End Sub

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

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' Returns SQL that lists each filer (Id and EntityName1) with at least one uncorrected 1095-B
    ''' form on any of its recipients. isEfile 0 keeps only forms not yet e-filed, 1 keeps only
    ''' e-filed ones, and any other value, such as 2, adds no filter, so both kinds count. The
    ''' argument is only read, never written back. On an exception the message is shown in a box and
    ''' Nothing is returned, so callers have to handle Nothing before running the text.
    ''' </summary>
    Function GetFilerByFormType(ByRef isEfile As Integer) As String
        Try
            ' The join chain goes Filer to Recipient to IrsFormData1095B, then to BusinessEntity
            ' through FilerEntityId, so the name selected belongs to the filer and not to a
            ' recipient.
            Dim strSqlQuery = "SELECT f.Id, bus.EntityName1 from Filer f INNER JOIN Recipient r ON f.id = r.FilerId "
            strSqlQuery += "INNER JOIN IrsFormData1095B frm ON r.Id = frm.RecipientId "
            strSqlQuery += " INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId WHERE frm.IsCorrected = 0 "
            ' Example: isEfile = 1 gives "... WHERE frm.IsCorrected = 0  And frm.IsEFile = 1
            ' GROUP BY f.Id, bus.EntityName1;". The doubled spaces come from the pieces and don't
            ' matter to SQL.
            If isEfile = 0 Then
                strSqlQuery += " And frm.IsEFile = 0 "
            End If
            If isEfile = 1 Then
                strSqlQuery += " And frm.IsEFile = 1 "
            End If
            ' A filer with many recipients or forms matches once per form row; grouping on Id and
            ' name folds those into one row per filer, which suits a pick list.
            strSqlQuery += " GROUP BY f.Id, bus.EntityName1;"
            Return strSqlQuery
        Catch ex As Exception
            ' Returning Nothing after the message box means the caller cannot tell a failed build
            ' from a query with no filter.
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns SQL for the recipients of one filer that have uncorrected 1095-B forms, sorted as
    ''' asked. The base text comes from BaseExcelExport.RecipientsByForm and must already expose
    ''' aliases r and f, because the joins added here refer to r.Id, r.RecipientEntityId and f.id.
    ''' isEfiled works the same way as in GetFilerByFormType: 0, 1, or any other value for no
    ''' filter.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim strSqlQuery = BaseExcelExport.RecipientsByForm() + " INNER JOIN IrsFormData1095B frm ON r.Id = frm.RecipientId "
            ' BusinessEntity is joined through RecipientEntityId here, so the bus columns used for
            ' sorting are the recipient's own TIN and names. filerId is an Integer and is
            ' concatenated as its digits, e.g. 17 gives "f.id = 17".
            strSqlQuery += " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
            If isEfiled = 0 Then
                strSqlQuery += " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strSqlQuery += " And frm.IsEFile = 1 "
            End If

            ' Only the three exact labels "TIN", "First Name" and "Last Name" pick a sort column.
            ' Any other text, including an empty string or Nothing, falls to the Else branch and
            ' sorts by TaxId, so "Middle Name" gives "ORDER BY bus.TaxId".
            If sort = "TIN" Then
                strSqlQuery += " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strSqlQuery += " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strSqlQuery += " ORDER BY bus.PersNameLast"
            Else
                strSqlQuery += " ORDER BY bus.TaxId"
            End If


            Return strSqlQuery
        Catch ex As Exception
            ' Shows the error with an exclamation icon under the title "Get Recipients" and
            ' returns Nothing, so the caller must check before running the query.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL for the uncorrected view rows of one form id. formId is parsed with Long.Parse
    ''' under the invariant culture and then formatted again, so only a plain integer reaches the
    ''' SQL text: " 42 " becomes "IdTax = 42". Text that doesn't parse, such as "42a", throws inside
    ''' the Try, and the method returns Nothing without any message.
    ''' </summary>
    Public Function Prepare1095BByRecipients(ByRef formId As String) As String
        Try
            Dim formIdValue As Long = Long.Parse(formId, Globalization.CultureInfo.InvariantCulture)
            ' The view returns every column, and GetTaxData later reads columns such as R_SSN,
            ' FEDERALID, L23_FirstName and Is23Jan by name, so whatever query fills Dt has to
            ' return those columns. The string literal spans two source lines, so its line break
            ' and indentation become part of the SQL, where they count only as whitespace.
            Dim strSqlQuery = "select viewIrs.* FROM viewForm1095BPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.IdTax = " & formIdValue.ToString(Globalization.CultureInfo.InvariantCulture)

            Return strSqlQuery

        Catch ex As Exception
            ' A parse failure comes back as Nothing with nothing logged or shown.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL for all uncorrected view rows of one filer, matched on CompFedId after the same
    ''' parse-and-reformat of filerId as in Prepare1095BByRecipients. isEfiled is a String compared
    ''' with the numbers 0 and 1, so VB converts the text to a number for each comparison. "0" and
    ''' "1" add their filters, "2" adds none, and text that is not numeric, such as "yes", throws.
    ''' That exception is caught and Nothing is returned.
    ''' </summary>
    Public Function Prepare1095BByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim filerIdValue As Long = Long.Parse(filerId, Globalization.CultureInfo.InvariantCulture)
            Dim strSqlQuery = "select viewIrs.* FROM viewForm1095BPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerIdValue.ToString(Globalization.CultureInfo.InvariantCulture)
            ' Example: filerId "5" with isEfiled "0" gives "... viewIrs.CompFedId = 5 And
            ' viewIrs.IsEFile = 0;". With no filter added, the text ends without a semicolon.
            If isEfiled = 0 Then
                strSqlQuery += " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                strSqlQuery += " And viewIrs.IsEFile = 1;"
            End If

            Return strSqlQuery

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DataTable.Clear removes the rows but keeps the columns, so Dt keeps its schema for the next
    ''' fill. Because Dt is Shared, this empties it for every instance.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub


    ''' <summary>
    ''' Replaces the stored R_SSN and FEDERALID text in every row of Dt with what
    ''' DataEncryption.Decrypt returns. GetTaxData copies these two columns straight into SSN_TIN_
    ''' and Issuer_EIN_ and checks the SSN text for "000", so this step must run once after Dt is
    ''' filled and before Efile1095B. Calling it a second time on the same rows would pass text that
    ''' is already decrypted back through Decrypt.
    ''' </summary>
    Public Sub Prepare1095B()
        For i As Integer = 0 To Dt.Rows.Count - 1
            ' ToString turns a DBNull cell into an empty string before it is handed to Decrypt, so
            ' a null column never reaches Decrypt as DBNull.
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Runs one export of everything currently in Dt. On success it returns the path of the
    ''' workbook in the user temp folder; on failure it returns String.Empty after logging and
    ''' setting BPrintError. Either way Dt and DtListbox end up empty, so a later export needs Dt
    ''' refilled and Prepare1095B run again.
    ''' </summary>
    Public Function Efile1095B() As String

        Try
            ' A fresh DataSet on each call means GetTaxData sees only the rows copied during this
            ' call, never a table left over from an earlier run.
            _dataset1 = New DataSet 'Clears the dataset
            _dataset1.Tables.Clear()

            Dim excelfile As String
            Dim xlsFile As String

            ' Copy takes both the schema and the rows. A separate table is needed because a
            ' DataTable can belong to only one DataSet, and because Dt is emptied on the next
            ' lines while the copy must keep its rows for mapping.
            Dim dtClone = Dt.Copy()
            _dataset1.Tables.Add(dtClone)

            DtListbox.Clear()
            ' From here on, the shared Dt is empty during the mapping and after it, whether the
            ' export succeeds or not.
            Dt.Clear()

            MyMsg.FlushMemory()
            ' The workbook is first written to the temp folder under "1095B-" followed by
            ' EfileSpreadsheet, then copied into EfileFolderPath under the fixed name
            ' 1095B_forEfile.xlsx.
            excelfile = "1095B_forEfile.xlsx"
            xlsFile = Path.Combine(UserTempPath, "1095B-" & EfileSpreadsheet)

            Dim efileTaxData As New List(Of Object)
            ' The row count of the copied table sets how many rows GetTaxData reads. With zero
            ' rows the loop never runs, and an empty list (not Nothing) is returned, so Export
            ' still runs with no forms. The list created on the line above is replaced right away
            ' by this result.
            efileTaxData = GetTaxData(_dataset1.Tables(0).Rows.Count)

            ' A Nothing result means GetTaxData caught and logged an exception. The same rows
            ' are mapped once more. If that also returns Nothing, nothing is exported.
            If efileTaxData Is Nothing Then
                efileTaxData = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If efileTaxData Is Nothing Then
                ' Raising here, rather than returning, sends the failure through the catch block
                ' below, so the tables are emptied, BPrintError is set and the log gets this
                ' message.
                Throw New InvalidOperationException("1095-B tax data could not be collected. See the log for details.")
            End If

            Dim excelData As New ExportExcelData
            ' Writes the form objects to xlsFile through ExportExcelData; any I/O or export error
            ' from this call also lands in the catch block below.
            excelData.Export(efileTaxData, xlsFile, Nothing, Nothing)

            ' The overwrite argument True replaces any 1095B_forEfile.xlsx already in the e-file
            ' folder, so only the workbook from the latest successful run stays there.
            File.Copy(xlsFile, Path.Combine(EfileFolderPath, excelfile), True)
            MyMsg.FlushMemory()

            ' The temp path is returned, not the copy in the e-file folder; both hold the same
            ' workbook at this point.
            Return xlsFile
        Catch ex As Exception
            ' Every exception in the Try ends here, whether it is the InvalidOperationException
            ' above, an export error or a failed file copy.
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            ' Drops the rows copied for this run as well, so no table in the class still holds
            ' decrypted rows after a failure.
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            ' The log gets the title "1095-B Create Data List", the message, the stack trace, and
            ' the inner exception's message or an empty string when there is none.
            BaseExcelExport.WriteLog("1095-B Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            ' The empty string is what callers can test to tell a failed run from the returned
            ' file path.
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Maps rows 0 to numberOfForms - 1 of _dataset1.Tables(0) to one form object each and returns
    ''' them in row order. formData is typed Object, so every property set is resolved at run time.
    ''' A property the created type lacks, a missing column or a bad value throws, and the catch
    ''' returns Nothing instead of a partial list. Optional text fields are assigned only when they
    ''' hold text, so blanks keep the object's defaults, while Corrected_ and every month flag are
    ''' always assigned.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim data As New List(Of Object)

        ' The locals are declared once and reused for each row. Each one is reassigned from the
        ' current row before it is read, and the three country codes are reset to empty in their
        ' Else branches, so no value carries over from the previous row.
        Dim blnCorrected As Boolean
        Dim strRSSN As String
        Dim strRDob As String
        Dim strRFName As String
        Dim strRLName As String
        Dim strRMName As String
        Dim strRAddr1 As String
        Dim strRAddr2 As String
        Dim strRCity As String
        Dim strRState As String
        Dim strRPostal As String
        ' These three start empty so they hold a defined value even before their first row sets
        ' them.
        Dim strCountryCode As String = String.Empty
        Dim strFCountryCode As String = String.Empty
        Dim strREmpEin As String
        Dim strREmpName1 As String
        Dim strREmpName2 As String
        Dim strREmpAddr1 As String
        Dim strREmpAddr2 As String
        Dim strREmpCity As String
        Dim strREmpState As String
        Dim strREmpPostal As String
        Dim strREmpCountryCode As String = String.Empty
        Dim strEIN As String
        Dim strFName1 As String
        Dim strFName2 As String
        Dim strFAddr1 As String
        Dim strFAddr2 As String
        Dim strFCity As String
        Dim strFState As String
        Dim strFPostal As String
        Dim strFPhone As String
        Dim strOrigCoverage As String
        Dim strCovered23FirstName As String
        Dim strCovered23MI As String
        Dim strCovered23LastName As String
        Dim strCovered23SSN As String
        Dim strCovered23Dob As String
        Dim strCovered24FirstName As String
        Dim strCovered24MI As String
        Dim strCovered24LastName As String
        Dim strCovered24SSN As String
        Dim strCovered24Dob As String
        Dim strCovered25FirstName As String
        Dim strCovered25MI As String
        Dim strCovered25LastName As String
        Dim strCovered25SSN As String
        Dim strCovered25Dob As String
        Dim strCovered26FirstName As String
        Dim strCovered26MI As String
        Dim strCovered26LastName As String
        Dim strCovered26SSN As String
        Dim strCovered26Dob As String
        Dim strCovered27FirstName As String
        Dim strCovered27MI As String
        Dim strCovered27LastName As String
        Dim strCovered27SSN As String
        Dim strCovered27Dob As String
        Dim strCovered28FirstName As String
        Dim strCovered28MI As String
        Dim strCovered28LastName As String
        Dim strCovered28SSN As String
        Dim strCovered28Dob As String
        Dim strCovered29FirstName As String
        Dim strCovered29MI As String
        Dim strCovered29LastName As String
        Dim strCovered29SSN As String
        Dim strCovered29Dob As String
        Dim strCovered30FirstName As String
        Dim strCovered30MI As String
        Dim strCovered30LastName As String
        Dim strCovered30SSN As String
        Dim strCovered30Dob As String
        Dim strCovered31FirstName As String
        Dim strCovered31MI As String
        Dim strCovered31LastName As String
        Dim strCovered31SSN As String
        Dim strCovered31Dob As String
        Dim strCovered32FirstName As String
        Dim strCovered32MI As String
        Dim strCovered32LastName As String
        Dim strCovered32SSN As String
        Dim strCovered32Dob As String
        Dim strCovered33FirstName As String
        Dim strCovered33MI As String
        Dim strCovered33LastName As String
        Dim strCovered33SSN As String
        Dim strCovered33Dob As String
        Dim strCovered34FirstName As String
        Dim strCovered34MI As String
        Dim strCovered34LastName As String
        Dim strCovered34SSN As String
        Dim strCovered34Dob As String
        Dim strCovered35FirstName As String
        Dim strCovered35MI As String
        Dim strCovered35LastName As String
        Dim strCovered35SSN As String
        Dim strCovered35Dob As String
        Dim strCovered36FirstName As String
        Dim strCovered36MI As String
        Dim strCovered36LastName As String
        Dim strCovered36SSN As String
        Dim strCovered36Dob As String
        Dim strCovered37FirstName As String
        Dim strCovered37MI As String
        Dim strCovered37LastName As String
        Dim strCovered37SSN As String
        Dim strCovered37Dob As String
        Dim strCovered38FirstName As String
        Dim strCovered38MI As String
        Dim strCovered38LastName As String
        Dim strCovered38SSN As String
        Dim strCovered38Dob As String
        Dim strCovered39FirstName As String
        Dim strCovered39MI As String
        Dim strCovered39LastName As String
        Dim strCovered39SSN As String
        Dim strCovered39Dob As String
        Dim strCovered40FirstName As String
        Dim strCovered40MI As String
        Dim strCovered40LastName As String
        Dim strCovered40SSN As String
        Dim strCovered40Dob As String

        ' SoftwareTaxYear is converted to a Short before the Try, so a value that can't convert
        ' throws here without being logged by this method. It then reaches the catch in
        ' Efile1095B.
        Dim year As Short = Convert.ToInt16(SoftwareTaxYear)
        Try
            For i As Integer = 0 To numberOfForms - 1
                ' A new object is created for each row from the tax year and the interface name
                ' "I_1095_B". The loop assigns its properties one by one and adds it to the list
                ' at the end.
                Dim formData As Object = FireFormTypes.GetNewFromInterfaceName(year, "I_1095_B")

                ' The cell's text goes through CBool, so "True"/"False" and numeric text such as
                ' "1" or "0" convert. A DBNull gives "", which CBool can't convert, and that
                ' throws and ends the whole mapping.
                blnCorrected = CBool(_dataset1.Tables(0).Rows(i)("IsCorrected").ToString())
                ' R_SSN holds the text written by Prepare1095B, so the "000" check below works on
                ' the decrypted value.
                strRSSN = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
                ' Only the area "000" of the placeholder 000-00-0000 blanks the identifier, as on
                ' the printed form, so SSN_TIN_ is then left unset for that recipient.
                If strRSSN.StartsWith("000") Then
                    strRSSN = String.Empty
                End If
                ' The date of birth is passed on as the cell's ToString text, so its format is
                ' whatever the column's type produces. An empty cell leaves Date_of_birth_ unset.
                strRDob = _dataset1.Tables(0).Rows(i)("RecipientDob").ToString()
                strRFName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
                strRLName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
                strRMName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()

                ' Unlike the optional text fields, Corrected_ is always assigned, so False is set
                ' explicitly for rows that are not corrections.
                formData.Corrected_ = blnCorrected

                If Not String.IsNullOrEmpty(strRSSN) Then
                    formData.SSN_TIN_ = strRSSN
                End If

                If Not String.IsNullOrEmpty(strRDob) Then
                    formData.Date_of_birth_ = strRDob
                End If

                ' The first, last and middle names are trimmed both for the check and for the
                ' value stored, so a name made only of spaces leaves the field unset.
                If Not String.IsNullOrEmpty(strRFName.Trim()) Then formData.First_name_ = strRFName.Trim()

                If Not String.IsNullOrEmpty(strRLName.Trim()) Then formData.Last_name_ = strRLName.Trim()

                If Not String.IsNullOrEmpty(strRMName.Trim()) Then formData.Middle_name_ = strRMName.Trim()

                ' These recipient address columns feed the Responsible_ fields set further down,
                ' after the L23 to L28 columns are read.
                strRAddr1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
                strRAddr2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
                strRCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
                strRState = _dataset1.Tables(0).Rows(i)("RecState").ToString()
                strRPostal = _dataset1.Tables(0).Rows(i)("RecZip").ToString()

                ' The first three characters of the recipient postal text become the country code
                ' with any comma removed, and the rest is the ZIP. For example "US,12345" gives
                ' "US" and "12345". Postal text shorter than three characters makes Remove throw,
                ' which ends the mapping for every row.
                If Not String.IsNullOrEmpty(strRPostal) Then
                    strCountryCode = StringUtil.GetLeft(strRPostal, 3)
                    strCountryCode = Replace(strCountryCode, ",", "")
                    strRPostal = strRPostal.Remove(0, 3)
                Else
                    strCountryCode = String.Empty
                End If

                strREmpEin = _dataset1.Tables(0).Rows(i)("EmployerEin").ToString()
                strREmpName1 = _dataset1.Tables(0).Rows(i)("EmployerName").ToString()
                ' No columns are read for the second employer name or address line; both are fixed
                ' empty, so the joins below add only a space to EmployerName and EmployerStreet.
                strREmpName2 = String.Empty
                strREmpAddr1 = _dataset1.Tables(0).Rows(i)("EmployerStreet").ToString()
                strREmpAddr2 = String.Empty
                strREmpCity = _dataset1.Tables(0).Rows(i)("EmployerCity").ToString()
                strREmpState = _dataset1.Tables(0).Rows(i)("EmployerState").ToString()
                strREmpPostal = _dataset1.Tables(0).Rows(i)("EmployerPostal").ToString()

                ' The employer postal text uses the same three-character split as the recipient's
                ' but strips "|" instead of a comma. For example "US|12345" gives "US" and
                ' "12345".
                If Not String.IsNullOrEmpty(strREmpPostal) Then
                    strREmpCountryCode = StringUtil.GetLeft(strREmpPostal, 3)
                    strREmpCountryCode = Replace(strREmpCountryCode, "|", "")
                    strREmpPostal = strREmpPostal.Remove(0, 3)
                Else
                    strREmpCountryCode = String.Empty
                    ' Both employer values are blanked here, so the employer country and ZIP
                    ' fields stay unset when the column is empty.
                    strREmpPostal = String.Empty
                End If

                ' FEDERALID has already been rewritten by Prepare1095B and is later stored in
                ' Issuer_EIN_ exactly as read.
                strEIN = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
                strFName1 = _dataset1.Tables(0).Rows(i)("P_NAME").ToString()
                strFName2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString()
                strFAddr1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
                strFAddr2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
                strFCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
                strFState = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
                strFPostal = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
                strFPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString()

                ' The filer postal text splits after four characters and removes ", ". For example
                ' "US, 12345" takes "US, " and gives "US" plus "12345". Text shorter than four
                ' characters makes Remove throw.
                If Not String.IsNullOrEmpty(strFPostal) Then
                    strFCountryCode = StringUtil.GetLeft(strFPostal, 4)
                    strFCountryCode = Replace(strFCountryCode, ", ", "")
                    strFPostal = strFPostal.Remove(0, 4)
                Else
                    strFCountryCode = String.Empty
                End If

                ' The L23 to L40 columns hold up to 18 covered individuals and fill slots 1 to 18
                ' on the form, so slot n comes from column group L(n + 22). For example L23 fills
                ' slot 1, and L35 fills slot 13.
                strOrigCoverage = _dataset1.Tables(0).Rows(i)("OriginCoverage").ToString()
                strCovered23FirstName = _dataset1.Tables(0).Rows(i)("L23_FirstName").ToString()
                strCovered23MI = _dataset1.Tables(0).Rows(i)("L23_MI").ToString()
                strCovered23LastName = _dataset1.Tables(0).Rows(i)("L23_LastName").ToString()
                strCovered23SSN = _dataset1.Tables(0).Rows(i)("L23_TIN").ToString()
                strCovered23Dob = _dataset1.Tables(0).Rows(i)("L23_Dob").ToString()

                strCovered24FirstName = _dataset1.Tables(0).Rows(i)("L24_FirstName").ToString()
                strCovered24MI = _dataset1.Tables(0).Rows(i)("L24_MI").ToString()
                strCovered24LastName = _dataset1.Tables(0).Rows(i)("L24_LastName").ToString()
                strCovered24SSN = _dataset1.Tables(0).Rows(i)("L24_TIN").ToString()
                strCovered24Dob = _dataset1.Tables(0).Rows(i)("L24_Dob").ToString()

                strCovered25FirstName = _dataset1.Tables(0).Rows(i)("L25_FirstName").ToString()
                strCovered25MI = _dataset1.Tables(0).Rows(i)("L25_MI").ToString()
                strCovered25LastName = _dataset1.Tables(0).Rows(i)("L25_LastName").ToString()
                strCovered25SSN = _dataset1.Tables(0).Rows(i)("L25_TIN").ToString()
                strCovered25Dob = _dataset1.Tables(0).Rows(i)("L25_Dob").ToString()

                strCovered26FirstName = _dataset1.Tables(0).Rows(i)("L26_FirstName").ToString()
                strCovered26MI = _dataset1.Tables(0).Rows(i)("L26_MI").ToString()
                strCovered26LastName = _dataset1.Tables(0).Rows(i)("L26_LastName").ToString()
                strCovered26SSN = _dataset1.Tables(0).Rows(i)("L26_TIN").ToString()
                strCovered26Dob = _dataset1.Tables(0).Rows(i)("L26_Dob").ToString()

                strCovered27FirstName = _dataset1.Tables(0).Rows(i)("L27_FirstName").ToString()
                strCovered27MI = _dataset1.Tables(0).Rows(i)("L27_MI").ToString()
                strCovered27LastName = _dataset1.Tables(0).Rows(i)("L27_LastName").ToString()
                strCovered27SSN = _dataset1.Tables(0).Rows(i)("L27_TIN").ToString()
                strCovered27Dob = _dataset1.Tables(0).Rows(i)("L27_Dob").ToString()

                strCovered28FirstName = _dataset1.Tables(0).Rows(i)("L28_FirstName").ToString()
                strCovered28MI = _dataset1.Tables(0).Rows(i)("L28_MI").ToString()
                strCovered28LastName = _dataset1.Tables(0).Rows(i)("L28_LastName").ToString()
                strCovered28SSN = _dataset1.Tables(0).Rows(i)("L28_TIN").ToString()
                strCovered28Dob = _dataset1.Tables(0).Rows(i)("L28_Dob").ToString()

                ' Recipient address lines are joined with one space and trimmed, so "12 Main St"
                ' with an empty second line gives "12 Main St". When the first line is blank, the
                ' field is skipped even if the second line has text.
                If Not String.IsNullOrEmpty(strRAddr1.Trim()) Then formData.Responsible_Address_ = (strRAddr1 & " " & strRAddr2).Trim()

                ' City, country code, state and ZIP are checked before trimming and trimmed when
                ' stored, so a value made only of spaces is stored as an empty string rather than
                ' being skipped.
                If Not String.IsNullOrEmpty(strRCity) Then formData.Responsible_City_town_ = strRCity.Trim()

                If Not String.IsNullOrEmpty(strCountryCode) Then formData.Responsible_Country_code_ = strCountryCode.Trim()

                If Not String.IsNullOrEmpty(strRState) Then formData.Responsible_State_province_ = strRState.Trim()

                If Not String.IsNullOrEmpty(strRPostal) Then formData.Responsible_Zipcode_ = strRPostal.Trim()

                ' The employer EIN is stored exactly as the column holds it, with no trimming or
                ' reformatting.
                If Not String.IsNullOrEmpty(strREmpEin) Then formData.Employer_ID_EIN_ = strREmpEin

                ' With the second name always empty, this stores EmployerName trimmed, e.g. "Acme
                ' " gives "Acme".
                If Not String.IsNullOrEmpty(strREmpName1.Trim()) Then formData.Employer_Name_ = (strREmpName1 & " " & strREmpName2).Trim()

                If Not String.IsNullOrEmpty(strREmpAddr1.Trim()) Then formData.Employer_Address_ = strREmpAddr1 & " " & strREmpAddr2

                If Not String.IsNullOrEmpty(strREmpCity) Then formData.Employer_City_town_ = strREmpCity.Trim()

                If Not String.IsNullOrEmpty(strREmpCountryCode) Then formData.Employer_Country_code_ = strREmpCountryCode.Trim()

                If Not String.IsNullOrEmpty(strREmpState) Then formData.Employer_State_province_ = strREmpState.Trim()

                If Not String.IsNullOrEmpty(strREmpPostal) Then formData.Employer_ZIP_code_ = strREmpPostal.Trim()

                ' The phone and EIN are checked without trimming and stored as read.
                If Not String.IsNullOrEmpty(strFPhone) Then formData.Issuer_Telephone_ = strFPhone

                If Not String.IsNullOrEmpty(strEIN) Then formData.Issuer_EIN_ = strEIN

                If Not String.IsNullOrEmpty(strFName1.Trim()) Then formData.Issuer_Name_ = (strFName1 & " " & strFName2).Trim()

                If Not String.IsNullOrEmpty(strFAddr1.Trim()) Then formData.Issuer_Address_ = (strFAddr1 & " " & strFAddr2).Trim()

                ' Issuer city, state, country code and ZIP are trimmed both for the check and for
                ' the stored value, so a value made only of spaces is skipped rather than stored
                ' as "".
                If Not String.IsNullOrEmpty(strFCity.Trim()) Then formData.Issuer_City_town_ = strFCity.Trim()

                If Not String.IsNullOrEmpty(strFState.Trim()) Then formData.Issuer_State_province_ = strFState.Trim()

                If Not String.IsNullOrEmpty(strFCountryCode.Trim()) Then formData.Issuer_Country_code_ = strFCountryCode.Trim()

                If Not String.IsNullOrEmpty(strFPostal.Trim()) Then formData.Issuer_Zipcode_ = strFPostal.Trim()

                ' The check uses the trimmed text, but the stored value is the untrimmed column
                ' text.
                If Not String.IsNullOrEmpty(strOrigCoverage.Trim()) Then formData.Origin_health_cover_ = strOrigCoverage

                ' Slot 1 is filled from the L23 columns. As in every slot, a value is set only
                ' when its trimmed text is not blank, and the untrimmed original is what gets
                ' stored.
                If Not String.IsNullOrEmpty(strCovered23FirstName.Trim()) Then formData.Covered_FirstName1_ = strCovered23FirstName

                If Not String.IsNullOrEmpty(strCovered23MI.Trim()) Then formData.Covered_MiddleInitial1_ = strCovered23MI

                If Not String.IsNullOrEmpty(strCovered23LastName.Trim()) Then formData.Covered_LastName1_ = strCovered23LastName

                If Not String.IsNullOrEmpty(strCovered23SSN.Trim()) Then formData.Covered_SSN_TIN1_ = strCovered23SSN

                If Not String.IsNullOrEmpty(strCovered23Dob.Trim()) Then formData.Covered_DOB1_ = strCovered23Dob

                ' The twelve month flags and the all-year flag are assigned for every slot even
                ' when no person is listed. Each gets the cell's text, such as "True" or "False"
                ' for a Boolean column, and "" for a DBNull.
                formData.Covered_all_12_months1_ = _dataset1.Tables(0).Rows(i)("Is23AllMonths").ToString()
                formData.Jan1_ = _dataset1.Tables(0).Rows(i)("Is23Jan").ToString()
                formData.Feb1_ = _dataset1.Tables(0).Rows(i)("Is23Feb").ToString()
                formData.Mar1_ = _dataset1.Tables(0).Rows(i)("Is23Mar").ToString()
                formData.Apr1_ = _dataset1.Tables(0).Rows(i)("Is23April").ToString()
                formData.May1_ = _dataset1.Tables(0).Rows(i)("Is23May").ToString()
                formData.Jun1_ = _dataset1.Tables(0).Rows(i)("Is23June").ToString()
                formData.Jul1_ = _dataset1.Tables(0).Rows(i)("Is23July").ToString()
                formData.Aug1_ = _dataset1.Tables(0).Rows(i)("Is23Aug").ToString()
                formData.Sep1_ = _dataset1.Tables(0).Rows(i)("Is23Sep").ToString()
                formData.Oct1_ = _dataset1.Tables(0).Rows(i)("Is23Oct").ToString()
                formData.Nov1_ = _dataset1.Tables(0).Rows(i)("Is23Nov").ToString()
                formData.Dec1_ = _dataset1.Tables(0).Rows(i)("Is23Dec").ToString()

                ' Slot 2 is filled from the L24 columns and their Is24 month flags, following the
                ' same rules as slot 1.
                If Not String.IsNullOrEmpty(strCovered24FirstName.Trim()) Then formData.Covered_FirstName2_ = strCovered24FirstName

                If Not String.IsNullOrEmpty(strCovered24MI.Trim()) Then formData.Covered_MiddleInitial2_ = strCovered24MI

                If Not String.IsNullOrEmpty(strCovered24LastName.Trim()) Then formData.Covered_LastName2_ = strCovered24LastName

                If Not String.IsNullOrEmpty(strCovered24SSN.Trim()) Then formData.Covered_SSN_TIN2_ = strCovered24SSN

                If Not String.IsNullOrEmpty(strCovered24Dob.Trim()) Then formData.Covered_DOB2_ = strCovered24Dob

                formData.Covered_all_12_months2_ = _dataset1.Tables(0).Rows(i)("Is24AllMonths").ToString()
                formData.Jan2_ = _dataset1.Tables(0).Rows(i)("Is24Jan").ToString()
                formData.Feb2_ = _dataset1.Tables(0).Rows(i)("Is24Feb").ToString()
                formData.Mar2_ = _dataset1.Tables(0).Rows(i)("Is24Mar").ToString()
                formData.Apr2_ = _dataset1.Tables(0).Rows(i)("Is24April").ToString()
                formData.May2_ = _dataset1.Tables(0).Rows(i)("Is24May").ToString()
                formData.Jun2_ = _dataset1.Tables(0).Rows(i)("Is24June").ToString()
                formData.Jul2_ = _dataset1.Tables(0).Rows(i)("Is24July").ToString()
                formData.Aug2_ = _dataset1.Tables(0).Rows(i)("Is24Aug").ToString()
                formData.Sep2_ = _dataset1.Tables(0).Rows(i)("Is24Sep").ToString()
                formData.Oct2_ = _dataset1.Tables(0).Rows(i)("Is24Oct").ToString()
                formData.Nov2_ = _dataset1.Tables(0).Rows(i)("Is24Nov").ToString()
                formData.Dec2_ = _dataset1.Tables(0).Rows(i)("Is24Dec").ToString()

                ' Slot 3 is filled from the L25 columns and their Is25 month flags.
                If Not String.IsNullOrEmpty(strCovered25FirstName.Trim()) Then formData.Covered_FirstName3_ = strCovered25FirstName

                If Not String.IsNullOrEmpty(strCovered25MI.Trim()) Then formData.Covered_MiddleInitial3_ = strCovered25MI

                If Not String.IsNullOrEmpty(strCovered25LastName.Trim()) Then formData.Covered_LastName3_ = strCovered25LastName

                If Not String.IsNullOrEmpty(strCovered25SSN.Trim()) Then formData.Covered_SSN_TIN3_ = strCovered25SSN

                If Not String.IsNullOrEmpty(strCovered25Dob.Trim()) Then formData.Covered_DOB3_ = strCovered25Dob

                formData.Covered_all_12_months3_ = _dataset1.Tables(0).Rows(i)("Is25AllMonths").ToString()
                formData.Jan3_ = _dataset1.Tables(0).Rows(i)("Is25Jan").ToString()
                formData.Feb3_ = _dataset1.Tables(0).Rows(i)("Is25Feb").ToString()
                formData.Mar3_ = _dataset1.Tables(0).Rows(i)("Is25Mar").ToString()
                formData.Apr3_ = _dataset1.Tables(0).Rows(i)("Is25April").ToString()
                formData.May3_ = _dataset1.Tables(0).Rows(i)("Is25May").ToString()
                formData.Jun3_ = _dataset1.Tables(0).Rows(i)("Is25June").ToString()
                formData.Jul3_ = _dataset1.Tables(0).Rows(i)("Is25July").ToString()
                formData.Aug3_ = _dataset1.Tables(0).Rows(i)("Is25Aug").ToString()
                formData.Sep3_ = _dataset1.Tables(0).Rows(i)("Is25Sep").ToString()
                formData.Oct3_ = _dataset1.Tables(0).Rows(i)("Is25Oct").ToString()
                formData.Nov3_ = _dataset1.Tables(0).Rows(i)("Is25Nov").ToString()
                formData.Dec3_ = _dataset1.Tables(0).Rows(i)("Is25Dec").ToString()

                ' Slot 4 is filled from the L26 columns and their Is26 month flags.
                If Not String.IsNullOrEmpty(strCovered26FirstName.Trim()) Then formData.Covered_FirstName4_ = strCovered26FirstName

                If Not String.IsNullOrEmpty(strCovered26MI.Trim()) Then formData.Covered_MiddleInitial4_ = strCovered26MI

                If Not String.IsNullOrEmpty(strCovered26LastName.Trim()) Then formData.Covered_LastName4_ = strCovered26LastName

                If Not String.IsNullOrEmpty(strCovered26SSN.Trim()) Then formData.Covered_SSN_TIN4_ = strCovered26SSN

                If Not String.IsNullOrEmpty(strCovered26Dob.Trim()) Then formData.Covered_DOB4_ = strCovered26Dob

                formData.Covered_all_12_months4_ = _dataset1.Tables(0).Rows(i)("Is26AllMonths").ToString()
                formData.Jan4_ = _dataset1.Tables(0).Rows(i)("Is26Jan").ToString()
                formData.Feb4_ = _dataset1.Tables(0).Rows(i)("Is26Feb").ToString()
                formData.Mar4_ = _dataset1.Tables(0).Rows(i)("Is26Mar").ToString()
                formData.Apr4_ = _dataset1.Tables(0).Rows(i)("Is26April").ToString()
                formData.May4_ = _dataset1.Tables(0).Rows(i)("Is26May").ToString()
                formData.Jun4_ = _dataset1.Tables(0).Rows(i)("Is26June").ToString()
                formData.Jul4_ = _dataset1.Tables(0).Rows(i)("Is26July").ToString()
                formData.Aug4_ = _dataset1.Tables(0).Rows(i)("Is26Aug").ToString()
                formData.Sep4_ = _dataset1.Tables(0).Rows(i)("Is26Sep").ToString()
                formData.Oct4_ = _dataset1.Tables(0).Rows(i)("Is26Oct").ToString()
                formData.Nov4_ = _dataset1.Tables(0).Rows(i)("Is26Nov").ToString()
                formData.Dec4_ = _dataset1.Tables(0).Rows(i)("Is26Dec").ToString()

                ' Slot 5 is filled from the L27 columns and their Is27 month flags.
                If Not String.IsNullOrEmpty(strCovered27FirstName.Trim()) Then formData.Covered_FirstName5_ = strCovered27FirstName

                If Not String.IsNullOrEmpty(strCovered27MI.Trim()) Then formData.Covered_MiddleInitial5_ = strCovered27MI

                If Not String.IsNullOrEmpty(strCovered27LastName.Trim()) Then formData.Covered_LastName5_ = strCovered27LastName

                If Not String.IsNullOrEmpty(strCovered27SSN.Trim()) Then formData.Covered_SSN_TIN5_ = strCovered27SSN

                If Not String.IsNullOrEmpty(strCovered27Dob.Trim()) Then formData.Covered_DOB5_ = strCovered27Dob

                formData.Covered_all_12_months5_ = _dataset1.Tables(0).Rows(i)("Is27AllMonths").ToString()
                formData.Jan5_ = _dataset1.Tables(0).Rows(i)("Is27Jan").ToString()
                formData.Feb5_ = _dataset1.Tables(0).Rows(i)("Is27Feb").ToString()
                formData.Mar5_ = _dataset1.Tables(0).Rows(i)("Is27Mar").ToString()
                formData.Apr5_ = _dataset1.Tables(0).Rows(i)("Is27April").ToString()
                formData.May5_ = _dataset1.Tables(0).Rows(i)("Is27May").ToString()
                formData.Jun5_ = _dataset1.Tables(0).Rows(i)("Is27June").ToString()
                formData.Jul5_ = _dataset1.Tables(0).Rows(i)("Is27July").ToString()
                formData.Aug5_ = _dataset1.Tables(0).Rows(i)("Is27Aug").ToString()
                formData.Sep5_ = _dataset1.Tables(0).Rows(i)("Is27Sep").ToString()
                formData.Oct5_ = _dataset1.Tables(0).Rows(i)("Is27Oct").ToString()
                formData.Nov5_ = _dataset1.Tables(0).Rows(i)("Is27Nov").ToString()
                formData.Dec5_ = _dataset1.Tables(0).Rows(i)("Is27Dec").ToString()

                ' Slot 6 is filled from the L28 columns and their Is28 month flags; this is the
                ' last slot whose names were read earlier in the loop.
                If Not String.IsNullOrEmpty(strCovered28FirstName.Trim()) Then formData.Covered_FirstName6_ = strCovered28FirstName

                If Not String.IsNullOrEmpty(strCovered28MI.Trim()) Then formData.Covered_MiddleInitial6_ = strCovered28MI

                If Not String.IsNullOrEmpty(strCovered28LastName.Trim()) Then formData.Covered_LastName6_ = strCovered28LastName

                If Not String.IsNullOrEmpty(strCovered28SSN.Trim()) Then formData.Covered_SSN_TIN6_ = strCovered28SSN

                If Not String.IsNullOrEmpty(strCovered28Dob.Trim()) Then formData.Covered_DOB6_ = strCovered28Dob

                formData.Covered_all_12_months6_ = _dataset1.Tables(0).Rows(i)("Is28AllMonths").ToString()
                formData.Jan6_ = _dataset1.Tables(0).Rows(i)("Is28Jan").ToString()
                formData.Feb6_ = _dataset1.Tables(0).Rows(i)("Is28Feb").ToString()
                formData.Mar6_ = _dataset1.Tables(0).Rows(i)("Is28Mar").ToString()
                formData.Apr6_ = _dataset1.Tables(0).Rows(i)("Is28April").ToString()
                formData.May6_ = _dataset1.Tables(0).Rows(i)("Is28May").ToString()
                formData.Jun6_ = _dataset1.Tables(0).Rows(i)("Is28June").ToString()
                formData.Jul6_ = _dataset1.Tables(0).Rows(i)("Is28July").ToString()
                formData.Aug6_ = _dataset1.Tables(0).Rows(i)("Is28Aug").ToString()
                formData.Sep6_ = _dataset1.Tables(0).Rows(i)("Is28Sep").ToString()
                formData.Oct6_ = _dataset1.Tables(0).Rows(i)("Is28Oct").ToString()
                formData.Nov6_ = _dataset1.Tables(0).Rows(i)("Is28Nov").ToString()
                formData.Dec6_ = _dataset1.Tables(0).Rows(i)("Is28Dec").ToString()

                ' The L29 to L40 columns are all read before any of slots 7 to 18 are set. A
                ' missing column among them throws here, and the half-built object is dropped
                ' along with the whole list.
                strCovered29FirstName = _dataset1.Tables(0).Rows(i)("L29_FirstName").ToString()
                strCovered29MI = _dataset1.Tables(0).Rows(i)("L29_MI").ToString()
                strCovered29LastName = _dataset1.Tables(0).Rows(i)("L29_LastName").ToString()
                strCovered29SSN = _dataset1.Tables(0).Rows(i)("L29_TIN").ToString()
                strCovered29Dob = _dataset1.Tables(0).Rows(i)("L29_Dob").ToString()

                strCovered30FirstName = _dataset1.Tables(0).Rows(i)("L30_FirstName").ToString()
                strCovered30MI = _dataset1.Tables(0).Rows(i)("L30_MI").ToString()
                strCovered30LastName = _dataset1.Tables(0).Rows(i)("L30_LastName").ToString()
                strCovered30SSN = _dataset1.Tables(0).Rows(i)("L30_TIN").ToString()
                strCovered30Dob = _dataset1.Tables(0).Rows(i)("L30_Dob").ToString()

                strCovered31FirstName = _dataset1.Tables(0).Rows(i)("L31_FirstName").ToString()
                strCovered31MI = _dataset1.Tables(0).Rows(i)("L31_MI").ToString()
                strCovered31LastName = _dataset1.Tables(0).Rows(i)("L31_LastName").ToString()
                strCovered31SSN = _dataset1.Tables(0).Rows(i)("L31_TIN").ToString()
                strCovered31Dob = _dataset1.Tables(0).Rows(i)("L31_Dob").ToString()

                strCovered32FirstName = _dataset1.Tables(0).Rows(i)("L32_FirstName").ToString()
                strCovered32MI = _dataset1.Tables(0).Rows(i)("L32_MI").ToString()
                strCovered32LastName = _dataset1.Tables(0).Rows(i)("L32_LastName").ToString()
                strCovered32SSN = _dataset1.Tables(0).Rows(i)("L32_TIN").ToString()
                strCovered32Dob = _dataset1.Tables(0).Rows(i)("L32_Dob").ToString()

                strCovered33FirstName = _dataset1.Tables(0).Rows(i)("L33_FirstName").ToString()
                strCovered33MI = _dataset1.Tables(0).Rows(i)("L33_MI").ToString()
                strCovered33LastName = _dataset1.Tables(0).Rows(i)("L33_LastName").ToString()
                strCovered33SSN = _dataset1.Tables(0).Rows(i)("L33_TIN").ToString()
                strCovered33Dob = _dataset1.Tables(0).Rows(i)("L33_Dob").ToString()

                strCovered34FirstName = _dataset1.Tables(0).Rows(i)("L34_FirstName").ToString()
                strCovered34MI = _dataset1.Tables(0).Rows(i)("L34_MI").ToString()
                strCovered34LastName = _dataset1.Tables(0).Rows(i)("L34_LastName").ToString()
                strCovered34SSN = _dataset1.Tables(0).Rows(i)("L34_TIN").ToString()
                strCovered34Dob = _dataset1.Tables(0).Rows(i)("L34_Dob").ToString()

                strCovered35FirstName = _dataset1.Tables(0).Rows(i)("L35_FirstName").ToString()
                strCovered35MI = _dataset1.Tables(0).Rows(i)("L35_MI").ToString()
                strCovered35LastName = _dataset1.Tables(0).Rows(i)("L35_LastName").ToString()
                strCovered35SSN = _dataset1.Tables(0).Rows(i)("L35_TIN").ToString()
                strCovered35Dob = _dataset1.Tables(0).Rows(i)("L35_Dob").ToString()

                strCovered36FirstName = _dataset1.Tables(0).Rows(i)("L36_FirstName").ToString()
                strCovered36MI = _dataset1.Tables(0).Rows(i)("L36_MI").ToString()
                strCovered36LastName = _dataset1.Tables(0).Rows(i)("L36_LastName").ToString()
                strCovered36SSN = _dataset1.Tables(0).Rows(i)("L36_TIN").ToString()
                strCovered36Dob = _dataset1.Tables(0).Rows(i)("L36_Dob").ToString()

                strCovered37FirstName = _dataset1.Tables(0).Rows(i)("L37_FirstName").ToString()
                strCovered37MI = _dataset1.Tables(0).Rows(i)("L37_MI").ToString()
                strCovered37LastName = _dataset1.Tables(0).Rows(i)("L37_LastName").ToString()
                strCovered37SSN = _dataset1.Tables(0).Rows(i)("L37_TIN").ToString()
                strCovered37Dob = _dataset1.Tables(0).Rows(i)("L37_Dob").ToString()

                strCovered38FirstName = _dataset1.Tables(0).Rows(i)("L38_FirstName").ToString()
                strCovered38MI = _dataset1.Tables(0).Rows(i)("L38_MI").ToString()
                strCovered38LastName = _dataset1.Tables(0).Rows(i)("L38_LastName").ToString()
                strCovered38SSN = _dataset1.Tables(0).Rows(i)("L38_TIN").ToString()
                strCovered38Dob = _dataset1.Tables(0).Rows(i)("L38_Dob").ToString()

                strCovered39FirstName = _dataset1.Tables(0).Rows(i)("L39_FirstName").ToString()
                strCovered39MI = _dataset1.Tables(0).Rows(i)("L39_MI").ToString()
                strCovered39LastName = _dataset1.Tables(0).Rows(i)("L39_LastName").ToString()
                strCovered39SSN = _dataset1.Tables(0).Rows(i)("L39_TIN").ToString()
                strCovered39Dob = _dataset1.Tables(0).Rows(i)("L39_Dob").ToString()

                strCovered40FirstName = _dataset1.Tables(0).Rows(i)("L40_FirstName").ToString()
                strCovered40MI = _dataset1.Tables(0).Rows(i)("L40_MI").ToString()
                strCovered40LastName = _dataset1.Tables(0).Rows(i)("L40_LastName").ToString()
                strCovered40SSN = _dataset1.Tables(0).Rows(i)("L40_TIN").ToString()
                strCovered40Dob = _dataset1.Tables(0).Rows(i)("L40_Dob").ToString()

                ' Slot 7 is filled from the L29 columns and their Is29 month flags.
                If Not String.IsNullOrEmpty(strCovered29FirstName.Trim()) Then formData.Covered_FirstName7_ = strCovered29FirstName

                If Not String.IsNullOrEmpty(strCovered29MI.Trim()) Then formData.Covered_MiddleInitial7_ = strCovered29MI

                If Not String.IsNullOrEmpty(strCovered29LastName.Trim()) Then formData.Covered_LastName7_ = strCovered29LastName

                If Not String.IsNullOrEmpty(strCovered29SSN.Trim()) Then formData.Covered_SSN_TIN7_ = strCovered29SSN

                If Not String.IsNullOrEmpty(strCovered29Dob.Trim()) Then formData.Covered_DOB7_ = strCovered29Dob

                formData.Covered_all_12_months7_ = _dataset1.Tables(0).Rows(i)("Is29AllMonths").ToString()
                formData.Jan7_ = _dataset1.Tables(0).Rows(i)("Is29Jan").ToString()
                formData.Feb7_ = _dataset1.Tables(0).Rows(i)("Is29Feb").ToString()
                formData.Mar7_ = _dataset1.Tables(0).Rows(i)("Is29Mar").ToString()
                formData.Apr7_ = _dataset1.Tables(0).Rows(i)("Is29April").ToString()
                formData.May7_ = _dataset1.Tables(0).Rows(i)("Is29May").ToString()
                formData.Jun7_ = _dataset1.Tables(0).Rows(i)("Is29June").ToString()
                formData.Jul7_ = _dataset1.Tables(0).Rows(i)("Is29July").ToString()
                formData.Aug7_ = _dataset1.Tables(0).Rows(i)("Is29Aug").ToString()
                formData.Sep7_ = _dataset1.Tables(0).Rows(i)("Is29Sep").ToString()
                formData.Oct7_ = _dataset1.Tables(0).Rows(i)("Is29Oct").ToString()
                formData.Nov7_ = _dataset1.Tables(0).Rows(i)("Is29Nov").ToString()
                formData.Dec7_ = _dataset1.Tables(0).Rows(i)("Is29Dec").ToString()

                ' Slot 8 is filled from the L30 columns and their Is30 month flags.
                If Not String.IsNullOrEmpty(strCovered30FirstName.Trim()) Then formData.Covered_FirstName8_ = strCovered30FirstName

                If Not String.IsNullOrEmpty(strCovered30MI.Trim()) Then formData.Covered_MiddleInitial8_ = strCovered30MI

                If Not String.IsNullOrEmpty(strCovered30LastName.Trim()) Then formData.Covered_LastName8_ = strCovered30LastName

                If Not String.IsNullOrEmpty(strCovered30SSN.Trim()) Then formData.Covered_SSN_TIN8_ = strCovered30SSN

                If Not String.IsNullOrEmpty(strCovered30Dob.Trim()) Then formData.Covered_DOB8_ = strCovered30Dob

                formData.Covered_all_12_months8_ = _dataset1.Tables(0).Rows(i)("Is30AllMonths").ToString()
                formData.Jan8_ = _dataset1.Tables(0).Rows(i)("Is30Jan").ToString()
                formData.Feb8_ = _dataset1.Tables(0).Rows(i)("Is30Feb").ToString()
                formData.Mar8_ = _dataset1.Tables(0).Rows(i)("Is30Mar").ToString()
                formData.Apr8_ = _dataset1.Tables(0).Rows(i)("Is30April").ToString()
                formData.May8_ = _dataset1.Tables(0).Rows(i)("Is30May").ToString()
                formData.Jun8_ = _dataset1.Tables(0).Rows(i)("Is30June").ToString()
                formData.Jul8_ = _dataset1.Tables(0).Rows(i)("Is30July").ToString()
                formData.Aug8_ = _dataset1.Tables(0).Rows(i)("Is30Aug").ToString()
                formData.Sep8_ = _dataset1.Tables(0).Rows(i)("Is30Sep").ToString()
                formData.Oct8_ = _dataset1.Tables(0).Rows(i)("Is30Oct").ToString()
                formData.Nov8_ = _dataset1.Tables(0).Rows(i)("Is30Nov").ToString()
                formData.Dec8_ = _dataset1.Tables(0).Rows(i)("Is30Dec").ToString()

                ' Slot 9 is filled from the L31 columns and their Is31 month flags.
                If Not String.IsNullOrEmpty(strCovered31FirstName.Trim()) Then formData.Covered_FirstName9_ = strCovered31FirstName

                If Not String.IsNullOrEmpty(strCovered31MI.Trim()) Then formData.Covered_MiddleInitial9_ = strCovered31MI

                If Not String.IsNullOrEmpty(strCovered31LastName.Trim()) Then formData.Covered_LastName9_ = strCovered31LastName

                If Not String.IsNullOrEmpty(strCovered31SSN.Trim()) Then formData.Covered_SSN_TIN9_ = strCovered31SSN

                If Not String.IsNullOrEmpty(strCovered31Dob.Trim()) Then formData.Covered_DOB9_ = strCovered31Dob

                formData.Covered_all_12_months9_ = _dataset1.Tables(0).Rows(i)("Is31AllMonths").ToString()
                formData.Jan9_ = _dataset1.Tables(0).Rows(i)("Is31Jan").ToString()
                formData.Feb9_ = _dataset1.Tables(0).Rows(i)("Is31Feb").ToString()
                formData.Mar9_ = _dataset1.Tables(0).Rows(i)("Is31Mar").ToString()
                formData.Apr9_ = _dataset1.Tables(0).Rows(i)("Is31April").ToString()
                formData.May9_ = _dataset1.Tables(0).Rows(i)("Is31May").ToString()
                formData.Jun9_ = _dataset1.Tables(0).Rows(i)("Is31June").ToString()
                formData.Jul9_ = _dataset1.Tables(0).Rows(i)("Is31July").ToString()
                formData.Aug9_ = _dataset1.Tables(0).Rows(i)("Is31Aug").ToString()
                formData.Sep9_ = _dataset1.Tables(0).Rows(i)("Is31Sep").ToString()
                formData.Oct9_ = _dataset1.Tables(0).Rows(i)("Is31Oct").ToString()
                formData.Nov9_ = _dataset1.Tables(0).Rows(i)("Is31Nov").ToString()
                formData.Dec9_ = _dataset1.Tables(0).Rows(i)("Is31Dec").ToString()

                ' Slot 10 is filled from the L32 columns and their Is32 month flags.
                If Not String.IsNullOrEmpty(strCovered32FirstName.Trim()) Then formData.Covered_FirstName10_ = strCovered32FirstName

                If Not String.IsNullOrEmpty(strCovered32MI.Trim()) Then formData.Covered_MiddleInitial10_ = strCovered32MI

                If Not String.IsNullOrEmpty(strCovered32LastName.Trim()) Then formData.Covered_LastName10_ = strCovered32LastName

                If Not String.IsNullOrEmpty(strCovered32SSN.Trim()) Then formData.Covered_SSN_TIN10_ = strCovered32SSN

                If Not String.IsNullOrEmpty(strCovered32Dob.Trim()) Then formData.Covered_DOB10_ = strCovered32Dob

                formData.Covered_all_12_months10_ = _dataset1.Tables(0).Rows(i)("Is32AllMonths").ToString()
                formData.Jan10_ = _dataset1.Tables(0).Rows(i)("Is32Jan").ToString()
                formData.Feb10_ = _dataset1.Tables(0).Rows(i)("Is32Feb").ToString()
                formData.Mar10_ = _dataset1.Tables(0).Rows(i)("Is32Mar").ToString()
                formData.Apr10_ = _dataset1.Tables(0).Rows(i)("Is32April").ToString()
                formData.May10_ = _dataset1.Tables(0).Rows(i)("Is32May").ToString()
                formData.Jun10_ = _dataset1.Tables(0).Rows(i)("Is32June").ToString()
                formData.Jul10_ = _dataset1.Tables(0).Rows(i)("Is32July").ToString()
                formData.Aug10_ = _dataset1.Tables(0).Rows(i)("Is32Aug").ToString()
                formData.Sep10_ = _dataset1.Tables(0).Rows(i)("Is32Sep").ToString()
                formData.Oct10_ = _dataset1.Tables(0).Rows(i)("Is32Oct").ToString()
                formData.Nov10_ = _dataset1.Tables(0).Rows(i)("Is32Nov").ToString()
                formData.Dec10_ = _dataset1.Tables(0).Rows(i)("Is32Dec").ToString()

                ' Slot 11 is filled from the L33 columns and their Is33 month flags.
                If Not String.IsNullOrEmpty(strCovered33FirstName.Trim()) Then formData.Covered_FirstName11_ = strCovered33FirstName

                If Not String.IsNullOrEmpty(strCovered33MI.Trim()) Then formData.Covered_MiddleInitial11_ = strCovered33MI

                If Not String.IsNullOrEmpty(strCovered33LastName.Trim()) Then formData.Covered_LastName11_ = strCovered33LastName

                If Not String.IsNullOrEmpty(strCovered33SSN.Trim()) Then formData.Covered_SSN_TIN11_ = strCovered33SSN

                If Not String.IsNullOrEmpty(strCovered33Dob.Trim()) Then formData.Covered_DOB11_ = strCovered33Dob

                formData.Covered_all_12_months11_ = _dataset1.Tables(0).Rows(i)("Is33AllMonths").ToString()
                formData.Jan11_ = _dataset1.Tables(0).Rows(i)("Is33Jan").ToString()
                formData.Feb11_ = _dataset1.Tables(0).Rows(i)("Is33Feb").ToString()
                formData.Mar11_ = _dataset1.Tables(0).Rows(i)("Is33Mar").ToString()
                formData.Apr11_ = _dataset1.Tables(0).Rows(i)("Is33April").ToString()
                formData.May11_ = _dataset1.Tables(0).Rows(i)("Is33May").ToString()
                formData.Jun11_ = _dataset1.Tables(0).Rows(i)("Is33June").ToString()
                formData.Jul11_ = _dataset1.Tables(0).Rows(i)("Is33July").ToString()
                formData.Aug11_ = _dataset1.Tables(0).Rows(i)("Is33Aug").ToString()
                formData.Sep11_ = _dataset1.Tables(0).Rows(i)("Is33Sep").ToString()
                formData.Oct11_ = _dataset1.Tables(0).Rows(i)("Is33Oct").ToString()
                formData.Nov11_ = _dataset1.Tables(0).Rows(i)("Is33Nov").ToString()
                formData.Dec11_ = _dataset1.Tables(0).Rows(i)("Is33Dec").ToString()

                ' Slot 12 is filled from the L34 columns and their Is34 month flags.
                If Not String.IsNullOrEmpty(strCovered34FirstName.Trim()) Then formData.Covered_FirstName12_ = strCovered34FirstName
                If Not String.IsNullOrEmpty(strCovered34MI.Trim()) Then formData.Covered_MiddleInitial12_ = strCovered34MI
                If Not String.IsNullOrEmpty(strCovered34LastName.Trim()) Then formData.Covered_LastName12_ = strCovered34LastName
                If Not String.IsNullOrEmpty(strCovered34SSN.Trim()) Then formData.Covered_SSN_TIN12_ = strCovered34SSN
                If Not String.IsNullOrEmpty(strCovered34Dob.Trim()) Then formData.Covered_DOB12_ = strCovered34Dob

                formData.Covered_all_12_months12_ = _dataset1.Tables(0).Rows(i)("Is34AllMonths").ToString()
                formData.Jan12_ = _dataset1.Tables(0).Rows(i)("Is34Jan").ToString()
                formData.Feb12_ = _dataset1.Tables(0).Rows(i)("Is34Feb").ToString()
                formData.Mar12_ = _dataset1.Tables(0).Rows(i)("Is34Mar").ToString()
                formData.Apr12_ = _dataset1.Tables(0).Rows(i)("Is34April").ToString()
                formData.May12_ = _dataset1.Tables(0).Rows(i)("Is34May").ToString()
                formData.Jun12_ = _dataset1.Tables(0).Rows(i)("Is34June").ToString()
                formData.Jul12_ = _dataset1.Tables(0).Rows(i)("Is34July").ToString()
                formData.Aug12_ = _dataset1.Tables(0).Rows(i)("Is34Aug").ToString()
                formData.Sep12_ = _dataset1.Tables(0).Rows(i)("Is34Sep").ToString()
                formData.Oct12_ = _dataset1.Tables(0).Rows(i)("Is34Oct").ToString()
                formData.Nov12_ = _dataset1.Tables(0).Rows(i)("Is34Nov").ToString()
                formData.Dec12_ = _dataset1.Tables(0).Rows(i)("Is34Dec").ToString()

                ' Slot 13 is filled from the L35 columns and their Is35 month flags.
                If Not String.IsNullOrEmpty(strCovered35FirstName.Trim()) Then formData.Covered_FirstName13_ = strCovered35FirstName
                If Not String.IsNullOrEmpty(strCovered35MI.Trim()) Then formData.Covered_MiddleInitial13_ = strCovered35MI
                If Not String.IsNullOrEmpty(strCovered35LastName.Trim()) Then formData.Covered_LastName13_ = strCovered35LastName
                If Not String.IsNullOrEmpty(strCovered35SSN.Trim()) Then formData.Covered_SSN_TIN13_ = strCovered35SSN
                If Not String.IsNullOrEmpty(strCovered35Dob.Trim()) Then formData.Covered_DOB13_ = strCovered35Dob
                formData.Covered_all_12_months13_ = _dataset1.Tables(0).Rows(i)("Is35AllMonths").ToString()
                formData.Jan13_ = _dataset1.Tables(0).Rows(i)("Is35Jan").ToString()
                formData.Feb13_ = _dataset1.Tables(0).Rows(i)("Is35Feb").ToString()
                formData.Mar13_ = _dataset1.Tables(0).Rows(i)("Is35Mar").ToString()
                formData.Apr13_ = _dataset1.Tables(0).Rows(i)("Is35April").ToString()
                formData.May13_ = _dataset1.Tables(0).Rows(i)("Is35May").ToString()
                formData.Jun13_ = _dataset1.Tables(0).Rows(i)("Is35June").ToString()
                formData.Jul13_ = _dataset1.Tables(0).Rows(i)("Is35July").ToString()
                formData.Aug13_ = _dataset1.Tables(0).Rows(i)("Is35Aug").ToString()
                formData.Sep13_ = _dataset1.Tables(0).Rows(i)("Is35Sep").ToString()
                formData.Oct13_ = _dataset1.Tables(0).Rows(i)("Is35Oct").ToString()
                formData.Nov13_ = _dataset1.Tables(0).Rows(i)("Is35Nov").ToString()
                formData.Dec13_ = _dataset1.Tables(0).Rows(i)("Is35Dec").ToString()
                ' Slot 14 is filled from the L36 columns and their Is36 month flags.
                If Not String.IsNullOrEmpty(strCovered36FirstName.Trim()) Then formData.Covered_FirstName14_ = strCovered36FirstName
                If Not String.IsNullOrEmpty(strCovered36MI.Trim()) Then formData.Covered_MiddleInitial14_ = strCovered36MI
                If Not String.IsNullOrEmpty(strCovered36LastName.Trim()) Then formData.Covered_LastName14_ = strCovered36LastName
                If Not String.IsNullOrEmpty(strCovered36SSN.Trim()) Then formData.Covered_SSN_TIN14_ = strCovered36SSN
                If Not String.IsNullOrEmpty(strCovered36Dob.Trim()) Then formData.Covered_DOB14_ = strCovered36Dob

                formData.Covered_all_12_months14_ = _dataset1.Tables(0).Rows(i)("Is36AllMonths").ToString()
                formData.Jan14_ = _dataset1.Tables(0).Rows(i)("Is36Jan").ToString()
                formData.Feb14_ = _dataset1.Tables(0).Rows(i)("Is36Feb").ToString()
                formData.Mar14_ = _dataset1.Tables(0).Rows(i)("Is36Mar").ToString()
                formData.Apr14_ = _dataset1.Tables(0).Rows(i)("Is36April").ToString()
                formData.May14_ = _dataset1.Tables(0).Rows(i)("Is36May").ToString()
                formData.Jun14_ = _dataset1.Tables(0).Rows(i)("Is36June").ToString()
                formData.Jul14_ = _dataset1.Tables(0).Rows(i)("Is36July").ToString()
                formData.Aug14_ = _dataset1.Tables(0).Rows(i)("Is36Aug").ToString()
                formData.Sep14_ = _dataset1.Tables(0).Rows(i)("Is36Sep").ToString()
                formData.Oct14_ = _dataset1.Tables(0).Rows(i)("Is36Oct").ToString()
                formData.Nov14_ = _dataset1.Tables(0).Rows(i)("Is36Nov").ToString()
                formData.Dec14_ = _dataset1.Tables(0).Rows(i)("Is36Dec").ToString()
                ' Slot 15 is filled from the L37 columns and their Is37 month flags.
                If Not String.IsNullOrEmpty(strCovered37FirstName.Trim()) Then formData.Covered_FirstName15_ = strCovered37FirstName
                If Not String.IsNullOrEmpty(strCovered37MI.Trim()) Then formData.Covered_MiddleInitial15_ = strCovered37MI
                If Not String.IsNullOrEmpty(strCovered37LastName.Trim()) Then formData.Covered_LastName15_ = strCovered37LastName
                If Not String.IsNullOrEmpty(strCovered37SSN.Trim()) Then formData.Covered_SSN_TIN15_ = strCovered37SSN
                If Not String.IsNullOrEmpty(strCovered37Dob.Trim()) Then formData.Covered_DOB15_ = strCovered37Dob

                formData.Covered_all_12_months15_ = _dataset1.Tables(0).Rows(i)("Is37AllMonths").ToString()
                formData.Jan15_ = _dataset1.Tables(0).Rows(i)("Is37Jan").ToString()
                formData.Feb15_ = _dataset1.Tables(0).Rows(i)("Is37Feb").ToString()
                formData.Mar15_ = _dataset1.Tables(0).Rows(i)("Is37Mar").ToString()
                formData.Apr15_ = _dataset1.Tables(0).Rows(i)("Is37April").ToString()
                formData.May15_ = _dataset1.Tables(0).Rows(i)("Is37May").ToString()
                formData.Jun15_ = _dataset1.Tables(0).Rows(i)("Is37June").ToString()
                formData.Jul15_ = _dataset1.Tables(0).Rows(i)("Is37July").ToString()
                formData.Aug15_ = _dataset1.Tables(0).Rows(i)("Is37Aug").ToString()
                formData.Sep15_ = _dataset1.Tables(0).Rows(i)("Is37Sep").ToString()
                formData.Oct15_ = _dataset1.Tables(0).Rows(i)("Is37Oct").ToString()
                formData.Nov15_ = _dataset1.Tables(0).Rows(i)("Is37Nov").ToString()
                formData.Dec15_ = _dataset1.Tables(0).Rows(i)("Is37Dec").ToString()
                ' Slot 16 is filled from the L38 columns and their Is38 month flags.
                If Not String.IsNullOrEmpty(strCovered38FirstName.Trim()) Then formData.Covered_FirstName16_ = strCovered38FirstName
                If Not String.IsNullOrEmpty(strCovered38MI.Trim()) Then formData.Covered_MiddleInitial16_ = strCovered38MI
                If Not String.IsNullOrEmpty(strCovered38LastName.Trim()) Then formData.Covered_LastName16_ = strCovered38LastName
                If Not String.IsNullOrEmpty(strCovered38SSN.Trim()) Then formData.Covered_SSN_TIN16_ = strCovered38SSN
                If Not String.IsNullOrEmpty(strCovered38Dob.Trim()) Then formData.Covered_DOB16_ = strCovered38Dob

                formData.Covered_all_12_months16_ = _dataset1.Tables(0).Rows(i)("Is38AllMonths").ToString()
                formData.Jan16_ = _dataset1.Tables(0).Rows(i)("Is38Jan").ToString()
                formData.Feb16_ = _dataset1.Tables(0).Rows(i)("Is38Feb").ToString()
                formData.Mar16_ = _dataset1.Tables(0).Rows(i)("Is38Mar").ToString()
                formData.Apr16_ = _dataset1.Tables(0).Rows(i)("Is38April").ToString()
                formData.May16_ = _dataset1.Tables(0).Rows(i)("Is38May").ToString()
                formData.Jun16_ = _dataset1.Tables(0).Rows(i)("Is38June").ToString()
                formData.Jul16_ = _dataset1.Tables(0).Rows(i)("Is38July").ToString()
                formData.Aug16_ = _dataset1.Tables(0).Rows(i)("Is38Aug").ToString()
                formData.Sep16_ = _dataset1.Tables(0).Rows(i)("Is38Sep").ToString()
                formData.Oct16_ = _dataset1.Tables(0).Rows(i)("Is38Oct").ToString()
                formData.Nov16_ = _dataset1.Tables(0).Rows(i)("Is38Nov").ToString()
                formData.Dec16_ = _dataset1.Tables(0).Rows(i)("Is38Dec").ToString()

                ' Slot 17 is filled from the L39 columns and their Is39 month flags.
                If Not String.IsNullOrEmpty(strCovered39FirstName.Trim()) Then formData.Covered_FirstName17_ = strCovered39FirstName
                If Not String.IsNullOrEmpty(strCovered39MI.Trim()) Then formData.Covered_MiddleInitial17_ = strCovered39MI
                If Not String.IsNullOrEmpty(strCovered39LastName.Trim()) Then formData.Covered_LastName17_ = strCovered39LastName

                If Not String.IsNullOrEmpty(strCovered39SSN.Trim()) Then formData.Covered_SSN_TIN17_ = strCovered39SSN
                If Not String.IsNullOrEmpty(strCovered39Dob.Trim()) Then formData.Covered_DOB17_ = strCovered39Dob
                formData.Covered_all_12_months17_ = _dataset1.Tables(0).Rows(i)("Is39AllMonths").ToString()
                formData.Jan17_ = _dataset1.Tables(0).Rows(i)("Is39Jan").ToString()
                formData.Feb17_ = _dataset1.Tables(0).Rows(i)("Is39Feb").ToString()
                formData.Mar17_ = _dataset1.Tables(0).Rows(i)("Is39Mar").ToString()
                formData.Apr17_ = _dataset1.Tables(0).Rows(i)("Is39April").ToString()
                formData.May17_ = _dataset1.Tables(0).Rows(i)("Is39May").ToString()
                formData.Jun17_ = _dataset1.Tables(0).Rows(i)("Is39June").ToString()
                formData.Jul17_ = _dataset1.Tables(0).Rows(i)("Is39July").ToString()
                formData.Aug17_ = _dataset1.Tables(0).Rows(i)("Is39Aug").ToString()
                formData.Sep17_ = _dataset1.Tables(0).Rows(i)("Is39Sep").ToString()
                formData.Oct17_ = _dataset1.Tables(0).Rows(i)("Is39Oct").ToString()
                formData.Nov17_ = _dataset1.Tables(0).Rows(i)("Is39Nov").ToString()
                formData.Dec17_ = _dataset1.Tables(0).Rows(i)("Is39Dec").ToString()
                ' Slot 18, the last one, is filled from the L40 columns and their Is40 month
                ' flags.
                If Not String.IsNullOrEmpty(strCovered40FirstName.Trim()) Then formData.Covered_FirstName18_ = strCovered40FirstName
                If Not String.IsNullOrEmpty(strCovered40MI.Trim()) Then formData.Covered_MiddleInitial18_ = strCovered40MI
                If Not String.IsNullOrEmpty(strCovered40LastName.Trim()) Then formData.Covered_LastName18_ = strCovered40LastName
                If Not String.IsNullOrEmpty(strCovered40SSN.Trim()) Then formData.Covered_SSN_TIN18_ = strCovered40SSN
                If Not String.IsNullOrEmpty(strCovered40Dob.Trim()) Then formData.Covered_DOB18_ = strCovered40Dob
                formData.Covered_all_12_months18_ = _dataset1.Tables(0).Rows(i)("Is40AllMonths").ToString()
                formData.Jan18_ = _dataset1.Tables(0).Rows(i)("Is40Jan").ToString()
                formData.Feb18_ = _dataset1.Tables(0).Rows(i)("Is40Feb").ToString()
                formData.Mar18_ = _dataset1.Tables(0).Rows(i)("Is40Mar").ToString()
                formData.Apr18_ = _dataset1.Tables(0).Rows(i)("Is40April").ToString()
                formData.May18_ = _dataset1.Tables(0).Rows(i)("Is40May").ToString()
                formData.Jun18_ = _dataset1.Tables(0).Rows(i)("Is40June").ToString()
                formData.Jul18_ = _dataset1.Tables(0).Rows(i)("Is40July").ToString()
                formData.Aug18_ = _dataset1.Tables(0).Rows(i)("Is40Aug").ToString()
                formData.Sep18_ = _dataset1.Tables(0).Rows(i)("Is40Sep").ToString()
                formData.Oct18_ = _dataset1.Tables(0).Rows(i)("Is40Oct").ToString()
                formData.Nov18_ = _dataset1.Tables(0).Rows(i)("Is40Nov").ToString()
                formData.Dec18_ = _dataset1.Tables(0).Rows(i)("Is40Dec").ToString()

                ' A row is added only after every assignment above has succeeded, so the list
                ' never holds a half-filled form.
                data.Add(formData)
                MyMsg.FlushMemory()
            Next

            ' On success the list holds exactly numberOfForms objects, in the same order as the
            ' rows of the copied table.
            Return data

        Catch e As Exception
            ' The log gets the title "1095-B" and the same detail fields as Efile1095B's log
            ' entry. Returning Nothing makes Efile1095B map the same rows once more before it
            ' gives up.
            BaseExcelExport.WriteLog("1095-B", e.Message, e.StackTrace, If(e.InnerException IsNot Nothing, e.InnerException.Message, String.Empty))
            Return Nothing
        End Try

    End Function


End Class
