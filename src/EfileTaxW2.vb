' Builds SQL text that selects W-2 filers, recipients and per-form rows, and turns rows held in
' the shared Dt table into W-2 form objects written to a spreadsheet for electronic filing. The
' query methods only build and return strings; they run nothing. The export path is PrepareW2,
' then EfileW2, then GetTaxData. PrepareW2 decrypts SSN and federal id columns in Dt in place.
' EfileW2 copies Dt into _dataset1, clears Dt, and calls GetTaxData, which reads _dataset1 row by
' row into the form objects. Dt and BPrintError are Shared, so every instance reads and writes the
' same rows and the same failure flag.
Imports LanraNix.Utilities
Imports FireFormInterfaces
Imports ImportExport.Efile
Imports System.IO

Public Class EfileTaxW2
    Inherits BaseVm

    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Built anew by every EfileW2 call from a copy of Dt. GetTaxData reads only its first table,
    ''' so GetTaxData works only after EfileW2 has filled it.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Emptied by EfileW2 on both its success path and its failure path.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Shared across all instances and cleared by EfileW2 whether the export succeeds or fails. Any
    ''' rows it needs must be loaded again before the next export.
    ''' </summary>
    Public Shared Dt As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Only ever set to True in this class, on an EfileW2 failure. Because it is Shared, it stays
    ''' True for every instance until code elsewhere resets it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    ''' <summary>
    ''' Each constructor fills at most one of _currMdiHostVm and CurrFilerVm and leaves the other
    ''' Nothing. The W-2 query and export methods below depend on neither.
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
    ''' Returns one row per filer that has at least one W-2 form row, limited to business entities
    ''' with country code 'US' and entity type 'C'. The isEfiled argument is read but never written
    ''' back, despite being ByRef.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            Dim sql As String
            sql = "SELECT f.Id, bus.EntityName1 
                    FROM Filer f 
                    INNER JOIN Recipient r ON f.id = r.FilerId 
                    INNER Join IrsFormDataW2 frm ON r.Id = frm.RecipientId 
                    INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                    WHERE bus.AddressCountryCode = 'US' 
                    AND bus.EntityType = 'C' "

            ' Only 0 and 1 add an IsEFile filter. Any other value, such as 2, leaves both e-filed
            ' and not-yet-e-filed forms in the result.
            If isEfiled = 0 Then
                sql = sql & " And frm.IsEFile = 0 "
            End If

            If isEfiled = 1 Then
                sql = sql & " And frm.IsEFile = 1 "
            End If

            ' Grouping collapses the joined rows, so a filer with three recipients or three W-2
            ' forms still appears once.
            sql = sql & " GROUP BY f.Id, bus.EntityName1;"

            Return sql
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The appended joins and WHERE clause use the aliases f and r, so the RecipientsByForm prefix
    ''' text has to define them. The isEfiled values behave as in GetFilerByFormType: 0 or 1 filter,
    ''' anything else does not.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim sql As String = BaseExcelExport.RecipientsByForm & " INNER JOIN IrsFormDataW2 frm ON r.Id = frm.RecipientId "
            ' The WHERE clause starts here, which is why the e-file conditions that follow begin
            ' with And. filerId is an Integer, so only digits reach the SQL text.
            sql = sql & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE f.id = " & filerId

            If isEfiled = 0 Then
                sql = sql & " And frm.IsEFile = 0 "
            End If

            If isEfiled = 1 Then
                sql = sql & " And frm.IsEFile = 1 "
            End If

            ' Matching is exact and case-sensitive. For example, "Company Name" orders by
            ' EntityName2. Any unlisted text, an empty string or Nothing falls to the Else branch
            ' and sorts by TaxId, the same as "TIN".
            If sort = "TIN" Then
                sql = sql & " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                sql = sql & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                sql = sql & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                sql = sql & " ORDER BY bus.EntityName2"
            Else
                sql = sql & " ORDER BY bus.TaxId"
            End If

            Return sql
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects every view column for the single form row whose Id equals formId. formId is pasted
    ''' into the SQL unchanged, so it must already be the numeric id text.
    ''' </summary>
    Public Function PrepareW2ByRecipients(ByRef formId As String) As String
        Try
            Dim sql As String
            sql = "select viewIrs.* FROM viewFormW2PerRecipientPerFiler viewIrs WHERE viewIrs.Id = " & formId
            Return sql
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects all W-2 view rows whose CompFedId equals filerId. isEfiled is a String compared with
    ''' a number, so Visual Basic converts it: "0" and "1" add a filter, "2" adds none, and
    ''' non-numeric text throws, which makes the method return Nothing.
    ''' </summary>
    Public Function PrepareW2ByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim sql As String
            sql = "select viewIrs.* FROM viewFormW2PerRecipientPerFiler viewIrs WHERE viewIrs.CompFedId = " & filerId
            If isEfiled = 0 Then
                sql = sql & " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                sql = sql & " And viewIrs.IsEFile = 1;"
            End If
            Return sql
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DataTable.Clear drops the rows but keeps the columns, so the next fill of Dt keeps its
    ''' schema.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Overwrites R_SSN and FEDERALID in Dt with their decrypted text. Each call decrypts again, so
    ''' call it once per fill of Dt. It affects the export only if it runs before EfileW2 copies and
    ''' clears Dt.
    ''' </summary>
    Public Sub PrepareW2()
        For i As Integer = 0 To Dt.Rows.Count - 1
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Exports the rows currently in Dt as W-2 e-file data. On success it returns the path of the
    ''' temp spreadsheet. On any failure it shows a message, sets BPrintError, clears the tables,
    ''' logs the error and returns String.Empty, so callers can tell the two cases apart by an empty
    ''' result.
    ''' </summary>
    Public Function EfileW2() As String
        Try
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            Dim tbl As DataTable
            ' Copy duplicates both schema and rows, so clearing the shared Dt two lines later does
            ' not empty the export source.
            tbl = Dt.Copy
            _dataset1.Tables.Add(tbl)

            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            ' The same spreadsheet is kept under two names: a "W2-" prefixed temp file in
            ' UserTempPath, and this fixed name in EfileFolderPath.
            Dim fileName As String = "W2_forEfile.xlsx"
            Dim tempSpreadsheetPath As String = Path.Combine(UserTempPath, "W2-" & EfileSpreadsheet)
            Dim newExcelExport As ExportExcelData = New ExportExcelData()

            Dim efileDataList As New List(Of Object)
            ' GetTaxData returns Nothing when any row fails and logs the cause. One further
            ' attempt is made on the same rows; if that also gives Nothing, the throw below sends
            ' control to the Catch block.
            efileDataList = GetTaxData(_dataset1.Tables(0).Rows.Count)

            If efileDataList Is Nothing Then
                efileDataList = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If efileDataList Is Nothing Then
                Throw New InvalidOperationException("W-2 tax data could not be collected. See the log for details.")
            End If

            ' Writes the list of late-bound W-2 objects into the temp spreadsheet; the export
            ' works from those objects, not from the DataTable.
            newExcelExport.Export(efileDataList, tempSpreadsheetPath, Nothing, Nothing)
            MyMsg.FlushMemory()

            ' The True argument overwrites a file of the same name left by an earlier export. The
            ' temp file stays in place, and its path is what this method returns.
            File.Copy(tempSpreadsheetPath, Path.Combine(EfileFolderPath, fileName), True)
            ' Once the spreadsheet exists, the copied rows are no longer needed, so the rows of
            ' the copied table are released.
            _dataset1.Tables(0).Clear()

            Return tempSpreadsheetPath
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()

            ' The inner exception message is logged when there is one, otherwise an empty string.
            BaseExcelExport.WriteLog("W-2 Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))

            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds one W-2 object per row of _dataset1's first table, for rows 0 to numberOfForms - 1.
    ''' Properties are set late-bound on Object, so a property name the form type lacks fails only
    ''' at run time. Any exception in any row logs the error and returns Nothing, discarding the
    ''' forms already built.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim efileDataList As New List(Of Object)

        Dim txtEmployerId As String
        Dim txtEmployerName As String
        Dim txtEmployerAddress1 As String
        Dim txtEmployerAddress2 As String
        Dim txtEmployerCity As String
        Dim txtEmployerState As String
        Dim txtEmployerZip As String
        Dim txtEmployerCountry As String = String.Empty
        Dim txtKindOfPayer As String
        Dim txtKindOfEmployer As String
        Dim txtEmployerPhone As String
        Dim txtEmployerContactName As String
        Dim txtEmployerEmail As String
        Dim txtCodeA As String
        Dim txtCodeB As String
        Dim txtCodeC As String
        Dim txtOtherAmtA As String
        Dim txtOtherAmtB As String
        Dim txtOtherAmtC As String

        Dim txtRecFirstName As String
        Dim txtRecMiddleName As String
        Dim txtRecLastName As String
        Dim txtRecSuffix As String
        Dim txtRecAddress1 As String
        Dim txtRecAddress2 As String
        Dim txtRecCity As String
        Dim txtRecState As String
        Dim txtRecZip As String
        Dim txtRecCountry As String = String.Empty
        Dim txtRecSsn As String
        Dim txtRecPhone As String
        Dim txtRecEmail As String
        Dim txtAmtA As String
        Dim txtAmtB As String

        Dim chkVoidInd As Boolean
        Dim txtControlNumber As String
        Dim txtWages As String
        Dim txtFederalTaxWithheld As String
        Dim txtSocialSecurityWages As String
        Dim txtSocialSecurityTaxWithheld As String
        Dim txtMedicareWages As String
        Dim txtMedicareTaxWithheld As String
        Dim txtSocialSecurityTips As String
        Dim txtAllocatedTips As String
        Dim txtDependentCareBenefits As String
        Dim txtNonqualifiedPlans As String
        Dim txtAmtC As String

        Dim chkstatutoryemployee As Boolean
        Dim chkretirementplan As Boolean
        Dim chkthirdpartysickpay As Boolean

        Dim txtOtherC As String
        Dim txtOtherB As String
        Dim txtOtherA As String
        Dim txtCodeD As String
        Dim txtAmtD As String
        ' This conversion sits outside the Try block. A non-numeric SoftwareTaxYear therefore
        ' throws straight to EfileW2's Catch instead of returning Nothing.
        Dim year As Short = Convert.ToInt16(SoftwareTaxYear)

        Try

            For intRowCount As Int32 = 0 To numberOfForms - 1
                ' A fresh form object is created for each row, so no values carry over from one
                ' recipient to the next.
                Dim formItemW2 As Object = FireFormTypes.GetNewFromInterfaceName(year, "IW_2")

                txtEmployerId = _dataset1.Tables(0).Rows(intRowCount)("FEDERALID").ToString
                txtEmployerName = _dataset1.Tables(0).Rows(intRowCount)("P_NAME").ToString
                txtEmployerAddress1 = _dataset1.Tables(0).Rows(intRowCount)("P_ADDRLN1").ToString
                txtEmployerAddress2 = _dataset1.Tables(0).Rows(intRowCount)("P_ADDRLN2").ToString
                txtEmployerCity = _dataset1.Tables(0).Rows(intRowCount)("FilerCity").ToString
                txtEmployerState = _dataset1.Tables(0).Rows(intRowCount)("FilerState").ToString
                txtEmployerZip = _dataset1.Tables(0).Rows(intRowCount)("FilerZip").ToString
                txtEmployerCountry = String.Empty
                ' A non-blank zip is read as a four-character country prefix followed by the zip.
                ' For example, "US, 12345" keeps "12345" after Remove(0, 4), and the prefix with
                ' ", " removed becomes the country code. A non-blank value shorter than four
                ' characters makes Remove throw, which fails the whole batch.
                If Not String.IsNullOrEmpty(txtEmployerZip.Trim) Then
                    txtEmployerCountry = StringUtil.GetLeft(txtEmployerZip, 4)
                    txtEmployerCountry = Replace(txtEmployerCountry, ", ", "")
                    txtEmployerZip = txtEmployerZip.Remove(0, 4)
                End If
                txtKindOfPayer = _dataset1.Tables(0).Rows(intRowCount)("CompKindOfPayer").ToString
                txtKindOfEmployer = _dataset1.Tables(0).Rows(intRowCount)("CompKindOfEmployer").ToString
                txtEmployerPhone = _dataset1.Tables(0).Rows(intRowCount)("Phone").ToString
                txtEmployerContactName = _dataset1.Tables(0).Rows(intRowCount)("CompContactName").ToString
                txtEmployerEmail = _dataset1.Tables(0).Rows(intRowCount)("CompContactEmail").ToString

                txtRecSsn = _dataset1.Tables(0).Rows(intRowCount)("R_SSN").ToString
                txtRecFirstName = _dataset1.Tables(0).Rows(intRowCount)("R_FNAME").ToString
                txtRecMiddleName = _dataset1.Tables(0).Rows(intRowCount)("R_MNAME").ToString
                txtRecLastName = _dataset1.Tables(0).Rows(intRowCount)("R_LNAME").ToString
                txtRecSuffix = _dataset1.Tables(0).Rows(intRowCount)("R_SUFFIX").ToString
                txtRecAddress1 = _dataset1.Tables(0).Rows(intRowCount)("RecAddress1").ToString
                txtRecAddress2 = _dataset1.Tables(0).Rows(intRowCount)("RecAddress2").ToString
                txtRecCity = _dataset1.Tables(0).Rows(intRowCount)("RecCity").ToString
                txtRecState = _dataset1.Tables(0).Rows(intRowCount)("RecState").ToString
                txtRecZip = _dataset1.Tables(0).Rows(intRowCount)("RecZip").ToString
                txtRecCountry = String.Empty
                If Not String.IsNullOrEmpty(txtRecZip.Trim) Then
                    txtRecCountry = StringUtil.GetLeft(txtRecZip, 4)
                    txtRecCountry = Replace(txtRecCountry, ", ", "")
                    txtRecZip = txtRecZip.Remove(0, 4)
                End If
                ' When the recipient state is blank, the city text is used in its place. A row
                ' with city "Toronto" and no state therefore sends "Toronto" as the state.
                If String.IsNullOrEmpty(txtRecState.Trim) Then
                    txtRecState = txtRecCity
                End If
                txtRecPhone = _dataset1.Tables(0).Rows(intRowCount)("RecPhone").ToString
                txtRecEmail = _dataset1.Tables(0).Rows(intRowCount)("RecEmail").ToString

                ' Assigning text to a Boolean makes Visual Basic convert it. "True", "False" and
                ' numeric text work, while an empty value (which is what a DBNull column gives
                ' after ToString) throws and fails the whole batch.
                chkVoidInd = _dataset1.Tables(0).Rows(intRowCount)("IsVoid").ToString
                chkstatutoryemployee = _dataset1.Tables(0).Rows(intRowCount)("IsStatutoryEmployee").ToString
                chkretirementplan = _dataset1.Tables(0).Rows(intRowCount)("IsRetirementPlan").ToString
                chkthirdpartysickpay = _dataset1.Tables(0).Rows(intRowCount)("IsThirdPartySickPay").ToString
                txtControlNumber = _dataset1.Tables(0).Rows(intRowCount)("ACCT_NO").ToString
                txtWages = _dataset1.Tables(0).Rows(intRowCount)("Wages").ToString
                txtFederalTaxWithheld = _dataset1.Tables(0).Rows(intRowCount)("FEDTX_WH").ToString
                txtSocialSecurityWages = _dataset1.Tables(0).Rows(intRowCount)("SS_WAGES").ToString
                txtSocialSecurityTaxWithheld = _dataset1.Tables(0).Rows(intRowCount)("SSTX_WH").ToString
                txtMedicareWages = _dataset1.Tables(0).Rows(intRowCount)("MED_WAGES").ToString
                txtMedicareTaxWithheld = _dataset1.Tables(0).Rows(intRowCount)("MEDTX_WH").ToString
                txtSocialSecurityTips = _dataset1.Tables(0).Rows(intRowCount)("SS_TIPS").ToString
                txtAllocatedTips = _dataset1.Tables(0).Rows(intRowCount)("ALLOC_TIPS").ToString
                txtDependentCareBenefits = _dataset1.Tables(0).Rows(intRowCount)("DEP_BENF").ToString
                txtNonqualifiedPlans = _dataset1.Tables(0).Rows(intRowCount)("NON_PLAN").ToString
                txtCodeA = _dataset1.Tables(0).Rows(intRowCount)("CodeA").ToString
                txtAmtA = _dataset1.Tables(0).Rows(intRowCount)("AmtA").ToString
                txtCodeB = _dataset1.Tables(0).Rows(intRowCount)("CodeB").ToString
                txtAmtB = _dataset1.Tables(0).Rows(intRowCount)("AmtB").ToString
                txtCodeC = _dataset1.Tables(0).Rows(intRowCount)("CodeC").ToString
                txtAmtC = _dataset1.Tables(0).Rows(intRowCount)("AmtC").ToString
                txtCodeD = _dataset1.Tables(0).Rows(intRowCount)("CodeD").ToString
                txtAmtD = _dataset1.Tables(0).Rows(intRowCount)("AmtD").ToString

                ' OtherLine1 reaches Other_a_ through txtOtherA, and so on up to OtherLine3
                ' and Other_c_. OtherAmtLine1 to 3 (txtOtherAmtA to txtOtherAmtC) also
                ' map to a to c, so each description stays paired with its amount.
                txtOtherA = _dataset1.Tables(0).Rows(intRowCount)("OtherLine1").ToString
                txtOtherB = _dataset1.Tables(0).Rows(intRowCount)("OtherLine2").ToString
                txtOtherC = _dataset1.Tables(0).Rows(intRowCount)("OtherLine3").ToString

                txtOtherAmtA = _dataset1.Tables(0).Rows(intRowCount)("OtherAmtLine1").ToString
                txtOtherAmtB = _dataset1.Tables(0).Rows(intRowCount)("OtherAmtLine2").ToString
                txtOtherAmtC = _dataset1.Tables(0).Rows(intRowCount)("OtherAmtLine3").ToString

                Dim txtTtoc1 As String = _dataset1.Tables(0).Rows(intRowCount)("TTOC1").ToString
                Dim txtTtoc2 As String = _dataset1.Tables(0).Rows(intRowCount)("TTOC2").ToString

                ' The form carries two state and local slots: columns ending in 1 feed the "a"
                ' properties, and columns ending in 2 feed the "b" properties.
                Dim txtStateA As String = _dataset1.Tables(0).Rows(intRowCount)("StateCode1").ToString
                Dim txtStateIdA As String = _dataset1.Tables(0).Rows(intRowCount)("StateId1").ToString
                Dim chkstatefiling1 As Boolean = _dataset1.Tables(0).Rows(intRowCount)("IsStateFiling1").ToString
                Dim txtStateWagesA As String = _dataset1.Tables(0).Rows(intRowCount)("AmtStateWages1").ToString
                Dim txtStateIncomeTaxA As String = _dataset1.Tables(0).Rows(intRowCount)("AmtStateIncome1").ToString
                Dim txtLocalWagesA As String = _dataset1.Tables(0).Rows(intRowCount)("AmtLocalWages1").ToString
                Dim txtLocalIncomeTaxA As String = _dataset1.Tables(0).Rows(intRowCount)("AmtLocalIncome1").ToString
                Dim txtLocalityA As String = _dataset1.Tables(0).Rows(intRowCount)("LocalityName1").ToString
                Dim txtStateB As String = _dataset1.Tables(0).Rows(intRowCount)("StateCode2").ToString
                Dim txtStateIdB As String = _dataset1.Tables(0).Rows(intRowCount)("StateId2").ToString
                Dim chkstatefiling2 As Boolean = _dataset1.Tables(0).Rows(intRowCount)("IsStateFiling2").ToString
                Dim txtStateWagesB As String = _dataset1.Tables(0).Rows(intRowCount)("AmtStateWages2").ToString
                Dim txtStateIncomeTaxB As String = _dataset1.Tables(0).Rows(intRowCount)("AmtStateIncome2").ToString
                Dim txtLocalWagesB As String = _dataset1.Tables(0).Rows(intRowCount)("AmtLocalWages2").ToString
                Dim txtLocalIncomeTaxB As String = _dataset1.Tables(0).Rows(intRowCount)("AmtLocalIncome2").ToString
                Dim txtLocalityB As String = _dataset1.Tables(0).Rows(intRowCount)("LocalityName2").ToString

                formItemW2.VOID_ = chkVoidInd
                formItemW2.Employer_ID_number_ = txtEmployerId
                ' The employer name is trimmed first, then cut to at most 40 characters.
                formItemW2.Employers_Name_ = StringUtil.GetLeft(txtEmployerName.Trim(), 40)
                formItemW2.Employers_address_1_ = txtEmployerAddress1.Trim
                formItemW2.Employers_address_2_ = txtEmployerAddress2.Trim
                formItemW2.Employers_city_ = txtEmployerCity.Trim
                formItemW2.Employers_state_ = txtEmployerState.Trim
                formItemW2.Employers_country_code_ = txtEmployerCountry.Trim
                formItemW2.Employers_ZIP_code_ = txtEmployerZip.Trim
                formItemW2.Payers_phone_ = txtEmployerPhone.Trim
                formItemW2.Employers_contact_name_ = txtEmployerContactName.Trim
                formItemW2.Payer_email_ = txtEmployerEmail.Trim
                ' The SSN and employer id go out untrimmed and exactly as held in the row; they
                ' are plain text only if PrepareW2 ran before EfileW2.
                formItemW2.Employee_social_number_ = txtRecSsn
                formItemW2.Employees_first_name_ = txtRecFirstName.Trim
                formItemW2.Employees_initial_ = txtRecMiddleName.Trim
                formItemW2.Employees_last_name_ = txtRecLastName.Trim
                formItemW2.Employees_suffix_ = txtRecSuffix.Trim
                formItemW2.Employees_address_1_ = txtRecAddress1.Trim
                formItemW2.Employees_address_2_ = txtRecAddress2.Trim
                formItemW2.Employees_city_ = txtRecCity.Trim()
                formItemW2.Employees_state_ = txtRecState.Trim()
                formItemW2.Employees_ZIP_code_ = txtRecZip.Trim
                formItemW2.Employees_country_ = txtRecCountry.Trim
                formItemW2.Recipient_phone_ = txtRecPhone.Trim
                formItemW2.Recipient_email_ = txtRecEmail.Trim
                formItemW2.Control_number_ = txtControlNumber.Trim()
                formItemW2.Retirement_plan_ = chkretirementplan
                formItemW2.Statutory_employee_ = chkstatutoryemployee
                formItemW2.Thirdparty_sick_pay_ = chkthirdpartysickpay
                ' Money fields are set only when their text is non-empty; otherwise the property
                ' keeps the value the new form object started with. The test is IsNullOrEmpty, not
                ' whitespace, so text of only spaces still reaches GetNumber.
                If Not String.IsNullOrEmpty(txtWages) Then formItemW2.Wages_tips_other_ = PrintTaxForms.GetNumber(txtWages)
                If Not String.IsNullOrEmpty(txtFederalTaxWithheld) Then formItemW2.Federal_tax_withheld_ = PrintTaxForms.GetNumber(txtFederalTaxWithheld)
                If Not String.IsNullOrEmpty(txtSocialSecurityWages) Then formItemW2.Social_security_wages_ = PrintTaxForms.GetNumber(txtSocialSecurityWages)
                If Not String.IsNullOrEmpty(txtSocialSecurityTaxWithheld) Then formItemW2.Social_security_withheld_ = PrintTaxForms.GetNumber(txtSocialSecurityTaxWithheld)
                If Not String.IsNullOrEmpty(txtMedicareWages) Then formItemW2.Medicare_wages_tips_ = PrintTaxForms.GetNumber(txtMedicareWages)
                If Not String.IsNullOrEmpty(txtMedicareTaxWithheld) Then formItemW2.Medicare_tax_withheld_ = PrintTaxForms.GetNumber(txtMedicareTaxWithheld)
                If Not String.IsNullOrEmpty(txtSocialSecurityTips) Then formItemW2.Social_security_tips_ = PrintTaxForms.GetNumber(txtSocialSecurityTips)
                If Not String.IsNullOrEmpty(txtAllocatedTips) Then formItemW2.Allocated_tips_ = PrintTaxForms.GetNumber(txtAllocatedTips)
                If Not String.IsNullOrEmpty(txtDependentCareBenefits) Then formItemW2.Dependent_care_benefits_ = PrintTaxForms.GetNumber(txtDependentCareBenefits)
                If Not String.IsNullOrEmpty(txtNonqualifiedPlans) Then formItemW2.Nonqualified_457_ = PrintTaxForms.GetNumber(txtNonqualifiedPlans)
                ' Box 12 codes are always assigned, even when empty, while each paired amount is
                ' set only when present. A code with no amount can therefore reach the form.
                formItemW2._12_code_a_ = txtCodeA.Trim()
                If Not String.IsNullOrEmpty(txtAmtA) Then formItemW2._12_amt_a_ = PrintTaxForms.GetNumber(txtAmtA)
                formItemW2._12_code_b_ = txtCodeB.Trim()
                If Not String.IsNullOrEmpty(txtAmtB) Then formItemW2._12_amt_b_ = PrintTaxForms.GetNumber(txtAmtB)
                formItemW2._12_code_c_ = txtCodeC.Trim()
                If Not String.IsNullOrEmpty(txtAmtC) Then formItemW2._12_amt_c_ = PrintTaxForms.GetNumber(txtAmtC)
                formItemW2._12_code_d_ = txtCodeD.Trim()
                If Not String.IsNullOrEmpty(txtAmtD) Then formItemW2._12_amt_d_ = PrintTaxForms.GetNumber(txtAmtD)
                formItemW2.Other_a_ = txtOtherA.Trim()
                formItemW2.Other_b_ = txtOtherB.Trim()
                formItemW2.Other_c_ = txtOtherC.Trim()
                If Not String.IsNullOrEmpty(txtOtherAmtA) Then formItemW2.Other_amt_a_ = PrintTaxForms.GetNumber(txtOtherAmtA)
                If Not String.IsNullOrEmpty(txtOtherAmtB) Then formItemW2.Other_amt_b_ = PrintTaxForms.GetNumber(txtOtherAmtB)
                If Not String.IsNullOrEmpty(txtOtherAmtC) Then formItemW2.Other_amt_c_ = PrintTaxForms.GetNumber(txtOtherAmtC)
                formItemW2.TTOC_1_ = txtTtoc1.Trim()
                formItemW2.TTOC_2_ = txtTtoc2.Trim()
                formItemW2.State_filing_a_ = chkstatefiling1
                formItemW2.StatePayers_state_a1_ = txtStateA.Trim()
                formItemW2.Employers_state_ID_no_a_ = txtStateIdA.Trim()
                If Not String.IsNullOrEmpty(txtStateWagesA) Then formItemW2.State_wages_tips_a_ = PrintTaxForms.GetNumber(txtStateWagesA)
                If Not String.IsNullOrEmpty(txtStateIncomeTaxA) Then formItemW2.State_income_tax_a_ = PrintTaxForms.GetNumber(txtStateIncomeTaxA)
                If Not String.IsNullOrEmpty(txtLocalWagesA) Then formItemW2.Local_wages_tips_a_ = PrintTaxForms.GetNumber(txtLocalWagesA)
                If Not String.IsNullOrEmpty(txtLocalIncomeTaxA) Then formItemW2.Local_income_tax_a_ = PrintTaxForms.GetNumber(txtLocalIncomeTaxA)
                formItemW2.Locality_name_a_ = txtLocalityA.Trim()
                formItemW2.State_filing_b_ = chkstatefiling2
                formItemW2.StatePayers_state_b1_ = txtStateB.Trim()
                formItemW2.Employers_state_ID_no_b_ = txtStateIdB.Trim()
                If Not String.IsNullOrEmpty(txtStateWagesB) Then formItemW2.State_wages_tips_b_ = PrintTaxForms.GetNumber(txtStateWagesB)
                If Not String.IsNullOrEmpty(txtStateIncomeTaxB) Then formItemW2.State_income_tax_b_ = PrintTaxForms.GetNumber(txtStateIncomeTaxB)
                If Not String.IsNullOrEmpty(txtLocalWagesB) Then formItemW2.Local_wages_tips_b_ = PrintTaxForms.GetNumber(txtLocalWagesB)
                If Not String.IsNullOrEmpty(txtLocalIncomeTaxB) Then formItemW2.Local_income_tax_b_ = PrintTaxForms.GetNumber(txtLocalIncomeTaxB)
                formItemW2.Locality_name_b_ = txtLocalityB.Trim()

                ' Maps the stored kind-of-payer label to a one-letter code by exact text match;
                ' for example, "944 (Annual)" becomes "F". An unmatched label leaves
                ' Kind_of_Payer_ unset rather than failing the row.
                If txtKindOfPayer = "941 (Regular)" Then
                    formItemW2.Kind_of_Payer_ = "R"
                ElseIf txtKindOfPayer = "943 (Agricultural)" Then
                    formItemW2.Kind_of_Payer_ = "A"
                ElseIf txtKindOfPayer = "944 (Annual)" Then
                    formItemW2.Kind_of_Payer_ = "F"
                ElseIf txtKindOfPayer = "Military" Then
                    formItemW2.Kind_of_Payer_ = "M"
                ElseIf txtKindOfPayer = "Railroad (CT-1)" Then
                    formItemW2.Kind_of_Payer_ = "X"
                ElseIf txtKindOfPayer = "Medicare Govt. Emp." Then
                    formItemW2.Kind_of_Payer_ = "Q"
                ElseIf txtKindOfPayer = "Household Employer" Then
                    formItemW2.Kind_of_Payer_ = "H"
                End If

                ' Same exact-match mapping for kind of employer; for example, "State/local 501c"
                ' becomes "Y". Any other text leaves Kind_of_Employer_ unset.
                If txtKindOfEmployer = "None Apply" Then
                    formItemW2.Kind_of_Employer_ = "N"
                ElseIf txtKindOfEmployer = "Federal govt." Then
                    formItemW2.Kind_of_Employer_ = "F"
                ElseIf txtKindOfEmployer = "State/local non-501c" Then
                    formItemW2.Kind_of_Employer_ = "S"
                ElseIf txtKindOfEmployer = "State/local 501c" Then
                    formItemW2.Kind_of_Employer_ = "Y"
                ElseIf txtKindOfEmployer = "501c non-govt." Then
                    formItemW2.Kind_of_Employer_ = "T"
                End If

                ' Forms are added in row order, so the spreadsheet rows follow the order of the
                ' rows copied from Dt.
                efileDataList.Add(formItemW2)

                MyMsg.FlushMemory()
            Next

            Return efileDataList

        Catch ex As Exception
            ' The batch is all-or-nothing: the error is logged, and Nothing tells EfileW2 to try
            ' again once and then fail.
            BaseExcelExport.WriteLog("W-2 Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))

            Return Nothing
        End Try
    End Function

End Class
