' Builds the 1099-S e-file spreadsheet from the program's 1099-S records. Four functions only
' build SQL text, for filers, for a filer's recipients, and for per-form view rows; they never run
' it. The shared table Dt must hold the view rows first. Prepare1099S then decrypts its TIN
' columns in place, and Efile1099S copies Dt into a private DataSet and empties Dt. Efile1099S has
' GetTaxData turn each row into a form object, exports the list to an .xlsx file in the user temp
' folder and copies that file into the e-file folder.
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports LanraNix.TaxSoftware.Enums.IrsForms
Imports System.Text.RegularExpressions
Imports ImportExport.Efile
Imports FireFormInterfaces
Imports FireFormCode
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' Most base-class overrides are stubs; the working code is the SQL builders and the export path in
''' the region below.
''' </summary>
Public Class EfileTax1099S
    Inherits BaseVm

#Region "Properties and Constructor"

    ''' <summary>
    ''' Set only by the constructor that takes an MdiHostVm; the other constructors leave it
    ''' Nothing.
    ''' </summary>
    ReadOnly _currMdiHostVm As MdiHostVm

    ''' <summary>
    ''' Set only by the constructor that takes a FilerVm.
    ''' </summary>
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared by every instance, so rows loaded through one instance are seen, decrypted and
    ''' cleared by any other.
    ''' </summary>
    Public Shared Dt As New DataTable()
    ''' <summary>
    ''' Holds a copy of Dt for the length of one export; GetTaxData reads its first table by row
    ''' index.
    ''' </summary>
    Private _dataset1 As DataSet

    Protected Dt2 As New DataTable()
    Protected DtListbox As New DataTable()
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Shared flag that Efile1099S sets True when an export fails; nothing in this class sets it
    ''' back to False.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Always reports no validation errors, because the dictionary it returns is empty.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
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

#End Region


