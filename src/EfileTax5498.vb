' Builds SQL text for choosing filers, recipients and 5498 form rows, then turns the rows in the
' shared table Dt into an Excel workbook for e-filing. The query builders only return strings; the
' caller runs them and fills Dt. Prepare5498 decrypts the recipient TIN and federal id columns of
' Dt in place, and GetTaxData later copies those columns onto the form objects exactly as it finds
' them, so Prepare5498 runs first. Efile5498 copies Dt into a private dataset, clears the shared
' tables, and calls GetTaxData to map each row into a form object for the software tax year. It
' then exports the list to a workbook and copies the file into the e-file folder. Failures are
' shown in a message box or logged rather than rethrown, and callers see them as Nothing or an
' empty string.
Imports System.IO
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports LanraNix.Utilities.WriteLogs
Imports DocumentFormat.OpenXml.ExtendedProperties
Imports DocumentFormat.OpenXml.Wordprocessing
Imports TaxSoftware.Library
Imports FireFormInterfaces

Public Class EfileTax5498
    Inherits BaseVm

    ''' <summary>
    ''' Shared, so every instance and caller works on the same table. Callers outside this class
    ''' fill it, Prepare5498 decrypts it in place, and ClearDtTable and Efile5498 empty it.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    ''' <summary>
    ''' Set to True in Efile5498's failure path. Nothing in this class sets it back to False, so
    ''' once set it stays set across later calls.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)
    ''' <summary>
    ''' Holds the copy of Dt that GetTaxData reads by row index. Efile5498 creates a new one on
    ''' every call.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected Dt2 As DataTable = New DataTable
    ''' <summary>
    ''' Emptied by Efile5498 on both success and failure.
    ''' </summary>
    Protected DtListbox As DataTable = New DataTable

    Public StrWhere As String = "0" ' Do not PrintAllPayees, just print one.

    'Use this for efiling
