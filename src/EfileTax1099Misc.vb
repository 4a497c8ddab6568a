' Builds the SQL text that selects 1099-MISC filers, recipients and form rows, and turns those
' rows into a spreadsheet for e-filing. The SQL builders only return strings; the caller runs them
' and fills the shared table Dt. Prepare1099Misc then decrypts the two TIN columns in Dt in place.
' Efile1099Misc copies Dt into a private DataSet and clears Dt. It then calls GetTaxData to map
' each row onto a year-specific 1099-MISC object, exports that list to a temporary workbook, and
' copies the workbook into the e-file folder.
Imports System.IO
Imports FireFormInterfaces
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports ImportExport
Imports LanraNix.Excel.XlsxGen
Imports ImportExport.Efile


Public Class EfileTax1099Misc
    Inherits BaseVm

#Region "Class Declarations"
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm) 'list of all unique filers in recepients

    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by every instance, so rows loaded through one instance are seen and cleared by all
    ''' others; Efile1099Misc empties it on both success and failure.
    ''' </summary>
    Public Shared Dt As New DataTable
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Shared failure flag that Efile1099Misc sets to True when it catches an error; nothing in
    ''' this class sets it back to False.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    Public StrWhere As String = "0"
#End Region


#Region "Constructors"

    ''' <summary>
    ''' Each constructor stores only the one dependency it is given and leaves the other field as
    ''' Nothing.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        Me._currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        Me.CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub
#End Region

