' Imports 5498-ESA recipient rows from an Excel template into the tax database. GetExcelData
' copies the workbook to a temp folder and checks its package title. It then loads a worksheet
' range into DtImportedExcel through the ACE OLE DB provider, and ValidateExcelData checks each
' row and writes messages into an added Error column. That Error column means something different
' at each later step: validation text for GetImportErrorData and SaveToErrorExcel, then "1" or "2"
' after DeleteExcelErrorData, then recipient ids written by Modify, Update or PrepareData for
' UpdateTaxForm. Each step depends on the values the one before left in Error. Rows are matched to
' stored recipients by a key of TIN, first name and last name joined with spaces.
Imports System.Data.OleDb
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports LanraNix.TaxSoftware.Model

''' <summary>
''' Works on DtImportedExcel and DtError, tables reached through the base class. Many failures come
''' back as returned message text or a message box instead of being thrown.
''' </summary>
Public Class ExcelImport5498EsaVM
	Inherits _BaseExcelImport

#Region "Settings for import"
	Private _vm As FilerVm
	''' <summary>
	''' Passed to each RecipientVM built in ValidateFields, Modify and Update.
	''' </summary>
	Private _currMdiHostVm As MdiHostVM
	Private _currRecipientVm As RecipientVM

	Public WriteOnly Property SetVmFiler() As FilerVm
		Set(ByVal value As FilerVm)
			Me._vm = value
		End Set
	End Property
	''' <summary>
	''' Typed As Object, so the value is converted to MdiHostVM when assigned, and a value of any
	''' other type fails at that point.
	''' </summary>
	Public WriteOnly Property SetVmMdiHost As Object
		Set(value As Object)
			Me._currMdiHostVm = value
		End Set
	End Property
	Public WriteOnly Property SetVmRecipient As RecipientVM
		Set(ByVal value As RecipientVM)
			Me._currRecipientVm = value
		End Set
	End Property

	''' <summary>
	''' Use this variable to know the worsheet that holds the Excel data that you want to import
	''' </summary>
	Protected Overrides Property NameOfExcelWorksheet As Object
		Get
			Return _NameOfExcelWorksheet
		End Get
		Set(value As Object)
			_NameOfExcelWorksheet = value
		End Set
	End Property
	''' <summary>
	''' Use this variable to know the number of rows that the excel file uses to explain how to put the data in
	''' </summary>
	Protected Property CountOfInstructionRows As Object
		Get
			Return _CountOfInstructionRows
		End Get
		Set(value As Object)
			_CountOfInstructionRows = value
		End Set
	End Property

	' If it is a standard excel sheet without added rows above the data then the first row is "A1:AA1"
	Protected Property FirstRow() As String
		Get
			Return _FirstRow
		End Get
		Set(value As String)
			_FirstRow = value
		End Set
	End Property
	Protected Property StartCell() As String
		Get
			Return _StartCell
		End Get
		Set(value As String)
			_StartCell = value
		End Set
	End Property

	''' <summary>
	''' Built in GetExcelData as column Z plus a row number; the constructor leaves it unset.
	''' </summary>
	Protected Property EndCell() As String
		Get
			Return _EndCell
		End Get
		Set(value As String)
			_EndCell = value
		End Set
	End Property

#End Region

#Region "underlying fields"
	Private _NameOfExcelWorksheet As Object
	Private _CountOfInstructionRows As Object
	Private _FirstRow As String
	Private _StartCell As String
	Private _EndCell As String
