' Builds the SQL text used to list filers, recipients and form rows for 1099-NEC e-filing, then
' turns the form rows held in the shared table Dt into form objects and exports them to a
' spreadsheet. The query builders only return SQL strings and execute nothing. Prepare1099Nec
' decrypts the two TIN columns of Dt in place. Efile1099Nec then copies Dt into a private DataSet
' and empties Dt, has GetTaxData map each copied row onto a new form object, and writes the list
' to a temporary workbook that is also copied into the e-file folder. Failures are shown in a
' message box, logged, flagged through BPrintError and reported by an empty return value.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports LanraNix.Utilities
Imports System.Threading.Thread
Imports DataGridView = System.Windows.Forms.DataGridView
Imports TextBox = System.Windows.Forms.TextBox
Imports Button = System.Windows.Forms.Button
Imports ToolTip = System.Windows.Forms.ToolTip
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml.Serialization

Public Class EfileTax1099Nec
    Inherits BaseVm
    ''' <summary>
    ''' Shared, so every instance reads and clears the same table; its rows must carry the column
    ''' names GetTaxData reads (FEDERALID, R_SSN, FilerZip and the rest), and both ClearDtTable and
    ''' Efile1099Nec empty it.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Set to True only in the Catch of Efile1099Nec and never reset in this class; being Shared,
    ''' its value is seen by every instance.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Holds the copy of Dt that GetTaxData reads by row index; a new DataSet is created on each
    ''' Efile1099Nec call.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected Dt2 As New DataTable()
    ''' <summary>
    ''' Emptied together with Dt on both the success and the failure path of Efile1099Nec.
    ''' </summary>
    Protected DtListbox As New DataTable()
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Sets only the host reference, so CurrFilerVm stays Nothing when this constructor is used.
    ''' </summary>
    Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub


    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New()
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException
    End Function


    Public Overrides Function GetData() As String
        Throw New NotImplementedException
    End Function
    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Returns SQL that lists each filer (Id plus a display name) having an uncorrected 1099-NEC
    ''' form for a US business entity of EntityType 'C'. An isEfiled of 0 keeps only forms not yet
    ''' e-filed, 1 keeps only e-filed ones, and any other value applies no e-file filter. When
    ''' PersNameFirst is empty or NULL the name is EntityName1 alone; otherwise first name, last
    ''' name and EntityName1 are joined by spaces with NULL parts as '', so first 'Ann', last NULL
    ''' and entity 'Co' give 'Ann  Co'.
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
                        INNER JOIN IrsFormData1099Nec frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "

            If isEfiled = 0 Then
                strSQL = strSQL & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strSQL = strSQL & " And frm.IsEFile = 1 "
            End If

            ' The GROUP BY collapses the join fan-out: a filer with three recipients, each holding
            ' one form, would otherwise appear three times.
            strSQL = strSQL & " GROUP BY f.Id, EntityName1;"

            GetFilerByFormType = strSQL
            Exit Function

        Catch ex As System.Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Appends joins to the text from BaseExcelExport.RecipientsByForm(), which must alias Filer as
    ''' f and Recipient as r and end where a JOIN can follow, because the added clauses use f.id and
    ''' r.Id. filerId is concatenated as a number, and isEfiled filters as in GetFilerByFormType.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef [sort] As String) As String
        Try
            Dim strSQL As String

            'to get recipientId
            strSQL = BaseExcelExport.RecipientsByForm()
            strSQL = strSQL & " INNER JOIN IrsFormData1099Nec frm ON r.Id = frm.RecipientId "
            strSQL = strSQL & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 " &
                "and f.id = " & filerId

            If isEfiled = 0 Then
                strSQL = strSQL & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strSQL = strSQL & " And frm.IsEFile = 1 "
            End If

            ' Any sort text other than the four labels, including Nothing, falls back to TaxId
            ' ordering, the same as "TIN"; "Company Name" orders by EntityName2, not EntityName1.
            If sort = "TIN" Then
                strSQL = strSQL & " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strSQL = strSQL & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strSQL = strSQL & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                strSQL = strSQL & " ORDER BY bus.EntityName2"
            Else
                strSQL = strSQL & " ORDER BY bus.TaxId"
            End If

            GetRecipientByFormType = strSQL
            Exit Function

        Catch ex As System.Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' formId is placed into the WHERE clause as written, so it must be text the database accepts
    ''' as an Id value; only uncorrected rows of the view are selected, and its columns are named
    ''' like those GetTaxData reads.
    ''' </summary>
    Public Function Prepare1099NecByRecipients(ByRef formId As String) As String
        Try
            Dim strSQL As String

            ' recipient
            strSQL = "select viewIrs.* FROM viewForm1099NecPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId

            Prepare1099NecByRecipients = strSQL
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters the view by CompFedId rather than a Filer Id, so filerId must carry the value stored
    ''' in that column. isEfiled is a String compared with 0 and 1 through implicit numeric
    ''' conversion: "0" and "1" add the filter and a closing semicolon, other numeric text adds
    ''' neither, and non-numeric text throws on the comparison so the Catch returns Nothing.
    ''' </summary>
    Public Function Prepare1099NecByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim strSQL As String

            ' recipient
            strSQL = "select viewIrs.* FROM viewForm1099NecPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            If isEfiled = 0 Then
                strSQL = strSQL & " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                strSQL = strSQL & " And viewIrs.IsEFile = 1;"
            End If

            Prepare1099NecByFiler = strSQL
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clear removes the rows but keeps Dt's columns.
    ''' </summary>
    Public Sub ClearDtTable()
        ' clear table before close form, avoid crash when used 2nd time.
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Replaces R_SSN and FEDERALID in each row of Dt with the result of DataEncryption.Decrypt on
    ''' the stored text, writing back into the same cells, so it should run once per load of Dt and
    ''' before Efile1099Nec copies the table; with zero rows the loop does nothing.
    ''' </summary>
    Public Sub Prepare1099Nec()

        ' decrypt recipient and payer TINs
        For idx As Integer = 0 To Dt.Rows.Count - 1
            Dt.Rows(idx)("R_SSN") = LanraNix.Utilities.DataEncryption.Decrypt(Dt.Rows(idx)("R_SSN").ToString())
            Dt.Rows(idx)("FEDERALID") = LanraNix.Utilities.DataEncryption.Decrypt(Dt.Rows(idx)("FEDERALID").ToString())

        Next
    End Sub

    ''' <summary>
    ''' Returns the path of the written workbook, or an empty string after any failure.
    ''' </summary>
    Public Function Efile1099Nec() As String
        Try
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            ' Copy carries rows and schema, so the Dt.Clear below does not empty the data
            ' GetTaxData reads from _dataset1.
            Dim copiedDt As DataTable = Dt.Copy()
            _dataset1.Tables.Add(copiedDt)
            DtListbox.Clear()
            Dt.Clear()
            LanraNix.Utilities.MyMsg.FlushMemory()


            Dim templateFile = "1099Nec_forEfile.xlsx"
            ' The workbook is written first to the user temp folder, named "1099NEC-" followed by
            ' EfileSpreadsheet.
            Dim outFile As String = IO.Path.Combine(UserTempPath, "1099NEC-" & EfileSpreadsheet)


            Dim taxDatas As New List(Of Object)
            ' GetTaxData returns Nothing after logging any row's failure; one retry runs over the
            ' same copied rows, and a second Nothing throws so the Catch below shows the message
            ' and returns an empty string.
            taxDatas = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If taxDatas Is Nothing Then
                taxDatas = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If taxDatas Is Nothing Then
                Throw New InvalidOperationException("1099-NEC tax data could not be collected. See the log for details.")
            End If

            Call New ImportExport.Efile.ExportExcelData().Export(taxDatas, outFile, Nothing, Nothing)
            LanraNix.Utilities.MyMsg.FlushMemory()

            ' Overwrites any earlier file of that name in EfileFolderPath; the caller still
            ' receives the temp path, not this copy.
            IO.File.Copy(outFile, IO.Path.Combine(EfileFolderPath, templateFile), True)
            _dataset1.Tables(0).Clear()
            Efile1099Nec = outFile
        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            ' On failure Dt, DtListbox and the copied table are all emptied, so the form rows must
            ' be loaded again before another attempt.
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            LanraNix.Utilities.MyMsg.FlushMemory()
            BaseExcelExport.WriteLog("1099-NEC Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads rows 0 to numberOfForms - 1 of the first table in _dataset1; a count above the row
    ''' count raises an index error inside the Try, which is logged and turned into Nothing. Each
    ''' row gets its own form object from FireFormTypes for the software tax year, filled and
    ''' appended in row order, so list order matches row order; a count of zero gives an empty list.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)

        Dim myTaxDataList As New List(Of Object)

        Dim FEDERALID As String
        Dim P_firstname As String
        Dim P_lastname As String
        Dim P_NAME2 As String
        Dim P_ADDRLN1 As String
        Dim P_ADDRLN2 As String
        Dim P_CITY As String
        Dim P_STATE As String
        Dim P_ZIP As String
        Dim FilerCountry As String = String.Empty
        Dim P_Phone As String
        Dim P_ContactName As String
        Dim P_ContactEmail As String

        Dim R_SSN As String
        Dim R_FNAME As String
        Dim R_MNAME As String
        Dim R_LNAME As String
        Dim R_SUFFIX As String
        Dim R_NAME2 As String
        Dim R_ADDRLN1 As String
        Dim R_ADDRLN2 As String
        Dim R_CITY As String
        Dim R_STATE As String
        Dim R_ZIP As String
        Dim RecipCountry As String = String.Empty
        Dim R_Phone As String
        Dim R_Email As String


        Dim VOID_ As Boolean
        Dim CORRECTED_ As Boolean
        Dim TIN_2 As Boolean
        Dim ACCT_NO As String
        Dim Non_Emp As String
        Dim CashTips As String
        Dim Ttoc1 As String
        Dim Ttoc2 As String
        Dim OverTime As String
        Dim DIR_SALES As Boolean
        Dim PARACHUTE As String
        Dim FEDTX_WH As String

        Dim isStateFiling1 As Boolean
        Dim P_STATE1 As String
        Dim P_STATEID1 As String
        Dim STATEINC1 As String
        Dim STATETX1 As String

        Dim isStateFiling2 As Boolean
        Dim P_STATE2 As String
        Dim P_STATEID2 As String
        Dim STATEINC2 As String
        Dim STATETX2 As String
        ' This conversion sits outside the Try, so a SoftwareTaxYear that Convert.ToInt16 cannot
        ' parse propagates to the caller instead of producing Nothing.
        Dim slYear = Convert.ToInt16(SoftwareTaxYear)
        Try
            '-----  parse dataset to tax value  ----
            For i As Integer = 0 To numberOfForms - 1
                'to get interface name
                Dim ff = FireFormInterfaces.FireFormTypes.GetNewFromInterfaceName(slYear, "I_1099_NEC")
                ' ===== Payer ==================
                '---- Payer TIN
                FEDERALID = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
                P_firstname = _dataset1.Tables(0).Rows(i)("P_firstname").ToString()
                P_lastname = _dataset1.Tables(0).Rows(i)("P_lastname").ToString()
                '-----
                P_NAME2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString()
                P_ADDRLN1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
                P_ADDRLN2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
                P_CITY = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
                P_STATE = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
                P_ZIP = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
                FilerCountry = String.Empty
                ' For a non-blank ZIP, StringUtil.GetLeft with 4, minus any ", ", becomes
                ' FilerCountry, and Remove(0, 4) drops the first four characters from the ZIP; for
                ' "AB, 12345" the ZIP becomes "12345". Remove throws on a ZIP shorter than four
                ' characters, which sends the whole call to the Catch.
                If Not String.IsNullOrEmpty(P_ZIP.Trim()) Then
                    'get FilerCountry if not in USA "737313, INDIA"
                    FilerCountry = StringUtil.GetLeft(P_ZIP, 4)
                    FilerCountry = Replace(FilerCountry, ", ", "")
                    P_ZIP = P_ZIP.Remove(0, 4)
                End If

                '----
                P_Phone = _dataset1.Tables(0).Rows(i)("Phone").ToString()
                P_ContactName = _dataset1.Tables(0).Rows(i)("CompContactName").ToString()
                P_ContactEmail = _dataset1.Tables(0).Rows(i)("CompContactEmail").ToString()

                ' ===== Recipient ==================
                '---- Recipient TIN
                R_SSN = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
                R_FNAME = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
                R_MNAME = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
                R_LNAME = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
                R_SUFFIX = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString()
                R_NAME2 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString()
                R_ADDRLN1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
                R_ADDRLN2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
                R_CITY = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
                R_STATE = _dataset1.Tables(0).Rows(i)("RecState").ToString()
                R_ZIP = _dataset1.Tables(0).Rows(i)("RecZip").ToString()
                RecipCountry = String.Empty
                ' The recipient ZIP is split by the same four-character rule as the payer ZIP.
                If Not String.IsNullOrEmpty(R_ZIP.Trim()) Then
                    'get RecipCountry if not in USA "737313, INDIA"
                    RecipCountry = StringUtil.GetLeft(R_ZIP, 4)
                    RecipCountry = Replace(RecipCountry, ", ", "")
                    R_ZIP = R_ZIP.Remove(0, 4)
                End If
                ' A blank recipient state is replaced by the city text, so both fields then hold
                ' the same value.
                If String.IsNullOrEmpty(R_STATE.Trim()) Then
                    R_STATE = R_CITY
                End If
                '----
                R_Phone = _dataset1.Tables(0).Rows(i)("RecPhone").ToString()
                R_Email = _dataset1.Tables(0).Rows(i)("RecEmail").ToString()

                ' ===== 1099NEC ==================
                'Void
                VOID_ = _dataset1.Tables(0).Rows(i)("IsVoid").ToString()
                'Corrected
                CORRECTED_ = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString()

                'TIN 2 not 
                TIN_2 = _dataset1.Tables(0).Rows(i)("TIN_2").ToString()

                'Account No           
                ACCT_NO = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString()

                'Non Employee Compensation boxNcomp
                Non_Emp = _dataset1.Tables(0).Rows(i)("Non_Emp").ToString()
                'CashTips
                CashTips = _dataset1.Tables(0).Rows(i)("CashTips").ToString()

                'TTOC
                Ttoc1 = _dataset1.Tables(0).Rows(i)("TTOC1").ToString()
                Ttoc2 = _dataset1.Tables(0).Rows(i)("TTOC2").ToString()

                'OverTime
                OverTime = _dataset1.Tables(0).Rows(i)("OverTime").ToString()
                ' Assigning this column text to a Boolean uses implicit conversion, as do VOID_,
                ' CORRECTED_, TIN_2 and both state-filing flags: "True"/"False" and numeric text
                ' convert ("0" is False, other numbers True), while empty text, such as a NULL
                ' column's ToString, throws InvalidCastException and the call returns Nothing.
                DIR_SALES = _dataset1.Tables(0).Rows(i)("DIR_SALES").ToString()

                'Parachute
                PARACHUTE = _dataset1.Tables(0).Rows(i)("PARACHUTE").ToString()

                'FEDERAL TX WH
                FEDTX_WH = _dataset1.Tables(0).Rows(i)("FEDTX_WH").ToString()

                'state filing 1
                isStateFiling1 = _dataset1.Tables(0).Rows(i)("IsStateFiling1").ToString()
                'state 1  boxState1        
                P_STATE1 = _dataset1.Tables(0).Rows(i)("P_STATE1").ToString()
                'state 1 ID  boxState1ID
                P_STATEID1 = _dataset1.Tables(0).Rows(i)("P_STATEID1").ToString()
                'state income 1 boxIncome1      
                STATEINC1 = _dataset1.Tables(0).Rows(i)("STATEINC1").ToString()
                'state tax 1 boxTax1
                STATETX1 = _dataset1.Tables(0).Rows(i)("STATETX1").ToString()

                'state filing 2
                isStateFiling2 = _dataset1.Tables(0).Rows(i)("IsStateFiling2").ToString()
                'state 2  boxState2
                P_STATE2 = _dataset1.Tables(0).Rows(i)("P_STATE2").ToString()
                'state 2 ID  boxState2ID
                P_STATEID2 = _dataset1.Tables(0).Rows(i)("P_STATEID2").ToString()
                'state income 2 Income2 
                STATEINC2 = _dataset1.Tables(0).Rows(i)("STATEINC2").ToString()
                'state tax 2 boxTax2
                STATETX2 = _dataset1.Tables(0).Rows(i)("STATETX2").ToString()


                ' ========= Assign all values to object ========
                ff.PAYERS_TIN_ = FEDERALID

                ' First and last names are tested before trimming, so whitespace-only text passes
                ' and sets an empty field, while P_NAME2 is trimmed first and skipped when blank;
                ' each is passed through StringUtil.GetLeft with 40.
                If Not String.IsNullOrEmpty(P_firstname) Then
                    ff.PAYERS_firstname_ = StringUtil.GetLeft(P_firstname.Trim(), 40)
                End If

                If Not String.IsNullOrEmpty(P_lastname) Then
                    ff.PAYERS_lastname_ = StringUtil.GetLeft(P_lastname.Trim(), 40)
                End If

                If Not String.IsNullOrEmpty(P_NAME2.Trim()) Then
                    ff.PAYERS_name_1_ = StringUtil.GetLeft(P_NAME2.Trim(), 40)
                End If
                ff.PAYERS_street_address_1_ = P_ADDRLN1.Trim()
                If Not String.IsNullOrEmpty(P_ADDRLN2.Trim()) Then
                    ff.PAYERS_street_address_2_ = P_ADDRLN2.Trim()
                End If
                ff.PAYERS_city_ = P_CITY.Trim()
                ff.PAYERS_state_ = P_STATE.Trim()
                ff.PAYERS_country_ = FilerCountry.Trim()
                ff.PAYERS_ZIP_code_ = P_ZIP.Trim()

                ' The phone is copied untrimmed and even when empty, whereas contact name and
                ' email are set only when non-empty.
                ff.PAYERS_telephone_no_ = P_Phone
                If Not String.IsNullOrEmpty(P_ContactName) Then
                    ff.PAYERS_contact_name_ = P_ContactName
                End If
                If Not String.IsNullOrEmpty(P_ContactEmail) Then
                    ff.Payer_email_ = P_ContactEmail
                End If

                ' ===== Recipient ==================
                '---- Recipient TIN
                ff.RECIPIENTS_TIN_ = R_SSN

                ' Recipient name parts are always assigned, passed through GetLeft with 40 for
                ' first, last and business name, 1 for the middle name and 4 for the suffix.
                ff.RECIPIENTS_first_name_ = StringUtil.GetLeft(R_FNAME.Trim(), 40)

                ff.RECIPIENTS_middle_ = StringUtil.GetLeft(R_MNAME.Trim(), 1)
                ff.RECIPIENTS_last_name_ = StringUtil.GetLeft(R_LNAME.Trim(), 40)
                ff.RECIPIENTS_suffix_ = StringUtil.GetLeft(R_SUFFIX.Trim(), 4)
                ff.RECIPIENTS_businessname_ = StringUtil.GetLeft(R_NAME2.Trim(), 40)
                ff.RECIPIENTS_street_address_1_ = R_ADDRLN1.Trim()
                If Not String.IsNullOrEmpty(R_ADDRLN2.Trim()) Then
                    ff.RECIPIENTS_street_address_2_ = R_ADDRLN2.Trim()
                End If
                ff.RECIPIENTS_city_ = R_CITY.Trim()
                ff.RECIPIENTS_state_ = R_STATE.Trim()
                ff.RECIPIENTS_country_ = RecipCountry.Trim()
                ff.RECIPIENTS_ZIP_ = R_ZIP.Trim()

                If Not String.IsNullOrEmpty(R_Phone) Then
                    ff.Recipient_phone_ = R_Phone.Trim()
                End If

                If Not String.IsNullOrEmpty(R_Email) Then
                    ff.Recipient_email_ = R_Email.Trim()
                End If

                ff.VOID_ = VOID_
                ff.CORRECTED_ = CORRECTED_

                ff._2nd_TIN_not_ = TIN_2

                If Not String.IsNullOrEmpty(ACCT_NO) Then
                    ff.Account_number_ = ACCT_NO.Trim()
                End If

                ' Amounts go through PrintTaxForms.GetNumber only when the column text is
                ' non-empty, so a NULL amount, whose ToString is "", leaves the property as the
                ' new form object has it.
                If Not String.IsNullOrEmpty(Non_Emp) Then
                    ff.Nonemployee_compensation_ = PrintTaxForms.GetNumber(Non_Emp)
                End If

                If Not String.IsNullOrEmpty(CashTips) Then
                    ff.Tip_amount_ = PrintTaxForms.GetNumber(CashTips)
                End If

                ' TTOC codes are copied as trimmed text, with no numeric conversion.
                If Not String.IsNullOrEmpty(Ttoc1) Then
                    ff.TTOC_1_ = Ttoc1.Trim()
                End If
                If Not String.IsNullOrEmpty(Ttoc2) Then
                    ff.TTOC_2_ = Ttoc2.Trim()
                End If

                If Not String.IsNullOrEmpty(OverTime) Then
                    ff.Overtime_amount_ = PrintTaxForms.GetNumber(OverTime)
                End If
                If Not String.IsNullOrEmpty(PARACHUTE) Then
                    ff.Excess_goldenparachute_payments_ = PrintTaxForms.GetNumber(PARACHUTE)
                End If

                If Not String.IsNullOrEmpty(FEDTX_WH) Then
                    ff.Federal_tax_withheld_ = PrintTaxForms.GetNumber(FEDTX_WH)
                End If
                ' The direct-sales flag, both state-filing flags and the state code and id of each
                ' state block are assigned on every row, the codes and ids trimmed.
                ff.Payer_sales_5000_more = DIR_SALES
                ff.State_filing_a_ = isStateFiling1
                ff.StatePayers_state_a1_ = P_STATE1.Trim()
                ff.StatePayers_state_no_A_ = P_STATEID1.Trim()
                If Not String.IsNullOrEmpty(STATEINC1) Then
                    ff.State_income_A_ = PrintTaxForms.GetNumber(STATEINC1)
                End If
                If Not String.IsNullOrEmpty(STATETX1) Then
                    ff.State_tax_withheld_A_ = PrintTaxForms.GetNumber(STATETX1)
                End If

                ' The second state block fills the B properties by the same rules as the A block
                ' above.
                ff.State_filing_b_ = isStateFiling2
                ff.StatePayers_state_b1_ = P_STATE2.Trim()
                ff.StatePayers_state_no_B_ = P_STATEID2.Trim()
                If Not String.IsNullOrEmpty(STATEINC2) Then
                    ff.State_income_B_ = PrintTaxForms.GetNumber(STATEINC2)
                End If
                If Not String.IsNullOrEmpty(STATETX2) Then
                    ff.State_tax_withheld_B_ = PrintTaxForms.GetNumber(STATETX2)
                End If

                ' The object is added only after every field is set, so the list never holds a
                ' partly filled form from a failing row.
                myTaxDataList.Add(ff)
                LanraNix.Utilities.MyMsg.FlushMemory()
            Next

            GetTaxData = myTaxDataList

        Catch ex As System.Exception
            ' A failure on any row discards every form built so far; the caller sees only Nothing,
            ' and the details are logged under "1099-NEC Collect Data".
            BaseExcelExport.WriteLog("1099-NEC Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))
            Return Nothing
        End Try
    End Function
End Class