#Region "Collections"
    ''' <summary>
    ''' Send list of filers, who is efiled 
    ''' </summary>
    ''' <returns></returns>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            Dim sSql = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099Misc frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "

            ' isEfiled 0 keeps only forms not yet e-filed and 1 keeps only e-filed forms; any
            ' other value adds neither filter, so both kinds are returned.
            If isEfiled = 0 Then
                sSql = sSql & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                sSql = sSql & " And frm.IsEFile = 1 "
            End If

            ' A filer appears once per joined recipient form, so grouping on Id and the display
            ' name gives one row per filer.
            sSql = sSql & " GROUP BY f.Id, EntityName1;"

            Return sSql
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            ' Starts from the shared recipient query text and appends the 1099-MISC join, which
            ' limits the rows to one filer and to forms that are not corrected.
            Dim sSql As String = BaseExcelExport.RecipientsByForm()
            sSql = sSql & " INNER JOIN IrsFormData1099Misc frm ON r.Id = frm.RecipientId "
            sSql = sSql & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
            If isEfiled = 0 Then
                sSql = sSql & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                sSql = sSql & " And frm.IsEFile = 1 "
            End If

            ' Unrecognised sort captions, including Nothing, fall through to the TIN ordering, the
            ' same as "TIN". "Company Name" sorts on EntityName2.
            If sort = "TIN" Then
                sSql = sSql & " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                sSql = sSql & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                sSql = sSql & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                sSql = sSql & " ORDER BY bus.EntityName2"
            Else
                sSql = sSql & " ORDER BY bus.TaxId"
            End If
            Return sSql
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function


    Public Function Prepare1099MiscByRecipients(ByRef formId As String) As String
        Try
            Dim formIdValue As Long
            ' If formId does not parse, formIdValue stays 0, so the query filters on Id = 0.
            Long.TryParse(formId, formIdValue)
            Dim sSQL As String = "select viewIrs.* FROM viewForm1099miscPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formIdValue
            Return sSQL
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' isEfiled is a String compared with Integer literals, so VB converts it to a number first. A
    ''' "0" or "1" adds the matching filter, and a non-numeric value throws into the Catch, which
    ''' returns Nothing.
    ''' </summary>
    Public Function Prepare1099MiscByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim filerIdValue As Long
            ' As in Prepare1099MiscByRecipients, an unparsable filerId becomes 0, so the query
            ' filters on CompFedId = 0.
            Long.TryParse(filerId, filerIdValue)
            Dim sSQL As String = "select viewIrs.* FROM viewForm1099miscPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerIdValue
            If isEfiled = 0 Then
                sSQL = sSQL & " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                sSQL = sSQL & " And viewIrs.IsEFile = 1;"
            End If
            Return sSQL
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Rewrites R_SSN and FEDERALID in every row of the shared Dt with their decrypted text. It
    ''' must run after Dt is filled and before Efile1099Misc, which copies and then clears Dt.
    ''' </summary>
    Public Sub Prepare1099Misc()
        For i As Integer = 0 To Dt.Rows.Count - 1
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString)
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString)
        Next
    End Sub

    Public Function Efile1099Misc() As String
        Try


            ' The table is copied before Dt is cleared, so GetTaxData works from this private copy
            ' while the shared table is emptied straight away.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            Dim dt1 As DataTable = Dt.Copy
            _dataset1.Tables.Add(dt1)
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            Dim excelFilename As String = "1099Misc_forEfile.xlsx"
            ' The temporary workbook name comes from EfileSpreadsheet with a "1099MISC-" prefix;
            ' that temporary path is what a successful call returns.
            Dim tempExcelFile As String = Path.Combine(UserTempPath, "1099MISC-" & EfileSpreadsheet)
            Dim propsList As New List(Of Object)
            ' GetTaxData returns Nothing after logging any error, so one retry is made; if it
            ' fails again, the exception below sends control to the Catch.
            propsList = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If propsList Is Nothing Then
                propsList = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If propsList Is Nothing Then
                Throw New InvalidOperationException("1099-MISC tax data could not be collected. See the log for details.")
            End If
            Dim exporter As New ExportExcelData() 'ImportExport.Efile.ExportExcelData
            exporter.Export(propsList, tempExcelFile, Nothing, Nothing)
            ' The copy in the e-file folder always has the same fixed name and overwrites any
            ' earlier export.
            File.Copy(tempExcelFile, Path.Combine(EfileFolderPath, excelFilename), True)
            MyMsg.FlushMemory()
            _dataset1.Tables(0).Clear()
            Return tempExcelFile
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            Dim classname As String = "1099-MISC Create Data List"
            Dim msg As String = ex.Message
            Dim msgst As String = ex.StackTrace
            Dim msgInner As String = String.Empty
            If ex.InnerException IsNot Nothing Then
                msgInner = ex.InnerException.Message
            End If
            BaseExcelExport.WriteLog(classname, msg, msgst, msgInner)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds one form object for each of the first numberOfForms rows of _dataset1's first table,
    ''' which Efile1099Misc must have filled. Any exception, such as a missing column or a failed
    ''' conversion, is logged and makes the whole call return Nothing, not a partial list.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)
        Dim propsList As New List(Of Object)
        ' The software tax year picks which year's 1099-MISC type FireFormTypes creates, so the
        ' property names below must exist on that year's type.
        Dim taxYear As Short = Convert.ToInt16(BaseVm.SoftwareTaxYear)
        Try
            For i As Integer = 0 To numberOfForms - 1


                Dim This1099Misc = FireFormTypes.GetNewFromInterfaceName(taxYear, "I_1099_MISC")


                '---RECORD C--------
                '  Information about the filer
                Dim vFilerTin = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
                Dim vFilerFname = _dataset1.Tables(0).Rows(i)("P_firstname").ToString
                Dim vFilerLname = _dataset1.Tables(0).Rows(i)("P_lastname").ToString()
                Dim vFilerBusName = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString()
                Dim vFilerAddress1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
                Dim vFilerAddress2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
                Dim vFilerCity As String = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
                Dim vFilerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
                Dim vFilerZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
                Dim vFilerCountry As String = String.Empty
                ' The stored zip value is read as four leading characters for the country followed
                ' by the postal code. For example, "AB, 12345" gives country "AB" once ", " is
                ' removed, and postal code "12345". A non-blank value shorter than four characters
                ' makes Remove throw, which ends the whole call with Nothing.
                If Not String.IsNullOrEmpty(vFilerZip.Trim) Then
                    vFilerCountry = StringUtil.GetLeft(vFilerZip, 4)
                    vFilerCountry = Replace(vFilerCountry, ", ", "")
                    vFilerZip = vFilerZip.Remove(0, 4)
                End If
                ' 3rd party designee
                Dim vFilerPhonenumber = _dataset1.Tables(0).Rows(i)("Phone").ToString()
                Dim vFilerContactName = _dataset1.Tables(0).Rows(i)("CompContactName").ToString()
                Dim vFilerContactEmail = _dataset1.Tables(0).Rows(i)("CompContactEmail").ToString()

                '------------RECIPIENT---------------
                Dim drTin = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
                Dim dsFname = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
                Dim dsMidInit = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
                Dim dsLname = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
                Dim dsSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString()
                Dim dsBusName = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString()
                Dim drAddress = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
                Dim drAbdressCont = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
                Dim drCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
                Dim drState = _dataset1.Tables(0).Rows(i)("RecState").ToString()
                Dim drZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString()
                Dim drCountry As String = String.Empty
                ' The recipient zip is split the same way as the filer zip: the first four
                ' characters give the country and the rest gives the postal code.
                If Not String.IsNullOrEmpty(drZip.Trim) Then
                    drCountry = StringUtil.GetLeft(drZip, 4)
                    drCountry = Replace(drCountry, ", ", "")
                    drZip = drZip.Remove(0, 4)
                End If


                ' When the recipient state is blank, the city text is sent in the state field
                ' instead.
                If String.IsNullOrEmpty(drState.Trim) Then drState = drCity
                Dim drPhonenumber = _dataset1.Tables(0).Rows(i)("RecPhone").ToString()
                Dim drEmail = _dataset1.Tables(0).Rows(i)("RecEmail").ToString()

                '  Information about this payment
                '    Data fields common to all payment forms
                Dim dsVoid As Boolean = _dataset1.Tables(0).Rows(i)("IsVoid").ToString()
                Dim dsCorrected As Boolean = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString()
                '    Data fields specific to this form
                Dim drFATCAFlag As Boolean = _dataset1.Tables(0).Rows(i)("FATCA").ToString()
                Dim drSecondTinNotice As Boolean = _dataset1.Tables(0).Rows(i)("TIN_2").ToString()
                Dim drAcctNum = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString()
                Dim dsRents = _dataset1.Tables(0).Rows(i)("RENTS").ToString()
                Dim dsRoyalty = _dataset1.Tables(0).Rows(i)("ROYALTY").ToString()
                Dim dsOtherInc = _dataset1.Tables(0).Rows(i)("OTHER_INC").ToString()
                Dim drFedTaxWH = _dataset1.Tables(0).Rows(i)("FEDTX_WH").ToString()
                Dim dsFishBoat = _dataset1.Tables(0).Rows(i)("FISH_BOAT").ToString()
                Dim drMedHealth = _dataset1.Tables(0).Rows(i)("MED_PMTS").ToString()
                Dim drSubstitute = _dataset1.Tables(0).Rows(i)("SUB_PMTS").ToString()
                Dim drDirectSales As Boolean = _dataset1.Tables(0).Rows(i)("DIR_SALES").ToString()
                Dim drCropInsProceeds = _dataset1.Tables(0).Rows(i)("CROP_INS").ToString()
                Dim drGrossProceeds = _dataset1.Tables(0).Rows(i)("ATTORNEYPAID").ToString()
                Dim drFishPurchased = _dataset1.Tables(0).Rows(i)("FISHPURCHASED").ToString()
                Dim drDeferral = _dataset1.Tables(0).Rows(i)("Deferral409A").ToString()
                Dim drTipAmount = _dataset1.Tables(0).Rows(i)("CashTips").ToString()
                Dim ttoc1 = _dataset1.Tables(0).Rows(i)("TTOC1").ToString()
                Dim ttoc2 = _dataset1.Tables(0).Rows(i)("TTOC2").ToString()
                Dim drOvertimeAmount = _dataset1.Tables(0).Rows(i)("OverTime").ToString()
                Dim dsISCPartIVAmount = _dataset1.Tables(0).Rows(i)("Income409A").ToString()

                '----    State information (for States 1 and 2)
                Dim dsStateFilingFlag1 As Boolean = _dataset1.Tables(0).Rows(i)("IsStateFiling1").ToString()
                Dim dsStateAbbrEtc1 = _dataset1.Tables(0).Rows(i)("P_STATE1").ToString()
                Dim dsPayersStateNo1 = _dataset1.Tables(0).Rows(i)("P_STATEID1").ToString()
                Dim dsSIn1 = _dataset1.Tables(0).Rows(i)("STATEINC1").ToString()
                Dim dsSTTx1 = _dataset1.Tables(0).Rows(i)("STATETX1").ToString()

                Dim dsStateFilingFlag2 As Boolean = _dataset1.Tables(0).Rows(i)("IsStateFiling2").ToString()
                Dim dsStateAbbrEtc2 = _dataset1.Tables(0).Rows(i)("P_STATE2").ToString()
                Dim dsPayersStateNo2 = _dataset1.Tables(0).Rows(i)("P_STATEID2").ToString()
                Dim dsSIn2 = _dataset1.Tables(0).Rows(i)("STATEINC2").ToString()
                Dim dsSTTx2 = _dataset1.Tables(0).Rows(i)("STATETX2").ToString()

                '' 'RECORD C-------------------

                This1099Misc.PAYERS_TIN_() = vFilerTin
                ' Names are trimmed and then cut by GetLeft to 40 characters. Recipient fields are
                ' cut the same way, except the middle initial (1 character) and the suffix (4).
                This1099Misc.PAYERS_firstname_() = StringUtil.GetLeft(vFilerFname.Trim, 40)
                This1099Misc.PAYERS_lastname_() = StringUtil.GetLeft(vFilerLname.Trim, 40)
                This1099Misc.PAYERS_name_1_() = StringUtil.GetLeft(vFilerBusName.Trim, 40)
                This1099Misc.PAYERS_street_address_1_() = vFilerAddress1.Trim
                ' Optional fields are set only when they hold text, so blank values leave the
                ' property at whatever default the form object has.
                If String.IsNullOrEmpty(vFilerAddress2.Trim) = False Then This1099Misc.PAYERS_street_address_2_() = vFilerAddress2.Trim

                This1099Misc.PAYERS_city_() = vFilerCity.Trim
                This1099Misc.PAYERS_state_() = vFilerState.Trim
                This1099Misc.PAYERS_country_() = vFilerCountry.Trim
                This1099Misc.PAYERS_postal_code_() = vFilerZip.Trim
                This1099Misc.PAYERS_telephone_no_() = vFilerPhonenumber

                ' Contact name and email are checked without trimming, so whitespace-only values
                ' are still assigned.
                If String.IsNullOrEmpty(vFilerContactName) = False Then This1099Misc.PAYERS_contact_name_() = vFilerContactName
                If String.IsNullOrEmpty(vFilerContactEmail) = False Then This1099Misc.Payer_email_() = vFilerContactEmail

                '------------RECIPIENT---------------
                This1099Misc.RECIPIENTS_TIN_() = drTin
                This1099Misc.RECIPIENTS_name_1_() = StringUtil.GetLeft(dsFname.Trim, 40)
                This1099Misc.RECIPIENTS_middle_() = StringUtil.GetLeft(dsMidInit.Trim, 1)
                This1099Misc.RECIPIENTS_name_2_() = StringUtil.GetLeft(dsLname.Trim, 40)
                This1099Misc.RECIPIENTS_suffix_() = StringUtil.GetLeft(dsSuffix.Trim, 4)
                This1099Misc.RECIPIENTS_businessname_() = StringUtil.GetLeft(dsBusName.Trim, 40)
                This1099Misc.RECIPIENTS_street_address_1_() = drAddress.Trim
                If String.IsNullOrEmpty(drAbdressCont.Trim) = False Then This1099Misc.RECIPIENTS_street_address_2_() = drAbdressCont.Trim

                This1099Misc.RECIPIENTS_city_() = drCity.Trim
                This1099Misc.RECIPIENTS_state_() = drState.Trim
                This1099Misc.RECIPIENTS_country_() = drCountry.Trim
                This1099Misc.RECIPIENTS_postal_code_() = drZip.Trim
                If String.IsNullOrEmpty(drPhonenumber) = False Then This1099Misc.Recipient_phone_() = drPhonenumber.Trim
                If String.IsNullOrEmpty(drEmail) = False Then This1099Misc.Recipient_email_() = drEmail.Trim

                '  Information about this payment
                '    Data fields common to all payment forms
                This1099Misc.VOID_() = dsVoid
                This1099Misc.CORRECTED_() = dsCorrected
                '    Data fields specific to this form
                This1099Misc.FATCA_filing_requirement_() = drFATCAFlag
                This1099Misc._2nd_TIN_not_() = drSecondTinNotice
                If String.IsNullOrEmpty(drAcctNum) = False Then This1099Misc.Account_number_() = drAcctNum.Trim
                ' Each money amount is converted by PrintTaxForms.GetNumber only when the column
                ' text is non-empty, so an empty amount leaves the property at its default.
                If String.IsNullOrEmpty(dsRents) = False Then This1099Misc.Rents_() = PrintTaxForms.GetNumber(dsRents)
                If String.IsNullOrEmpty(dsRoyalty) = False Then This1099Misc.Royalties_() = PrintTaxForms.GetNumber(dsRoyalty)
                If String.IsNullOrEmpty(dsOtherInc) = False Then This1099Misc.Other_income_() = PrintTaxForms.GetNumber(dsOtherInc)
                If String.IsNullOrEmpty(drFedTaxWH) = False Then This1099Misc.Federal_tax_withheld_() = PrintTaxForms.GetNumber(drFedTaxWH)
                If String.IsNullOrEmpty(dsFishBoat) = False Then This1099Misc.Fishing_boat_proceeds_() = PrintTaxForms.GetNumber(dsFishBoat)
                If String.IsNullOrEmpty(drMedHealth) = False Then This1099Misc.Medical_and_health_() = PrintTaxForms.GetNumber(drMedHealth)
                If String.IsNullOrEmpty(drSubstitute) = False Then This1099Misc.Substitute_payments_() = PrintTaxForms.GetNumber(drSubstitute)
                This1099Misc.Payer_made_direct_() = drDirectSales
                If String.IsNullOrEmpty(drCropInsProceeds) = False Then This1099Misc.Crop_insurance_proceeds_() = PrintTaxForms.GetNumber(drCropInsProceeds)
                If String.IsNullOrEmpty(drGrossProceeds) = False Then This1099Misc.Gross_proceeds_paid_() = PrintTaxForms.GetNumber(drGrossProceeds)
                If String.IsNullOrEmpty(drFishPurchased) = False Then This1099Misc.Fish_purchased_resale_() = PrintTaxForms.GetNumber(drFishPurchased)
                If String.IsNullOrEmpty(drDeferral) = False Then This1099Misc.Section_409A_deferrals_() = PrintTaxForms.GetNumber(drDeferral)
                If String.IsNullOrEmpty(dsISCPartIVAmount) = False Then This1099Misc.Nonqualified_deferred_compensation_() = PrintTaxForms.GetNumber(dsISCPartIVAmount)
                If String.IsNullOrEmpty(drTipAmount) = False Then This1099Misc.Tip_amount_() = PrintTaxForms.GetNumber(drTipAmount)
                ' TTOC values are passed on as trimmed text, not converted with GetNumber like the
                ' amounts around them.
                If String.IsNullOrEmpty(ttoc1) = False Then This1099Misc.TTOC_1_() = ttoc1.Trim
                If String.IsNullOrEmpty(ttoc2) = False Then This1099Misc.TTOC_2_() = ttoc2.Trim
                If String.IsNullOrEmpty(drOvertimeAmount) = False Then This1099Misc.Overtime_amount_() = PrintTaxForms.GetNumber(drOvertimeAmount)

                '----    State information (for States 1 and 2)
                This1099Misc.State_filing_a_() = dsStateFilingFlag1

                This1099Misc.StatePayers_state_a1_() = dsStateAbbrEtc1.Trim
                This1099Misc.StatePayers_state_no_A_() = dsPayersStateNo1.Trim
                If String.IsNullOrEmpty(dsSIn1) = False Then This1099Misc.State_income_A_() = PrintTaxForms.GetNumber(dsSIn1)
                If String.IsNullOrEmpty(dsSTTx1) = False Then This1099Misc.State_tax_withheld_A_() = PrintTaxForms.GetNumber(dsSTTx1)

                This1099Misc.State_filing_b_() = dsStateFilingFlag2
                This1099Misc.StatePayers_state_b1_() = dsStateAbbrEtc2.Trim
                This1099Misc.StatePayers_state_no_B_() = dsPayersStateNo2.Trim
                If String.IsNullOrEmpty(dsSIn2) = False Then This1099Misc.State_income_B_() = PrintTaxForms.GetNumber(dsSIn2)
                If String.IsNullOrEmpty(dsSTTx2) = False Then This1099Misc.State_tax_withheld_B_() = PrintTaxForms.GetNumber(dsSTTx2)

                '------------END---------------
                propsList.Add(This1099Misc)
                MyMsg.FlushMemory()
            Next
            Return propsList
        Catch ex As Exception
            Dim classname As String = "1099-MISC Collect Data"
            Dim msg As String = ex.Message
            Dim msgst As String = ex.StackTrace
            Dim msgInner As String = String.Empty
            If ex.InnerException IsNot Nothing Then
                msgInner = ex.InnerException.Message
            End If
            BaseExcelExport.WriteLog(classname, msg, msgst, msgInner)
            Return Nothing
        End Try
    End Function

#Region "CRUD - Stubs"

    ''' <summary>
    ''' The BaseVm overrides all return Nothing; the class does its work through the SQL builders
    ''' and the Prepare1099Misc/Efile1099Misc path above.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return Nothing
    End Function

    Public Overrides Function CancelEdit() As String
        Return Nothing
    End Function

    Public Overrides Function Add() As String
        Return Nothing
    End Function

    Public Overrides Function Delete() As String
        Return Nothing
    End Function

    Public Overrides Function GetData() As String
        Return Nothing
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Return Nothing
    End Function


#End Region

End Class
