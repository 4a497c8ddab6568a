' Builds SQL text for choosing 1098 filers, recipients and form rows, and turns the rows in the
' shared Dt table into an exported e-file spreadsheet. The query methods only return strings; Dt
' must already hold view rows before Prepare1098 and Efile1098 run. Prepare1098 decrypts the two
' TIN columns of Dt in place. Efile1098 then copies Dt into a private DataSet, clears Dt, and has
' GetTaxData map each copied row onto a year-specific "I_1098" form object before ExportExcelData
' writes the list to a temp file, which is copied to the e-file folder. Failures are shown in a
' message box, logged, and reported through the shared BPrintError flag and an empty return value.
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports ImportExport.Efile

''' <summary>
''' Every BaseVm override in this class throws NotImplementedException, so only the 1098 query and
''' export methods below are usable on an instance.
''' </summary>
Public Class EfileTax1098
    Inherits BaseVm
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)()
    Private _dataset1 As DataSet
    Protected Dt2 As New DataTable()
    Protected DtListbox As New DataTable

    ''' <summary>
    ''' Shared by every instance, so rows loaded through one instance are the rows Efile1098 exports
    ''' on any other; Efile1098 and ClearDtTable both empty it.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' This class only ever sets the flag to True, in the Efile1098 failure path.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Public StrWhere As String = "0"


    ''' <summary>
    ''' Each constructor sets at most one of the host or filer references; the parameterless one
    ''' leaves both Nothing.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)

        _currMdiHostVm = currentMdiHostVm
    End Sub


    Public Sub New(currentFilerVm As FilerVm)

        CurrFilerVm = currentFilerVm
    End Sub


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

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns a query for US filers whose business entity type is 'C' and that have at least one
    ''' uncorrected 1098 form. The display name falls back to EntityName1 when the first name is
    ''' blank or NULL; otherwise it joins first name, last name and EntityName1 with spaces, using
    ''' IFNULL so a missing part leaves an empty slot.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            Dim SqlSelect As String
            SqlSelect = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1098 frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "

            ' Only 0 and 1 add an IsEFile filter; any other value leaves it off, so forms in both
            ' states are counted.
            If isEfiled = 0 Then
                SqlSelect &= " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                SqlSelect &= " And frm.IsEFile = 1 "
            End If
            ' The joins to Recipient and IrsFormData1098 yield one row per form, so grouping
            ' collapses them to one row per filer and name.
            SqlSelect = SqlSelect & " GROUP BY f.Id, EntityName1;"
            Return SqlSelect
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends 1098-specific joins and filters to the shared text from
    ''' BaseExcelExport.RecipientsByForm, which must already define the f and r aliases used here.
    ''' The filer id is concatenated into the SQL as a number.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim SqlSelect As String
            SqlSelect = BaseExcelExport.RecipientsByForm()
            SqlSelect &= " INNER JOIN IrsFormData1098 frm ON r.Id = frm.RecipientId "
            ' Unlike the filer query, the business entity is joined on the recipient's entity, so
            ' the sort columns below refer to the recipient.
            SqlSelect &= " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
            If isEfiled = 0 Then
                SqlSelect &= " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                SqlSelect &= " And frm.IsEFile = 1 "
            End If
            ' Unrecognised sort labels, including Nothing, fall through to ordering by TaxId, the
            ' same as "TIN".
            If sort = "TIN" Then
                SqlSelect &= " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                SqlSelect = SqlSelect & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                SqlSelect = SqlSelect & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                SqlSelect = SqlSelect & " ORDER BY bus.EntityName2"
            Else
                SqlSelect = SqlSelect & " ORDER BY bus.TaxId"
            End If
            Return SqlSelect
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a query for one form row of the per-recipient view, limited to uncorrected forms;
    ''' formId is concatenated straight into the SQL text.
    ''' </summary>
    Public Function Prepare1098ByRecipients(ByRef formId As String) As String
        Try
            Dim SqlSelect As String

            SqlSelect = "select viewIrs.* FROM viewForm1098PerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " + formId
            Return SqlSelect
        Catch ex As Exception
            ' No message is shown here; the caller only sees Nothing.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Selects every uncorrected view row whose CompFedId equals the given filer id. isEfiled is a
    ''' String compared with numbers, so VB converts it numerically; a non-numeric value throws and
    ''' the method returns Nothing.
    ''' </summary>
    Public Function Prepare1098ByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim SqlSelect As String

            SqlSelect = "select viewIrs.* FROM viewForm1098PerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " + filerId
            ' The terminating semicolon is only appended when an IsEFile filter is added.
            If isEfiled = 0 Then
                SqlSelect &= " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                SqlSelect &= " And viewIrs.IsEFile = 1;"
            End If
            Return SqlSelect
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Removes the rows but keeps Dt's columns, so the table can be refilled with the same schema.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Overwrites R_SSN and FEDERALID in every row of Dt with their decrypted text. GetTaxData
    ''' copies these columns straight into the TIN fields, so this must run once before Efile1098
    ''' empties Dt.
    ''' </summary>
    Public Sub Prepare1098()
        For i As Integer = 0 To Dt.Rows.Count - 1
            Dt.Rows(i)("R_SSN") = Utilities.DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())

            Dt.Rows(i)("FEDERALID") = Utilities.DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next

    End Sub

    ''' <summary>
    ''' Returns the temp spreadsheet path on success and an empty string on any failure, after which
    ''' BPrintError is True.
    ''' </summary>
    Public Function Efile1098() As String
        Try
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            ' DataTable.Copy takes schema and rows, so the export keeps its data after the shared
            ' Dt is cleared just below.
            Dim copiedTable As DataTable = Dt.Copy()
            _dataset1.Tables.Add(copiedTable)

            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            Dim fileName = "1098_forEfile.xlsx"
            ' The temp file name depends on EfileSpreadsheet, while the copy placed in
            ' EfileFolderPath always uses the fixed fileName.
            Dim filePath = Path.Combine(UserTempPath, "1098-" & EfileSpreadsheet)

            Dim taxDataList As New List(Of Object)
            ' GetTaxData returns Nothing when any row fails, so the whole collection is retried
            ' once over the same copied rows before giving up.
            taxDataList = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If taxDataList Is Nothing Then
                taxDataList = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If taxDataList Is Nothing Then
                ' Thrown inside the Try so the message box, flag, log and empty return of the
                ' catch block handle it.
                Throw New InvalidOperationException("1098 tax data could not be collected. See the log for details.")
            End If
            Dim exporter As New ExportExcelData()
            exporter.Export(taxDataList, filePath, Nothing, Nothing)

            MyMsg.FlushMemory()

            ' Overwrite is True, so an earlier export in the e-file folder is replaced.
            System.IO.File.Copy(filePath, Path.Combine(EfileFolderPath, fileName), True)

            _dataset1.Tables(0).Clear()
            ' The caller receives the temp path, not the path of the copy in the e-file folder.
            Return filePath

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            ' Clearing here, after Dt was already emptied, leaves no 1098 rows behind in either
            ' table after a failure.
            _dataset1.Tables(0).Clear()

            MyMsg.FlushMemory()

            Dim innerMessage As String = String.Empty
            If ex.InnerException IsNot Nothing Then
                innerMessage = ex.InnerException.Message
            End If
            BaseExcelExport.WriteLog("1098 Create Data List", ex.Message, ex.StackTrace, innerMessage)
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Reads the first numberOfForms rows of _dataset1's first table, so it only works after
    ''' Efile1098 has loaded that table. The form object is late-bound, so every property name below
    ''' is resolved at run time; any exception on any row discards the whole list.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)

        ' Upper length for name fields after trimming.
        Const PDF_maxLine As Integer = 40
        Dim taxDataList As New List(Of Object)
        Dim PayerFederalTin As String
        Dim LendersFirstName As String
        Dim LendersLatsName As String
        Dim LendersName1 As String
        Dim LendersStreetAddress1 As String
        Dim LendersStreetAddress2 As String
        Dim LendersCity As String
        Dim LendersState As String
        Dim LendersCountry As String = String.Empty
        Dim LendersZip As String
        Dim LenderPhone As String
        Dim LenderContactName As String
        Dim LenderEmail As String
        Dim BorrowerSSN As String
        Dim BorrowersFirstName As String
        Dim BorrowersMiddleName As String
        Dim BorrowersLastName As String
        Dim BorrowerSuffix As String
        Dim BorrowersName2 As String
        Dim BorrowersStreetAddress1 As String
        Dim BorrowersStreetAddress2 As String
        Dim BorrowerCity As String
        Dim BorrowerState As String
        Dim BorrowerCountry As String = String.Empty
        Dim BorrowerZip As String
        Dim BorrowerPhone As String
        Dim BorrowerEmail As String
        Dim VOIDED As Boolean
        Dim CORRECTED As Boolean
        Dim AddressSecuringProperty As Boolean
        Dim AcctNo As String
        Dim InterestPaid As String
        Dim OutstandingMortgage As String
        Dim MortgageOriginationDate As String
        Dim RefundedInterest As String
        Dim MortgageInsurance As String
        Dim PointsPaid As String
        Dim DescOfPro1AndDescOfPro2 As String
        Dim DescOfPro3AndDescOfPro4 As String
        Dim DescProperty As String
        Dim Other1 As String
        Dim Other2 As String
        Dim Other1AndOther2 As String
        Dim NUMBERMORTGAGE As String
        Dim ACQUISITIONDATE As String
        Dim taxYear As Short

        ' SoftwareTaxYear picks which year's form interface is created; a value outside the Int16
        ' range or non-numeric throws before the Try.
        taxYear = Convert.ToInt16(SoftwareTaxYear)

        Try
            For i As Integer = 0 To numberOfForms - 1
                ' A new form object is created per row so no values carry over between recipients.
                Dim Form1098 As Object = FireFormInterfaces.FireFormTypes.GetNewFromInterfaceName(taxYear, "I_1098")
                'filer federal ID
                PayerFederalTin = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
                'lenders first name
                LendersFirstName = _dataset1.Tables(0).Rows(i)("P_firstname").ToString()
                'lenders last name
                LendersLatsName = _dataset1.Tables(0).Rows(i)("P_lastname").ToString()
                'lenders business name
                LendersName1 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString()
                'lenders address 1
                LendersStreetAddress1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
                'lenders address 2
                LendersStreetAddress2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
                'lenders city
                LendersCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
                'lenders state
                LendersState = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
                'lenders zip
                LendersZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
                ' Reset per row so a blank zip does not reuse the previous row's country.
                LendersCountry = String.Empty
                ' The zip column carries a country prefix: the first four characters become the
                ' country with any ", " removed, and the rest is the postal code. For "US, 12345"
                ' the country is "US" and the zip "12345". A non-blank value shorter than four
                ' characters makes Remove throw, which fails the whole collection.
                If Not String.IsNullOrEmpty(LendersZip.Trim()) Then
                    LendersCountry = StringUtil.GetLeft(LendersZip, 4)
                    LendersCountry = Replace(LendersCountry, ", ", "")
                    LendersZip = LendersZip.Remove(0, 4)
                End If

                'lenders phone number
                LenderPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString()
                'lenders contact name
                LenderContactName = _dataset1.Tables(0).Rows(i)("CompContactName").ToString()
                'lenders email
                LenderEmail = _dataset1.Tables(0).Rows(i)("CompContactEmail").ToString()

                'borrowers' SSN
                BorrowerSSN = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
                'borrowers' first name
                BorrowersFirstName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
                'borrowers' middle name
                BorrowersMiddleName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
                'borrowers' last name
                BorrowersLastName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
                'borrowers' suffix
                BorrowerSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString()
                'borrowers' business name
                BorrowersName2 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString()
                'borrowers' street address 1
                BorrowersStreetAddress1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
                'borrowers' street address 2
                BorrowersStreetAddress2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
                'borrowers' city
                BorrowerCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
                'borrowers' state
                BorrowerState = _dataset1.Tables(0).Rows(i)("RecState").ToString()
                'borrowers' zip
                BorrowerZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString()
                ' Same country and postal code split as for the lender, applied to the recipient's
                ' zip column.
                BorrowerCountry = String.Empty
                If Not String.IsNullOrEmpty(BorrowerZip.Trim()) Then
                    BorrowerCountry = StringUtil.GetLeft(BorrowerZip, 4)
                    BorrowerCountry = Replace(BorrowerCountry, ", ", "")
                    BorrowerZip = BorrowerZip.Remove(0, 4)
                End If

                'borrowers' phone
                BorrowerPhone = _dataset1.Tables(0).Rows(i)("RecPhone").ToString()
                'borrowers' email
                BorrowerEmail = _dataset1.Tables(0).Rows(i)("RecEmail").ToString()

                'voided checkbox
                VOIDED = _dataset1.Tables(0).Rows(i)("IsVoid").ToString()
                'corrected checkbox
                CORRECTED = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString()
                'address Securing checkbox
                AddressSecuringProperty = _dataset1.Tables(0).Rows(i)("SameAddress").ToString()

                'account number
                AcctNo = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString()
                'interest paid
                InterestPaid = _dataset1.Tables(0).Rows(i)("INTEREST").ToString()
                'outstanding mortgage principal
                OutstandingMortgage = _dataset1.Tables(0).Rows(i)("OutstandingMortgage").ToString()
                'mortgage origination date
                MortgageOriginationDate = _dataset1.Tables(0).Rows(i)("OriginationDate").ToString()
                'refunded interest
                RefundedInterest = _dataset1.Tables(0).Rows(i)("OVERPAID").ToString()
                'mortgage insurance
                MortgageInsurance = _dataset1.Tables(0).Rows(i)("INSURANCE").ToString()
                'points paid on mortgage
                PointsPaid = _dataset1.Tables(0).Rows(i)("POINTPAID").ToString()
                'description of properties 1 and 2
                DescOfPro1AndDescOfPro2 = _dataset1.Tables(0).Rows(i)("DESC1").ToString() + " " + _dataset1.Tables(0).Rows(i)("DESC2").ToString()
                'description of properties 3 and 4
                DescOfPro3AndDescOfPro4 = _dataset1.Tables(0).Rows(i)("DESC3").ToString() + " " + _dataset1.Tables(0).Rows(i)("DESC4").ToString()
                ' Empty parts still leave their separating spaces, and only the ends are trimmed
                ' before use. With DESC1 "A", DESC2 empty and DESC3 "C" the trimmed text is "A
                ' C", with two inner spaces.
                DescProperty = DescOfPro1AndDescOfPro2 + " " + DescOfPro3AndDescOfPro4
                'Other1 - other2
                Other1 = _dataset1.Tables(0).Rows(i)("Other1").ToString()
                Other2 = _dataset1.Tables(0).Rows(i)("Other2").ToString()
                ' Joined the same way as the descriptions; trimming the ends below turns an
                ' all-empty pair into an empty string, which is then skipped.
                Other1AndOther2 = Other1 + " " + Other2
                'number of properties securing mortgage
                NUMBERMORTGAGE = _dataset1.Tables(0).Rows(i)("NUMBERMORTGAGE").ToString()
                'mortgage acquisition  date
                ACQUISITIONDATE = _dataset1.Tables(0).Rows(i)("AcquisitionDate").ToString()


                'Set data to PDF form.data layer
                If Not String.IsNullOrEmpty(PayerFederalTin) Then Form1098.LENDERS_TIN_ = PayerFederalTin
                ' Names are trimmed before cutting, so leading spaces do not use up the
                ' 40-character limit.
                If Not String.IsNullOrEmpty(LendersFirstName) Then Form1098.LENDERS_firstname_ = StringUtil.GetLeft(LendersFirstName.Trim(), PDF_maxLine)
                If Not String.IsNullOrEmpty(LendersLatsName) Then Form1098.LENDERS_lastname_ = StringUtil.GetLeft(LendersLatsName.Trim(), PDF_maxLine)
                If Not String.IsNullOrEmpty(LendersName1) Then Form1098.LENDERS_name1_ = StringUtil.GetLeft(LendersName1.Trim(), PDF_maxLine)

                ' These two address lines are tested after trimming, so whitespace-only lines are
                ' skipped; the city, state and later fields are tested untrimmed.
                If Not String.IsNullOrEmpty(LendersStreetAddress1.Trim()) Then Form1098.LENDERS_street_address1_ = LendersStreetAddress1.Trim()
                If Not String.IsNullOrEmpty(LendersStreetAddress2.Trim()) Then Form1098.LENDERS_street_address2_ = LendersStreetAddress2.Trim()
                If Not String.IsNullOrEmpty(LendersCity) Then Form1098.LENDERS_city_ = LendersCity.Trim()
                If Not String.IsNullOrEmpty(LendersState) Then Form1098.LENDERS_state_ = LendersState.Trim()
                If Not String.IsNullOrEmpty(LendersCountry) Then Form1098.LENDERS_country_ = LendersCountry.Trim()
                If Not String.IsNullOrEmpty(LendersZip) Then Form1098.LENDERS_postal_code_ = LendersZip.Trim()
                If Not String.IsNullOrEmpty(LenderPhone) Then Form1098.LENDERS_telephone_number_ = LenderPhone
                If Not String.IsNullOrEmpty(LenderContactName) Then Form1098.LENDERS_contact_name_ = LenderContactName
                If Not String.IsNullOrEmpty(LenderEmail) Then Form1098.LENDERS_email_ = LenderEmail
                If Not String.IsNullOrEmpty(BorrowerSSN) Then Form1098.BORROWERS_TIN_ = BorrowerSSN
                ' The recipient name parts are assigned even when empty; the middle name is cut to
                ' one character and the suffix to four.
                Form1098.BORROWERS_name1_ = StringUtil.GetLeft(BorrowersFirstName.Trim(), PDF_maxLine)
                Form1098.BORROWERS_middle_ = StringUtil.GetLeft(BorrowersMiddleName.Trim(), 1)
                Form1098.BORROWERS_name2_ = StringUtil.GetLeft(BorrowersLastName.Trim(), PDF_maxLine)
                Form1098.BORROWERS_suffix_ = StringUtil.GetLeft(BorrowerSuffix.Trim(), 4)
                Form1098.BORROWERS_businessname_ = StringUtil.GetLeft(BorrowersName2.Trim(), PDF_maxLine)
                If Not String.IsNullOrEmpty(BorrowersStreetAddress1) Then Form1098.BORROWERS_address1_ = BorrowersStreetAddress1.Trim()
                If Not String.IsNullOrEmpty(BorrowersStreetAddress2) Then Form1098.BORROWERS_address2_ = BorrowersStreetAddress2.Trim()
                If Not String.IsNullOrEmpty(BorrowerCity) Then Form1098.BORROWERS_city_ = BorrowerCity.Trim()
                If Not String.IsNullOrEmpty(BorrowerState) Then Form1098.BORROWERS_state_ = BorrowerState.Trim()
                If Not String.IsNullOrEmpty(BorrowerCountry) Then Form1098.BORROWERS_country_ = BorrowerCountry.Trim()
                If Not String.IsNullOrEmpty(BorrowerZip) Then Form1098.BORROWERS_ZIP_ = BorrowerZip.Trim()
                If Not String.IsNullOrEmpty(BorrowerPhone) Then Form1098.Borrowers_phone_ = BorrowerPhone.Trim()
                If Not String.IsNullOrEmpty(BorrowerEmail) Then Form1098.Borrowers_email_ = BorrowerEmail.Trim()
                ' The three checkbox values and the account number are always assigned, including
                ' when false or empty.
                Form1098.VOID_ = VOIDED
                Form1098.CORRECTED_ = CORRECTED
                Form1098.address_securing_property_ = AddressSecuringProperty
                Form1098.Account_number_ = AcctNo
                ' Money columns go through PrintTaxForms.GetNumber, while the origination and
                ' acquisition dates are passed as the view's text.
                If Not String.IsNullOrEmpty(InterestPaid) Then Form1098.Mortgage_interest_ = PrintTaxForms.GetNumber(InterestPaid)
                If Not String.IsNullOrEmpty(OutstandingMortgage) Then Form1098.Outstanding_mortgage_ = PrintTaxForms.GetNumber(OutstandingMortgage)
                If Not String.IsNullOrEmpty(MortgageOriginationDate) Then Form1098.Mortgage_origination_date_ = (MortgageOriginationDate)
                If Not String.IsNullOrEmpty(RefundedInterest) Then Form1098.Refund_overpaid_interest_ = PrintTaxForms.GetNumber(RefundedInterest)
                If Not String.IsNullOrEmpty(MortgageInsurance) Then Form1098.Mortgage_insurance_premiums_ = PrintTaxForms.GetNumber(MortgageInsurance)
                If Not String.IsNullOrEmpty(PointsPaid) Then Form1098.Points_paid_ = PrintTaxForms.GetNumber(PointsPaid)
                ' Property description and the Other text are cut to 39 characters, one shorter
                ' than the name limit.
                If Not String.IsNullOrEmpty(DescProperty.Trim()) Then Form1098.Description_property1_ = StringUtil.GetLeft(DescProperty.Trim(), 39)
                If Not String.IsNullOrEmpty(Other1AndOther2.Trim()) Then Form1098.Other1_a = StringUtil.GetLeft((Other1AndOther2.Trim()), 39)
                ' Emptiness is tested on the trimmed count, but the untrimmed text is stored.
                If Not String.IsNullOrEmpty(NUMBERMORTGAGE.Trim()) Then Form1098.Number_properties_ = NUMBERMORTGAGE
                If Not String.IsNullOrEmpty(ACQUISITIONDATE) Then Form1098.Mortgage_acquisition_date_ = ACQUISITIONDATE

                ' Forms are added in row order, so the export keeps the order of the view rows.
                taxDataList.Add(Form1098)
                MyMsg.FlushMemory()

            Next
            Return taxDataList

        Catch ex As Exception
            Dim innerMessage As String = String.Empty
            If ex.InnerException IsNot Nothing Then
                innerMessage = ex.InnerException.Message
            End If
            BaseExcelExport.WriteLog("1098 Collect Data", ex.Message, ex.StackTrace, innerMessage)

            Return Nothing
        End Try
    End Function


End Class
