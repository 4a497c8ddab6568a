' Imports a 1099-CAP worksheet from an Excel workbook, checks each row, and writes the recipients
' and form records for the current filer to a SQLite database. GetExcelData loads the sheet into
' DtImportedExcel and adds bookkeeping columns. ValidateExcelData then fills each row's Error
' column, and GetImportErrorData and SaveToErrorExcel record the failing rows.
' DeleteExcelErrorData, then Modify or Update, resolve recipients, and UpdateTaxForm inserts one
' form per row. The Error column is shared state whose meaning changes at each step: empty, then a
' message, then "1" or "2", then a recipient id. Each step relies on the value the previous step
' left there, so the calls must run in that order.
Imports System.IO
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model.Extensions
Imports System.Data.SqlClient

Public Class ExcelImport1099CAPVM
    Inherits _BaseExcelImport
#Region " Properties "

    Private _vm As FilerVm
    ''' <summary>
    ''' Every RecipientVM this class builds, in ValidateFields, Modify and Update, receives this
    ''' host, so SetVmMdiHost must be set before those methods run.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            Me._vm = value
        End Set
    End Property

    ''' <summary>
    ''' The argument is typed Object but is stored in an MdiHostVM field. It is converted on
    ''' assignment, so passing any other type fails at run time.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            Me._currMdiHostVm = value
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            Me._currRecipientVm = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the sheet read by ImportExcel and appears in the template error message.
    ''' ValidateExcelData also writes it into the FileType column of every row that survives.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099CAP"

    ''' <summary>
    ''' This is the number of leading template rows that hold instructions rather than data.
    ''' GetExcelData adds it to the requested record count so those rows are read too, and
    ''' RemoveImportInstructionRows strips them afterward.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 1

    Protected Property FirstRow As String = "A1:V1"

    Protected Property StartCell As String = "A1"

    Protected Property EndCell As String

    ''' <summary>
    ''' Columns A through V make 22 columns, the same span as FirstRow.
    ''' </summary>
    Protected Property TotalColumns As Integer = 22

    Public Shared Property Message As String

    Protected Overrides Sub SetSettings()

    End Sub

