' Imports 1099-CAP records from a workbook into the current filer's recipients and stored forms.
' GetExcelData reads the 1099CAP sheet of a template workbook through OLE DB into DtImportedExcel.
' ValidateExcelData checks each row with the form validator and fills default columns, and
' GetImportErrorData and SaveToErrorExcel copy failed rows into DtError and the ErrorExcels table.
' DeleteExcelErrorData then drops failed rows, Modify or Update create or update recipients, and
' PrepareData and UpdateTaxForm save one form per row. The Error column carries state between
' these steps: first validation messages, then the markers "1" and "2", then recipient ids, so the
' steps depend on running in that order.
Imports LanraNix.Utilities
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model

Public Class ExcelImport1099CAPvm
	Inherits _BaseExcelImport

	Private _vm As FilerVm
	''' <summary>
	''' Passed to every RecipientVM built while validating and saving rows, so SetVmMdiHost has to
	''' be set before ValidateExcelData, Modify or Update run.
	''' </summary>
	Private _currMdiHostVm As MdiHostVM
	Private _currRecipientVm As RecipientVM

	Public WriteOnly Property SetVmFiler As FilerVm
		Set(value As FilerVm)
			_vm = value
		End Set
	End Property

	''' <summary>
	''' Typed Object but stored in an MdiHostVM field, so the value is converted on assignment and a
	''' value of any other type throws InvalidCastException here.
	''' </summary>
	Public WriteOnly Property SetVmMdiHost As Object
		Set(value As Object)
			_currMdiHostVm = value
		End Set
	End Property

	Public WriteOnly Property SetVmRecipient As RecipientVM
		Set(value As RecipientVM)
			_currRecipientVm = value
		End Set
	End Property

	Protected Overrides Property NameOfExcelWorksheet As Object
	''' <summary>
	''' Typed Object but holds an Integer. GetExcelData adds it to the requested record count to
	''' find the last row, and RemoveImportInstructionRows uses it as a loop bound.
	''' </summary>
	Protected Property CountOfInstructionRows As Object
	Protected Property FirstRow As String
	Protected Property StartCell As String
	Protected Property EndCell As String
	Public Shared Property Message As String


	''' <summary>
	''' Fixes the sheet name and range start that the OLE DB query reads. One instruction row means
	''' only the header row, which HDR=YES already consumes as column names.
	''' </summary>
	Public Sub New(ByVal currentFilerVm As FilerVm)
		MyBase.New(currentFilerVm)
		NameOfExcelWorksheet = "1099CAP"
		CountOfInstructionRows = 1
		FirstRow = "A1:V1"
		StartCell = "A1"
	End Sub

	Protected Overrides Sub SetSettings()

	End Sub

	''' <summary>
	''' Returns an empty string on success or a user-facing message on each handled failure. On
	''' success excelDataTable receives DeleteExtraNum's result, and DtImportedExcel stays filled
	''' for the later steps. Exceptions other than OleDbException, such as a failed FileCopy when
	''' the Temp folder does not exist, propagate to the caller, but the Finally block still removes
	''' the temp copy.
	''' </summary>
	Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
		Try
			Dim dirTemp = "Temp"
			Dim dirTempFullPath = My.Application.Info.DirectoryPath & "\" & dirTemp & "\"
			' The workbook is read from a copy under the application's Temp folder with a
			' fixed name, so each import overwrites the previous copy. The copy is deleted
			' when the read ends, whether it succeeds or not.
			FileCopy(excelFileLocation, dirTempFullPath & "excel.xlsx")
			dirTempFullPath = dirTempFullPath + "excel.xlsx"
			Dim spreadsheetDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

			Try
				' Opened read-only just to read the package Title. Any failure here, such as a
				' file that is not a valid .xlsx package, returns the first message.
				spreadsheetDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(dirTempFullPath, False)
			Catch ex As Exception
				Return "This Excel file is not a corrrect file."
			End Try

			' The template is recognised by a document Title containing "2017". A title of
			' "1099CAP 2017" passes, while a missing or different title returns the template
			' message. The document is closed on both branches before the OLE DB read opens the
			' same copy.
			Dim spreadsheetProps As String = spreadsheetDocument.PackageProperties.Title
			If spreadsheetProps IsNot Nothing Then
				spreadsheetDocument.Close()
				If spreadsheetProps.ToString().Contains("2017") Then
					'OK
				Else
					Return "Please get the template and try again."
				End If
			Else
				spreadsheetDocument.Close()
				Return "Please get the template and try again."
			End If

			' With 50 requested records and one instruction row, EndCell is "Z51". HDR=YES turns
			' row 1 into column names, so at most 50 data rows come back.
			EndCell = "Z"
			EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)

			' HDR=YES makes the first row of the range into the column names that every later step
			' indexes by, such as TIN, COUNTRYCODE and BOX1.
			Dim connStr As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;" &
												 "Data Source={0};Extended Properties=" &
												 """Excel 12.0;HDR=YES;""", dirTempFullPath)
			Dim cn As New OleDb.OleDbConnection(connStr)

			' Checked before the connection is used. Zero would make the range end at "Z1", which
			' is the header row alone.
			If CountOfRecordsRequested = 0 Then
				Return "Please enter the total number of records that you want to import."
			End If

			' With the values above the text is SELECT * FROM [1099CAP$A1:Z51]. A missing sheet or
			' a bad range lands in the catch below and is reported as the wrong template.
			Dim sql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
			Dim da As OleDb.OleDbDataAdapter
			Try
				da = New OleDb.OleDbDataAdapter(sql, cn)
				' Clear removes rows from a previous import but keeps its columns, which is why
				' the column builders check for Error before adding anything. Fill opens and
				' closes the connection itself.
				DtImportedExcel.Clear()
				da.Fill(DtImportedExcel)
			Catch ex As Exception
				Return "Please choose a " + NameOfExcelWorksheet + " template."
			End Try

			If DtImportedExcel.Rows.Count = 0 Then
				Return "This Excel file is not a corrrect file."
			End If

			' The bookkeeping columns must exist before ValidateExcelData writes into them. The
			' strings these three calls return are not checked here.
			Me.RemoveImportInstructionRows()
			Me.CreateImportDataTableFields()
			Me.CreateImportDataErrors()

			' excelDataTable gets whatever DeleteExtraNum returns. DtImportedExcel itself is the
			' table that all later steps read.
			excelDataTable = Me.DeleteExtraNum(DtImportedExcel)

			Kill(dirTempFullPath)

		Catch ex As OleDb.OleDbException
			' This one error code is reported as the workbook still being open elsewhere. Any
			' other OLE DB error returns the method name and the provider's message.
			If ex.ErrorCode = -2147467259 Then
				Return "You must close the file before import."
			End If
			Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
		Finally
			Dim tempCopy As String = My.Application.Info.DirectoryPath & "\Temp\excel.xlsx"
			If IO.File.Exists(tempCopy) Then IO.File.Delete(tempCopy)
		End Try
		Return String.Empty
	End Function

	''' <summary>
	''' Returns the country name for a code, or an empty string when no country has that code:
	''' FirstOrDefault yields Nothing, ToString throws, and the catch returns empty. A failing query
	''' also gives empty. ValidateExcelData, its caller, only tests the result for empty.
	''' </summary>
	Function GetCountry(ByVal CountryCode As String) As String
		Try
			Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString()
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function

	''' <summary>
	''' Removes the first CountOfInstructionRows - 1 rows, last to first so the indexes stay valid.
	''' With the value 1 the loop runs from -1 down to 0 and removes nothing, because HDR=YES
	''' already took the header. A value of 3 would remove rows 1 and 0. Returns error text when the
	''' table is missing or has fewer rows than that count.
	''' </summary>
	Protected Overrides Function RemoveImportInstructionRows() As String
		If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
			Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
		End If

		'LDESAR-371 Skipping the headers row from excel to get the record.
		For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
			DtImportedExcel.Rows.RemoveAt(i)
		Next
		Return String.Empty
	End Function

	''' <summary>
	''' Adds the bookkeeping columns that ValidateExcelData fills and later steps read. The Error
	''' column marks that the set already exists, so a repeated import adds nothing. A sheet that
	''' itself has an Error column would skip all ten.
	''' </summary>
	Protected Overrides Function CreateImportDataTableFields() As String
		If DtImportedExcel Is Nothing Then
			Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
		End If
		If Not DtImportedExcel.Columns.Contains("Error") Then
			Dim dcError As New DataColumn
			dcError.ColumnName = "Error"
			dcError.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcError)

			Dim dcClientId As New DataColumn
			dcClientId.ColumnName = "ClientId"
			dcClientId.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcClientId)

			' Created as isVoid but written as IsVoid in ValidateExcelData. DataTable name lookup
			' ignores case when only one column matches, so both names reach this column.
			Dim dcisVoid As New DataColumn
			dcisVoid.ColumnName = "isVoid"
			dcisVoid.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcisVoid)

			Dim dcIsCorrected As New DataColumn
			dcIsCorrected.ColumnName = "IsCorrected"
			dcIsCorrected.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcIsCorrected)

			Dim dcTaxYear As New DataColumn
			dcTaxYear.ColumnName = "TaxYear"
			dcTaxYear.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcTaxYear)

			Dim dcIsPrinted As New DataColumn
			dcIsPrinted.ColumnName = "IsPrinted"
			dcIsPrinted.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcIsPrinted)

			Dim dcIsEfile As New DataColumn
			dcIsEfile.ColumnName = "IsEfile"
			dcIsEfile.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcIsEfile)

			Dim dcIsFinished As New DataColumn
			dcIsFinished.ColumnName = "IsFinished"
			dcIsFinished.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcIsFinished)

			' The only non-string bookkeeping column; it receives CurrFilerVm.Id. The FilerId
			' column of DtError is a string.
			Dim dcFilerId As New DataColumn
			dcFilerId.ColumnName = "FilerId"
			dcFilerId.DataType = GetType(Integer)
			DtImportedExcel.Columns.Add(dcFilerId)

			Dim dcfileType As New DataColumn
			dcfileType.ColumnName = "FileType"
			dcfileType.DataType = GetType(String)
			DtImportedExcel.Columns.Add(dcfileType)

		End If
		Return String.Empty
	End Function

	''' <summary>
	''' Gives DtError the columns that GetImportErrorData copies into and SaveToErrorExcel reads
	''' back. Like CreateImportDataTableFields, it is guarded by the Error column, so repeated
	''' imports add no duplicates. The null check is made on DtImportedExcel, not on DtError.
	''' </summary>
	Protected Overrides Function CreateImportDataErrors() As String
		If DtImportedExcel Is Nothing Then
			Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
		End If
		If Not DtError.Columns.Contains("Error") Then

			Dim dcFilerIdError As New DataColumn
			dcFilerIdError.ColumnName = "FilerId"
			dcFilerIdError.DataType = GetType(String)
			DtError.Columns.Add(dcFilerIdError)

			Dim dcTaxIdError As New DataColumn
			dcTaxIdError.ColumnName = "TIN"
			dcTaxIdError.DataType = GetType(String)
			DtError.Columns.Add(dcTaxIdError)

			Dim dcFIRSTNAMEError As New DataColumn
			dcFIRSTNAMEError.ColumnName = "FIRSTNAME"
			dcFIRSTNAMEError.DataType = GetType(String)
			DtError.Columns.Add(dcFIRSTNAMEError)

			Dim dcLASTNAMEError As New DataColumn
			dcLASTNAMEError.ColumnName = "LASTNAME"
			dcLASTNAMEError.DataType = GetType(String)
			DtError.Columns.Add(dcLASTNAMEError)

			Dim dcNAME2Error As New DataColumn
			dcNAME2Error.ColumnName = "NAME2"
			dcNAME2Error.DataType = GetType(String)
			DtError.Columns.Add(dcNAME2Error)

			Dim dcAddress1Error As New DataColumn
			dcAddress1Error.ColumnName = "ADDRESS1"
			dcAddress1Error.DataType = GetType(String)
			DtError.Columns.Add(dcAddress1Error)

			Dim dcAddress2Error As New DataColumn
			dcAddress2Error.ColumnName = "ADDRESS2"
			dcAddress2Error.DataType = GetType(String)
			DtError.Columns.Add(dcAddress2Error)

			Dim dcCITYError As New DataColumn
			dcCITYError.ColumnName = "CITY"
			dcCITYError.DataType = GetType(String)
			DtError.Columns.Add(dcCITYError)

			Dim dcSTATEError As New DataColumn
			dcSTATEError.ColumnName = "STATE"
			dcSTATEError.DataType = GetType(String)
			DtError.Columns.Add(dcSTATEError)

			Dim dcZIPError As New DataColumn
			dcZIPError.ColumnName = "ZIP"
			dcZIPError.DataType = GetType(String)
			DtError.Columns.Add(dcZIPError)

			Dim dcfileType As New DataColumn
			dcfileType.ColumnName = "FileType"
			dcfileType.DataType = GetType(String)
			DtError.Columns.Add(dcfileType)

			Dim dcError As New DataColumn
			dcError.ColumnName = "Error"
			dcError.DataType = GetType(String)
			DtError.Columns.Add(dcError)

		End If
		Return String.Empty
	End Function

	''' <summary>
	''' Removes this filer's stored 1099-CAP forms through the DeleteFormsByFiler procedure, naming
	''' IrsFormData1099CAP as the form table. Any failure is rethrown to the caller unchanged.
	''' </summary>
	Public Overrides Sub DeleteData()
		Try
			Dim params() As SqlParameter = New SqlParameter(2) {}
			params(0) = New SqlParameter("@FormTable", "IrsFormData1099CAP")
			params(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
			DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", params)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Works in three passes over DtImportedExcel: validation writes messages into Error, blank
	''' rows are removed, and each remaining row gets its default flags. The ByRef table is not
	''' assigned, so results stay in DtImportedExcel for GetImportErrorData and
	''' DeleteExcelErrorData. An exception shows a message box and does not propagate.
	''' </summary>
	Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
		Dim coun As Integer = 0
		Try
			Dim Count As Integer = DtImportedExcel.Rows.Count - 1

			While coun <= Count
				' StrErrorResult is shared across rows, so it is reset to the prefix for each row.
				' A row without messages keeps an empty Error, because the builder is only written
				' into the row when a message is appended.
				StrErrorResult.Clear()
				StrErrorResult.Append("Error |")

				If DtImportedExcel.Rows(coun)("COUNTRYCODE").ToString() = String.Empty Then
					' An empty country code becomes "US". Any other value is kept when the
					' lookup finds it and is otherwise replaced by an empty string.
					DtImportedExcel.Rows(coun)("COUNTRYCODE") = "US"
				Else
					DtImportedExcel.Rows(coun)("COUNTRYCODE") = If(GetCountry(DtImportedExcel.Rows(coun)("COUNTRYCODE").ToString()) = String.Empty, String.Empty, DtImportedExcel.Rows(coun)("COUNTRYCODE").ToString())
				End If

				' ValidateFields sees the normalised country code, so an empty code is validated
				' as US, using STATE and ZIP.
				Dim dicErrors As Dictionary(Of String, String) = Me.ValidateFields(DtImportedExcel.Rows(coun))

				For Each item As KeyValuePair(Of String, String) In dicErrors
					' Keys list the affected columns after the first "|", separated by commas. For
					' key "x|TIN,NAME2" with value "bad", both columns exist, so Error becomes
					' "Error |bad|bad|". A key without "|" throws here and ends the pass in the
					' catch.
					Dim arrFields As String() = item.Key.Split("|")(1).Split(",")
					For Each strFields As String In arrFields
						If DtImportedExcel.Columns.Contains(strFields) Then
							StrValidationResult = item.Value
							StrErrorResult.Append(StrValidationResult + "|")
							DtImportedExcel.Rows(coun)("Error") = StrErrorResult
						End If
					Next
				Next
				''TIN,FIRSTNAME,LASTNAME,NAME2
				If DtImportedExcel.Rows(coun)("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(coun)("LASTNAME").ToString() = String.Empty AndAlso
					   DtImportedExcel.Rows(coun)("NAME2").ToString() = String.Empty AndAlso DtImportedExcel.Rows(coun)("Error").ToString() = String.Empty Then
					' A row with no first name, last name or NAME2 and no validation error counts
					' as blank. It gets the Blank marker and overwritten TIN and name fields, and
					' the next pass removes it. A nameless row that failed validation keeps its
					' error and is reported instead.
					DtImportedExcel.Rows(coun)("Error") = "Blank"
					DtImportedExcel.Rows(coun)("TIN") = "Blank"
					DtImportedExcel.Rows(coun)("FIRSTNAME") = "Name_Missing"
					DtImportedExcel.Rows(coun)("NAME2") = "Name_Missing"
				End If
				coun = coun + 1
			End While

			System.Threading.Thread.Sleep(100)

			' Walked from the end so RemoveAt does not shift rows still to be checked. For rows 0
			' to 4 with 1 and 3 blank, row 3 goes first and then row 1, leaving rows 0, 2 and 4.
			coun = DtImportedExcel.Rows.Count - 1
			While coun >= 0
				If DtImportedExcel.Rows(coun)("Error").ToString = "Blank" Then
					DtImportedExcel.Rows.RemoveAt(coun)
				End If
				coun = coun - 1
			End While

			Dim cnt As Integer = DtImportedExcel.Rows.Count - 1
			Dim cou As Integer = 0

			While cou <= cnt
				' Every surviving row gets these defaults, whether or not it failed validation.
				' Modify and Update select rows on ClientId "1", and FileType takes the sheet
				' name.
				DtImportedExcel.Rows(cou)("IsVoid") = "False"
				DtImportedExcel.Rows(cou)("IsCorrected") = "False"
				DtImportedExcel.Rows(cou)("TaxYear") = "2017"
				DtImportedExcel.Rows(cou)("IsPrinted") = "False"
				DtImportedExcel.Rows(cou)("ClientId") = "1"
				DtImportedExcel.Rows(cou)("IsEfile") = "False"
				DtImportedExcel.Rows(cou)("IsFinished") = "True"
				DtImportedExcel.Rows(cou)("FilerId") = CurrFilerVm.Id
				DtImportedExcel.Rows(cou)("FileType") = NameOfExcelWorksheet
				cou = cou + 1
			End While

			' Only DefaultView is sorted. The Rows collection, which the other methods walk by
			' index, keeps sheet order.
			DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

			System.Threading.Thread.Sleep(100)
			System.Threading.Thread.Sleep(100)
		Catch ex As Exception
			' coun is the failing row when the first pass throws. After the removal pass it is -1,
			' so a failure while setting defaults marks, through Math.Max, every row whose Error
			' is still empty.
			Dim Msg = ex.Message
			StringUtil.RetVar = MyMsg.xMsgBox(Msg, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3)
			' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
			For i As Integer = Math.Max(coun, 0) To DtImportedExcel.Rows.Count - 1
				If DtImportedExcel.Rows(i)("Error").ToString() = String.Empty Then
					DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
				End If
			Next
		End Try
	End Function

	''' <summary>
	''' Copies each row whose Error starts with "Error" into a freshly cleared DtError and hands
	''' that table to excelErrorTable. It must run while Error still holds validation text. After
	''' DeleteExcelErrorData, values such as "1" are shorter than five characters, Substring throws,
	''' and the catch shows the message with DtError only partly filled.
	''' </summary>
	Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
		Try
			DtError.Clear()


			Dim ValidationResult As String
			Dim dtRowError As DataRow = DtError.NewRow()
			Dim count As Integer = DtImportedExcel.Rows.Count - 1
			Dim counte As Integer = 0

			While counte <= count
				ValidationResult = String.Empty
				ValidationResult = DtImportedExcel.Rows(counte)("Error").ToString()

				' The Length test keeps empty values away from Substring. "Error |Bad TIN|" is
				' copied, while an empty value is skipped.
				If ValidationResult.Length > 0 AndAlso ValidationResult.Substring(0, 5) = "Error" Then
					dtRowError = DtError.NewRow()
					dtRowError("FilerId") = DtImportedExcel.Rows(counte)("FilerId")
					dtRowError("TIN") = DtImportedExcel.Rows(counte)("TIN").ToString
					dtRowError("FIRSTNAME") = DtImportedExcel.Rows(counte)("FIRSTNAME").ToString
					dtRowError("NAME2") = DtImportedExcel.Rows(counte)("NAME2").ToString
					dtRowError("LASTNAME") = DtImportedExcel.Rows(counte)("LASTNAME").ToString
					dtRowError("ADDRESS1") = DtImportedExcel.Rows(counte)("ADDRESS1").ToString()
					dtRowError("ADDRESS2") = DtImportedExcel.Rows(counte)("ADDRESS2").ToString()
					dtRowError("CITY") = DtImportedExcel.Rows(counte)("CITY").ToString()
					dtRowError("STATE") = DtImportedExcel.Rows(counte)("STATE").ToString()
					dtRowError("ZIP") = DtImportedExcel.Rows(counte)("ZIP").ToString()
					dtRowError("FileType") = DtImportedExcel.Rows(counte)("FileType").ToString()
					dtRowError("Error") = DtImportedExcel.Rows(counte)("Error").ToString
					DtError.Rows.Add(dtRowError)
				End If
				counte = counte + 1
			End While

			' The same DtError object is handed out, so the next call's Clear also empties the
			' table the caller received.
			excelErrorTable = DtError 'Instead of forloop directly set values
			System.Threading.Thread.Sleep(100)

		Catch ex As Exception
			Dim Msg = ex.Message
			StringUtil.RetVar = MyMsg.xMsgBox(Msg, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3)
		End Try
		Return String.Empty
	End Function


	''' <summary>
	''' Drops rows that carry any Error text, then reuses Error as a marker for the rows left. "1"
	''' marks a row whose recipient number is not stored for this filer, and "2" marks a row that
	''' matches one. Modify and Update act only on "1" rows. A failing lookup shows a message box
	''' and leaves the later rows at "1".
	''' </summary>
	Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
		For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
			If DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty Then
				DtImportedExcel.Rows.RemoveAt(i)
			End If
		Next
		' The rows left all had an empty Error, so "1" is the default set before the lookup.
		For i As Integer = 0 To DtImportedExcel.Rows.Count - 1 Step +1
			DtImportedExcel.Rows(i)("Error") = "1"
		Next

		Dim strTin As String = String.Empty
		Dim strfirstName As String = String.Empty
		Dim strlastName As String = String.Empty
		Dim strName2 As String = String.Empty
		Dim recipientNumber As String = String.Empty

		Try
			For i As Integer = 0 To DtImportedExcel.Rows.Count - 1 Step +1
				strTin = DtImportedExcel.Rows(i)("TIN").ToString
				strfirstName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
				strlastName = DtImportedExcel.Rows(i)("LASTNAME").ToString
				strName2 = DtImportedExcel.Rows(i)("NAME2").ToString
				' The number joins TIN and three names with spaces and trims only the ends. TIN
				' "123456789", FIRSTNAME "Ann", LASTNAME "Lee" and an empty NAME2 give "123456789
				' Ann Lee", but an empty FIRSTNAME leaves a double space inside. Modify builds its
				' key from TIN cut to 11 characters and names cut to 41, so longer values give a
				' different key there.
				Dim recpNum As String = strTin & " " & strfirstName & " " & strlastName & " " & strName2
				recpNum = recpNum.Trim
				Dim params() As SqlParameter = New SqlParameter(2) {}
				params(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
				params(1) = New SqlParameter("@Number", recpNum)
				Dim recipientDs As DataSet = DBUtils.ExecuteDataset(DBConnString,
																	   CommandType.StoredProcedure,
																	   "GetRecipientIdByFilerAndNo",
																	   params)
				' Only whether a row exists matters here. The recipient id itself is written into
				' Error later by PrepareData.
				If recipientDs.Tables(0).Rows.Count > 0 Then
					DtImportedExcel.Rows(i)("Error") = "2"
				End If
			Next
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function


	''' <summary>
	''' Replaces this filer's stored error rows with the contents of DtError. The delete and its
	''' SaveChanges run outside the Try, so a failure there propagates. A failure while adding shows
	''' a message box and keeps the rows already saved.
	''' </summary>
	Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
		_Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
		_Context.SaveChanges()
		Try
			Dim recordCount As Integer = DtError.Rows.Count - 1
			Dim errorxls As ErrorExcel
			Dim recordCountfil As Integer = 0
			' Walks DtError backwards while the counter goes up, so the last error row is stored
			' as record 1. With three rows, index 2 gets 1 and index 0 gets 3.
			For i As Integer = recordCount To 0 Step -1
				recordCountfil = recordCountfil + 1
				errorxls = New ErrorExcel
				errorxls.FilerId = CurrFilerVm.Id.ToString
				errorxls.RecordCountPerFiler = recordCountfil
				errorxls.TaxId = DtError.Rows(i)("TIN").ToString
				errorxls.FirstName = DtError.Rows(i)("FIRSTNAME").ToString
				errorxls.LastName = DtError.Rows(i)("LASTNAME").ToString
				errorxls.CompanyName = DtError.Rows(i)("NAME2").ToString
				errorxls.Address1 = DtError.Rows(i)("ADDRESS1").ToString
				errorxls.Address2 = DtError.Rows(i)("ADDRESS2").ToString
				errorxls.City = DtError.Rows(i)("CITY").ToString
				errorxls.State = DtError.Rows(i)("STATE").ToString
				errorxls.Zip = DtError.Rows(i)("ZIP").ToString
				errorxls.FileType = DtError.Rows(i)("FileType").ToString
				errorxls.ValidationError = DtError.Rows(i)("Error").ToString
				_Context.ErrorExcels.Add(errorxls)
				' Saves after each added row, so each ErrorExcel is written as soon as it is
				' built.
				If _Context.ChangeTracker.HasChanges Then
					_Context.SaveChanges()
				End If
			Next
			System.Threading.Thread.Sleep(100)
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Creates or updates a recipient for each row marked "1" with ClientId "1", which leaves out
	''' the rows that DeleteExcelErrorData marked "2". The row's Error is then overwritten with the
	''' recipient id that was found, which UpdateTaxForm reads later. A failure shows a message box
	''' and stops the remaining rows.
	''' </summary>
	Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

		Dim dicErrors As New Dictionary(Of String, String)
		Dim dicExcelErrors As New Dictionary(Of String, String)
		Try
			Dim businessEntityNumber As String = String.Empty
			Dim recipientNumber As String = String.Empty
			Dim NoINExcelRowError = 0
			Dim currentRecipientVm As RecipientVM
			For Each ImportRow In DtImportedExcel.Rows
				Dim errors As String() = ImportRow.ToString.Split("|")
				' Error and ClientId are compared as objects through late binding, so the table
				' must already hold the string markers from ValidateExcelData and
				' DeleteExcelErrorData.
				If (ImportRow("Error") = "1" AndAlso ImportRow("ClientId") = "1") Then
					NoINExcelRowError = 0
					' Cut to 11 characters for both the recipient number and the encrypted tax-id
					' lookup, while TaxId below keeps up to 12.
					businessEntityNumber = StringUtil.GetLeft(ImportRow("TIN"), 11)
					currentRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0) ' 0 REPRESENTS A NEW FORM
					With currentRecipientVm
						.EntityName2 = StringUtil.GetLeft(ImportRow("NAME2"), 41)
						.EntityAddress.AddressLine1 = StringUtil.GetLeft(ImportRow("ADDRESS1"), 41)
						.EntityAddress.AddressLine2 = StringUtil.GetLeft(ImportRow("ADDRESS2"), 41)
						.EntityAddress.City = StringUtil.GetLeft(ImportRow("CITY"), 41)
						.EntityAddress.CountryCode = StringUtil.GetLeft(ImportRow("COUNTRYCODE"), 2)
						' The first two letters, lowercased, choose the US fields (STATE, ZIP) or
						' the foreign ones (PROVINCE, POSTALCODE), as ValidateFields does.
						If StringUtil.GetLeft(ImportRow("COUNTRYCODE"), 2).ToLower = "us" Then
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(ImportRow("STATE"), 3)
							.EntityAddress.PostalCode = StringUtil.GetLeft(ImportRow("ZIP"), 11)
						Else
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(ImportRow("PROVINCE"), 21)
							.EntityAddress.PostalCode = StringUtil.GetLeft(ImportRow("POSTALCODE"), 16)
						End If
						.Phone.Number = StringUtil.GetLeft(ImportRow("PHONE"), 16)
						.TaxId = StringUtil.GetLeft(ImportRow("TIN"), 12)
						.PersonNameLast = StringUtil.GetLeft(ImportRow("LASTNAME"), 41)
						.PersonNameFirst = StringUtil.GetLeft(ImportRow("FIRSTNAME"), 41)
						.PersonNameMiddle = StringUtil.GetLeft(ImportRow("MIDNAME"), 2)
						.PersonNameSuffix = StringUtil.GetLeft(ImportRow("SUFFIX"), 4)
						' This untrimmed value becomes the Description. The lookup key is rebuilt
						' and trimmed below.
						recipientNumber = businessEntityNumber & " " & StringUtil.GetLeft(ImportRow("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(ImportRow("LASTNAME"), 41) & " " & StringUtil.GetLeft(ImportRow("NAME2"), 41)
						.Description = recipientNumber
					End With

					recipientNumber = businessEntityNumber & " " & StringUtil.GetLeft(ImportRow("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(ImportRow("LASTNAME"), 41) & " " & StringUtil.GetLeft(ImportRow("NAME2"), 41)
					recipientNumber = recipientNumber.Trim
					Dim params() As SqlParameter = New SqlParameter(2) {}
					params(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
					params(1) = New SqlParameter("@Number", recipientNumber)
					Dim recipientDs As DataSet = DBUtils.ExecuteDataset(DBConnString,
															   CommandType.StoredProcedure,
															   "GetRecipientIdByFilerAndNo",
															   params)
					Dim recipientDt = recipientDs.Tables(0)

					' Column 0 of the lookup row is the recipient id and column 1 is its business
					' entity id. The view model takes both before Update.
					If recipientDt.Rows.Count > 0 Then 'Recipient exists
						ImportRow("Error") = recipientDt.Rows(0)(0)
						currentRecipientVm.Id = recipientDt.Rows(0)(0)
						currentRecipientVm.BusinessEntityId = recipientDt.Rows(0)(1)
						currentRecipientVm.Update()
					Else
						' No recipient has this number, so the recipient entity is looked up by
						' encrypted tax id, names and filer. When one is found, UpdateRecipient
						' sets the full name and returns the recipient id that goes into Error.
						' When none is found, Update still runs on the new view model and Error
						' stays "1".
						Dim params1() As SqlParameter = New SqlParameter(5) {}
						params1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(businessEntityNumber))
						params1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(ImportRow("FIRSTNAME"), 41))
						params1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(ImportRow("LASTNAME"), 41))
						params1(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(ImportRow("NAME2"), 41))
						params1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
						Dim EntityIdDs As DataSet = DBUtils.ExecuteDataset(DBConnString,
																	  CommandType.StoredProcedure,
																	  "GetRecipientEntityIdByTaxId",
																	  params1)

						If EntityIdDs.Tables(0).Rows.Count > 0 Then
							Dim params2() As SqlParameter = New SqlParameter(2) {}
							params2(0) = New SqlParameter("@RecipientEntityId", EntityIdDs.Tables(0).Rows(0)(0))
							params2(1) = New SqlParameter("@FullName", recipientNumber)
							Dim RepRecipientIdDs As DataSet = DBUtils.ExecuteDataset(DBConnString,
																		  CommandType.StoredProcedure,
																		  "UpdateRecipient",
																		  params2)
							ImportRow("Error") = RepRecipientIdDs.Tables(0).Rows(0)(0)
							currentRecipientVm.Id = RepRecipientIdDs.Tables(0).Rows(0)(0)
							currentRecipientVm.BusinessEntityId = EntityIdDs.Tables(0).Rows(0)(0)
						End If
						currentRecipientVm.Update()
					End If
					NoINExcelRowError = NoINExcelRowError + 1
				End If
			Next
			' Commits whatever the shared context tracks after all rows are done. The stored
			' procedures above have already run on their own.
			_Context.SaveChanges()
			System.Threading.Thread.Sleep(100)
		Catch ex As Exception
			Dim Msg = ex.Message
			StringUtil.RetVar = MyMsg.xMsgBox(Msg, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3)
		End Try
		If (dicErrors.Count > 0) Then Return dicErrors
	End Function

	''' <summary>
	''' Same flow as Modify; the first result column of the number lookup, the recipient id,
	''' goes into the Error column.
	''' </summary>
	Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

		Dim dicErrors As New Dictionary(Of String, String)
		Dim dicExcelErrors As New Dictionary(Of String, String)
		Try
			Dim businessEntityNumber As String = String.Empty
			Dim recipientNumber As String = String.Empty
			Dim NoINExcelRowError = 0
			Dim currentRecipientVm As RecipientVM
			Dim records As DataSet
			For Each ImportRow In DtImportedExcel.Rows
				Dim errors As String() = ImportRow.ToString.Split("|")
				' Same row selection as Modify: only rows marked "1" with ClientId "1".
				If (ImportRow("Error") = "1" AndAlso ImportRow("ClientId") = "1") Then
					NoINExcelRowError = 0
					businessEntityNumber = StringUtil.GetLeft(ImportRow("TIN"), 11)
					currentRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0) ' 0 REPRESENTS A NEW FORM
					With currentRecipientVm
						.EntityName2 = StringUtil.GetLeft(ImportRow("NAME2"), 41)
						.EntityAddress.AddressLine1 = StringUtil.GetLeft(ImportRow("ADDRESS1"), 41)
						.EntityAddress.AddressLine2 = StringUtil.GetLeft(ImportRow("ADDRESS2"), 41)
						.EntityAddress.City = StringUtil.GetLeft(ImportRow("CITY"), 41)
						.EntityAddress.CountryCode = StringUtil.GetLeft(ImportRow("COUNTRYCODE"), 2)
						If StringUtil.GetLeft(ImportRow("COUNTRYCODE"), 2).ToLower = "us" Then
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(ImportRow("STATE"), 3)
							.EntityAddress.PostalCode = StringUtil.GetLeft(ImportRow("ZIP"), 11)
						Else
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(ImportRow("PROVINCE"), 21)
							.EntityAddress.PostalCode = StringUtil.GetLeft(ImportRow("POSTALCODE"), 16)
						End If
						.Phone.Number = StringUtil.GetLeft(ImportRow("PHONE"), 16)
						.TaxId = StringUtil.GetLeft(ImportRow("TIN"), 12)
						.PersonNameLast = StringUtil.GetLeft(ImportRow("LASTNAME"), 41)
						.PersonNameFirst = StringUtil.GetLeft(ImportRow("FIRSTNAME"), 41)
						.PersonNameMiddle = StringUtil.GetLeft(ImportRow("MIDNAME"), 2)
						.PersonNameSuffix = StringUtil.GetLeft(ImportRow("SUFFIX"), 4)
						' Unlike in Modify, this untrimmed value is both the lookup key and the
						' FullName sent to UpdateRecipient. An empty NAME2 therefore leaves a
						' trailing space, as in "123456789 Ann Lee ".
						recipientNumber = businessEntityNumber & " " & StringUtil.GetLeft(ImportRow("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(ImportRow("LASTNAME"), 41) & " " & StringUtil.GetLeft(ImportRow("NAME2"), 41)
						.Description = recipientNumber
					End With

					Dim params() As SqlParameter = New SqlParameter(2) {}
					params(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
					params(1) = New SqlParameter("@Number", recipientNumber)
					records = DBUtils.ExecuteDataset(DBConnString,
																   CommandType.StoredProcedure,
																   "GetRecipientIdByFilerAndNo",
																   params)
					Dim recipientDt = records.Tables(0)
					If recipientDt.Rows.Count > 0 Then 'Recipient exists
						ImportRow("Error") = records.Tables(0).Rows(0)(0)
						currentRecipientVm.Id = recipientDt.Rows(0)(0)
						currentRecipientVm.BusinessEntityId = recipientDt.Rows(0)(1)
						currentRecipientVm.Update()
					Else
						Dim params1() As SqlParameter = New SqlParameter(5) {}
						params1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(businessEntityNumber))
						' These mixed-case names reach the FIRSTNAME and LASTNAME columns because
						' DataTable name lookup ignores case.
						params1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(ImportRow("FirstName"), 41))
						params1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(ImportRow("LastName"), 41))
						params1(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(ImportRow("NAME2"), 41))
						params1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
						Dim EntityIdDs As DataSet = DBUtils.ExecuteDataset(DBConnString,
																	  CommandType.StoredProcedure,
																	  "GetRecipientEntityIdByTaxId",
																	  params1)
						If EntityIdDs.Tables(0).Rows.Count > 0 Then
							Dim params2() As SqlParameter = New SqlParameter(2) {}
							params2(0) = New SqlParameter("@RecipientEntityId", EntityIdDs.Tables(0).Rows(0)(0))
							params2(1) = New SqlParameter("@FullName", recipientNumber)
							Dim RepRecipientIdDs As DataSet = DBUtils.ExecuteDataset(DBConnString,
																		  CommandType.StoredProcedure,
																		  "UpdateRecipient",
																		  params2)
							ImportRow("Error") = RepRecipientIdDs.Tables(0).Rows(0)(0)
							currentRecipientVm.Id = RepRecipientIdDs.Tables(0).Rows(0)(0)
							currentRecipientVm.BusinessEntityId = EntityIdDs.Tables(0).Rows(0)(0)
						End If
						currentRecipientVm.Update()
					End If
					NoINExcelRowError = NoINExcelRowError + 1
				End If
			Next
			_Context.SaveChanges()
			System.Threading.Thread.Sleep(100)
		Catch ex As Exception
			Dim Msg = ex.Message
			StringUtil.RetVar = MyMsg.xMsgBox(Msg, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3)
		End Try
		If (dicErrors.Count > 0) Then Return dicErrors
	End Function

	''' <summary>
	''' Returns an empty string without saving anything. In this class the forms are written by
	''' UpdateTaxForm.
	''' </summary>
	Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
		Return String.Empty
	End Function

	''LDESAR-370
	Public Overrides Sub PrepareData()
		' Writes the stored recipient id into Error for each row whose number, built as in
		' DeleteExcelErrorData, matches a recipient for this filer. This includes the "2" rows
		' that Modify and Update skipped. Rows with no match keep their earlier marker, which
		' UpdateTaxForm will read as the id. A failure shows a message box and leaves the later
		' rows unchanged.
		Try

			Dim countdel As Integer = DtImportedExcel.Rows.Count - 1
			Dim coun As Integer = 0
			Dim strTin As String = String.Empty
			Dim strFirstName As String = String.Empty
			Dim strLastName As String = String.Empty
			Dim strName2 As String = String.Empty
			Dim recipientNumber As String = String.Empty
			While coun <= countdel

				strTin = DtImportedExcel.Rows(coun)("TIN").ToString
				strFirstName = DtImportedExcel.Rows(coun)("FIRSTNAME").ToString
				strLastName = DtImportedExcel.Rows(coun)("LASTNAME").ToString
				strName2 = DtImportedExcel.Rows(coun)("NAME2").ToString
				Dim recpNum As String = strTin & " " & strFirstName & " " & strLastName & " " & strName2
				recpNum = recpNum.Trim
				Dim params() As SqlParameter = New SqlParameter(2) {}
				params(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
				params(1) = New SqlParameter("@Number", recpNum)
				' Holds the lookup result table. Column 0 of its first row is the recipient id.
				Dim FilerId As DataTable = DBUtils.ExecuteDataset(DBConnString,
																	   CommandType.StoredProcedure,
																	   "GetRecipientIdByFilerAndNo",
																	   params).Tables(0)
				If FilerId.Rows.Count > 0 Then
					DtImportedExcel.Rows(coun)("Error") = FilerId.Rows(0)(0)
				End If
				coun = coun + 1
			End While
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Saves one 1099-CAP form per row through SaveForm1099CAP, taking Error as the recipient id,
	''' so the markers must already be replaced by ids. A non-numeric Error fails the conversion,
	''' shows a message box and stops the loop. Forms saved for earlier rows stay saved.
	''' </summary>
	Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
		Try
			For Each row In DtImportedExcel.Rows
				' Implicit conversion of the trimmed text: "42" gives 42, while "Error |..."
				' throws.
				Dim clientid As Integer = Trim((row("Error").ToString))
				' Finds the recipient's highest ClientId. Ordering by length first makes digit
				' strings compare as numbers, so among "1", "9" and "10" it picks "10".
				Dim strMaxClientId = _Context.IrsFormData1099Cap.Where(Function(form) form.RecipientId = clientid).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault

				' A recipient with no form yet gets ClientId 1. Otherwise the value is one more
				' than the highest, so "10" becomes 11.
				If String.IsNullOrWhiteSpace(strMaxClientId) Then
					strMaxClientId = 1
				Else
					strMaxClientId = (Integer.Parse(strMaxClientId) + 1)
				End If
				Dim errors As String() = row.ToString.Split("|")

				Dim params() As SqlParameter = New SqlParameter(19) {}

				params(0) = New SqlParameter("@IsEFIle", "False")
				params(1) = New SqlParameter("@RecipientId", Trim((row("Error").ToString)))
				' BOX1 goes through GetDateTimeStr, so an Excel serial number and a typed date
				' both arrive as date text.
				params(2) = New SqlParameter("@ExchangeDate", (GetDateTimeStr(row("BOX1").ToString())))
				params(3) = New SqlParameter("@AmtAggregate", StringUtil.GetLeft(row("BOX2"), 14))
				params(4) = New SqlParameter("@NumberOfShares", StringUtil.GetLeft(row("BOX3"), 39))
				params(5) = New SqlParameter("@StockClass", StringUtil.GetLeft(row("BOX4"), 15))
				params(6) = New SqlParameter("@Desc1", StringUtil.GetLeft(row("BOX5_1"), 39))
				params(7) = New SqlParameter("@Desc2", StringUtil.GetLeft(row("BOX5_2"), 39))
				' The tax year comes from the software setting, not from the "2017" that
				' ValidateExcelData wrote into the TaxYear column.
				params(8) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
				params(9) = New SqlParameter("@IsFinished", "True")
				params(10) = New SqlParameter("@ClientId", strMaxClientId)
				params(11) = New SqlParameter("@IsVoid", "False")
				params(12) = New SqlParameter("@IsPrinted", "False")
				params(13) = New SqlParameter("@IsCorrected", "False")
				params(14) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20))
				params(15) = New SqlParameter("@IsEdit", "False")

				DBUtils.ExecuteNonQuery(DBConnString,
											   CommandType.StoredProcedure,
											   "SaveForm1099CAP",
											   params)
			Next

		Catch ex As Exception
			Dim Msg = ex.Message
			StringUtil.RetVar = MyMsg.xMsgBox(Msg, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3)
		End Try
	End Function

	''' <summary>
	''' Numeric text is treated as an Excel serial date, and Fix drops a time fraction. Other
	''' text is parsed with the current culture, returned unchanged when it does not parse, and
	''' empty input gives an empty string.
	''' </summary>
	Private Function GetDateTimeStr(ByRef dtStr As String) As String
		If Not String.IsNullOrEmpty(dtStr) Then
			If IsNumeric(dtStr) Then
				' The "d" format applies to the whole-number serial and yields only digits. The
				' returned DateTime becomes text through Visual Basic's implicit conversion.
				' "43101.75" is cut to 43101 first, and a value beyond the Int32 range throws.
				Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
			Else
				Dim dtOutput As DateTime
				If DateTime.TryParse(dtStr, dtOutput) Then
					Return dtOutput.ToString("d")
				Else
					Return dtStr
				End If
			End If
		End If
		Return String.Empty
	End Function

	''' <summary>
	''' Builds a recipient and a 1099-CAP view model from the row's text and returns the validator's
	''' messages, keyed as ValidateExcelData expects. Recipient fields go in uncut, while the box
	''' fields are cut to fixed lengths first.
	''' </summary>
	Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
		'Set properties in Recipient and 1099CAP forms. Call the form to validate.
		'Map data fields to recipient properties

		Dim currentRecipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0) ' 0 REPRESENTS A NEW FORM
		With currentRecipientVm
			.TaxId = drImportedExcel("TIN").ToString()
			.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
			.PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
			.PersonNameLast = drImportedExcel("LASTNAME").ToString()
			.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
			.EntityAddress = New AddressInfo
			.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
			.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
			.EntityAddress.City = drImportedExcel("CITY").ToString()
			.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
			.Phone.Number = drImportedExcel("PHONE").ToString()
			.EntityName2 = drImportedExcel("NAME2").ToString()
			' Compares the whole value in upper case, while Modify and Update compare only the
			' first two letters in lower case.
			If UCase(.EntityAddress.CountryCode) = "US" Then
				.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
				.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
			Else
				.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
				.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
			End If
		End With

		Dim _1099CAPVm = New IrsForm1099CAPVM(currentRecipientVm)
		'Map data fields to 1099-CAP form
		With _1099CAPVm
			' The same date conversion that UpdateTaxForm uses, so a date that passes here is
			' stored in the same text form.
			.ExchangeDate = GetDateTimeStr(drImportedExcel("BOX1").ToString())
			.AmtAggregate = StringUtil.GetLeft(drImportedExcel("BOX2"), 14)
			.NumberOfShares = StringUtil.GetLeft(drImportedExcel("BOX3"), 8)
			.StockClass = StringUtil.GetLeft(drImportedExcel("BOX4"), 16)
			.Description1 = StringUtil.GetLeft(drImportedExcel("BOX5_1"), 41)
			.Description2 = StringUtil.GetLeft(drImportedExcel("BOX5_2"), 41)
		End With
		Dim validator As New _1099CAPValidator
		Return validator.ValidImport(_1099CAPVm)
	End Function

End Class
