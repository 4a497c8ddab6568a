' Builds SQL text that selects payers and recipients having uncorrected 1099-INT forms, and turns
' the rows of the shared Dt table into 1099-INT e-file records written to a spreadsheet. The query
' methods only return strings; nothing here runs them. Prepare1099Int decrypts the TIN columns of
' Dt in place. Efile1099Int then copies Dt into _dataset1 and clears Dt. GetTaxData maps each
' copied row onto a year-specific record object, and Efile1099Int exports the list to a temp file
' and copies that file into the e-file folder. Dt and BPrintError are Shared, so every instance
' reads and writes the same table and error flag.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports FireFormInterfaces
Imports FireFormInterfaces.FireFormTypes
Imports ImportExport.Efile
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' View model for the 1099-INT e-file export. Each constructor sets at most one of _currMdiHostVm
''' or CurrFilerVm, and the other stays Nothing.
''' </summary>
Public Class EfileTax1099Int
	Inherits BaseVm
	Private ReadOnly _currMdiHostVm As MdiHostVm
	Protected CurrFilerVm As FilerVm
	Public Filers As New List(Of FilerVm)
	''' <summary>
	''' Shared by all instances, so rows loaded through one instance are the rows another instance
	''' exports. Efile1099Int clears it on both success and failure.
	''' </summary>
	Public Shared Dt As New DataTable
	''' <summary>
	''' Efile1099Int sets this to True when it fails. Nothing shown here sets it back to False, so
	''' it stays True for the life of the process.
	''' </summary>
	Public Shared BPrintError As Boolean = False
	''' <summary>
	''' Rebuilt on each Efile1099Int call. GetTaxData reads only its first table, so Efile1099Int
	''' must fill it before calling GetTaxData.
	''' </summary>
	Private _dataset1 As DataSet
	Protected Dt2 As New DataTable
	Protected DtListbox As New DataTable
	Public StrWhere As String = "0"
	Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
		_currMdiHostVm = currentMdiHostVm
	End Sub
	Public Sub New(ByVal currentFilerVm As FilerVm)
		CurrFilerVm = currentFilerVm
	End Sub
	Public Sub New()
	End Sub
	''' <summary>
	''' Every BaseVm editing override in this class throws, so callers can use it only for building
	''' queries and exporting.
	''' </summary>
	Public Overloads Overrides Function IsValid() As Dictionary(Of String, String)
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function CancelEdit() As String
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function Add() As String
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function Delete() As String
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function GetData() As String
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function GetData(ByVal id As Integer) As String
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function GetPayerData(ByVal id As Integer) As String
		Throw New NotImplementedException()
	End Function

	Public Overloads Overrides Function Update() As Dictionary(Of String, String)
		Throw New NotImplementedException()
	End Function

	''' <summary>
	''' To get either completed or not completed filers of list
	''' </summary>
	''' <param name="isEfiled"></param>
	''' <returns></returns>
	Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
		Try
			' Returns one row per filer that has at least one uncorrected 1099-INT, limited to US
			' entities of type 'C'. When the first name is empty or null the display name is
			' EntityName1 alone; otherwise it joins the first name, last name and EntityName1 with
			' spaces, with a null part becoming ''.
			Dim formQuery As String = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099Int frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "
			' An isEfiled of 0 keeps only forms not yet e-filed and 1 keeps only e-filed forms.
			' Any other value, such as 2, adds no filter, so both kinds are returned.
			If isEfiled = 0 Then
				formQuery = formQuery & " And frm.IsEFile = 0 "
			End If
			If isEfiled = 1 Then
				formQuery = formQuery & " And frm.IsEFile = 1 "
			End If
			' The joins yield one row per form; grouping collapses them to one row per filer.
			formQuery = formQuery & " GROUP BY f.Id, EntityName1;"
			Return formQuery
		Catch ex As Exception
			MsgBox(ex.Message)
			Return Nothing
		End Try
	End Function
	Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
		Try
			' Starts from the shared recipients-by-form query, joins the 1099-INT table and the
			' recipient's entity, and puts filerId into the SQL text as a number.
			Dim formQuery As String = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData1099Int frm ON r.Id = frm.RecipientId "
			formQuery = formQuery & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
			If isEfiled = 0 Then
				formQuery = formQuery & " And frm.IsEFile = 0 "
			End If
			If isEfiled = 1 Then
				formQuery = formQuery & " And frm.IsEFile = 1 "
			End If
			' "TIN", any unrecognised label and an empty label all order by TaxId. "Company Name"
			' orders by EntityName2, not EntityName1.
			If sort = "TIN" Then
				formQuery = formQuery & " ORDER BY bus.TaxId"
			ElseIf sort = "First Name" Then
				formQuery = formQuery & " ORDER BY bus.PersNameFirst"
			ElseIf sort = "Last Name" Then
				formQuery = formQuery & " ORDER BY bus.PersNameLast"
			ElseIf sort = "Company Name" Then
				formQuery = formQuery & " ORDER BY bus.EntityName2"
			Else
				formQuery = formQuery & " ORDER BY bus.TaxId"
			End If
			Return formQuery
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
			Return Nothing
		End Try
	End Function

	Public Function Prepare1099IntByRecipients(ByRef formId As String) As String
		Try
			' Selects the view rows for one form Id, with corrected forms left out. formId goes
			' into the SQL text as given.
			Dim strsql As String = "select viewIrs.* FROM viewForm1099IntPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId
			Return strsql

		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' filerId is matched against the view's CompFedId column. isEfiled is a String compared with
	''' numbers, so VB converts it: "0" and "1" add the filter and other numbers add nothing.
	''' Non-numeric text throws, and the Catch then returns Nothing.
	''' </summary>
	Public Function Prepare1099IntByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
		Try
			Dim strsql As String = "select viewIrs.* FROM viewForm1099IntPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId
			If isEfiled = 0 Then
				' The semicolon is added only when an IsEFile filter is added, so with any other
				' isEfiled value the statement ends without one.
				strsql = strsql & " And viewIrs.IsEFile = 0;"
			End If
			If isEfiled = 1 Then
				strsql = strsql & " And viewIrs.IsEFile = 1;"
			End If
			Return strsql
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Public Sub ClearDtTable()
		' Dt is Shared, so this empties the rows seen by every instance.
		Dt.Clear()
	End Sub


	Public Sub Prepare1099Int()
		' Expects R_SSN and FEDERALID to hold encrypted text and leaves the decrypted values in
		' the shared Dt. After this call those columns hold plain TINs, which GetTaxData copies
		' into the records unchanged.
		For rowCtr As Integer = 0 To Dt.Rows.Count - 1
			Dt.Rows(rowCtr)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(rowCtr)("R_SSN").ToString())
			Dt.Rows(rowCtr)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(rowCtr)("FEDERALID").ToString())
		Next
	End Sub

	Public Function Efile1099Int() As String	'report
		Try
			' Each call creates a new DataSet, so the Clear that follows has nothing to remove.
			_dataset1 = New DataSet
			_dataset1.Tables.Clear()

			' Load 1099-INT to the dataset for generating taxforms.
			Dim dtCopy As DataTable = Dt.Copy
			_dataset1.Tables.Add(dtCopy)
			DtListbox.Clear()
			Dt.Clear() 'clear datatable

			MyMsg.FlushMemory

			Dim xlfilename As String = "1099Int_forEfile.xlsx"
			' The export is first written to the temp folder under a name made from "1099INT-" and
			' EfileSpreadsheet.
			Dim fileName As String = Path.Combine(UserTempPath, "1099INT-" & EfileSpreadsheet)

			'Create List of Record object
			Dim records As New List(Of Object)
			' GetTaxData returns Nothing when any row fails, so the whole set is built once more
			' from the same copied rows. If it fails again, the throw sends control to the Catch
			' path below.
			records = GetTaxData(_dataset1.Tables(0).Rows.Count)
			If records Is Nothing Then
				records = GetTaxData(_dataset1.Tables(0).Rows.Count)
			End If
			If records Is Nothing Then
				Throw New InvalidOperationException("The 1099-INT filing records could not be created.")
			End If
			'Create new spreadsheet and save to disk
			Dim export As New ExportExcelData
			' Writes the record list to the temp file. The copy that follows overwrites any
			' earlier "1099Int_forEfile.xlsx" in the e-file folder.
			export.Export(records, fileName, Nothing, Nothing)

			'copy file from the temp folder to the e-file folder
			MyMsg.FlushMemory
			File.Copy(fileName, Path.Combine(EfileFolderPath, xlfilename), True)

			_dataset1.Tables(0).Clear()

			' Returns the temp-folder path, not the e-file folder copy. The failure path returns
			' String.Empty instead, so callers can test for an empty result.
			Return fileName
		Catch ex As Exception
			' On failure: show the message, set the shared BPrintError, clear all three tables and
			' log the exception with its inner message when there is one.
			MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
			BPrintError = True
			DtListbox.Clear()
			Dt.Clear() 'clear datatable
			_dataset1.Tables(0).Clear()
			MyMsg.FlushMemory()
			BaseExcelExport.WriteLog("1099-INT Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
			Return String.Empty
		End Try
	End Function

       ''' <summary>
       ''' Builds one late-bound record for each of the first numberOfForms rows of _dataset1's
       ''' first table, always starting at row 0. A count larger than the row count, or any error on
       ''' any row, discards the whole list and returns Nothing.
       ''' </summary>
       Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)
           Dim returnList As New List(Of Object)
           Dim filerTin, filerFirstName, filerLastName, filerName2, filerAddress1, filerAddress2, filerCity, filerState As String
           Dim filerZipCode As String
           Dim filerCountry As String = String.Empty
           Dim filerPhone, filerContact, filerEmail As String
           Dim recTin, recFirstName, recMiddleName, recLastName, reSuffix, recName2, recAddress1, recAddress2, recCity, recState As String
           Dim recZipCode As String
           Dim recCountry As String = String.Empty

           Dim recPhone, recEmail As String
           Dim IsVoid As Boolean
           Dim IsCorrected As Boolean
           Dim isFatca As Boolean
           Dim Tin_2 As Boolean
           Dim acctNum, payerRtn, InterestIncome, EarlyWithdrawal, USSavingsAndTreas, FederalIncome, Investment As String
           Dim ForeignTax, ForeignOrUSpossession, TaxExempt, SpecifiedPrivate, MarketDiscount, BondPremium, BondPremiumOnTreasury As String
           Dim BondPremiumOnTaxExempt, TaxExemptAndCUSIPNo As String
           Dim State1, StateIndNo1, StateWithheld1, state2, StateIndNo2, StateWithheld2 As String
           Dim IsStateFiling1, IsStateFiling2 As Boolean
           ' SoftwareTaxYear picks which year's "I_1099_INT" type GetNewFromInterfaceName creates.
           ' rec is typed Object, so every property assignment below is resolved at run time, and
           ' a property missing on that type throws into the Catch.
           Dim tyear As Short = Convert.ToInt16(SoftwareTaxYear)
           Try
               For x As Integer = 0 To numberOfForms - 1
                   Dim rec As Object = GetNewFromInterfaceName(tyear, "I_1099_INT")
                   'Payer
                   filerTin = _dataset1.Tables(0).Rows(x)("FEDERALID").ToString()
                   filerFirstName = _dataset1.Tables(0).Rows(x)("P_firstname").ToString()
                   filerLastName = _dataset1.Tables(0).Rows(x)("P_lastname").ToString()
                   filerName2 = _dataset1.Tables(0).Rows(x)("P_NAME2").ToString()
                   filerAddress1 = _dataset1.Tables(0).Rows(x)("P_ADDRLN1").ToString()
                   filerAddress2 = _dataset1.Tables(0).Rows(x)("P_ADDRLN2").ToString()
                   filerCity = _dataset1.Tables(0).Rows(x)("FilerCity").ToString()
                   filerState = _dataset1.Tables(0).Rows(x)("FilerState").ToString()
                   filerZipCode = _dataset1.Tables(0).Rows(x)("FilerZip").ToString()

                   filerCountry = String.Empty
                   ' The zip column carries a country prefix in its first four characters. For
                   ' example, "US, 12345" gives a country of "US" once ", " is removed, and a zip
                   ' of "12345" once four characters are dropped. A non-blank value shorter than
                   ' four characters makes Remove throw. A blank value leaves the country empty.
                   If Not String.IsNullOrEmpty(filerZipCode.Trim()) Then
                       filerCountry = StringUtil.GetLeft(filerZipCode, 4)
                       filerCountry = Replace(filerCountry, ", ", "")
                       filerZipCode = filerZipCode.Remove(0, 4)
                   End If

                   filerPhone = _dataset1.Tables(0).Rows(x)("Phone").ToString()
                   filerContact = _dataset1.Tables(0).Rows(x)("CompContactName").ToString()
                   filerEmail = _dataset1.Tables(0).Rows(x)("CompContactEmail").ToString()

                   'Recipient
                   recTin = _dataset1.Tables(0).Rows(x)("R_SSN").ToString()
                   recFirstName = _dataset1.Tables(0).Rows(x)("R_FNAME").ToString()
                   recMiddleName = _dataset1.Tables(0).Rows(x)("R_MNAME").ToString()
                   recLastName = _dataset1.Tables(0).Rows(x)("R_LNAME").ToString()
                   reSuffix = _dataset1.Tables(0).Rows(x)("R_SUFFIX").ToString()
                   recName2 = _dataset1.Tables(0).Rows(x)("R_NAME2").ToString()
                   recAddress1 = _dataset1.Tables(0).Rows(x)("RecAddress1").ToString()
                   recAddress2 = _dataset1.Tables(0).Rows(x)("RecAddress2").ToString()
                   recCity = _dataset1.Tables(0).Rows(x)("RecCity").ToString()
                   recState = _dataset1.Tables(0).Rows(x)("RecState").ToString()
                   recZipCode = _dataset1.Tables(0).Rows(x)("RecZip").ToString()

                   recCountry = String.Empty
                   If Not String.IsNullOrEmpty(recZipCode.Trim()) Then
                       recCountry = StringUtil.GetLeft(recZipCode, 4)
                       recCountry = Replace(recCountry, ", ", "")
                       recZipCode = recZipCode.Remove(0, 4)
                   End If

                   ' A recipient with a blank state gets the city text in the state field.
                   If String.IsNullOrEmpty(recState.Trim()) Then
                       recState = recCity
                   End If

                   recPhone = _dataset1.Tables(0).Rows(x)("RecPhone").ToString()
                   recEmail = _dataset1.Tables(0).Rows(x)("RecEmail").ToString()

                   ' VB's CBool accepts "True"/"False" and numeric text such as "1" or "0". A null
                   ' column gives "", which CBool rejects, so one null flag fails the whole list.
                   IsVoid = CBool(_dataset1.Tables(0).Rows(x)("IsVoid").ToString())
                   IsCorrected = CBool(_dataset1.Tables(0).Rows(x)("IsCorrected").ToString())
                   isFatca = CBool(_dataset1.Tables(0).Rows(x)("FATCA").ToString())
                   Tin_2 = CBool(_dataset1.Tables(0).Rows(x)("TIN_2").ToString())
                   acctNum = _dataset1.Tables(0).Rows(x)("ACCT_NO").ToString()
                   payerRtn = _dataset1.Tables(0).Rows(x)("PayerRTN").ToString()
                   InterestIncome = _dataset1.Tables(0).Rows(x)("InterestIncome").ToString()
                   EarlyWithdrawal = _dataset1.Tables(0).Rows(x)("EarlyWithdrawal").ToString()
                   USSavingsAndTreas = _dataset1.Tables(0).Rows(x)("USSavingsAndTreas").ToString()
                   FederalIncome = _dataset1.Tables(0).Rows(x)("FederalIncome").ToString()
                   Investment = _dataset1.Tables(0).Rows(x)("Investment").ToString()
                   ForeignTax = _dataset1.Tables(0).Rows(x)("ForeignTax").ToString()
                   ForeignOrUSpossession = _dataset1.Tables(0).Rows(x)("ForeignOrUSpossession").ToString()
                   TaxExempt = _dataset1.Tables(0).Rows(x)("TaxExempt").ToString()
                   SpecifiedPrivate = _dataset1.Tables(0).Rows(x)("SpecifiedPrivate").ToString()
                   MarketDiscount = _dataset1.Tables(0).Rows(x)("MarketDiscount").ToString()
                   BondPremium = _dataset1.Tables(0).Rows(x)("BondPremium").ToString()
                   BondPremiumOnTreasury = _dataset1.Tables(0).Rows(x)("BondPremiumOnTreasury").ToString()
                   BondPremiumOnTaxExempt = _dataset1.Tables(0).Rows(x)("BondPremiumOnTaxExempt").ToString()
                   TaxExemptAndCUSIPNo = _dataset1.Tables(0).Rows(x)("TaxExemptAndCUSIPNo").ToString()
                   State1 = _dataset1.Tables(0).Rows(x)("State1").ToString()
                   StateIndNo1 = _dataset1.Tables(0).Rows(x)("StateIDNo1").ToString()
                   StateWithheld1 = _dataset1.Tables(0).Rows(x)("StateTaxWithheld1").ToString()

                   state2 = _dataset1.Tables(0).Rows(x)("State2").ToString()
                   StateIndNo2 = _dataset1.Tables(0).Rows(x)("StateIDNo2").ToString()
                   StateWithheld2 = _dataset1.Tables(0).Rows(x)("StateTaxWithheld2").ToString()

                   IsStateFiling1 = CBool(_dataset1.Tables(0).Rows(x)("IsStateFiling1").ToString())
                   IsStateFiling2 = CBool(_dataset1.Tables(0).Rows(x)("IsStateFiling2").ToString())

                   'Set Payer
                   rec.PAYERS_TIN_ = filerTin
                   ' Names are trimmed and cut to 40 characters. Street, city and state fields are
                   ' trimmed but not shortened.
                   rec.PAYERS_firstname_ = StringUtil.GetLeft(filerFirstName.Trim(), 40)
                   rec.PAYERS_lastname_ = StringUtil.GetLeft(filerLastName.Trim(), 40)
                   rec.PAYERS_name_1_ = StringUtil.GetLeft(filerName2.Trim(), 40)
                   rec.PAYERS_street_address_1_ = filerAddress1.Trim()
                   ' Optional payer fields are set only when the source text is non-empty, so a
                   ' null column leaves the record's default in place.
                   If Not String.IsNullOrEmpty(filerAddress2) Then
                       rec.PAYERS_street_address_2_ = filerAddress2.Trim()
                   End If

                   rec.PAYERS_city_ = filerCity.Trim()
                   rec.PAYERS_state_ = filerState.Trim()


                   rec.PAYERS_country_ = filerCountry.Trim()
                   rec.PAYERS_postal_code_ = filerZipCode.Trim()
                   rec.PAYERS_telephone_no_ = filerPhone
                   If Not String.IsNullOrEmpty(filerContact) Then
                       rec.PAYERS_contact_name_ = filerContact
                   End If

                   If Not String.IsNullOrEmpty(filerEmail) Then
                       rec.Payer_email_ = filerEmail
                   End If

                   'Set Recipient
                   rec.RECIPIENTS_TIN_ = recTin
                   rec.RECIPIENTS_first_name_ = StringUtil.GetLeft(recFirstName.Trim(), 40)
                   ' The middle name is cut to its first character and the suffix to four
                   ' characters.
                   rec.RECIPIENTS_middle_ = StringUtil.GetLeft(recMiddleName.Trim(), 1)
                   rec.RECIPIENTS_last_name_ = StringUtil.GetLeft(recLastName.Trim(), 40)
                   rec.RECIPIENTS_suffix_ = StringUtil.GetLeft(reSuffix.Trim(), 4)
                   rec.RECIPIENTS_businessname_ = StringUtil.GetLeft(recName2.Trim(), 40)
                   rec.RECIPIENTS_street_address_1_ = recAddress1.Trim()
                   ' Unlike the payer's second address line, the recipient's second line is always
                   ' assigned, even when empty.
                   rec.RECIPIENTS_street_address_2_ = recAddress2.Trim()
                   rec.RECIPIENTS_city_ = recCity.Trim()
                   rec.RECIPIENTS_state_ = recState.Trim()
                   rec.RECIPIENTS_country_ = recCountry.Trim()
                   rec.RECIPIENTS_postal_code_ = recZipCode.Trim()
                   If Not String.IsNullOrEmpty(recPhone) Then
                       rec.Recipient_phone_ = recPhone.Trim()
                   End If
                   If Not String.IsNullOrEmpty(recEmail) Then
                       rec.Recipient_email_ = recEmail.Trim()
                   End If

                   rec.VOID_ = IsVoid
                   rec.CORRECTED_ = IsCorrected
                   rec.FATCA_filing_requirement_ = isFatca
                   rec._2nd_TIN_not_ = Tin_2
                   If Not String.IsNullOrEmpty(acctNum) Then
                       rec.Account_number_ = acctNum.Trim()
                   End If

                   'Set IRS data
                   rec.Payers_RTN_a_ = payerRtn.Trim()
                   ' Each amount is converted by PrintTaxForms.GetNumber only when its text is
                   ' non-empty. A null column becomes "" through ToString, so that box keeps the
                   ' record's default.
                   If Not String.IsNullOrEmpty(InterestIncome) Then
                       rec.Interest_income_ = PrintTaxForms.GetNumber(InterestIncome)
                   End If

                   If Not String.IsNullOrEmpty(EarlyWithdrawal) Then
                       rec.Early_withdrawal_penalty_ = PrintTaxForms.GetNumber(EarlyWithdrawal)
                   End If

                   If Not String.IsNullOrEmpty(USSavingsAndTreas) Then
                       rec.Interest_US_Savings_ = PrintTaxForms.GetNumber(USSavingsAndTreas)
                   End If

                   If Not String.IsNullOrEmpty(FederalIncome) Then
                       rec.Federal_tax_withheld_ = PrintTaxForms.GetNumber(FederalIncome)
                   End If

                   If Not String.IsNullOrEmpty(Investment) Then
                       rec.Investment_expenses_ = PrintTaxForms.GetNumber(Investment)
                   End If

                   If Not String.IsNullOrEmpty(ForeignTax) Then
                       rec.Foreign_tax_paid_ = PrintTaxForms.GetNumber(ForeignTax)
                   End If

                   If Not String.IsNullOrEmpty(TaxExempt) Then
                       rec.Tax_exempt_interest_ = PrintTaxForms.GetNumber(TaxExempt)
                   End If

                   ' The SpecifiedPrivate column feeds the record's Bond_interest_ property.
                   If Not String.IsNullOrEmpty(SpecifiedPrivate) Then
                       rec.Bond_interest_ = PrintTaxForms.GetNumber(SpecifiedPrivate)
                   End If

                   If Not String.IsNullOrEmpty(MarketDiscount) Then
                       rec.Market_discount_ = PrintTaxForms.GetNumber(MarketDiscount)
                   End If

                   If Not String.IsNullOrEmpty(BondPremium) Then
                       rec.Bond_premium_ = PrintTaxForms.GetNumber(BondPremium)
                   End If

                   rec.Foreign_country_USPossession_ = ForeignOrUSpossession.Trim()

                   If Not String.IsNullOrEmpty(BondPremiumOnTreasury) Then
                       rec.Bond_treasury_obligations_ = PrintTaxForms.GetNumber(BondPremiumOnTreasury)
                   End If

                   If Not String.IsNullOrEmpty(BondPremiumOnTaxExempt) Then
                       rec.Bond_tax_exempt_bond_ = PrintTaxForms.GetNumber(BondPremiumOnTaxExempt)
                   End If

                   rec.Tax_exempt_credit_CUSIP_ = TaxExemptAndCUSIPNo.Trim()
                   ' The first state block fills the record's "a" fields and the second fills the
                   ' "b" fields. The state code and ID are always set, and withholding only when
                   ' non-empty.
                   rec.State_filing_a_ = IsStateFiling1

                   rec.StatePayers_state_a1_ = State1.Trim()
                   rec.State_identification_a_ = StateIndNo1.Trim()
                   If Not String.IsNullOrEmpty(StateWithheld1) Then
                       rec.State_tax_withheld_a_ = PrintTaxForms.GetNumber(StateWithheld1)
                   End If

                   rec.State_filing_b_ = IsStateFiling2

                   rec.StatePayers_state_b1_ = state2.Trim()
                   rec.State_identification_b_ = StateIndNo2.Trim()
                   If Not String.IsNullOrEmpty(StateWithheld2) Then
                       rec.State_tax_withheld_b_ = PrintTaxForms.GetNumber(StateWithheld2)
                   End If

                   returnList.Add(rec)
                   MyMsg.FlushMemory()
               Next
               Return returnList
           Catch ex As Exception
               ' Logs the failure and returns Nothing, which throws away every record already
               ' built. Efile1099Int checks for Nothing and retries once.
               BaseExcelExport.WriteLog("1099-INT Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
               Return Nothing
           End Try
	End Function

End Class