#End Region
	Private Shared _Message As String
	''' <summary>
	''' Shared, so a value set through one import object is seen by every instance.
	''' </summary>
	Public Shared Property Message() As String
		Get
			Return _Message
		End Get
		Set(ByVal value As String)
			_Message = value
		End Set
	End Property

	''' <summary>
	''' Fixes this import to the 5498ESA worksheet with one instruction row. EndCell is filled in
	''' later from the requested record count.
	''' </summary>
	Public Sub New(ByVal currentFilerVm As FilerVm)

		MyBase.New(currentFilerVm)
		Me.NameOfExcelWorksheet = "5498ESA"
		Me.CountOfInstructionRows = 1
		Me.FirstRow = "A1:Q1"
		Me.StartCell = "A1"
	End Sub

#Region "Not In base Class"
	Protected Overrides Sub SetSettings()

	End Sub

	''' <summary>
	''' Returns an empty string on success and a user-facing message otherwise. On success,
	''' excelDataTable receives DeleteExtraNum applied to DtImportedExcel. Validation happens in a
	''' later call.
	''' </summary>
	Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
		Try
			Dim subDirectory = "Temp"
			' The workbook is copied to a fixed name under the application's Temp folder. Every
			' import reads that same copy, not the user's file, and deletes it on success.
			Dim tempPath = My.Application.Info.DirectoryPath + "\" + subDirectory + "\"
			FileCopy(excelFileLocation, tempPath + "excel.xlsx")
			tempPath = tempPath + "excel.xlsx"
			Dim document As SpreadsheetDocument
			' The Open XML SDK is used here only to read package properties. Opening throws for a
			' file that is not an Open XML package, such as an old .xls workbook.
			Try
				'code to open excel file
				document = SpreadsheetDocument.Open(tempPath, False)
			Catch exp As Exception
				Return "This Excel file is not a corrrect file."
			End Try

			Dim title As String = document.PackageProperties.Title

			If title Is Nothing Then
				document.Close()
				Return "Please get the template and try again."
			Else

				'' Dispose the document.
				document.Close()

				' Only a title containing "2017" passes; any other title gets the same message as
				' a missing one.
				If title.ToString.Contains("2017") Then
					' Example: 50 records requested with one instruction row gives EndCell "Z51",
					' so the query reads A1:Z51: one header row plus 50 data rows.
					EndCell = "Z"
					EndCell &= (CountOfRecordsRequested + CountOfInstructionRows)
					' HDR=YES makes the first row of the range supply the column names, such as
					' TIN and FIRSTNAME, that the rest of the code indexes by.
					Dim adCon As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", tempPath))

					' Zero records would give the range A1:Z1, the header alone, so the request is
					' refused before any query.
					If CountOfRecordsRequested = 0 Then
						Return "Please enter the total number of records that you want to import."
					End If
					' The worksheet name, then $, then a cell range selects just that block, e.g.
					' [5498ESA$A1:Z51].
					Dim sql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)

					Try
						Dim adapter As New OleDbDataAdapter(sql, adCon)

						' Clear removes rows from an earlier read but keeps the columns. That is
						' why the column-adding methods check for their columns before adding.
						DtImportedExcel.Clear()
						adapter.Fill(DtImportedExcel)
					Catch exp As Exception
						' A failure of the query, for instance when the workbook has no sheet of
						' that name, is reported as a wrong template.
						Return "Please choose a " + NameOfExcelWorksheet + " template."
					End Try

					If DtImportedExcel.Rows.Count = 0 Then
						Return "This Excel file is not a corrrect file."
					End If
					' Instruction rows go first, then the extra columns on DtImportedExcel and the
					' column set of DtError that later steps write into.
					RemoveImportInstructionRows()
					CreateImportDataTableFields()
					CreateImportDataErrors()
					'Delete the extra blank rows from the DatatTable and return the complete datatable filled with information
					excelDataTable = DeleteExtraNum(DtImportedExcel)
					'Delete the copied file from temp folder
					Kill(tempPath)
				Else
					Return "Please get the template and try again."
				End If
			End If

		Catch exception As OleDbException
			' Only OleDbException is caught here, and only this one error code is reported as the
			' file still being open; other codes give the exception message. Other failures, such
			' as the file copy failing, propagate to the caller.
			If exception.ErrorCode = -2147467259 Then
				Return "You must close the file before import."
			Else
				Return $"Error in {NameOf(GetExcelData)} : {exception.Message})"

			End If
		End Try
		Return String.Empty
	End Function