#End Region


    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, or a message for the user when the file or template is
    ''' rejected. On any other exception it shows a message box and still returns an empty string,
    ''' leaving excelDataTable unchanged.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String

        Dim xlPackage As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

        Dim strTabName As String
        Dim strTitle As String
        Dim strVendor As String

        Dim TempPath As String = String.Empty

        Try
            ' The import reads a copy at a fixed name in the temp folder rather than the user's
            ' file, and any copy left from an earlier run is removed first.
            If IO.File.Exists(tempFolderPath & "excel.xlsx") Then
                IO.File.Delete(tempFolderPath & "excel.xlsx")
            End If
            FileSystem.FileCopy(excelFileLocation, tempFolderPath & "excel.xlsx")
            TempPath = tempFolderPath & "excel.xlsx"
            'Open existing file
            Try
                ' The package is opened read-only. If Open throws, the file is not a spreadsheet
                ' package at all, and the method stops before anything else is read.
                xlPackage = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(TempPath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            ' The package Title is how a template is recognized. It must be present and contain
            ' SoftwareTaxYear as text, or the user is told to fetch the template.
            strTitle = CType(xlPackage.PackageProperties.Title, String)

            If Not (strTitle Is Nothing) Then

                ' The package is closed on both branches before ImportExcel reads the same temp
                ' file.
                xlPackage.Close()
                If strTitle.ToString.Contains(SoftwareTaxYear) Then
                    ' For example, a request for 100 records with one instruction row reads 101
                    ' rows.
                    Me.TotalRows = CountOfRecordsRequested + CountOfInstructionRows
                    Try
                        ' Only rows from an earlier import are cleared. Columns stay, which is why
                        ' CreateImportDataTableFields checks for an existing Error column.
                        Me.DtImportedExcel.Clear()
                        Me.ImportExcel(TempPath, Me.NameOfExcelWorksheet, TotalColumns, TotalRows)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try
                    If Me.DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' The order matters here. Instruction rows are removed before the bookkeeping
                    ' columns are added, and the DtError layout must exist before
                    ' GetImportErrorData fills it.
                    Me.RemoveImportInstructionRows()
                    Me.CreateImportDataTableFields()
                    Me.CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(Me.DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                xlPackage.Close()
                Return "Please get the template and try again."
            End If
        Catch ex As Exception
            ' The temp copy is removed on failure. A failed delete is ignored so the original
            ' error message is still shown.
            Try
                Kill(TempPath)
            Catch exKill As Exception
                'Not a big probelm if kill doesn't work.
            End Try
            MsgBox(ex.Message, vbCritical, "Data Import")
        Finally
            ' This runs on every exit from the outer Try, including the early Return statements
            ' inside it.
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' When the query runs without an exception, the code passed in is returned as is. If the
    ''' lookup throws, for example because no country matches and ToString is called on Nothing, the
    ''' result is an empty string. ValidateExcelData stores that result back into COUNTRYCODE.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Using ctx As New TaxSoftwareDBModelContainer
                ctx.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString()
                Return CountryCode
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    Protected Overrides Function RemoveImportInstructionRows() As String

        Try
            ' A table with fewer rows than CountOfInstructionRows produces a message, and nothing
            ' is removed.
            If Me.DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If

            ' Rows are removed from the highest index down so the lower indexes do not shift. With
            ' one instruction row, only row 0 is removed.
            For rowId As Integer = CountOfInstructionRows - 1 To 0 Step -1
                Me.DtImportedExcel.Rows.RemoveAt(rowId)
            Next
            ' The temp copy is deleted here once its rows are in memory. The empty Catch swallows
            ' any failure of this delete, and of the removal loop.
            Kill(tempFolderPath & "excel.xlsx")
        Catch ex As Exception
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Adds ten bookkeeping columns the first time only. The presence of Error marks that they
    ''' already exist, so a second import on the same table does not add duplicate column names.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        If Not DtImportedExcel.Columns.Contains("Error") Then

            Dim dcError As New DataColumn()
            dcError.ColumnName = "Error"
            dcError.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcError)

            Dim dcClientId As New DataColumn()
            dcClientId.ColumnName = "ClientId"
            dcClientId.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcClientId)

            Dim dcIsVoid As New DataColumn()
            ' Other methods write this column as "IsVoid". DataTable column lookup falls back to a
            ' case-insensitive match, so both spellings reach this column.
            dcIsVoid.ColumnName = "isVoid"
            dcIsVoid.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcIsVoid)

            Dim dcIsCorrected As New DataColumn()
            dcIsCorrected.ColumnName = "IsCorrected"
            dcIsCorrected.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcIsCorrected)

            Dim dcTaxYear As New DataColumn()
            dcTaxYear.ColumnName = "TaxYear"
            dcTaxYear.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcTaxYear)

            Dim dcIsPrinted As New DataColumn()
            dcIsPrinted.ColumnName = "IsPrinted"
            dcIsPrinted.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcIsPrinted)

            Dim dcIsEfile As New DataColumn()
            dcIsEfile.ColumnName = "IsEfile"
            dcIsEfile.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcIsEfile)

            Dim dcIsFinished As New DataColumn()
            dcIsFinished.ColumnName = "IsFinished"
            dcIsFinished.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcIsFinished)


            Dim dcFilerId As New DataColumn()
            dcFilerId.ColumnName = "FilerId"
            ' FilerId is the only Int32 column. The others are strings, so the 0 and 1 flags
            ' written later are stored as "0" and "1".
            dcFilerId.DataType = System.Type.GetType("System.Int32")
            DtImportedExcel.Columns.Add(dcFilerId)

            Dim dcFileType As New DataColumn()
            dcFileType.ColumnName = "FileType"
            dcFileType.DataType = System.Type.GetType("System.String")
            DtImportedExcel.Columns.Add(dcFileType)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Defines the DtError layout, one row per failing import row. Column names mirror
    ''' DtImportedExcel, but for non-US rows STATE and ZIP carry the province and postal code. As in
    ''' CreateImportDataTableFields, an existing Error column means the layout is already in place.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        If Not DtError.Columns.Contains("Error") Then

            Dim dcFilerId As New DataColumn()
            dcFilerId.ColumnName = "FilerId"
            dcFilerId.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcFilerId)

            Dim dcTIN As New DataColumn()
            dcTIN.ColumnName = "TIN"
            dcTIN.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcTIN)

            Dim dcFirstNameFirst As New DataColumn()
            dcFirstNameFirst.ColumnName = "FIRSTNAME"
            dcFirstNameFirst.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcFirstNameFirst)


            Dim dcLastNameFirst As New DataColumn()
            dcLastNameFirst.ColumnName = "LASTNAME"
            dcLastNameFirst.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcLastNameFirst)

            Dim dcFullName As New DataColumn()
            dcFullName.ColumnName = "NAME2"
            dcFullName.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcFullName)

            Dim dcAddress1 As New DataColumn()
            dcAddress1.ColumnName = "ADDRESS1"
            dcAddress1.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcAddress1)


            Dim dcAddress2 As New DataColumn()
            dcAddress2.ColumnName = "ADDRESS2"
            dcAddress2.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcAddress2)

            Dim dcCITY As New DataColumn()
            dcCITY.ColumnName = "CITY"
            dcCITY.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcCITY)

            Dim dcSTATE As New DataColumn()
            dcSTATE.ColumnName = "STATE"
            dcSTATE.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcSTATE)


            Dim dcZip As New DataColumn()
            dcZip.ColumnName = "ZIP"
            dcZip.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcZip)

            Dim dcFileType As New DataColumn()
            dcFileType.ColumnName = "FileType"
            dcFileType.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcFileType)

            Dim dcMsg As New DataColumn()
            dcMsg.ColumnName = "Error"
            dcMsg.DataType = System.Type.GetType("System.String")
            DtError.Columns.Add(dcMsg)

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes the 1099-CAP records of the current filer through QueryBuilder.Delete1099CapByFiler.
    ''' Any exception is rethrown to the caller unchanged.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try

            Dim searchParameters As SQLiteParameter() = New SQLiteParameter(2) {}
            searchParameters(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.Delete1099CapByFiler, searchParameters)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' After this runs, each row's Error is empty when the row is valid, or "Error |" followed by
    ''' messages each ending in "|". Rows with no names and no errors are dropped. Every remaining
    ''' row gets default flags, the tax year, the filer and the file type.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' The counter is declared outside the Try so the Catch block knows the index of the row
        ' that failed.
        Dim ctr As Integer = 0
        Try
            Dim rowNo As Integer
            Dim TaxID As String
            Dim accountNo As String
            rowNo = Me.DtImportedExcel.Rows.Count - 1
            Dim fields As Dictionary(Of String, String)
            For ctr = 0 To rowNo
                ' The builder is reused for every row and reset to the "Error |" prefix.
                ' GetImportErrorData recognizes failing rows by those first five characters.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' An empty country becomes "US". Any other value is replaced by GetCountry's
                ' result, which is the code itself or an empty string. An empty string later sends
                ' ValidateFields into its "UN" branch.
                If Me.DtImportedExcel.Rows(ctr).Item("COUNTRYCODE").ToString = String.Empty Then Me.DtImportedExcel.Rows(ctr).Item("COUNTRYCODE") = "US" Else Me.DtImportedExcel.Rows(ctr).Item("COUNTRYCODE") = GetCountry(Me.DtImportedExcel.Rows(ctr).Item("COUNTRYCODE").ToString)
                ' STATE is upper-cased in place, so "ny" is stored as "NY".
                TaxID = Me.DtImportedExcel.Rows(ctr).Item("STATE").ToString.ToUpper
                Me.DtImportedExcel.Rows(ctr).Item("STATE") = TaxID
                accountNo = Me.DtImportedExcel.Rows(ctr).Item("ACCOUNT_NO").ToString.ToUpper
                ' ACCOUNT_NO is upper-cased, then passed through StringUtil.AlphaNumericOnly
                ' before it is validated and stored.
                Me.DtImportedExcel.Rows(ctr).Item("ACCOUNT_NO") = StringUtil.AlphaNumericOnly(accountNo)
                fields = ValidateFields(Me.DtImportedExcel.Rows(ctr))
                For Each kvp As KeyValuePair(Of String, String) In fields
                    ' Each validator key holds a comma-separated list of column names after its
                    ' first "|". The message is recorded only for names that exist as columns in
                    ' this table.
                    Dim colName = kvp.Key.Split("|")(1)
                    For Each s As String In colName.Split(",")
                        If Me.DtImportedExcel.Columns.Contains(s) Then
                            Me.StrValidationResult = kvp.Value
                            Me.StrErrorResult.Append(Me.StrValidationResult & "|")
                            Me.DtImportedExcel.Rows(ctr).Item("Error") = Me.StrErrorResult
                        End If
                    Next
                Next

                ' A row counts as blank only when FIRSTNAME, LASTNAME and NAME2 are all empty and
                ' validation added nothing to Error. A nameless row that has errors keeps them and
                ' is reported.
                If Me.DtImportedExcel.Rows(ctr).Item("FIRSTNAME").ToString = String.Empty AndAlso Me.DtImportedExcel.Rows(ctr).Item("LASTNAME").ToString = String.Empty AndAlso Me.DtImportedExcel.Rows(ctr).Item("NAME2").ToString = String.Empty AndAlso Me.DtImportedExcel.Rows(ctr).Item("Error").ToString = String.Empty Then
                    ' The "Blank" marker is what the next loop uses to drop the row. The
                    ' placeholder values written alongside it are never read, because the row is
                    ' removed.
                    Me.DtImportedExcel.Rows(ctr).Item("Error") = "Blank"
                    Me.DtImportedExcel.Rows(ctr).Item("TIN") = "Blank"
                    Me.DtImportedExcel.Rows(ctr).Item("FIRSTNAME") = "Name_Missing"
                    Me.DtImportedExcel.Rows(ctr).Item("NAME2") = "Name_Missing"
                End If
                MyMsg.FlushMemory()
            Next

            ' Rows are removed from the end backward so the indexes still to be visited stay
            ' valid.
            For cnt As Integer = Me.DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If Me.DtImportedExcel.Rows(cnt).Item("Error").ToString = "Blank" Then Me.DtImportedExcel.Rows.RemoveAt(cnt)
            Next
            For cnt As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
                Me.DtImportedExcel.Rows(cnt).Item("IsVoid") = 0
                Me.DtImportedExcel.Rows(cnt).Item("IsCorrected") = 0
                Me.DtImportedExcel.Rows(cnt).Item("TaxYear") = SoftwareTaxYear
                Me.DtImportedExcel.Rows(cnt).Item("IsPrinted") = 0
                ' ClientId "1" is the value Modify and Update require before they process a row.
                Me.DtImportedExcel.Rows(cnt).Item("ClientId") = "1"
                Me.DtImportedExcel.Rows(cnt).Item("IsEfile") = 0
                Me.DtImportedExcel.Rows(cnt).Item("IsFinished") = 1
                ' FilerId comes from the base class and fills the only Int32 column.
                Me.DtImportedExcel.Rows(cnt).Item("FilerId") = FilerId
                Me.DtImportedExcel.Rows(cnt).Item("FileType") = NameOfExcelWorksheet
            Next


            ' Only DefaultView is sorted. The order of Rows, which every later loop walks, does
            ' not change.
            Me.DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            MyMsg.FlushMemory()
        Catch ex As Exception
            ' The failing row and every unvalidated row after it that has an empty Error are given
            ' the exception text. Rows earlier than ctr keep their results.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = ctr To Me.DtImportedExcel.Rows.Count - 1
                If Me.DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
                    Me.DtImportedExcel.Rows(i).Item("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try
    End Function

    ''' <summary>
    ''' Copies each row whose Error starts with "Error" into DtError. Rows with an empty Error are
    ''' valid and are skipped before Substring, which would throw on a string shorter than five
    ''' characters.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim errMsg As String
            Dim dr As DataRow
            dr = Me.DtError.NewRow
            For ctr As Integer = 0 To DtImportedExcel.Rows.Count - 1
                errMsg = String.Empty
                errMsg = Me.DtImportedExcel.Rows(ctr).Item("Error").ToString
                If errMsg.Length > 0 Then
                    If errMsg.Substring(0, 5) = "Error" Then
                        dr = DtError.NewRow
                        dr.Item("FilerId") = Me.DtImportedExcel.Rows(ctr).Item("FilerId")
                        dr.Item("TIN") = Me.DtImportedExcel.Rows(ctr).Item("TIN").ToString
                        dr.Item("FIRSTNAME") = Me.DtImportedExcel.Rows(ctr).Item("FIRSTNAME").ToString
                        dr.Item("NAME2") = Me.DtImportedExcel.Rows(ctr).Item("NAME2").ToString
                        dr.Item("LASTNAME") = Me.DtImportedExcel.Rows(ctr).Item("LASTNAME").ToString
                        dr.Item("ADDRESS1") = Me.DtImportedExcel.Rows(ctr).Item("ADDRESS1").ToString
                        dr.Item("ADDRESS2") = Me.DtImportedExcel.Rows(ctr).Item("ADDRESS2").ToString
                        dr.Item("CITY") = Me.DtImportedExcel.Rows(ctr).Item("CITY").ToString
                        ' Only the exact text "US" counts as a US address here. For any other
                        ' value, the STATE and ZIP columns of DtError take PROVINCE and POSTALCODE
                        ' instead.
                        If Me.DtImportedExcel.Rows(ctr).Item("COUNTRYCODE").ToString = "US" Then
                            dr.Item("STATE") = Me.DtImportedExcel.Rows(ctr).Item("STATE").ToString
                            dr.Item("ZIP") = Me.DtImportedExcel.Rows(ctr).Item("ZIP").ToString
                        Else
                            dr.Item("STATE") = Me.DtImportedExcel.Rows(ctr).Item("PROVINCE").ToString
                            dr.Item("ZIP") = Me.DtImportedExcel.Rows(ctr).Item("POSTALCODE").ToString
                        End If


                        dr.Item("FileType") = Me.DtImportedExcel.Rows(ctr).Item("FileType").ToString
                        dr.Item("Error") = Me.DtImportedExcel.Rows(ctr).Item("Error").ToString
                        DtError.Rows.Add(dr)
                    End If
                End If
            Next
            ' The caller receives the DtError object itself, not a copy, so later changes to
            ' DtError show through this reference.
            excelErrorTable = Me.DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row that has any Error text and marks each remaining row "1". It then marks a
    ''' row "2" when a recipient with the same key already exists for this filer. Modify and Update
    ''' act only on rows still marked "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For ctr As Integer = Me.DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If Me.DtImportedExcel.Rows(ctr).Item("Error").ToString <> String.Empty Then
                Me.DtImportedExcel.Rows.RemoveAt(ctr)
            End If
        Next
        For ctr As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
            Me.DtImportedExcel.Rows(ctr).Item("Error") = "1"
        Next

        Dim tin As String = String.Empty
        Dim fname As String = String.Empty
        Dim lname As String = String.Empty
        Dim taxId As String = String.Empty
        Dim CompanyName As String = String.Empty
        Try
            For cnt As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
                tin = Me.DtImportedExcel.Rows(cnt).Item("TIN").ToString
                fname = Me.DtImportedExcel.Rows(cnt).Item("FIRSTNAME").ToString
                lname = Me.DtImportedExcel.Rows(cnt).Item("LASTNAME").ToString
                CompanyName = Me.DtImportedExcel.Rows(cnt).Item("NAME2").ToString
                ' The key joins TIN, first name, last name and NAME2 with single spaces and trims
                ' both ends. For example, "123", "Ann", "Lee" and "" give "123 Ann Lee". An empty
                ' middle part leaves a double space: "123", "", "Lee", "" give "123  Lee". Modify,
                ' Update and PrepareData build the same shape of key, so the lookups match.
                taxId = tin & " " & fname & " " & lname & " " & CompanyName
                taxId = taxId.Trim
                Dim params As SQLiteParameter() = New SQLiteParameter(2) {}
                params(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                params(1) = New SQLiteParameter("@Number", taxId)
                Dim ds As DataSet = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, params)
                If ds.Tables(0).Rows.Count > 0 Then
                    Me.DtImportedExcel.Rows(cnt).Item("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' First removes this filer's previous ErrorExcels records through _Context. It then adds one
    ''' record per DtError row, each saved through its own short-lived context.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Dim strError As String

        With _Context
            Dim ErrorExcels = .ErrorExcels
            ErrorExcels.RemoveRange(ErrorExcels.Where(Function(x) x.FilerId = Me.FilerId))
            .SaveChanges()
        End With
        Try
            Dim errorMsb As ErrorExcel

            Dim rowNo As Integer

            Dim i As Integer = 0
            rowNo = Me.DtError.Rows.Count - 1
            ' Rows are walked from last to first while i counts up from 1. With three error rows,
            ' the last row gets RecordCountPerFiler 1 and the first gets 3.
            For ctr As Integer = rowNo To 0 Step -1
                i = i + 1
                errorMsb = New ErrorExcel
                errorMsb.FilerId = CurrFilerVm.Id.ToString
                errorMsb.RecordCountPerFiler = i
                errorMsb.TaxId = Me.DtError.Rows(ctr).Item("TIN").ToString
                errorMsb.FirstName = Me.DtError.Rows(ctr).Item("FIRSTNAME").ToString
                errorMsb.LastName = Me.DtError.Rows(ctr).Item("LASTNAME").ToString
                errorMsb.CompanyName = Me.DtError.Rows(ctr).Item("NAME2").ToString
                errorMsb.Address1 = Me.DtError.Rows(ctr).Item("ADDRESS1").ToString
                errorMsb.Address2 = Me.DtError.Rows(ctr).Item("ADDRESS2").ToString
                errorMsb.City = Me.DtError.Rows(ctr).Item("CITY").ToString
                errorMsb.State = Me.DtError.Rows(ctr).Item("STATE").ToString
                errorMsb.Zip = Me.DtError.Rows(ctr).Item("ZIP").ToString
                errorMsb.FileType = Me.DtError.Rows(ctr).Item("FileType").ToString
                errorMsb.ValidationError = Me.DtError.Rows(ctr).Item("Error").ToString

                Using ctx As New TaxSoftwareDBModelContainer
                    ctx.ErrorExcels.Add(errorMsb)

                    If ctx.ChangeTracker.HasChanges Then
                        ctx.SaveChanges()
                    End If

                End Using
            Next
            MyMsg.FlushMemory()
            Me.DtError.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Handles only rows marked "1" with ClientId "1". For each, it builds a RecipientVM from
    ''' truncated row values and looks up an existing recipient by the description key. If none is
    ''' found, it looks for an entity by encrypted TIN and names. On a match, the recipient id
    ''' replaces "1" in Error, which is where UpdateTaxForm reads it.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim ErrString As New Dictionary(Of String, String)
        Try
            Dim TIN As String = String.Empty
            Dim Name1 As String = String.Empty
            Dim SequenceNum As Integer = 0
            Dim Description As String = String.Empty
            For Each dr In Me.DtImportedExcel.Rows
                Dim rowErr As New Dictionary(Of String, String)

                Dim error1 As String = dr.ToString
                Dim val = error1.Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    SequenceNum = 0
                    ' This 11-length TIN from GetLeft feeds both the description key and the
                    ' encrypted tax id lookup. The recipient's own TaxId below uses length 12.
                    TIN = GetLeft(dr("TIN"), 11)

                    Dim recp As New RecipientVM(Me._currMdiHostVm, CurrFilerVm, 0)

                    With recp
                        .EntityName2 = GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = GetLeft(dr("CITY"), 41)
                        ' COUNTRYCODE is compared in lower case, so "US" and "us" both take the
                        ' STATE and ZIP fields.
                        .EntityAddress.CountryCode = GetLeft(dr("COUNTRYCODE"), 2)
                        If GetLeft(dr("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = GetLeft(dr("PHONE"), 16)
                        .TaxId = GetLeft(dr("TIN"), 12)

                        .PersonNameLast = GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = GetLeft(dr("SUFFIX"), 4)

                        Description = TIN & " " & GetLeft(dr("FIRSTNAME"), 41) & " " & GetLeft(dr("LASTNAME"), 41) & " " & GetLeft(dr("NAME2"), 41)
                        .Description = Description.Trim
                    End With

                    Description = TIN & " " & GetLeft(dr("FIRSTNAME"), 41) & " " & GetLeft(dr("LASTNAME"), 41) & " " & GetLeft(dr("NAME2"), 41)
                    Description = Description.Trim

                    Dim Params As SQLiteParameter() = New SQLiteParameter(2) {}
                    Params(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    Params(1) = New SQLiteParameter("@Number", Description)
                    Dim ds As DataSet = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, Params)
                    Dim dt As DataTable = ds.Tables(0)
                    If dt.Rows.Count > 0 Then
                        ' The first result column is the recipient id and the second is the
                        ' business entity id. From here on, Error holds that id.
                        dr("Error") = dt.Rows(0).Item(0)

                        recp.Id = dt.Rows(0).Item(0)
                        recp.BusinessEntityId = CInt(dt.Rows(0).Item(1))

                        recp.Update()

                        dt.Dispose()
                    Else
                        Dim sqlParam(5) As SQLiteParameter
                        sqlParam(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(TIN))
                        sqlParam(1) = New SQLiteParameter("@FirstName", GetLeft(dr("FIRSTNAME"), 41))
                        sqlParam(2) = New SQLiteParameter("@LastName", GetLeft(dr("LASTNAME"), 41))
                        sqlParam(3) = New SQLiteParameter("@CompanyName", GetLeft(dr("NAME2"), 41))
                        sqlParam(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim dsRecp As DataSet = New DataSet
                        ' An empty NAME2 selects the query variant without the company name.
                        ' Otherwise the company name takes part in the match.
                        If String.IsNullOrEmpty(GetLeft(dr("NAME2"), 41)) Then
                            dsRecp = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlParam)
                        Else
                            dsRecp = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, sqlParam)
                        End If

                        If dsRecp.Tables(0).Rows.Count > 0 Then
                            Dim sqlParamGet(2) As SQLiteParameter
                            ' The first column of the entity lookup identifies the entity.
                            ' UpdateRecipient stores the description key as its full name and
                            ' returns the recipient id read just below.
                            sqlParamGet(0) = New SQLiteParameter("@RecipientEntityId", dsRecp.Tables(0).Rows(0)(0))
                            sqlParamGet(1) = New SQLiteParameter("@FullName", Description)

                            Dim dsResult As DataSet = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.UpdateRecipient, sqlParamGet)

                            dr("Error") = dsResult.Tables(0).Rows(0).Item(0)
                            recp.Id = dsResult.Tables(0).Rows(0).Item(0)
                            recp.BusinessEntityId = CInt(dsRecp.Tables(0).Rows(0).Item(0))

                            dsRecp.Tables(0).Dispose()
                            dsResult.Tables(0).Dispose()
                        End If

                        ' Update runs whether or not a matching entity was found. Only a match
                        ' assigns the ids above.
                        recp.Update()
                    End If

                    recp = Nothing
                    SequenceNum = SequenceNum + 1
                    MyMsg.FlushMemory()
                End If
            Next

            Using context As New TaxSoftwareDBModelContainer
                context.SaveChanges()
            End Using

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        ' When ErrString is empty, the function ends without a Return, so the caller receives
        ' Nothing.
        If ErrString.Count > 0 Then
            Return ErrString
        End If

    End Function

    ''' <summary>
    ''' Follows the same steps as Modify for rows marked "1" with ClientId "1". The ids from the
    ''' recipient lookup are converted with CInt before they are assigned.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim ErrString As New Dictionary(Of String, String)
        Try

            Dim errorDict As Dictionary(Of String, String) = New Dictionary(Of String, String)

            Dim TIN As String = String.Empty
            Dim Name1 As String = String.Empty
            Dim SequenceNum As Integer = 0
            Dim Description As String = String.Empty
            For Each dr In Me.DtImportedExcel.Rows
                Dim error1 As String = dr.ToString
                Dim val = error1.Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    SequenceNum = 0
                    TIN = GetLeft(dr("TIN"), 11)

                    Dim recp As New RecipientVM(Me._currMdiHostVm, CurrFilerVm, 0)

                    With recp
                        .EntityName2 = GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = GetLeft(dr("COUNTRYCODE"), 2)
                        If GetLeft(dr("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = GetLeft(dr("PHONE"), 16)
                        .TaxId = GetLeft(dr("TIN"), 12)

                        .PersonNameLast = GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = GetLeft(dr("SUFFIX"), 4)

                        Description = TIN & " " & GetLeft(dr("FIRSTNAME"), 41) & " " & GetLeft(dr("LASTNAME"), 41) & " " & GetLeft(dr("NAME2"), 41)
                        .Description = Description.Trim
                    End With

                    Dim params As SQLiteParameter() = New SQLiteParameter(2) {}
                    params(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    params(1) = New SQLiteParameter("@Number", Description)
                    Dim ds As DataSet = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, params)
                    Dim dt As DataTable = ds.Tables(0)
                    If dt.Rows.Count > 0 Then

                        dr("Error") = ds.Tables(0).Rows(0).Item(0)

                        recp.Id = CInt(dt.Rows(0).Item(0))
                        recp.BusinessEntityId = CInt(dt.Rows(0).Item(1))

                        recp.Update()
                    Else
                        Dim sqlParam(5) As SQLiteParameter
                        sqlParam(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(TIN))
                        ' "FirstName" and "LastName" reach the FIRSTNAME and LASTNAME columns
                        ' through DataTable's case-insensitive column lookup.
                        sqlParam(1) = New SQLiteParameter("@FirstName", GetLeft(dr("FirstName"), 41))
                        sqlParam(2) = New SQLiteParameter("@LastName", GetLeft(dr("LastName"), 41))
                        sqlParam(3) = New SQLiteParameter("@CompanyName", GetLeft(dr("NAME2"), 41))
                        sqlParam(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim dsRecp As DataSet = New DataSet

                        If String.IsNullOrEmpty(GetLeft(dr("NAME2"), 41)) Then
                            dsRecp = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlParam)
                        Else
                            dsRecp = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, sqlParam)
                        End If

                        If dsRecp.Tables(0).Rows.Count > 0 Then
                            Dim sqlParamGet(2) As SQLiteParameter
                            sqlParamGet(0) = New SQLiteParameter("@RecipientEntityId", dsRecp.Tables(0).Rows(0)(0))
                            sqlParamGet(1) = New SQLiteParameter("@FullName", Description)

                            Dim dsResult As DataSet = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.UpdateRecipient, sqlParamGet)

                            dr("Error") = dsResult.Tables(0).Rows(0).Item(0)
                            recp.Id = dsResult.Tables(0).Rows(0).Item(0)
                            recp.BusinessEntityId = CInt(dsRecp.Tables(0).Rows(0).Item(0))

                            dsRecp.Tables(0).Dispose()
                            dsResult.Tables(0).Dispose()
                        End If

                        recp.Update()
                    End If

                    recp = Nothing
                    SequenceNum = SequenceNum + 1
                    MyMsg.FlushMemory()
                End If
            Next

            Using context As New TaxSoftwareDBModelContainer
                context.SaveChanges()
            End Using

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If ErrString.Count > 0 Then
            Return ErrString
        End If
    End Function


    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String

        Return String.Empty
    End Function

    ''' <summary>
    ''' For each row whose description key matches an existing recipient of this filer, writes that
    ''' recipient's id into Error. Rows without a match keep their current Error value.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim tin As String = String.Empty
            Dim fname As String = String.Empty
            Dim lname As String = String.Empty
            Dim taxId As String = String.Empty
            Dim CompanyName As String = String.Empty

            For cnt As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
                tin = Me.DtImportedExcel(cnt)("TIN").ToString
                fname = Me.DtImportedExcel(cnt)("FIRSTNAME").ToString
                lname = Me.DtImportedExcel(cnt)("LASTNAME").ToString
                CompanyName = Me.DtImportedExcel(cnt)("NAME2").ToString
                taxId = tin & " " & fname & " " & lname & " " & CompanyName
                taxId = taxId.Trim
                Dim params As SQLiteParameter() = New SQLiteParameter(2) {}
                params(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                params(1) = New SQLiteParameter("@Number", taxId)
                Dim dt As DataTable = DBUtils.ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, params).Tables(0)
                If dt.Rows.Count > 0 Then
                    Me.DtImportedExcel(cnt)("Error") = dt.Rows(0).Item(0)
                    dt.Dispose()
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Treats each row's Error as a recipient id and inserts one 1099-CAP form per row through
    ''' CreateForm1099CAP. A non-numeric Error makes CInt throw, and the Catch then stops the
    ''' remaining rows after showing one message.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            Dim ClientId As String = String.Empty

            For Each dr In Me.DtImportedExcel.Rows
                'Get the ClientID 
                Dim RecipientId = CInt(Trim(dr("Error").ToString))
                ' The latest form is the one with the highest Id, not the highest ClientId. Its
                ' ClientId is the base for the next number.
                ClientId = (From form In _Context.IrsFormData1099Cap
                            Where form.RecipientId = RecipientId
                            Order By form.Id Descending
                            Take 1
                 Select formClientId = form.ClientId).FirstOrDefault

                ' A recipient with no earlier form starts at 1. Otherwise the number goes up by
                ' one, so a latest ClientId of "4" gives 5. The string variable stores either
                ' number as text.
                If String.IsNullOrWhiteSpace(ClientId) Then
                    ClientId = 1
                Else
                    ClientId = Integer.Parse(ClientId) + 1
                End If

                Dim error1 As String = dr.ToString
                Dim val = error1.Split("|")

                ' The array has twenty slots, and the sixteen filled here are passed to the query.
                Dim param(19) As SQLiteParameter
                param(0) = New SQLiteParameter("@IsEFIle", 0)
                param(1) = New SQLiteParameter("@RecipientId", CInt(Trim(dr("Error").ToString)))
                ' BOX1 goes through GetDateTimeStr, so a numeric serial day or a parseable date
                ' text arrives as a date string. Other text is passed unchanged.
                param(2) = New SQLiteParameter("@ExchangeDate", GetDateTimeStr(dr("BOX1").ToString))
                param(3) = New SQLiteParameter("@AmtAggregate", GetLeft(dr("BOX2"), 14))
                param(4) = New SQLiteParameter("@NumberOfShares", GetLeft(dr("BOX3"), 8))
                param(5) = New SQLiteParameter("@StockClass", GetLeft(dr("BOX4"), 15))
                param(6) = New SQLiteParameter("@Desc1", GetLeft(dr("BOX5_1"), 30))
                param(7) = New SQLiteParameter("@Desc2", GetLeft(dr("BOX5_2"), 29))
                param(8) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                param(9) = New SQLiteParameter("@IsFinished", 1)
                param(10) = New SQLiteParameter("@ClientId", ClientId)
                param(11) = New SQLiteParameter("@IsVoid", 0)
                param(12) = New SQLiteParameter("@IsPrinted", 0)
                param(13) = New SQLiteParameter("@IsCorrected", 0)
                param(14) = New SQLiteParameter("@AccountNumber", GetLeft(dr("ACCOUNT_NO"), 20))
                param(15) = New SQLiteParameter("@FilerId", FilerId)
                DBUtils.ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.CreateForm1099CAP, param)
                MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            ' A numeric cell is read as an Excel serial day number, and Fix drops any time
            ' fraction. The value returned is the Date converted to a string. Text
            ' that DateTime.TryParse accepts comes back as a short date. Other text is returned
            ' unchanged, and empty input gives an empty string.
            If IsNumeric(dtStr) Then

                ' For example, "45000.75" is cut by Fix to 45000. It becomes the text "45000", is
                ' converted back to the Double 45000, and is then read as that serial day.
                Dim DateNumber As Double = Convert.ToInt32(Fix(Convert.ToDouble(dtStr))).ToString("d")
                Dim dasdate As Date = Date.FromOADate(DateNumber)
                Return CDate(dasdate)
            Else

                Dim dasDate As DateTime
                ' TryParse uses the current culture, so the same text can parse differently on
                ' another machine setting.
                If DateTime.TryParse(dtStr, dasDate) Then
                    Return dasDate.ToString("d")
                End If
            End If
            Return dtStr
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds throwaway RecipientVM and IrsForm1099CAPVM objects from the raw row, without GetLeft
    ''' on the recipient fields, and returns the dictionary from _1099CAPValidator.ValidImport.
    ''' Nothing is saved. The keys use the "text|columns" shape that ValidateExcelData splits.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim itemRecip As RecipientVM = New RecipientVM(Me._currMdiHostVm, CurrFilerVm, 0)
        itemRecip.TaxId = drImportedExcel("TIN").ToString
        itemRecip.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        itemRecip.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        itemRecip.PersonNameLast = drImportedExcel("LASTNAME").ToString
        itemRecip.PersonNameSuffix = drImportedExcel("SUFFIX").ToString
        ' A fresh AddressInfo replaces the one the recipient was created with, before the address
        ' fields are set.
        itemRecip.EntityAddress = New AddressInfo
        itemRecip.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        itemRecip.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        itemRecip.EntityAddress.City = drImportedExcel("CITY").ToString
        itemRecip.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        itemRecip.Phone.Number = drImportedExcel("PHONE").ToString
        itemRecip.EntityName2 = drImportedExcel("NAME2").ToString
        ' UCase makes the US test case-insensitive. A non-empty code other than US uses PROVINCE
        ' and POSTALCODE. An empty code, which GetCountry can produce, is validated as "UN" with
        ' the province fields.
        If UCase(itemRecip.EntityAddress.CountryCode) = "US" Then
            itemRecip.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            itemRecip.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        ElseIf Not String.IsNullOrEmpty(itemRecip.EntityAddress.CountryCode) AndAlso UCase(itemRecip.EntityAddress.CountryCode) <> "US" Then
            itemRecip.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            itemRecip.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        Else
            itemRecip.EntityAddress.CountryCode = "UN"
            itemRecip.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            itemRecip.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        Dim itemForm As IrsForm1099CAPVM = New IrsForm1099CAPVM(itemRecip)
        With itemForm
            .ExchangeDate = GetDateTimeStr(drImportedExcel("BOX1").ToString)
            .AmtAggregate = GetLeft(drImportedExcel("BOX2"), 14)
            .NumberOfShares = GetLeft(drImportedExcel("BOX3"), 8)
            .StockClass = GetLeft(drImportedExcel("BOX4"), 16)
            .Description1 = GetLeft(drImportedExcel("BOX5_1"), 30)
            .Description2 = GetLeft(drImportedExcel("BOX5_2"), 29)
        End With
        '------------ Validation BEGIN
        Dim validator As _1099CAPValidator = New _1099CAPValidator
        Dim ErrString As Dictionary(Of String, String) = validator.ValidImport(itemForm)
        Return ErrString
        '------------ Validation END
    End Function

End Class