#Region "Constructor"
    ''' <summary>
    ''' Each constructor sets at most one of the two context fields. The parameterless one leaves
    ''' both as Nothing.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub
#End Region

#Region "Public Sub"

#End Region

#Region "Override"
    ''' <summary>
    ''' Every override in this region throws NotImplementedException, so none of these base
    ''' operations can be used on this type.
    ''' </summary>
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

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function
#End Region
    ''' <summary>
    ''' Returns SQL for one row per filer that has uncorrected 5498 data, limited to business
    ''' entities with country code 'US' and entity type 'C'. The name column uses EntityName1 alone
    ''' when the first name is empty or null. Otherwise it joins first name, last name and
    ''' EntityName1 with spaces, and IFNULL turns missing parts into empty text. For example, first
    ''' 'Ann', last null and EntityName1 'Co' gives 'Ann  Co' with two spaces.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            Dim sqlStmnt As String = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData5498 frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "

            'is efiled 1 = true, 0 = false, 2 = both
            If isEfiled = 0 Then ' false
                ' An isEfiled value other than 0 or 1, such as 2, adds no IsEFile filter, so both
                ' e-filed and non-e-filed forms are returned.
                sqlStmnt = sqlStmnt & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then ' true
                sqlStmnt = sqlStmnt & " And frm.IsEFile = 1 "
            End If
            ' Grouping by filer id and the computed name collapses the many recipient and form
            ' rows of a filer into one row.
            sqlStmnt = sqlStmnt & " GROUP BY f.Id, EntityName1;"
            Return sqlStmnt
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Appends joins to the 5498 data and to the recipient's BusinessEntity onto the query text
    ''' from BaseExcelExport.RecipientsByForm. The added clauses refer to aliases f and r, so that
    ''' text must define them. filerId is written into the SQL as an integer.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            'grab recipients for filer given year
            Dim sqlStmnt As String = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData5498 frm ON r.Id = frm.RecipientId "
            sqlStmnt = sqlStmnt & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId

            If isEfiled = 0 Then ' false
                sqlStmnt = sqlStmnt & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then ' true
                sqlStmnt = sqlStmnt & " And frm.IsEFile = 1 "
            End If

            ' The sort labels are matched exactly and case-sensitively. Any other value, including
            ' an empty string, falls back to TaxId order. "Company Name" sorts by EntityName2.
            If sort = "TIN" Then
                sqlStmnt = sqlStmnt & " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                sqlStmnt = sqlStmnt & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                sqlStmnt = sqlStmnt & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                sqlStmnt = sqlStmnt & " ORDER BY bus.EntityName2"
            Else
                sqlStmnt = sqlStmnt & " ORDER BY bus.TaxId"
            End If
            Return sqlStmnt
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Val reads the leading numeric part of formId and CLng rounds it to a Long. For example,
    ''' "12abc" becomes 12 and "abc" becomes 0. A value too large for Long overflows into the catch,
    ''' which returns Nothing without a message.
    ''' </summary>
    Public Function Prepare5498ByRecipients(ByRef formId As String) As String
        Try
            'returns the 5498 form with the given id
            Dim sqlStmnt As String = "select viewIrs.* "
            sqlStmnt = sqlStmnt & "FROM viewForm5498PerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & CLng(Val(formId))
            Return sqlStmnt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters the view by CompFedId using the same Val and CLng conversion. isEfiled is a String
    ''' compared with numbers, so it is converted numerically: "0" and "1" add a filter and "2" adds
    ''' none. Text that cannot be read as a number throws during the comparison, and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function Prepare5498ByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            'returns the 5498 forms of the given filer
            Dim sqlStmnt As String = "select viewIrs.* "
            sqlStmnt = sqlStmnt & "FROM viewForm5498PerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & CLng(Val(filerId))
            If isEfiled = 0 Then 'false
                ' Unlike the other builders, these filters end the statement with a semicolon,
                ' which is only reached when isEfiled is 0 or 1.
                sqlStmnt = sqlStmnt & " And viewIrs.IsEFile = 0;"
            End If

            If isEfiled = 1 Then 'true
                sqlStmnt = sqlStmnt & " And viewIrs.IsEFile = 1;"
            End If
            Return sqlStmnt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub ClearDtTable()
        'Clear the datatable for re-filling
        Dt.Clear()
    End Sub
    ''' <summary>
    ''' Rewrites R_SSN and FEDERALID on every row of the shared Dt in place. A second call on the
    ''' same fill would pass already decrypted text back to DataEncryption.Decrypt, so run it once
    ''' per fill. On an empty table, lastRowIndex is -1 and the loop body never runs.
    ''' </summary>
    Public Sub Prepare5498()
        'set databaserecord for Recipient SSN and FEDERALID
        Dim lastRowIndex As Integer = Dt.Rows.Count - 1
        For i As Integer = 0 To lastRowIndex
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString)
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString)
        Next i
    End Sub
    ''' <summary>
    ''' Returns the path of the workbook in the temp folder on success, or an empty string after
    ''' logging on failure.
    ''' </summary>
    Public Function Efile5498() As String
        Try
            'final multiple forms excel workbook for efiling
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            Dim filename As String
            Dim destinationFileName As String
            ' Works from a copy so that the shared Dt and DtListbox can be cleared at once and be
            ' ready for the next fill while this export continues.
            Dim copyDt As DataTable = Dt.Copy
            _dataset1.Tables.Add(copyDt)
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            filename = "5498_forEfile.xlsx"
            ' The workbook is written under UserTempPath as "5498-" followed by EfileSpreadsheet.
            ' It is then copied to EfileFolderPath under the fixed name 5498_forEfile.xlsx,
            ' overwriting any earlier file of that name.
            destinationFileName = Path.Combine(UserTempPath, "5498-" & EfileSpreadsheet)
            Dim listOfData As List(Of Object) = New List(Of Object)
            ' GetTaxData returns Nothing after logging when any row fails. It is called once more
            ' with the same rows, and a second Nothing raises the exception handled below, so no
            ' partial workbook is written.
            listOfData = GetTaxData(_dataset1.Tables(0).Rows.Count())
            If listOfData Is Nothing Then
                listOfData = GetTaxData(_dataset1.Tables(0).Rows.Count())
            End If
            If listOfData Is Nothing Then
                Throw New InvalidOperationException("5498 tax data could not be collected. See the log for details.")
            End If
            Dim exportFromList As New ImportExport.Efile.ExportExcelData()
            exportFromList.Export(listOfData, destinationFileName, Nothing, Nothing)
            MyMsg.FlushMemory()

            File.Copy(destinationFileName, Path.Combine(EfileFolderPath, filename), True)
            _dataset1.Tables(0).Clear()
            Return destinationFileName

        Catch ex As Exception
            ' The failure path shows the message, sets BPrintError, clears the shared tables and
            ' the copy, and logs the function label, message, stack trace and any inner exception
            ' message.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            Dim functionName As String = "5498 Create Data List"
            Dim errorMessage As String = ex.Message
            Dim stackTrace As String = ex.StackTrace
            Dim innerException As String = String.Empty
            If ex.InnerException IsNot Nothing Then innerException = ex.InnerException.Message
            BaseExcelExport.WriteLog(functionName, errorMessage, stackTrace, innerException)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Maps each of the first numberOfForms rows of _dataset1's first table into a form object
    ''' created by FireFormTypes for the software tax year and the interface name "I_5498".
    ''' numberOfForms must not exceed the row count, or the row lookup throws. The working variables
    ''' are declared once and overwritten for each row.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)
        Dim formList As New List(Of Object)
        Dim filerFedId As String
        Dim filerFirstName As String
        Dim filerLastName As String
        Dim filerBusinessName As String
        Dim filerAddress1 As String
        Dim filerAddress2 As String
        Dim filerCity As String
        Dim filerState As String
        Dim filerZip As String
        Dim filerCountry As String = String.Empty
        Dim filerPhone As String
        Dim filerContactName As String
        Dim filerContactEmail As String

        Dim recipientTin As String
        Dim recipientFirstName As String
        Dim recipientMiddleName As String
        Dim recipientLastName As String
        Dim recipientSuffix As String
        Dim recipientBusinessName As String
        Dim recipientAddress1 As String
        Dim recipientAddress2 As String
        Dim recipientCity As String
        Dim recipientState As String
        Dim recipientZip As String
        Dim recipientCountry As String = String.Empty
        Dim recipientPhone As String
        Dim recipientEmail As String

        Dim isVoid As Boolean
        Dim isCorrected As Boolean

        Dim accountNumber As String
        Dim iraContributions As String
        Dim rollover As String
        Dim rothIraConversion As String
        Dim recharacterized As String
        Dim fairMarket As String
        Dim lifeInsurance As String

        Dim isIRA As Boolean
        Dim isSEP As Boolean
        Dim isSIMPLE As Boolean
        Dim isRothIRA As Boolean

        Dim amountSEP As String
        Dim amountSIMPLE As String
        Dim amountRothIRA As String

        Dim isRMD As Boolean
        Dim dateRMD As String
        Dim amountRMD As String

        Dim postponed As String
        Dim yearPostponed As String
        Dim codePostponed As String
        Dim repayments As String
        Dim codeRepayments As String
        Dim assetFairMarket As String
        Dim codeAsset As String

        ' This conversion sits outside the Try, so a tax year that cannot be read as a Short
        ' propagates to Efile5498's handler instead of being logged here.
        Dim YearOfForm As Short = Convert.ToInt16(BaseVm.SoftwareTaxYear)
        Try
            For i As Integer = 0 To numberOfForms - 1
                ' A new object is created on each pass, so properties skipped by the conditional
                ' assignments below keep that object's defaults rather than values from the
                ' previous row.
                Dim fed5498 = FireFormTypes.GetNewFromInterfaceName(YearOfForm, "I_5498")

                ' ToString turns a DBNull column into an empty string, so the Trim and
                ' IsNullOrEmpty calls below receive text rather than Nothing.
                filerFedId = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString
                filerFirstName = _dataset1.Tables(0).Rows(i)("P_firstname").ToString
                filerLastName = _dataset1.Tables(0).Rows(i)("P_lastname").ToString

                filerBusinessName = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString
                filerAddress1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString
                filerAddress2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString
                filerCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString
                filerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString
                filerZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString
                filerCountry = String.Empty
                ' A zip value that is not blank is split. Remove(0, 4) drops its first four
                ' characters, so "US, 12345" leaves "12345" as the postal code. The country comes
                ' from StringUtil.GetLeft with a length of 4, with ", " removed. A non-blank value
                ' shorter than four characters makes Remove throw, which fails the whole batch.
                If Not String.IsNullOrEmpty(filerZip.Trim) Then
                    filerCountry = StringUtil.GetLeft(filerZip, 4)
                    filerCountry = Replace(filerCountry, ", ", "")
                    filerZip = filerZip.Remove(0, 4)
                End If

                filerPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString
                filerContactName = _dataset1.Tables(0).Rows(i)("CompContactName").ToString
                filerContactEmail = _dataset1.Tables(0).Rows(i)("CompContactEmail").ToString

                recipientTin = _dataset1.Tables(0).Rows(i)("R_SSN").ToString
                recipientFirstName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString
                recipientMiddleName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString
                recipientLastName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString
                recipientSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString
                recipientBusinessName = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString
                recipientAddress1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString
                recipientAddress2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString
                recipientCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString
                recipientState = _dataset1.Tables(0).Rows(i)("RecState").ToString
                recipientZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString
                recipientCountry = String.Empty
                ' The recipient zip goes through the same four-character split as the filer zip.
                If Not String.IsNullOrEmpty(recipientZip.Trim) Then
                    recipientCountry = StringUtil.GetLeft(recipientZip, 4)
                    recipientCountry = Replace(recipientCountry, ", ", "")
                    recipientZip = recipientZip.Remove(0, 4)
                End If
                ' When the recipient state is blank, the city text is used for the state as well.
                If String.IsNullOrEmpty(recipientState.Trim) Then
                    recipientState = recipientCity
                End If
                recipientPhone = _dataset1.Tables(0).Rows(i)("RecPhone").ToString
                recipientEmail = _dataset1.Tables(0).Rows(i)("RecEmail").ToString

                ' CBool converts the string form of each flag column. "True", "False" and numeric
                ' text convert, but an empty string, which is what a DBNull column becomes, throws
                ' and ends the batch.
                isVoid = CBool(_dataset1.Tables(0).Rows(i)("IsVoid").ToString)
                isCorrected = CBool(_dataset1.Tables(0).Rows(i)("IsCorrected").ToString)


                accountNumber = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString
                iraContributions = _dataset1.Tables(0).Rows(i)("IraContributions").ToString
                rollover = _dataset1.Tables(0).Rows(i)("Rollover").ToString
                rothIraConversion = _dataset1.Tables(0).Rows(i)("RothIraConversion").ToString
                recharacterized = _dataset1.Tables(0).Rows(i)("Recharacterized").ToString
                fairMarket = _dataset1.Tables(0).Rows(i)("FairMarket").ToString
                lifeInsurance = _dataset1.Tables(0).Rows(i)("LifeInsurance").ToString


                isIRA = CBool(_dataset1.Tables(0).Rows(i)("IsIRA").ToString)
                isSEP = CBool(_dataset1.Tables(0).Rows(i)("IsSEP").ToString)
                isSIMPLE = CBool(_dataset1.Tables(0).Rows(i)("IsSIMPLE").ToString)
                isRothIRA = CBool(_dataset1.Tables(0).Rows(i)("IsRothIRA").ToString)


                amountSEP = _dataset1.Tables(0).Rows(i)("AmtSEP").ToString
                amountSIMPLE = _dataset1.Tables(0).Rows(i)("AmtSIMPLE").ToString
                amountRothIRA = _dataset1.Tables(0).Rows(i)("AmtRothIRA").ToString


                isRMD = CBool(_dataset1.Tables(0).Rows(i)("IsRMD").ToString)
                dateRMD = _dataset1.Tables(0).Rows(i)("DateRMD").ToString
                amountRMD = _dataset1.Tables(0).Rows(i)("AmtRMD").ToString


                postponed = _dataset1.Tables(0).Rows(i)("Postponed").ToString
                yearPostponed = _dataset1.Tables(0).Rows(i)("YearPostponed").ToString
                codePostponed = _dataset1.Tables(0).Rows(i)("CodePostponed").ToString
                repayments = _dataset1.Tables(0).Rows(i)("Repayments").ToString
                codeRepayments = _dataset1.Tables(0).Rows(i)("CodeRepayments").ToString
                assetFairMarket = _dataset1.Tables(0).Rows(i)("AssetFairMarket").ToString
                codeAsset = _dataset1.Tables(0).Rows(i)("CodeAsset").ToString

                ' Filer columns go to the TRUSTEES_ properties and recipient columns to the
                ' PARTICIPANTS_ properties. The filer's first and last names are written only when
                ' they are not empty.
                fed5498.TRUSTEES_TIN_ = filerFedId
                If Not String.IsNullOrEmpty(filerFirstName) Then
                    fed5498.TRUSTEES_firstname_ = StringUtil.GetLeft(filerFirstName.Trim(), 40)
                End If
                If Not String.IsNullOrEmpty(filerLastName) Then
                    fed5498.TRUSTEES_lastname_ = StringUtil.GetLeft(filerLastName.Trim(), 40)
                End If
                fed5498.TRUSTEES_name1_ = filerBusinessName.Trim()
                fed5498.TRUSTEES_street_address1_ = filerAddress1.Trim()
                If Not String.IsNullOrEmpty(filerAddress2.Trim()) Then
                    fed5498.TRUSTEES_street_address2_ = filerAddress2.Trim()
                End If
                fed5498.TRUSTEES_city_ = filerCity.Trim()
                fed5498.TRUSTEES_state_ = filerState.Trim()
                fed5498.TRUSTEES_country_ = filerCountry.Trim()
                fed5498.TRUSTEES_postal_code_ = filerZip.Trim()
                If Not String.IsNullOrEmpty(filerPhone) Then
                    fed5498.TRUSTEES_telephone_number_ = filerPhone
                End If
                If Not String.IsNullOrEmpty(filerContactName) Then
                    fed5498.TRUSTEES_contact_name_ = filerContactName
                End If
                If Not String.IsNullOrEmpty(filerContactEmail) Then
                    fed5498.TRUSTEES_email_ = filerContactEmail
                End If

                fed5498.PARTICIPANTS_TIN_ = recipientTin
                ' The recipient name parts are always assigned. They pass through
                ' StringUtil.GetLeft with lengths of 40 for names, 1 for the middle name and 4 for
                ' the suffix, while addresses, city and postal code are only trimmed.
                fed5498.PARTICIPANTS_name1_ = StringUtil.GetLeft(recipientFirstName.Trim(), 40)
                fed5498.PARTICIPANTS_middle_ = StringUtil.GetLeft(recipientMiddleName.Trim(), 1)
                fed5498.PARTICIPANTS_name2_ = StringUtil.GetLeft(recipientLastName.Trim(), 40)
                fed5498.PARTICIPANTS_suffix_ = StringUtil.GetLeft(recipientSuffix.Trim(), 4)
                fed5498.PARTICIPANTS_businessname_ = StringUtil.GetLeft(recipientBusinessName.Trim(), 40)
                fed5498.PARTICIPANTS_address1_ = recipientAddress1.Trim()
                If Not String.IsNullOrEmpty(recipientAddress2.Trim()) Then
                    fed5498.PARTICIPANTS_address2_ = recipientAddress2.Trim()
                End If
                fed5498.PARTICIPANTS_city_ = recipientCity.Trim()
                fed5498.PARTICIPANTS_state_ = recipientState.Trim()
                fed5498.PARTICIPANTS_country_ = recipientCountry.Trim()
                fed5498.PARTICIPANTS_ZIP_ = recipientZip.Trim()
                If Not String.IsNullOrEmpty(recipientPhone) Then
                    fed5498.PARTICIPANTS_phone_ = recipientPhone.Trim()
                End If
                If Not String.IsNullOrEmpty(recipientEmail) Then
                    fed5498.PARTICIPANTS_email_ = recipientEmail.Trim()
                End If

                ' VOID_ and CORRECTED_ are copied straight from the row. The 5498 queries select
                ' only rows with IsCorrected = 0.
                fed5498.VOID_ = isVoid
                fed5498.CORRECTED_ = isCorrected

                If Not String.IsNullOrEmpty(accountNumber.Trim()) Then
                    fed5498.Account_number_ = accountNumber
                End If
                ' Each account-type flag is written only when True, so a False leaves the object's
                ' default. The RMD flag below is assigned in both cases.
                If isIRA Then
                    fed5498.Type_of_account_IRA_ = isIRA
                End If
                If isSEP Then
                    fed5498.Type_of_account_SEP_ = isSEP
                End If
                If isSIMPLE Then
                    fed5498.Type_of_account_SIMPLE_ = isSIMPLE
                End If
                If isRothIRA Then
                    fed5498.Type_of_account_Roth_IRA_ = isRothIRA
                End If
                fed5498.RMD_for_2019_ = isRMD

                ' Amount columns are checked for empty text only, not for whitespace. Non-empty
                ' text is converted by PrintTaxForms.GetNumber before it is assigned.
                If Not String.IsNullOrEmpty(iraContributions) Then
                    fed5498.IRA_contributions_ = PrintTaxForms.GetNumber(iraContributions)
                End If
                If Not String.IsNullOrEmpty(rollover) Then
                    fed5498.Rollover_contributions_ = PrintTaxForms.GetNumber(rollover)
                End If
                If Not String.IsNullOrEmpty(rothIraConversion) Then
                    fed5498.Roth_IRA_conversion_amt_ = PrintTaxForms.GetNumber(rothIraConversion)
                End If
                If Not String.IsNullOrEmpty(recharacterized) Then
                    fed5498.Recharacterized_contrib_ = PrintTaxForms.GetNumber(recharacterized)
                End If
                If Not String.IsNullOrEmpty(fairMarket) Then
                    fed5498.FMV_of_account_ = PrintTaxForms.GetNumber(fairMarket)
                End If
                If Not String.IsNullOrEmpty(lifeInsurance) Then
                    fed5498.Life_insurance_cost_ = PrintTaxForms.GetNumber(lifeInsurance)
                End If

                If Not String.IsNullOrEmpty(amountSEP) Then
                    fed5498.SEP_contributions_ = PrintTaxForms.GetNumber(amountSEP)
                End If
                If Not String.IsNullOrEmpty(amountSIMPLE) Then
                    fed5498.SIMPLE_contributions_ = PrintTaxForms.GetNumber(amountSIMPLE)
                End If
                If Not String.IsNullOrEmpty(amountRothIRA) Then
                    fed5498.Roth_IRA_contributions_ = PrintTaxForms.GetNumber(amountRothIRA)
                End If
                ' The RMD date is passed on as the text of the column, without parsing.
                If Not String.IsNullOrEmpty(dateRMD) Then
                    fed5498.RMD_date_ = dateRMD
                End If
                If Not String.IsNullOrEmpty(amountRMD) Then
                    fed5498.RMD_amount_ = PrintTaxForms.GetNumber(amountRMD)
                End If
                If Not String.IsNullOrEmpty(postponed) Then
                    fed5498.Late_contrib_ = PrintTaxForms.GetNumber(postponed)
                End If
                If Not String.IsNullOrEmpty(yearPostponed) Then
                    ' CInt converts the postponed year, and text that cannot be read as a number
                    ' throws and ends the batch.
                    fed5498.Late_Contrib_Year_ = CInt(yearPostponed)
                End If
                If Not String.IsNullOrEmpty(codePostponed) Then
                    fed5498.Late_Contrib_Code_ = codePostponed
                End If
                If Not String.IsNullOrEmpty(repayments) Then
                    fed5498.Repayments_ = PrintTaxForms.GetNumber(repayments)
                End If
                If Not String.IsNullOrEmpty(codeRepayments) Then
                    fed5498.Repayment_Code_ = codeRepayments
                End If

                ' The specified-asset value and its code are assigned independently, so either can
                ' be set without the other.
                If Not String.IsNullOrEmpty(assetFairMarket) Then
                    fed5498.FMV_specified_assets_ = PrintTaxForms.GetNumber(assetFairMarket)
                End If
                If Not String.IsNullOrEmpty(codeAsset) Then
                    fed5498.specified_asset_codes_ = codeAsset
                End If

                'add each individual form model to the list
                formList.Add(fed5498)
                MyMsg.FlushMemory()
            Next i
        Catch ex As Exception
            ' Any failing row discards every form built so far. The error is logged under this
            ' label and Nothing is returned, which Efile5498 treats as a failed collection.
            Dim functionName As String = "5498 Collect Data"
            Dim errorMessage As String = ex.Message
            Dim stackTrace As String = ex.StackTrace
            Dim innerException As String = String.Empty
            If ex.InnerException IsNot Nothing Then innerException = ex.InnerException.Message
            BaseExcelExport.WriteLog(functionName, errorMessage, stackTrace, innerException)
            Return Nothing
        End Try
        Return formList
    End Function


End Class