#End Region
	''' <summary>
	''' Returns the country name for a code, or an empty string when lkupCountries has no such code.
	''' In that case FirstOrDefault yields Nothing, calling ToString on it throws, and the catch
	''' turns that into the empty string.
	''' </summary>
	Public Function GetCountry(ByVal CountryCode As String) As String
		Try
			Return (From form In _Context.lkupCountries
					Where form.Code = CountryCode
					Select form.Name).FirstOrDefault.ToString
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function

#Region "Not Used"
	''' <summary>
	''' With CountOfInstructionRows set to 1, the loop runs from -1 down to 0 and removes nothing,
	''' because HDR=YES has already taken the first sheet row as column names. A value of 3 would
	''' remove rows 1 and then 0. Going downward keeps the lower indexes valid.
	''' </summary>
	Protected Overrides Function RemoveImportInstructionRows() As String
		If (Me.DtImportedExcel Is Nothing OrElse Me.DtImportedExcel.Rows.Count < CountOfInstructionRows) Then
			Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
		End If

		For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
			DtImportedExcel.Rows.RemoveAt(i)
		Next i

		Return String.Empty
	End Function

	''' <summary>
	''' Columns are added only when Error is absent, so a second call on the same table adds no
	''' duplicate names, which DataColumnCollection.Add would reject. FilerId is the only Integer
	''' column; the rest hold text flags such as "False".
	''' </summary>
	Protected Overrides Function CreateImportDataTableFields() As String


		If Me.DtImportedExcel Is Nothing Then
			Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
		End If
		If Not (DtImportedExcel.Columns.Contains("Error")) Then
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "Error",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "ClientId",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "isVoid",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "IsCorrected",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "TaxYear",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "IsPrinted",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "IsEfile",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "IsFinished",
				.DataType = GetType(String)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "FilerId",
				.DataType = GetType(Integer)
		})
			DtImportedExcel.Columns.Add(New DataColumn With {
				.ColumnName = "FileType",
				.DataType = GetType(String)
		})
		End If

		Return String.Empty
	End Function
	''' <summary>
	''' Shapes DtError as the error report that GetImportErrorData fills and SaveToErrorExcel reads.
	''' Error is the last column added, so its presence shows the whole set exists.
	''' </summary>
	Protected Overrides Function CreateImportDataErrors() As String


		If Me.DtImportedExcel Is Nothing Then
			Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
		End If
		If Not (DtError.Columns.Contains("Error")) Then
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "FilerId",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "TIN",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "FIRSTNAME",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "LASTNAME",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "ADDRESS1",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "ADDRESS2",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "CITY",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "STATE",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "ZIP",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "FileType",
				.DataType = GetType(String)
		})
			DtError.Columns.Add(New DataColumn With {
				.ColumnName = "Error",
				.DataType = GetType(String)
		})


		End If

		Return String.Empty
	End Function
#End Region
	''' <summary>
	''' Removes the stored 5498-ESA forms of the current filer through the DeleteFormsByFiler
	''' procedure. The catch rethrows with the original stack, so callers see any database failure.
	''' </summary>
	Public Overrides Sub DeleteData()

		Try
			Dim objParams(2) As SqlClient.SqlParameter
			objParams(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData5498Esa")
			objParams(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
			DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", objParams)

		Catch ex As Exception
			Throw
		End Try
	End Sub
	''' <summary>
	''' Works on DtImportedExcel in place. Each row's Error ends up either empty (passed) or "Error
	''' |msg|msg|" (failed), blank rows are removed, and fixed flag values are filled in. The
	''' exception message is returned only when validation throws.
	''' </summary>
	Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

		' Declared outside the Try so the catch knows which row was being checked when it failed.
		Dim i As Integer
		Try

			Dim k As Integer
			Dim ColName As String
			Dim ArrColName() As String

			Dim rowCount As Integer = Me.DtImportedExcel.Rows.Count - 1
			For i = 0 To rowCount
				' StrErrorResult is reused for every row, so it is reset and given the "Error |"
				' prefix each time. GetImportErrorData later picks rows by that prefix.
				StrErrorResult.Clear()
				StrErrorResult.Append("Error |")
				If DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString = String.Empty Then
					DtImportedExcel.Rows(i).Item("COUNTRYCODE") = "US"
				Else
					' An empty code defaults to "US". Otherwise the column keeps the code when
					' lkupCountries has it, or an empty string when the code is not found.
					DtImportedExcel.Rows(i).Item("COUNTRYCODE") = If(GetCountry(DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString) = String.Empty, String.Empty, DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString)

				End If


				Dim strCurr As String = String.Empty
				Dim intCount As Integer = 0
				' Row key: TIN, then first and last names cut to 41 characters, joined by spaces
				' and trimmed, e.g. "123456789 Ann Lee".
				strCurr = DtImportedExcel.Rows(i).Item("TIN").ToString() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("LASTNAME").ToString(), 41)
				strCurr = strCurr.Trim()

				' intCount counts earlier rows with the same key: of three identical rows, the
				' first gets 0, the second 1 and the third 2. It reaches the validator as
				' RowinExcelCount. For n rows this makes about n²/2 comparisons.
				If i > 0 Then
					Dim Strcomp As String
					For j = 0 To i - 1
						Strcomp = String.Empty
						Strcomp = DtImportedExcel.Rows(j).Item("TIN").ToString() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(j).Item("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel(j)("LASTNAME").ToString(), 41)
						Strcomp = Strcomp.Trim()
						If strCurr = Strcomp Then
							intCount = intCount + 1
						End If
					Next
				End If


				' ValidateFields queries the database and can call the UpdateRecipient procedure,
				' so validating a row can change stored data.
				Dim validationErrors As Dictionary(Of String, String) = ValidateFields(Me.DtImportedExcel.Rows(i), intCount)


				For Each validationError In validationErrors
					' The key holds column names after its first "|", comma-separated, e.g.
					' "x|TIN,FIRSTNAME". The message is appended once for each listed column
					' present in the table, and the whole accumulated text is written to Error
					' each time.
					ArrColName = validationError.Key.Split("|")(1).Split(",")
					For k = 0 To ArrColName.Length - 1
						ColName = ArrColName(k)
						If DtImportedExcel.Columns.Contains(ColName) Then
							Me.StrValidationResult = validationError.Value
							StrErrorResult.Append(Me.StrValidationResult + "|")
							Me.DtImportedExcel.Rows(i).Item("Error") = Me.StrErrorResult

						End If

					Next
				Next

				' A row with neither first nor last name and no validation error is treated as an
				' empty sheet row: it is marked Blank and dropped in the next loop. If it did get
				' an error, it stays and is reported.
				If Me.DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString = String.Empty AndAlso Me.DtImportedExcel.Rows(i).Item("LASTNAME").ToString = String.Empty Then
					If Me.DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
						Me.DtImportedExcel.Rows(i).Item("Error") = "Blank"
						Me.DtImportedExcel.Rows(i).Item("TIN") = "Blank"
						Me.DtImportedExcel.Rows(i).Item("FIRSTNAME") = "Name_Missing"
					End If

				End If
			Next

			Threading.Thread.Sleep(100)
			rowCount = Me.DtImportedExcel.Rows.Count - 1
			' Removal runs from the last index down, so removing a row does not shift rows yet to
			' be checked.
			For i = rowCount To 0 Step -1

				If Not Me.DtImportedExcel.Rows(i).Item("Error").ToString() = "Blank" Then

				Else
					DtImportedExcel.Rows.RemoveAt(i)
				End If
			Next
			' Every remaining row, passed or failed, gets the same fixed flags. ClientId "1" is
			' what Modify and Update later require, TaxYear is the fixed text "2017" matching the
			' title check, and FileType becomes the worksheet name.
			rowCount = Me.DtImportedExcel.Rows.Count - 1
			For i = 0 To rowCount
				Me.DtImportedExcel.Rows(i).Item("IsVoid") = "False"
				Me.DtImportedExcel.Rows(i).Item("IsCorrected") = "False"
				Me.DtImportedExcel.Rows(i).Item("TaxYear") = "2017"
				Me.DtImportedExcel.Rows(i).Item("IsPrinted") = "False"
				Me.DtImportedExcel.Rows(i).Item("ClientId") = "1"
				Me.DtImportedExcel.Rows(i).Item("IsEfile") = "False"
				Me.DtImportedExcel.Rows(i).Item("IsFinished") = "True"
				Me.DtImportedExcel.Rows(i).Item("FilerId") = CurrFilerVm.Id
				Me.DtImportedExcel.Rows(i).Item("FileType") = Me.NameOfExcelWorksheet
			Next
			' Sorting the DefaultView affects only views bound to it. Rows keeps its order, which
			' the index-based loops elsewhere rely on.
			DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

			Threading.Thread.Sleep(100)
			Threading.Thread.Sleep(100)
		Catch ex As Exception

			Dim sMsg As String
			sMsg = ex.Message

			StringUtil.RetVar = MyMsg.xMsgBox(sMsg,
		 "Excel Data Validation",
		MyMsg.FlagType.ApplicationModal + MyMsg.FlagType.Exclamation,
		MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
			' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
			For r As Integer = i To DtImportedExcel.Rows.Count - 1
				If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
					DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
				End If
			Next
			Return sMsg
		End Try
	End Function
	''' <summary>
	''' Copies each row whose Error starts with "Error" into DtError and hands DtError back. It has
	''' to run while Error still holds validation text, before DeleteExcelErrorData replaces it with
	''' "1" or "2".
	''' </summary>
	Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
		Try
			' Drops earlier report rows but keeps the columns made by CreateImportDataErrors.
			DtError.Clear()
			Dim strErrorString As String
			Dim drError As DataRow = DtError.NewRow
			For j = 0 To DtImportedExcel.Rows.Count - 1
				strErrorString = String.Empty
				strErrorString = DtImportedExcel.Rows(j).Item("Error").ToString
				' Rows left empty by validation have length 0 and are skipped, so only failed rows
				' reach the report.
				If strErrorString.Length > 0 Then
					If strErrorString.Substring(0, 5) = "Error" Then
						drError = DtError.NewRow
						drError("FilerId") = DtImportedExcel.Rows(j).Item("FilerId")
						drError("TIN") = DtImportedExcel.Rows(j).Item("TIN").ToString
						drError("FIRSTNAME") = DtImportedExcel.Rows(j).Item("FIRSTNAME").ToString
						drError("LASTNAME") = DtImportedExcel.Rows(j).Item("LASTNAME").ToString
						drError("ADDRESS1") = DtImportedExcel.Rows(j).Item("ADDRESS1").ToString
						drError("ADDRESS2") = DtImportedExcel.Rows(j).Item("ADDRESS2").ToString
						drError("CITY") = DtImportedExcel.Rows(j).Item("CITY").ToString
						drError("STATE") = DtImportedExcel.Rows(j).Item("STATE").ToString
						drError("ZIP") = DtImportedExcel.Rows(j).Item("ZIP").ToString
						drError("FileType") = DtImportedExcel.Rows(j).Item("FileType").ToString
						drError("Error") = DtImportedExcel.Rows(j).Item("Error").ToString
						DtError.Rows.Add(drError)
					End If
				End If
			Next
			excelErrorTable = DtError

			Threading.Thread.Sleep(100)
		Catch ex As Exception

			Dim sMsg As String


			sMsg = ex.Message

			StringUtil.RetVar = MyMsg.xMsgBox(sMsg,
		 "Excel Data Error",
		MyMsg.FlagType.ApplicationModal + MyMsg.FlagType.Exclamation,
		MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
		End Try
		Return ("")
	End Function

	''' <summary>
	''' Keeps only rows that passed validation and marks them "1". Rows whose key already names a
	''' recipient of this filer are then changed to "2", so Modify and Update only build recipients
	''' from rows still marked "1".
	''' </summary>
	Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
		'delete records from ImportExcel table that are in Recipient table.
		'excelDataTable value is "2" if record already exists in both excel and Recipienttable
		For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
			If DtImportedExcel.Rows(i).Item("Error").ToString() <> "" Then
				DtImportedExcel.Rows.RemoveAt(i)
			End If
		Next

		For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
			DtImportedExcel.Rows(i).Item("Error") = "1"
		Next

		Dim sTIN As String = String.Empty
		Dim fName As String = String.Empty
		Dim lName As String = String.Empty
		Dim checkText As String = String.Empty

		Try
			For recordCount As Integer = 0 To DtImportedExcel.Rows.Count - 1
				sTIN = DtImportedExcel.Rows(recordCount).Item("TIN").ToString()
				fName = DtImportedExcel.Rows(recordCount).Item("FIRSTNAME").ToString()
				lName = DtImportedExcel.Rows(recordCount).Item("LASTNAME").ToString()
				' Names here are used at full length, while the validation key cuts them to 41
				' characters. The two keys agree only for names of 41 characters or fewer.
				checkText = sTIN + " " + fName + " " + lName
				checkText = checkText.Trim()

				Dim objParams(2) As SqlClient.SqlParameter
				objParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
				objParams(1) = New SqlClient.SqlParameter("@Number", checkText)
				Dim returnValue As DataSet
				returnValue = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParams)
				If (returnValue.Tables(0).Rows.Count > 0) Then
					DtImportedExcel.Rows(recordCount).Item("Error") = "2"
				End If
			Next
		Catch e As Exception
			' A database failure shows a message box and leaves the remaining rows at "1".
			MsgBox(e.Message)
		End Try
	End Function

	''' <summary>
	''' Replaces the filer's stored error rows with the contents of DtError. The existing
	''' ErrorExcels for the filer are deleted and saved before the Try, so a failure there
	''' propagates, while failures during adding are shown in a message box.
	''' </summary>
	Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

		_Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
		_Context.SaveChanges()

		Try
			Dim rowCount As Integer = Me.DtError.Rows.Count - 1

			Dim ErrorExcel As ErrorExcel
			Dim rowNum As Integer = 0
			' Rows are walked from last to first while rowNum counts up. With three error rows,
			' DtError row 2 gets RecordCountPerFiler 1 and row 0 gets 3.
			For i = rowCount To 0 Step -1
				rowNum += 1
				ErrorExcel = New ErrorExcel
				ErrorExcel.FilerId = CInt(CurrFilerVm.Id.ToString)
				ErrorExcel.RecordCountPerFiler = rowNum


				ErrorExcel.TaxId = DtError.Rows(i).Item("TIN").ToString
				ErrorExcel.FirstName = DtError.Rows(i).Item("FIRSTNAME").ToString
				ErrorExcel.LastName = DtError.Rows(i).Item("LASTNAME").ToString
				ErrorExcel.Address1 = DtError.Rows(i).Item("ADDRESS1").ToString
				ErrorExcel.Address2 = DtError.Rows(i).Item("ADDRESS2").ToString
				ErrorExcel.City = DtError.Rows(i).Item("CITY").ToString
				ErrorExcel.State = DtError.Rows(i).Item("STATE").ToString
				ErrorExcel.Zip = DtError.Rows(i).Item("ZIP").ToString
				ErrorExcel.FileType = DtError.Rows(i).Item("FileType").ToString
				ErrorExcel.ValidationError = DtError.Rows(i).Item("Error").ToString
				_Context.ErrorExcels.Add(ErrorExcel)
				' Each new row is saved as soon as it is added, so a failure partway keeps the
				' rows already written.
				If _Context.ChangeTracker.HasChanges() Then
					_Context.SaveChanges()
				End If

			Next i
			Threading.Thread.Sleep(100)
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

		Return ("")
	End Function

	''' <summary>
	''' For each row marked "1", builds a RecipientVM from the row, with fields cut to the lengths
	''' shown, and saves it through RecipientVM.Update. A recipient already found by key first gets
	''' its stored id and business entity id, and the row's Error is overwritten with that id.
	''' </summary>
	Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
		Dim dicResult As Dictionary(Of String, String) = Nothing
		Dim dicModified As New Dictionary(Of String, String)
		Dim dicErrorFlags As New Dictionary(Of String, String)
		Dim recip As RecipientVM
		Try
			Dim strCurr As String = String.Empty
			Dim fullName As String = String.Empty
			Dim rowCtr As Integer = 0
			For Each excelDataRow In DtImportedExcel.Rows

				Dim tableitem() As String = excelDataRow.ToString().Split("|")
				' ValidateExcelData sets ClientId to "1" on every row, so the Error value is what
				' selects rows here.
				If excelDataRow("Error") = "1" AndAlso excelDataRow("ClientId") = "1" Then

					rowCtr = 0

					' The key and Description keep at most 11 characters of TIN, while TaxId keeps
					' up to 12.
					strCurr = StringUtil.GetLeft(excelDataRow("TIN"), 11)

					recip = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

					With recip
						.EntityAddress.AddressLine1 = StringUtil.GetLeft(excelDataRow("ADDRESS1"), 41)
						.EntityAddress.AddressLine2 = StringUtil.GetLeft(excelDataRow("ADDRESS2"), 41)
						.EntityAddress.City = StringUtil.GetLeft(excelDataRow("CITY"), 41)
						.EntityAddress.CountryCode = StringUtil.GetLeft(excelDataRow("COUNTRYCODE"), 2)
						' The country decides which columns supply state and postal code: STATE
						' and ZIP for US in any letter case, PROVINCE and POSTALCODE otherwise.
						' Validation has already set empty codes to US and cleared unknown ones.
						If StringUtil.GetLeft(excelDataRow("COUNTRYCODE"), 2).ToLower() = "us" Then
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(excelDataRow("STATE"), 3)
							.EntityAddress.PostalCode = StringUtil.GetLeft(excelDataRow("ZIP"), 11)
						Else
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(excelDataRow("PROVINCE"), 21)
							.EntityAddress.PostalCode = StringUtil.GetLeft(excelDataRow("POSTALCODE"), 16)
						End If
						.Phone.Number = StringUtil.GetLeft(excelDataRow("PHONE"), 16)
						.TaxId = StringUtil.GetLeft(excelDataRow("TIN"), 12)
						.PersonNameLast = StringUtil.GetLeft(excelDataRow("LASTNAME"), 41)
						.PersonNameFirst = StringUtil.GetLeft(excelDataRow("FIRSTNAME"), 41)
						.PersonNameMiddle = StringUtil.GetLeft(excelDataRow("MIDNAME"), 2)
						.PersonNameSuffix = StringUtil.GetLeft(excelDataRow("SUFFIX"), 4)

						fullName = strCurr + " " + StringUtil.GetLeft(excelDataRow("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(excelDataRow("LASTNAME"), 41)
						.Description = fullName
					End With
					' The lookup key is the Description text, trimmed.
					fullName = strCurr + " " + StringUtil.GetLeft(excelDataRow("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(excelDataRow("LASTNAME"), 41)
					fullName = fullName.Trim()
					Dim objParams(2) As SqlClient.SqlParameter
					objParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
					objParams(1) = New SqlClient.SqlParameter("@Number", fullName)
					Dim returnValue As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParams).Tables(0)
					'update Error column so that it can be used in the tax form.
					If (returnValue.Rows.Count > 0) Then
						' Columns 0 and 1 of the procedure's first row are taken as recipient id
						' and business entity id. After this, the row's Error no longer reads "1".
						excelDataRow("Error") = returnValue.Rows(0)(0)
						recip.Id = returnValue.Rows(0)(0)
						recip.BusinessEntityId = returnValue.Rows(0)(1)
						recip.Update()
					Else
						recip.Update()
					End If

					rowCtr += 1
				End If

			Next
			' Saves the context once after the loop; RecipientVM.Update has already run for each
			' row.
			_Context.SaveChanges()
			Threading.Thread.Sleep(100)
		Catch ex As Exception
			Dim sMsg As String


			sMsg = ex.Message

			StringUtil.RetVar = MyMsg.xMsgBox(sMsg,
		 "Save Recipient Records",
		MyMsg.FlagType.ApplicationModal + MyMsg.FlagType.Exclamation,
		MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
		End Try

		If (dicModified.Count > 0) Then
			dicResult = dicModified
		End If

		Return dicResult
	End Function
	''' <summary>
	''' Repeats Modify's per-row work exactly. If both run on the same table, rows whose recipient
	''' was found the first time no longer read "1" and are skipped. Rows not found stay "1" and are
	''' handled again.
	''' </summary>
	Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
		Dim dicResult As Dictionary(Of String, String) = Nothing
		Dim dicModified As New Dictionary(Of String, String)
		Dim dicErrorFlags As New Dictionary(Of String, String)
		Dim recip As RecipientVM
		Try
			Dim strCurr As String = String.Empty
			Dim fullName As String = String.Empty
			Dim rowCtr As Integer = 0
			For Each excelDataRow In DtImportedExcel.Rows

				Dim tableitem() As String = excelDataRow.ToString().Split("|")
				If excelDataRow("Error") = "1" AndAlso excelDataRow("ClientId") = "1" Then

					rowCtr = 0

					strCurr = StringUtil.GetLeft(excelDataRow("TIN"), 11)

					recip = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

					With recip
						.EntityAddress.AddressLine1 = StringUtil.GetLeft(excelDataRow("ADDRESS1"), 41)
						.EntityAddress.AddressLine2 = StringUtil.GetLeft(excelDataRow("ADDRESS2"), 41)
						.EntityAddress.City = StringUtil.GetLeft(excelDataRow("CITY"), 41)
						.EntityAddress.CountryCode = StringUtil.GetLeft(excelDataRow("COUNTRYCODE"), 2)
						If StringUtil.GetLeft(excelDataRow("COUNTRYCODE"), 2).ToLower() = "us" Then
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(excelDataRow("STATE"), 3)
							.EntityAddress.PostalCode = StringUtil.GetLeft(excelDataRow("ZIP"), 11)
						Else
							.EntityAddress.StateOrProvince = StringUtil.GetLeft(excelDataRow("PROVINCE"), 21)
							.EntityAddress.PostalCode = StringUtil.GetLeft(excelDataRow("POSTALCODE"), 16)
						End If
						.Phone.Number = StringUtil.GetLeft(excelDataRow("PHONE"), 16)
						.TaxId = StringUtil.GetLeft(excelDataRow("TIN"), 12)
						.PersonNameLast = StringUtil.GetLeft(excelDataRow("LASTNAME"), 41)
						.PersonNameFirst = StringUtil.GetLeft(excelDataRow("FIRSTNAME"), 41)
						.PersonNameMiddle = StringUtil.GetLeft(excelDataRow("MIDNAME"), 2)
						.PersonNameSuffix = StringUtil.GetLeft(excelDataRow("SUFFIX"), 4)

						fullName = strCurr + " " + StringUtil.GetLeft(excelDataRow("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(excelDataRow("LASTNAME"), 41)
						.Description = fullName
					End With
					fullName = strCurr + " " + StringUtil.GetLeft(excelDataRow("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(excelDataRow("LASTNAME"), 41)
					fullName = fullName.Trim()
					Dim objParams(2) As SqlClient.SqlParameter
					objParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
					objParams(1) = New SqlClient.SqlParameter("@Number", fullName)
					Dim returnValue As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParams).Tables(0)
					'update Error column so that it can be used in the tax form.
					If (returnValue.Rows.Count > 0) Then
						excelDataRow("Error") = returnValue.Rows(0)(0)
						recip.Id = returnValue.Rows(0)(0)
						recip.BusinessEntityId = returnValue.Rows(0)(1)
						recip.Update()
					Else
						recip.Update()
					End If

					rowCtr += 1
				End If

			Next
			_Context.SaveChanges()
			Threading.Thread.Sleep(100)
		Catch ex As Exception
			Dim sMsg As String


			sMsg = ex.Message

			StringUtil.RetVar = MyMsg.xMsgBox(sMsg,
		 "Save Recipient Records",
		MyMsg.FlagType.ApplicationModal + MyMsg.FlagType.Exclamation,
		MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
		End Try

		If (dicModified.Count > 0) Then
			dicResult = dicModified
		End If

		Return dicResult
	End Function

	''' <summary>
	''' Returns an empty string without touching the data.
	''' </summary>
	Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String


		Return String.Empty
	End Function

	''' <summary>
	''' Writes the recipient id found for each row's key into its Error column, which UpdateTaxForm
	''' then parses; a row with no match gets 0.
	''' </summary>
	Public Overrides Sub PrepareData()
		Try
			Dim sTIN, fName, lName, checkText As String

			' Every row is rewritten whatever its Error held, so ids written by Modify or Update
			' are replaced here. TIN and names are used at full length, unlike the 11-character
			' TIN key in Modify.
			For recordCount As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
				sTIN = DtImportedExcel(recordCount)("TIN").ToString()
				fName = DtImportedExcel(recordCount)("FIRSTNAME").ToString()
				lName = DtImportedExcel(recordCount)("LASTNAME").ToString()
				checkText = sTIN + " " + fName + " " + lName
				checkText = checkText.Trim()

				Dim objParams(2) As SqlClient.SqlParameter
				objParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
				objParams(1) = New SqlClient.SqlParameter("@Number", checkText)
				Dim returnValue As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParams).Tables(0)
				If (returnValue.Rows.Count > 0) Then
					DtImportedExcel(recordCount)("Error") = returnValue.Rows(0)(0)
				Else
					DtImportedExcel(recordCount)("Error") = "0"
				End If
			Next recordCount

		Catch ex As Exception

			MsgBox(ex.Message)
		End Try
	End Sub
	''' <summary>
	''' For each row with a nonzero recipient id in Error, works out the next client id for that
	''' recipient. It then saves one 5498-ESA form through SaveForm5498ESA, using BOX1, BOX2 and
	''' ACCOUNT_NO from the row.
	''' </summary>
	Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
		Dim result As Dictionary(Of String, String) = Nothing

		Try

			Dim clientId As String
			For Each excelDataRow In DtImportedExcel.Rows
				' Error must hold a recipient id by now, or 0 for a row whose recipient
				' PrepareData did not find, which gets no form. Non-numeric text throws, and the
				' catch ends the loop with earlier rows already saved.
				Dim recipientId As Integer = Trim(excelDataRow("Error").ToString())
				If recipientId = 0 Then Continue For
				' Ordering by length first makes numeric text sort as numbers: with stored ids "9"
				' and "10", "10" is taken and the new form gets 11. With none stored,
				' FirstOrDefault gives Nothing and the form gets 1.
				clientId = (From form In _Context.IrsFormData5498Esa
							Where form.RecipientId = recipientId
							Order By form.ClientId.Length Descending, form.ClientId Descending
							Take 1
							Select formClientId = form.ClientId).FirstOrDefault
				If String.IsNullOrWhiteSpace(clientId) Then
					clientId = 1
				Else
					' Integer.Parse throws on a non-numeric stored id, which ends the loop through
					' the catch.
					clientId = Integer.Parse(clientId) + 1
				End If

				Dim tableitem() As String = excelDataRow.ToString().Split("|")
				Dim isEfile As String = "False"

				Dim objParams(12) As SqlClient.SqlParameter
				objParams(0) = New SqlClient.SqlParameter("@IsEFIle", isEfile)
				objParams(1) = New SqlClient.SqlParameter("@RecipientId", Integer.Parse(Trim(excelDataRow("Error").ToString())))
				' Amounts go to the procedure as text cut to 14 characters, the same cut applied
				' when they were validated.
				objParams(2) = New SqlClient.SqlParameter("@AmtESA", StringUtil.GetLeft(excelDataRow("BOX1"), 14))
				objParams(3) = New SqlClient.SqlParameter("@AmtRollover", StringUtil.GetLeft(excelDataRow("BOX2"), 14))
				' TaxYear here comes from _BaseVM.SoftwareTaxYear, not from the "2017" written on
				' the row during validation.
				objParams(4) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
				objParams(5) = New SqlClient.SqlParameter("@IsFinished", "True")
				objParams(6) = New SqlClient.SqlParameter("@ClientId", clientId)
				objParams(7) = New SqlClient.SqlParameter("@IsVoid", "False")
				objParams(8) = New SqlClient.SqlParameter("@IsPrinted", "False")
				objParams(9) = New SqlClient.SqlParameter("@IsCorrected", "False")
				objParams(10) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(excelDataRow("ACCOUNT_NO"), 20))
				objParams(11) = New SqlClient.SqlParameter("@IsEdit", "False")

				DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm5498ESA", objParams)

			Next

		Catch ex As Exception
			Dim sMsg As String
			sMsg = ex.Message
			StringUtil.RetVar = MyMsg.xMsgBox(sMsg,
			"Save Tax Data",
		 MyMsg.FlagType.ApplicationModal + MyMsg.FlagType.Exclamation,
			MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
		End Try

		Return result
	End Function


#Region "Not Used - Tested and working"
	''' <summary>
	''' Numeric text is read as an OLE Automation date serial, with the fraction dropped by Fix.
	''' Other text is parsed with DateTime.TryParse and given in short date form. Text that will not
	''' parse comes back unchanged, and empty or Nothing input gives an empty string.
	''' </summary>
	Private Function GetDateTimeStr(ByRef dtStr As String) As String
		'do date format.

		Dim dateNetStr As String

		If Not String.IsNullOrEmpty(dtStr) Then
			If IsNumeric(dtStr) = True Then
				dateNetStr = DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
			Else
				Dim result As DateTime
				If DateTime.TryParse(dtStr, result) Then
					dateNetStr = result.ToString("d")
				Else
					dateNetStr = dtStr
				End If
			End If
		Else
			dateNetStr = String.Empty
		End If
		Return dateNetStr
	End Function

	''' <summary>
	''' Builds a recipient and a form view model from the row and hands them to
	''' _5498EsaValidator.ValidImport. ValidateExcelData parses the column names out of the returned
	''' keys. ExsitingCount is the number of 5498-Esa forms already stored for the matching
	''' recipient, or 0 when none is found.
	''' </summary>
	Private Function ValidateFields(ByVal drImportedExcel As DataRow, RowinExcelCount As Integer) As Dictionary(Of String, String)
		Dim FullName As String = String.Empty
		Dim dicErrorFlags As New Dictionary(Of String, String)
		' EntityAddress is replaced with a new AddressInfo below, while Phone is used as the
		' constructor left it.
		Dim newRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
		newRecipient.TaxId = drImportedExcel("TIN").ToString()
		newRecipient.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
		newRecipient.PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
		newRecipient.PersonNameLast = drImportedExcel("LASTNAME").ToString()
		newRecipient.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()

		newRecipient.EntityAddress = New AddressInfo
		newRecipient.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
		newRecipient.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
		newRecipient.EntityAddress.City = drImportedExcel("CITY").ToString()
		newRecipient.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
		newRecipient.Phone.Number = drImportedExcel("PHONE").ToString()
		' UCase sends "us" and "US" alike to the STATE/ZIP pair, matching the ToLower check in
		' Modify and Update.
		If UCase(newRecipient.EntityAddress.CountryCode) = "US" Then
			newRecipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
			newRecipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
		Else
			newRecipient.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
			newRecipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
		End If
		FullName = drImportedExcel("TIN").ToString() + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41)
		FullName = FullName.Trim()


		Dim objParams(2) As SqlClient.SqlParameter
		objParams(0) = New SqlClient.SqlParameter("@FilerId", newRecipient.ParentFilerVm.Id)
		objParams(1) = New SqlClient.SqlParameter("@Number", FullName)
		Dim returnValue As DataSet
		returnValue = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParams)
		Dim isExist As Integer = returnValue.Tables(0).Rows.Count
		' On a key match, isExist stops meaning matching recipients and becomes the count of
		' 5498-Esa forms for that recipient.
		If isExist > 0 Then
			Dim recipientID As String = String.Empty
			' The first result is read here by the column name "id", where Modify and Update read
			' it by position 0.
			recipientID = returnValue.Tables(0).Rows(0)("id").ToString()
			Dim objParams5498(2) As SqlClient.SqlParameter
			objParams5498(0) = New SqlClient.SqlParameter("@RecipientId", recipientID)
			objParams5498(1) = New SqlClient.SqlParameter("@FormType", "5498-Esa")
			isExist = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", objParams5498).Tables(0).Rows.Count
		Else
			' With no key match, a recipient is looked up by encrypted TIN and names. If one is
			' found, UpdateRecipient is called with the row's key, and its first returned value is
			' used to count forms. If either step finds nothing, isExist stays 0 from the empty
			' first lookup.
			Dim objparames(5) As SqlClient.SqlParameter
			objparames(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(drImportedExcel("TIN").ToString()))
			objparames(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41))
			objparames(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41))
			objparames(3) = New SqlClient.SqlParameter("@CompanyName", "")
			objparames(4) = New SqlClient.SqlParameter("@FilerId", newRecipient.ParentFilerVm.Id)
			Dim readerTIN As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", objparames)
			If (readerTIN.Tables(0).Rows.Count > 0) Then
				Dim objparam(2) As SqlClient.SqlParameter
				objparam(0) = New SqlClient.SqlParameter("@RecipientEntityId", readerTIN.Tables(0).Rows(0)(0))
				objparam(1) = New SqlClient.SqlParameter("@FullName", FullName)
				Dim updatevalues As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", objparam).Tables(0)
				If (updatevalues.Rows.Count > 0) Then


					Dim objParamsCheckData(2) As SqlClient.SqlParameter
					objParamsCheckData(0) = New SqlClient.SqlParameter("@RecipientId", updatevalues.Rows(0)(0))
					objParamsCheckData(1) = New SqlClient.SqlParameter("@FormType", "5498-Esa")
					isExist = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", objParamsCheckData).Tables(0).Rows.Count
				End If

			End If

		End If
		' ESA and Rollover get BOX1 and BOX2 cut to 14 characters, the same values UpdateTaxForm
		' later saves.
		Dim form5498ESA As New IrsForm5498EsaVM(newRecipient)
		form5498ESA.ESA = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 14)
		form5498ESA.Rollover = StringUtil.GetLeft(drImportedExcel("BOX2").ToString(), 14)

		form5498ESA.ExsitingCount = isExist
		form5498ESA.RowinExcelCount = RowinExcelCount
		Dim validator As New _5498EsaValidator()

		Return validator.ValidImport(form5498ESA)
	End Function

#End Region
End Class