#Region "Efile 1099S"
    ''' <summary>
    ''' Returns the query text only. It lists each US filer whose entity type is 'C' and who has at
    ''' least one uncorrected 1099-S. The display name is EntityName1 alone when the first name is
    ''' empty or NULL, and otherwise "first last entity", with NULL parts read as ''. isEfiled is
    ''' passed ByRef but never changed.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String

        Try
            Dim strSQL As String
            strSQL = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099S frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "

            ' 0 selects forms not yet e-filed and 1 selects forms already e-filed. Any other
            ' value, for example 2, adds neither clause, so both kinds are listed.
            If isEfiled = 0 Then
                strSQL = strSQL & " And frm.IsEFile = 0 "
            End If

            If isEfiled = 1 Then
                strSQL = strSQL & " And frm.IsEFile = 1 "
            End If

            ' The joins give one row per form, so grouping folds them back to one row per filer.
            strSQL = strSQL & " GROUP BY f.Id, EntityName1;"

            Return strSQL
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        Finally
        End Try
    End Function


    ''' <summary>
    ''' The joins and WHERE clause are appended straight onto BaseExcelExport.RecipientsByForm().
    ''' That text must therefore end where a join can follow and must use the aliases f and r.
    ''' filerId is placed into the SQL as a literal number.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String

        Try

            Dim strSQL As String

            strSQL = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData1099S frm ON r.Id = frm.RecipientId "
            strSQL += " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId

            If isEfiled = 0 Then
                strSQL = strSQL & " And frm.IsEFile = 0 "
            End If

            If isEfiled = 1 Then
                strSQL = strSQL & " And frm.IsEFile = 1 "
            End If

            ' Sort labels other than the four listed, including Nothing, fall back to ordering by
            ' TaxId. "Company Name" orders by EntityName2, not EntityName1.
            If sort = "TIN" Then
                strSQL += " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strSQL += " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strSQL += " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                strSQL += " ORDER BY bus.EntityName2"
            Else
                strSQL += " ORDER BY bus.TaxId"
            End If

            Return strSQL
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Selects one uncorrected form row from the per-recipient view by its Id. formId is placed
    ''' straight into the SQL text, so it must be a bare numeric string.
    ''' </summary>
    Public Function Prepare1099SByRecipients(ByRef formId As String) As String
        Try
            Dim strSQL = "select viewIrs.* FROM viewForm1099SPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId
            Return strSQL

        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Selects every uncorrected view row whose CompFedId equals filerId, placed into the SQL
    ''' as-is.
    ''' </summary>
    Public Function Prepare1099SByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim strSQL As String = "select viewIrs.* FROM viewForm1099SPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            ' isEfiled is a String compared with a number, so VB converts it to a number first.
            ' "0" and "1" add a filter ending in ';', other numeric text adds none, and
            ' non-numeric text throws, which the Catch turns into Nothing.
            If isEfiled = 0 Then
                strSQL = strSQL & " And viewIrs.IsEFile = 0;"
            End If

            If isEfiled = 1 Then
                strSQL = strSQL & " And viewIrs.IsEFile = 1;"
            End If

            Return strSQL

        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' DataTable.Clear drops the rows but keeps the columns, so Dt can be refilled with the same
    ''' schema.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Overwrites R_SSN and FEDERALID in every row of Dt with their decrypted text. Run it once for
    ''' each load of Dt and before Efile1099S, which copies Dt and exports whatever those columns
    ''' then hold.
    ''' </summary>
    Public Sub Prepare1099S()
        For i = 0 To Dt.Rows.Count - 1
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Returns the full path of the exported workbook. On any failure it shows a message, sets
    ''' BPrintError, clears the tables, writes the error log and returns String.Empty.
    ''' </summary>
    Public Function Efile1099S() As String

        Try
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            ' DataTable.Copy copies both schema and rows, so the shared Dt can be cleared straight
            ' away while the export works from _dataset1.
            Dim dtTmp As DataTable = Dt.Copy()
            _dataset1.Tables.Add(dtTmp)
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()


            Dim templateName = "1099S_forEfile.xlsx"
            ' The workbook goes to the user temp folder under the name EfileSpreadsheet with the
            ' prefix "1099S-".
            Dim fileFullPath As String = Path.Combine(UserTempPath, "1099S-" + EfileSpreadsheet)

            Dim data As List(Of Object) = New List(Of Object)()

            ' GetTaxData returns Nothing after logging any error. The call is then repeated once
            ' with the same row count, and a second Nothing ends the export through the exception
            ' below.
            data = Me.GetTaxData(_dataset1.Tables(0).Rows.Count)
            If (data Is Nothing) Then

                data = Me.GetTaxData((_dataset1.Tables(0).Rows.Count))
            End If
            If (data Is Nothing) Then
                Throw New InvalidOperationException("1099-S tax data could not be collected. See the log for details.")
            End If

            ' Each element of data is a late-bound form object, and the two Nothing arguments are
            ' passed on unchanged to ExportExcelData.Export.
            Dim exportExcel = New ExportExcelData()
            exportExcel.Export(data, fileFullPath, Nothing, Nothing)

            MyMsg.FlushMemory()

            ' copy the excel file to Efile folder
            File.Copy(fileFullPath, Path.Combine(EfileFolderPath, templateName), True)

            _dataset1.Tables(0).Clear()

            Return fileFullPath

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            'write the error log file 
            BaseExcelExport.WriteLog("1099-S Create Data List", ex.Message, ex.StackTrace,
                     If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))

            Return String.Empty
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Builds one form object per row of _dataset1.Tables(0), creating it by the tax year and the
    ''' interface name "I_1099_S" and setting its fields late-bound through Object. numberOfForms
    ''' must not exceed that table's row count. Any exception in any row, such as a bad index, cast
    ''' or short ZIP, throws away the whole list: the error is logged and Nothing is returned.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)

        Dim data As List(Of Object) = New List(Of Object)()

        Dim fedId As String
        Dim firstname As String
        Dim lastname As String
        Dim filerName As String

        Dim add1 As String
        Dim add2 As String
        Dim city As String
        Dim state As String
        Dim zip As String
        Dim country As String = String.Empty
        Dim phone As String
        Dim name As String
        Dim email As String
        Dim transferorSsn As String
        Dim firstName2 As String
        Dim middleName As String
        Dim lastName2 As String
        Dim suffix As String
        Dim businessName As String
        Dim addressTransferor As String
        Dim address2Transferor As String
        Dim cityTransferor As String
        Dim stateTransferor As String
        Dim zipTransferor As String
        Dim countryTransferor As String = String.Empty
        Dim phoneTransferor As String
        Dim emailTransferor As String
        Dim isVoid As Boolean
        Dim isCorrected As Boolean
        Dim accountNumber As String
        Dim propertyDate As String
        Dim grossAmt As String
        Dim cashAmt As String
        Dim digitalAmt As String
        Dim isServices As Boolean
        Dim isForeigner As Boolean
        Dim digitalCode As String
        Dim digitalName As String
        Dim digitalNumber As String
        Dim digitalDate As String
        Dim descriptions1 As String
        Dim descriptions2 As String
        Dim descriptions3 As String
        Dim description As String
        Dim taxes As String

        ' SoftwareTaxYear must convert to a 16-bit integer, and this conversion runs outside the
        ' Try. A failure here therefore reaches the caller's Catch without going to the "Collect
        ' Data" log.
        Dim taxYear = Convert.ToInt16(SoftwareTaxYear)

        Try
            ' Row index and list position match, so the form at data(i) comes from row i.
            For indx = 0 To numberOfForms - 1

                Dim formA As Object = FireFormTypes.GetNewFromInterfaceName(taxYear, "I_1099_S")

                fedId = _dataset1.Tables(0).Rows(indx)("FEDERALID").ToString()
                firstname = _dataset1.Tables(0).Rows(indx)("P_firstname").ToString()
                lastname = _dataset1.Tables(0).Rows(indx)("P_lastname").ToString()
                filerName = _dataset1.Tables(0).Rows(indx)("P_NAME2").ToString()


                add1 = _dataset1.Tables(0).Rows(indx)("P_ADDRLN1").ToString()
                add2 = _dataset1.Tables(0).Rows(indx)("P_ADDRLN2").ToString()
                city = _dataset1.Tables(0).Rows(indx)("FilerCity").ToString()
                state = _dataset1.Tables(0).Rows(indx)("FilerState").ToString()
                zip = _dataset1.Tables(0).Rows(indx)("FilerZip").ToString()
                country = String.Empty
                ' The ZIP column carries a four-character prefix ahead of the code. For "US,
                ' 12345", GetLeft gives "US, ", removing ", " leaves "US" as the country, and
                ' Remove(0, 4) leaves "12345". A blank or all-space value skips this, but a
                ' non-blank value shorter than four characters makes Remove throw.
                If Not String.IsNullOrEmpty(zip.Trim()) Then
                    country = StringUtil.GetLeft(zip, 4)
                    country = Replace(country, ", ", "")
                    zip = zip.Remove(0, 4)
                End If

                phone = _dataset1.Tables(0).Rows(indx)("Phone").ToString()
                name = _dataset1.Tables(0).Rows(indx)("CompContactName").ToString()
                email = _dataset1.Tables(0).Rows(indx)("CompContactEmail").ToString()

                transferorSsn = _dataset1.Tables(0).Rows(indx)("R_SSN").ToString()
                firstName2 = _dataset1.Tables(0).Rows(indx)("R_FNAME").ToString()
                middleName = _dataset1.Tables(0).Rows(indx)("R_MNAME").ToString()
                lastName2 = _dataset1.Tables(0).Rows(indx)("R_LNAME").ToString()
                suffix = _dataset1.Tables(0).Rows(indx)("R_SUFFIX").ToString()
                businessName = _dataset1.Tables(0).Rows(indx)("R_NAME2").ToString()
                addressTransferor = _dataset1.Tables(0).Rows(indx)("RecAddress1").ToString()
                address2Transferor = _dataset1.Tables(0).Rows(indx)("RecAddress2").ToString()

                cityTransferor = _dataset1.Tables(0).Rows(indx)("RecCity").ToString()
                stateTransferor = _dataset1.Tables(0).Rows(indx)("RecState").ToString()
                zipTransferor = _dataset1.Tables(0).Rows(indx)("RecZip").ToString()
                countryTransferor = String.Empty
                ' Same four-character split as the filer ZIP, applied to the recipient address.
                If Not String.IsNullOrEmpty(zipTransferor.Trim()) Then
                    countryTransferor = StringUtil.GetLeft(zipTransferor, 4)
                    countryTransferor = Replace(countryTransferor, ", ", "")
                    zipTransferor = zipTransferor.Remove(0, 4)
                End If

                ' When the recipient state is blank, the city text is reused as the state.
                If String.IsNullOrEmpty(stateTransferor.Trim()) Then
                    stateTransferor = cityTransferor
                End If

                phoneTransferor = _dataset1.Tables(0).Rows(indx)("RecPhone").ToString()
                emailTransferor = _dataset1.Tables(0).Rows(indx)("RecEmail").ToString()

                ' These Boolean fields are converted from text by VB. "True", "False" and numeric
                ' text convert ("0" gives False and any other number True), while empty text from
                ' a NULL column throws.
                isVoid = _dataset1.Tables(0).Rows(indx)("IsVoid").ToString()
                isCorrected = _dataset1.Tables(0).Rows(indx)("IsCorrected").ToString()
                accountNumber = _dataset1.Tables(0).Rows(indx)("ACCT_NO").ToString()
                isServices = _dataset1.Tables(0).Rows(indx)("IsServices").ToString()
                isForeigner = _dataset1.Tables(0).Rows(indx)("IsForeigner").ToString()
                propertyDate = _dataset1.Tables(0).Rows(indx)("ClosingDate").ToString()
                grossAmt = _dataset1.Tables(0).Rows(indx)("AmtGrossProceeds").ToString()
                descriptions1 = _dataset1.Tables(0).Rows(indx)("Description1").ToString()
                descriptions2 = _dataset1.Tables(0).Rows(indx)("Description2").ToString()
                descriptions3 = _dataset1.Tables(0).Rows(indx)("Description3").ToString()
                ' The three parts are joined with single spaces and only the ends are trimmed
                ' later. Parts "A", "" and "B" give "A  B", with the double space kept.
                description = descriptions1 + " " + descriptions2 + " " + descriptions3
                taxes = _dataset1.Tables(0).Rows(indx)("AmtRealEstateTax").ToString()
                cashAmt = _dataset1.Tables(0).Rows(indx)("AmtCashProceeds").ToString()
                digitalAmt = _dataset1.Tables(0).Rows(indx)("AmtDigitalProceeds").ToString()

                digitalCode = _dataset1.Tables(0).Rows(indx)("DigitalAssetCode").ToString()
                digitalName = _dataset1.Tables(0).Rows(indx)("DigitalAssetName").ToString()
                digitalNumber = _dataset1.Tables(0).Rows(indx)("DigitalAssetNumber").ToString()
                digitalDate = _dataset1.Tables(0).Rows(indx)("DigitalAssetDate").ToString()

                ' Decrypted only if Prepare1099S ran before the copy was taken.
                formA.FILERS_federal_ID_no_ = fedId
                ' The filer's first and last names are set only when present, so otherwise the
                ' form keeps its own default. Names are trimmed and cut to 40 characters.
                If Not String.IsNullOrEmpty(firstname) Then
                    formA.FILERS_firstname_ = StringUtil.GetLeft(firstname.Trim(), 40)
                End If
                If Not String.IsNullOrEmpty(lastname) Then
                    formA.FILERS_lastname_ = StringUtil.GetLeft(lastname.Trim(), 40)
                End If
                formA.FILERS_Name1_ = StringUtil.GetLeft(filerName.Trim(), 40)
                formA.FILERS_address1_ = add1.Trim()
                formA.FILERS_address2_ = add2.Trim()
                formA.FILERS_city_ = city.Trim()
                formA.FILERS_state_ = state.Trim()
                formA.FILERS_country_code_ = country.Trim()
                formA.FILERS_ZIP_code_ = zip.Trim()
                formA.FILERS_telephone_number_ = phone
                If Not String.IsNullOrEmpty(name) Then
                    formA.FILERS_contact_name_ = name
                End If
                If Not String.IsNullOrEmpty(email) Then
                    formA.FILERS_email_ = email
                End If
                ' The recipient's fields are cut to fixed widths: 40 characters for names and
                ' business name, 1 for the middle initial and 4 for the suffix.
                formA.TRANSFERORS_TIN_ = transferorSsn
                formA.TRANSFERORS_Name1_ = StringUtil.GetLeft(firstName2.Trim(), 40)
                formA.TRANSFERORS_middle_ = StringUtil.GetLeft(middleName.Trim(), 1)
                formA.TRANSFERORS_Name2_ = StringUtil.GetLeft(lastName2.Trim(), 40)
                formA.TRANSFERORS_suffix_ = StringUtil.GetLeft(suffix.Trim(), 4)
                formA.TRANSFERORS_businessname_ = StringUtil.GetLeft(businessName.Trim(), 40)
                formA.TRANSFERORS_Address1_ = addressTransferor.Trim()
                ' Optional recipient fields, such as the second address line, phone and email, are
                ' set only when present, so blank values leave the form's defaults in place.
                If Not String.IsNullOrEmpty(address2Transferor.Trim()) Then
                    formA.TRANSFERORS_Address2_ = address2Transferor.Trim()
                End If
                formA.TRANSFERORS_city_ = cityTransferor.Trim()
                formA.TRANSFERORS_state_ = stateTransferor.Trim()
                formA.TRANSFERORS_country_ = countryTransferor.Trim()
                formA.TRANSFERORS_ZIP_ = zipTransferor.Trim()
                If Not String.IsNullOrEmpty(phoneTransferor) Then
                    formA.TRANSFERORS_phone_ = phoneTransferor.Trim()
                End If
                If Not String.IsNullOrEmpty(emailTransferor) Then
                    formA.TRANSFERORS_email_ = emailTransferor.Trim()
                End If
                formA.VOID_ = isVoid
                formA.CORRECTED_ = isCorrected
                If Not String.IsNullOrEmpty(accountNumber) Then
                    formA.Account_number_ = accountNumber.Trim()
                End If


                ' The closing date is passed on as the text the view returns.
                If Not String.IsNullOrEmpty(propertyDate) Then
                    formA.Date_closing_ = propertyDate
                End If

                If Not String.IsNullOrEmpty(grossAmt) Then
                    ' Each amount goes through PrintTaxForms.GetNumber only when its text is
                    ' non-empty, so a NULL column, which reads as "", leaves the amount unset.
                    formA.Gross_proceeds_ = PrintTaxForms.GetNumber(grossAmt)
                End If

                If Not String.IsNullOrEmpty(cashAmt) Then
                    formA.Cash_gross_proceeds_ = PrintTaxForms.GetNumber(cashAmt)
                End If

                If Not String.IsNullOrEmpty(digitalAmt) Then
                    formA.Digital_gross_proceeds_ = PrintTaxForms.GetNumber(digitalAmt)
                End If

                If Not String.IsNullOrEmpty(description.Trim()) Then
                    formA.Address_legal_description_ = description.Trim()
                End If

                ' These two flags are always set, unlike the optional text fields around them.
                formA.transferor_received_property_ = isServices
                formA.transferor_foreign_person_ = isForeigner


                If Not String.IsNullOrEmpty(taxes) Then
                    formA.Buyers_realestate_tax_ = PrintTaxForms.GetNumber(taxes)
                End If

                ' Digital-asset fields are set only when non-blank after trimming. The date is
                ' checked without trimming, so a value of spaces alone is still passed on.
                If Not String.IsNullOrEmpty(digitalCode.Trim()) Then
                    formA.Code_for_digital_asset_received_ = digitalCode.Trim()
                End If

                If Not String.IsNullOrEmpty(digitalName.Trim()) Then
                    formA.Name_of_digital_asset_received_ = digitalName.Trim()
                End If

                If Not String.IsNullOrEmpty(digitalNumber.Trim()) Then
                    formA.Number_of_digital_assets_received_ = digitalNumber.Trim()
                End If

                If Not String.IsNullOrEmpty(digitalDate) Then
                    formA.Date_digital_asset_received_ = digitalDate
                End If

                data.Add(formA)
                ' Called once per form, so a large batch calls it many times.
                MyMsg.FlushMemory()
            Next

            Return data

        Catch ex As Exception
            'write the error log file 
            BaseExcelExport.WriteLog("1099-S Collect Data", ex.Message, ex.StackTrace,
                     If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))
            ' Nothing, rather than a partial list, is what tells Efile1099S to retry and then give
            ' up.
            Return Nothing
        End Try


    End Function

#End Region


End Class
