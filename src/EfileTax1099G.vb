' Builds SQL text for choosing filers, recipients and uncorrected 1099-G form rows, and turns rows
' held in the shared table Dt into a spreadsheet of 1099-G records for e-filing. The query
' builders only return strings and never run them. The export needs this order: fill Dt with view
' rows, call Prepare1099G once to decrypt the two TIN columns in place, then call Efile1099G.
' Efile1099G copies Dt into a private DataSet, clears Dt, and has GetTaxData map each row to a
' form object before the export writes the file. Dt and BPrintError are Shared, so every instance
' reads and clears the same rows and sees the same error flag.
Imports LanraNix.Utilities
Imports ImportExport.Efile
Imports FireFormInterfaces

Public Class EfileTax1099G
    Inherits BaseVm

    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Shared input table for Prepare1099G and Efile1099G. Its rows are emptied by ClearDtTable and
    ''' by Efile1099G on both success and failure, so callers must reload it before each export.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' This class only ever sets it to True, when Efile1099G fails. Because it is Shared, one
    ''' failed run leaves it True for every instance.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Protected DtListbox As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Each of the two argument constructors stores one context object and leaves the other
    ''' Nothing. The parameterless constructor stores neither.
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
    ''' Returns a query listing each filer (Id, EntityName1) that has at least one uncorrected
    ''' 1099-G for any of its recipients, limited to filers whose business entity has country code
    ''' 'US' and entity type 'C'. GROUP BY collapses one row per form into one row per filer. The
    ''' ByRef argument is only read.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            Dim strSql As String
            strSql = "SELECT f.Id, bus.EntityName1 
                    FROM Filer f 
                    INNER JOIN Recipient r ON f.id = r.FilerId 
                    INNER JOIN IrsFormData1099G frm ON r.Id = frm.RecipientId 
                    INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                    WHERE bus.AddressCountryCode = 'US' 
                    AND bus.EntityType = 'C' 
                    AND frm.IsCorrected = 0 "
            ' isEfiled 0 keeps only forms not yet e-filed and 1 keeps only e-filed forms. Any
            ' other value, such as 2, adds no filter, so both kinds are listed.
            If isEfiled = 0 Then strSql += " And frm.IsEFile = 0 "
            If isEfiled = 1 Then strSql += " And frm.IsEFile = 1 "
            strSql += " GROUP BY f.Id, bus.EntityName1;"
            Return strSql
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends joins to the base text from BaseExcelExport.RecipientsByForm(). That base must leave
    ''' the query open for more joins and must alias the filer as f and the recipient as r, because
    ''' both aliases are used here. filerId is concatenated as a number. isEfiled filters exactly as
    ''' in GetFilerByFormType.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim strSql As String
            strSql = BaseExcelExport.RecipientsByForm()
            strSql += " INNER JOIN IrsFormData1099G frm ON r.Id = frm.RecipientId "
            ' The business entity is joined through r.RecipientEntityId here, not the filer's
            ' entity, so every ORDER BY column below sorts by recipient data.
            strSql += " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
            If isEfiled = 0 Then strSql += " And frm.IsEFile = 0 "
            If isEfiled = 1 Then strSql += " And frm.IsEFile = 1 "
            ' Only the four listed captions choose a column. Any other text, including Nothing,
            ' falls through to the TaxId order, the same as "TIN".
            If sort = "TIN" Then
                strSql += " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strSql += " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strSql += " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                strSql += " ORDER BY bus.EntityName2"
            Else
                strSql += " ORDER BY bus.TaxId"
            End If
            Return strSql
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a query for the view rows of one uncorrected form. formId is pasted in as text, so
    ''' it must hold a numeric Id or the query text will not select by Id.
    ''' </summary>
    Public Function Prepare1099GByRecipients(ByRef formId As String) As String
        Try
            Dim strSql As String
            strSql = "select viewIrs.* FROM viewForm1099gPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId

            Return strSql
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all uncorrected view rows for one filer, matched on CompFedId. isEfiled is a String
    ''' compared with Integer literals, so VB converts it to a number. "0" or "1" adds the filter,
    ''' and "2" adds nothing. Non-numeric text such as "" throws InvalidCastException, which is
    ''' caught and returns Nothing.
    ''' </summary>
    Public Function Prepare1099GByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim strSql As String
            strSql = "select viewIrs.* FROM viewForm1099gPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId
            ' The terminating semicolon is appended only when a filter is added. With no filter,
            ' the text ends after the CompFedId value.
            If isEfiled = 0 Then strSql += " And viewIrs.IsEFile = 0;"
            If isEfiled = 1 Then strSql += " And viewIrs.IsEFile = 1;"
            Return strSql
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DataTable.Clear removes the rows but keeps the columns, so Dt can be refilled with the same
    ''' schema.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Decrypts R_SSN and FEDERALID in place for every row of Dt. GetTaxData copies these values as
    ''' they stand into the form's TIN fields, so this must run before Efile1099G. Calling it twice
    ''' would pass already-decrypted text back to Decrypt.
    ''' </summary>
    Public Sub Prepare1099G()
        For i As Integer = 0 To Dt.Rows.Count - 1
            Dt.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i).Item("R_SSN").ToString())
            Dt.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i).Item("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Runs the export for whatever rows are in Dt and returns the temporary spreadsheet path. On
    ''' any failure it shows a message, sets BPrintError, logs, and returns String.Empty. The
    ''' caller's Dt and DtListbox rows are cleared on both paths.
    ''' </summary>
    Public Function Efile1099G() As String
        Try
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A copy is needed because Dt is cleared two lines below. The copy keeps both schema
            ' and rows and becomes Tables(0), which GetTaxData indexes.
            Dim ds As DataTable = Dt.Copy()
            _dataset1.Tables.Add(ds)
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            Dim baseNm1 = "1099G_forEfile.xlsx"
            ' The file is first written under UserTempPath with "1099G-" prefixed to
            ' EfileSpreadsheet. That temporary path is what the method returns.
            Dim path1 As String = System.IO.Path.Combine(UserTempPath, "1099G-" & EfileSpreadsheet)
            Dim taxData = New List(Of Object)
            ' GetTaxData returns Nothing on any row error, so it is tried once more. If it
            ' fails again, nothing is exported.
            taxData = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If taxData Is Nothing Then
                taxData = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            ' Throwing here lands in this method's own Catch, so the user sees this message and it
            ' is logged like any other failure.
            If taxData Is Nothing Then
                Throw New InvalidOperationException("1099-G tax data could not be collected. See the log for details.")
            End If
            Dim exporter = New ExportExcelData()
            exporter.Export(taxData, path1, Nothing, Nothing)
            MyMsg.FlushMemory()
            ' The file is copied to EfileFolderPath under the fixed name 1099G_forEfile.xlsx,
            ' replacing any earlier file of that name. If the copy fails, the method returns
            ' String.Empty even though the temporary file was already written.
            System.IO.File.Copy(path1, System.IO.Path.Combine(EfileFolderPath, baseNm1), True)

            ' A new DataSet is built on every call, so clearing it here only releases the copied
            ' rows early.
            _dataset1.Tables(0).Clear()

            Return path1
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True

            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            ' The inner exception's message is logged when there is one, otherwise an empty string
            ' is logged.
            BaseExcelExport.WriteLog("1099-G Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Maps rows 0 to numberOfForms - 1 of _dataset1.Tables(0) into new 1099-G form objects, one
    ''' per row, so Efile1099G must have filled that table first. Any exception on any row, such as
    ''' a missing column, a bad Boolean or a short zip, logs the error and returns Nothing,
    ''' discarding the rows already built.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim taxDataList As List(Of Object) = New List(Of Object)
        Dim FedId As String
        Dim CompName1 As String
        Dim CompAddr1 As String
        Dim CompAddr2 As String
        Dim Compcity As String
        Dim CompState As String
        Dim CompZip As String
        Dim compcountrycode As String = String.Empty
        Dim CompPhone As String
        Dim CompContact As String
        Dim CompEmail As String

        Dim RSSN As String
        Dim RFName As String
        Dim RMName As String
        Dim RLName As String
        Dim RSuffix As String
        Dim RCompName As String

        Dim RecipientAddress1 As String
        Dim RecipientAddress2 As String
        Dim RecAddress As String
        Dim RecCity As String
        Dim RecState As String
        Dim RecZip As String
        Dim RecCountry_Code As String = String.Empty
        Dim RecPhone As String
        Dim RecEmail As String

        Dim IsVoid As Boolean
        Dim IsCorrected As Boolean
        Dim IsTradeIncome As Boolean

        Dim AcctNo As String
        Dim TIN_2 As Boolean
        Dim Unemployment As String
        Dim StateRefunds As String
        Dim Taxyear As String
        Dim FTax As String
        Dim RTAA As String
        Dim Grants As String
        Dim Agriculture As String
        Dim Market As String
        Dim Family As String

        Dim IsStateFiling1 As Boolean
        Dim State1 As String
        Dim StateIDNo1 As String
        Dim IsStateFiling2 As Boolean
        Dim State2 As String
        Dim StateIDNo2 As String
        Dim StateTaxWithheld1 As String
        Dim StateTaxWithheld2 As String

        ' This conversion sits outside the Try, so a non-numeric SoftwareTaxYear is not logged
        ' here. It propagates to Efile1099G's Catch instead.
        Dim formsTaxYear As Short = Convert.ToInt16(SoftwareTaxYear)
        Try
            For i As Integer = 0 To numberOfForms - 1
                Dim item = FireFormTypes.GetNewFromInterfaceName(formsTaxYear, "I_1099_G")

                FedId = _dataset1.Tables(0).Rows(i).Item("FEDERALID").ToString()
                CompName1 = _dataset1.Tables(0).Rows(i).Item("P_NAME2").ToString()
                CompAddr1 = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN1").ToString()
                CompAddr2 = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN2").ToString()
                Compcity = _dataset1.Tables(0).Rows(i).Item("FilerCity").ToString()
                CompState = _dataset1.Tables(0).Rows(i).Item("FilerState").ToString()
                CompZip = _dataset1.Tables(0).Rows(i).Item("FilerZip").ToString()
                ' The variables are declared outside the loop, so this reset stops a row with a
                ' blank zip from reusing the previous row's country code.
                compcountrycode = String.Empty
                ' A non-blank zip is split into two parts. The country code is the value returned
                ' by StringUtil.GetLeft(CompZip, 4), with any ", " removed. The postal code is the
                ' rest after Remove(0, 4), so "US, 12345" leaves "12345". A non-blank value
                ' shorter than four characters makes Remove throw, which fails the whole list.
                If Not String.IsNullOrEmpty(CompZip.Trim) Then
                    compcountrycode = StringUtil.GetLeft(CompZip, 4)
                    compcountrycode = Replace(compcountrycode, ", ", "")
                    CompZip = CompZip.Remove(0, 4)
                End If

                CompPhone = _dataset1.Tables(0).Rows(i).Item("Phone").ToString()
                CompContact = _dataset1.Tables(0).Rows(i).Item("CompContactName").ToString()
                CompEmail = _dataset1.Tables(0).Rows(i).Item("CompContactEmail").ToString()

                RSSN = _dataset1.Tables(0).Rows(i).Item("R_SSN").ToString()
                RFName = _dataset1.Tables(0).Rows(i).Item("R_FNAME").ToString()
                RMName = _dataset1.Tables(0).Rows(i).Item("R_MNAME").ToString()
                RLName = _dataset1.Tables(0).Rows(i).Item("R_LNAME").ToString()
                RSuffix = _dataset1.Tables(0).Rows(i).Item("R_SUFFIX").ToString()
                RCompName = _dataset1.Tables(0).Rows(i).Item("R_NAME2").ToString()
                RecipientAddress1 = _dataset1.Tables(0).Rows(i).Item("RecAddress1").ToString()
                RecipientAddress2 = _dataset1.Tables(0).Rows(i).Item("RecAddress2").ToString()
                RecAddress = String.Concat(RecipientAddress1, " ", RecipientAddress2)
                RecCity = _dataset1.Tables(0).Rows(i).Item("RecCity").ToString()
                RecState = _dataset1.Tables(0).Rows(i).Item("RecState").ToString()
                RecZip = _dataset1.Tables(0).Rows(i).Item("RecZip").ToString()
                ' Reset for the same reason as the payer's country code: values otherwise carry
                ' over from the previous row.
                RecCountry_Code = String.Empty
                If Not String.IsNullOrEmpty(RecZip.Trim) Then
                    RecCountry_Code = StringUtil.GetLeft(RecZip, 4)
                    RecCountry_Code = Replace(RecCountry_Code, ", ", "")
                    RecZip = RecZip.Remove(0, 4)
                End If
                ' When the recipient's state is blank or whitespace, the city text is used as the
                ' state as well.
                If String.IsNullOrEmpty(RecState.Trim) Then
                    RecState = RecCity
                End If
                RecPhone = _dataset1.Tables(0).Rows(i).Item("RecPhone").ToString()
                RecEmail = _dataset1.Tables(0).Rows(i).Item("RecEmail").ToString()

                ' These Booleans come from text through VB's implicit conversion. "True" and
                ' "False" work, and numeric text counts as True when non-zero. A DBNull value
                ' becomes "", which throws and fails the whole list.
                IsVoid = _dataset1.Tables(0).Rows(i).Item("IsVoid").ToString()
                IsCorrected = _dataset1.Tables(0).Rows(i).Item("IsCorrected").ToString()
                IsTradeIncome = _dataset1.Tables(0).Rows(i).Item("IsTradeIncome").ToString()

                AcctNo = _dataset1.Tables(0).Rows(i).Item("ACCT_NO").ToString()
                TIN_2 = _dataset1.Tables(0).Rows(i).Item("TIN_2").ToString()
                Unemployment = _dataset1.Tables(0).Rows(i).Item("Unemployment").ToString()
                StateRefunds = _dataset1.Tables(0).Rows(i).Item("StateRefunds").ToString()
                Taxyear = _dataset1.Tables(0).Rows(i).Item("Box2TaxYear").ToString()
                FTax = _dataset1.Tables(0).Rows(i).Item("FederalTax").ToString()
                RTAA = _dataset1.Tables(0).Rows(i).Item("RTAA").ToString()
                Grants = _dataset1.Tables(0).Rows(i).Item("Grants").ToString()
                Agriculture = _dataset1.Tables(0).Rows(i).Item("Agriculture").ToString()
                Market = _dataset1.Tables(0).Rows(i).Item("MarketGain").ToString()
                Family = _dataset1.Tables(0).Rows(i).Item("FamilyLeave").ToString()

                IsStateFiling1 = _dataset1.Tables(0).Rows(i).Item("IsStateFiling1").ToString()
                State1 = _dataset1.Tables(0).Rows(i).Item("state1").ToString()
                StateIDNo1 = _dataset1.Tables(0).Rows(i).Item("StateIDNo1").ToString()

                IsStateFiling2 = _dataset1.Tables(0).Rows(i).Item("IsStateFiling2").ToString()
                State2 = _dataset1.Tables(0).Rows(i).Item("state2").ToString()
                StateIDNo2 = _dataset1.Tables(0).Rows(i).Item("StateIDNo2").ToString()
                StateTaxWithheld1 = _dataset1.Tables(0).Rows(i).Item("StateTaxWithheld1").ToString()
                StateTaxWithheld2 = _dataset1.Tables(0).Rows(i).Item("StateTaxWithheld2").ToString()

                ' Payer fields are assigned only when the source text is non-empty. Otherwise the
                ' new form object keeps its own default for that field.
                If Not String.IsNullOrEmpty(FedId) Then
                    item.PAYERS_TIN_ = FedId
                End If
                If Not String.IsNullOrEmpty(CompName1) Then
                    item.PAYERS_Name1_ = CompName1.Trim()
                End If
                If Not String.IsNullOrEmpty(CompAddr1) Then
                    item.PAYERS_address1_ = CompAddr1.Trim()
                End If
                If Not String.IsNullOrEmpty(CompAddr2) Then
                    item.PAYERS_address2_ = CompAddr2.Trim()
                End If
                If Not String.IsNullOrEmpty(Compcity) Then
                    item.PAYERS_city_ = Compcity.Trim()
                End If
                If Not String.IsNullOrEmpty(CompState) Then
                    item.PAYERS_state_ = CompState.Trim()
                End If
                If Not String.IsNullOrEmpty(compcountrycode) Then
                    item.PAYERS_country_code_ = compcountrycode.Trim()
                End If
                If Not String.IsNullOrEmpty(CompZip) Then
                    item.PAYERS_postal_code_ = CompZip.Trim()
                End If
                If Not String.IsNullOrEmpty(CompPhone) Then
                    item.PAYERS_telephone_no_ = CompPhone
                End If
                If Not String.IsNullOrEmpty(CompEmail) Then
                    item.PAYERS_email_ = CompEmail
                End If
                If Not String.IsNullOrEmpty(CompContact) Then
                    item.PAYERS_contact_name_ = CompContact
                End If

                ' Recipient TIN and name fields are always assigned, even when empty. The first
                ' and last names are passed to GetLeft with a limit of 40, the middle name with 1,
                ' and the suffix with 4.
                item.RECIPIENTS_TIN_ = RSSN
                item.RECIPIENTS_name_1_ = StringUtil.GetLeft(RFName.Trim(), 40)
                item.RECIPIENTS_middle_ = StringUtil.GetLeft(RMName.Trim(), 1)
                item.RECIPIENTS_name_2_ = StringUtil.GetLeft(RLName.Trim(), 40)
                item.RECIPIENTS_suffix_ = StringUtil.GetLeft(RSuffix.Trim(), 4)
                item.RECIPIENTS_businessname_ = RCompName.Trim()
                ' The address lines are tested after Trim, so whitespace-only lines are skipped.
                ' City, state, zip, phone and email are tested untrimmed, so whitespace alone is
                ' assigned as an empty string.
                If Not String.IsNullOrEmpty(RecipientAddress1.Trim) Then item.RECIPIENTS_address_1_ = RecipientAddress1.Trim()
                If Not String.IsNullOrEmpty(RecipientAddress2.Trim) Then item.RECIPIENTS_address_2_ = RecipientAddress2.Trim()
                If Not String.IsNullOrEmpty(RecCity) Then item.RECIPIENTS_city_ = RecCity.Trim()
                If Not String.IsNullOrEmpty(RecState) Then item.RECIPIENTS_state_ = RecState.Trim()
                If Not String.IsNullOrEmpty(RecCountry_Code) Then item.RECIPIENTS_country_ = RecCountry_Code.Trim()
                If Not String.IsNullOrEmpty(RecZip) Then item.RECIPIENTS_postal_code_ = RecZip.Trim()
                If Not String.IsNullOrEmpty(RecPhone) Then item.RECIPIENTS_phone_ = RecPhone.Trim()
                If Not String.IsNullOrEmpty(RecEmail) Then item.RECIPIENTS_email_ = RecEmail.Trim()

                item.VOID_ = IsVoid
                item.CORRECTED_ = IsCorrected
                item.trade_business_income_ = IsTradeIncome

                If Not String.IsNullOrEmpty(AcctNo) Then item.Account_number_ = AcctNo.Trim()
                item._2nd_TIN_not_ = TIN_2
                ' Money boxes go through PrintTaxForms.GetNumber only when the text is non-empty.
                ' Box2_amount_taxyear_ is left as text.
                If Not String.IsNullOrEmpty(Unemployment) Then item.Unemployment_compensation_ = PrintTaxForms.GetNumber(Unemployment)
                If Not String.IsNullOrEmpty(StateRefunds) Then item.StateLocal_Tax_RefundsCredits_ = PrintTaxForms.GetNumber(StateRefunds)

                If Not String.IsNullOrEmpty(Taxyear) Then item.Box2_amount_taxyear_ = Taxyear
                If Not String.IsNullOrEmpty(FTax) Then item.Federal_tax_withheld_ = PrintTaxForms.GetNumber(FTax)
                If Not String.IsNullOrEmpty(RTAA) Then item.RTAA_payments_ = PrintTaxForms.GetNumber(RTAA)
                If Not String.IsNullOrEmpty(Grants) Then item.Taxable_grants_ = PrintTaxForms.GetNumber(Grants)
                If Not String.IsNullOrEmpty(Agriculture) Then item.Agriculture_payments_ = PrintTaxForms.GetNumber(Agriculture)
                If Not String.IsNullOrEmpty(Market) Then item.Market_gain_ = PrintTaxForms.GetNumber(Market)
                If Not String.IsNullOrEmpty(Family) Then item.Family_leave_benefits_ = PrintTaxForms.GetNumber(Family)
                ' Both state blocks are assigned unconditionally, so blank state codes and IDs are
                ' written as empty strings. Only the withheld amounts are skipped when empty.
                item.State_filing_a_ = IsStateFiling1
                item.State_a1_ = State1.Trim
                item.State_identification_a_ = StateIDNo1.Trim
                If Not String.IsNullOrEmpty(StateTaxWithheld1) Then item.State_tax_withheld_a_ = PrintTaxForms.GetNumber(StateTaxWithheld1)
                item.State_filing_b_ = IsStateFiling2
                item.State_b1_ = State2.Trim
                item.State_identification_b_ = StateIDNo2.Trim
                If Not String.IsNullOrEmpty(StateTaxWithheld2) Then item.State_tax_withheld_b_ = PrintTaxForms.GetNumber(StateTaxWithheld2)

                ' Add the current tax data record to the list
                taxDataList.Add(item)
                ' Memory is flushed after each form object is added, not once after the loop.
                MyMsg.FlushMemory()
            Next
            Return taxDataList
        Catch ex As Exception
            ' The log records the failure under "1099-G Collect Data". Efile1099G then sees
            ' Nothing and logs its own entry if the second attempt also fails.
            BaseExcelExport.WriteLog("1099-G Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))

            Return Nothing
        End Try
    End Function
End Class
