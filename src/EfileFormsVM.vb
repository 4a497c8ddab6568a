' Collects tax form rows through stored procedures, writes them as tab-separated files, copies
' them into an Excel template and uploads the workbook as a Base64 string to a web service whose
' host comes from the preparer record. Callers fill TableList, and TableListFor94C for a combined
' 1094-C upload, through the GetTaxData methods, set CdSoftware, SelectedItem and SelectedValue,
' then call Update. Update runs Export or ExportFor9495C on a worker thread and raises
' ValueChanged with progress. While rows are written, each form is marked as e-filed through
' UpdateFormToEfile, and Reset clears those marks again when the upload is refused or the
' connection fails.
Imports System.IO
Imports LanraNix.Utilities
Imports System.Text.RegularExpressions

Partial Public Class EfileFormsVM
    Inherits _Base

    Public Sub New()
    End Sub

    Public Property RecipientsToEfile As System.Data.DataTable

    Public Property RecipientsEfiled As System.Data.DataTable

    Public Property EfileIdList As System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Per-form tables filled by GetTaxDataByRecipient and GetTaxDataByFilter. Update hands this
    ''' list to the export, which takes the header row from the first table only, so the other
    ''' tables are expected to share its columns.
    ''' </summary>
    Public Property TableList As System.Collections.Generic.List(Of System.Data.DataTable)
    ''' <summary>
    ''' Filled by GetTaxDataByFilterFor94C. When it holds at least one table, Update sends both
    ''' lists through ExportFor9495C instead of Export.
    ''' </summary>
    Public Property TableListFor94C As System.Collections.Generic.List(Of System.Data.DataTable)
    ''' <summary>
    ''' Passed unchanged as the second argument of the upload call in both export methods, so it has
    ''' to be set before Update.
    ''' </summary>
    Public Property CdSoftware As String

    ''' <summary>
    ''' Read by Update and passed to the export as the form type, which picks the template mapping,
    ''' the file name and the per-form value rules.
    ''' </summary>
    Public Property SelectedItem As String

    Public Property oldpayer As String
    ''' <summary>
    ''' Read by Update and passed to the export as the filer filter id. When it is empty, each row's
    ''' own FilerId column is used for the e-file marks.
    ''' </summary>
    Public Property SelectedValue As String

    ''' <summary>
    ''' Writes the type and message of the given exception and then recurses into its inner
    ''' exception, so the whole chain of inner exceptions follows the outer exception's details in
    ''' the log, one level after another.
    ''' </summary>
    Private Sub GetInnerExcetionMessage(innerEx As Exception, ByVal sw As System.IO.StreamWriter)
        sw.WriteLine(innerEx.[GetType]())
        sw.WriteLine(innerEx.Message)
        sw.Flush()
        If innerEx.InnerException IsNot Nothing Then
            GetInnerExcetionMessage(innerEx.InnerException, sw)
        End If
    End Sub

    ''' <summary>
    ''' Raised by Update on the thread that called Update, not on the worker thread, with a progress
    ''' value from 0 to 100.
    ''' </summary>
    Public Event ValueChanged(sender As Object, e As ValueEventArgs)

    Protected Sub OnValueChanged(e As ValueEventArgs)
        RaiseEvent ValueChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Starts the export on a new thread and reports progress by polling. It sleeps one second per
    ''' step and raises ValueChanged with 0, 20, 40, 60 and 80, or with 100 as soon as the worker
    ''' has stopped. The calling thread is blocked the whole time: up to five seconds of polling
    ''' plus whatever the export still needs.
    ''' </summary>
    Public Sub Update()
        Dim t As Threading.Thread
        ' An unset or empty 1094-C list means a single-form upload. Otherwise both lists go out
        ' together in one workbook.
        If TableListFor94C Is Nothing OrElse TableListFor94C.Count = 0 Then
            t = New Threading.Thread(Sub(tsk)
                                         Export(DirectCast(tsk, Params))
                                     End Sub)
        Else
            t = New Threading.Thread(Sub(tsk)
                                         ExportFor9495C(DirectCast(tsk, Params))
                                     End Sub)
        End If
        Dim ev As New ValueEventArgs()
        ' The worker gets the lists and selections through this object as its single start
        ' argument, rather than reading the properties itself.
        Dim p = New Params() With {.TableListFor94C = TableListFor94C, .TableList = TableList, .SelectedItem = SelectedItem, .SelectedValue = SelectedValue}
        t.Start(p)
        ' Example: if the worker ends during the third second, the step for i = 40 sees Stopped,
        ' reports 100 and leaves the loop. The earlier steps have already reported 0 and 20.
        For i As Integer = 0 To 80 Step 20
            Threading.Thread.Sleep(1000)
            If t.ThreadState = Threading.ThreadState.Stopped Then
                ev.Value = 100
                OnValueChanged(ev)
                Exit For
            End If
            ev.Value = i
            OnValueChanged(ev)
        Next
        ' Value is still 80 only when all five steps ran without seeing the worker stop. In that
        ' case the thread is joined before 100 is reported. After an early 100 the join is
        ' skipped.
        If ev.Value = 80 Then
            t.Join()
            ev.Value = 100
            OnValueChanged(ev)
        End If
    End Sub

    ''' <summary>
    ''' Progress payload for ValueChanged. Update sets Value only to 0, 20, 40, 60, 80 or 100.
    ''' </summary>
    Public Class ValueEventArgs
        Inherits EventArgs
        Public Value As Integer
    End Class

    ''' <summary>
    ''' Carries Update's selections to the worker thread, because a thread start routine receives a
    ''' single Object argument.
    ''' </summary>
    Public Class Params
        Public Property TableListFor94C As System.Collections.Generic.List(Of System.Data.DataTable)
        Public Property TableList As System.Collections.Generic.List(Of System.Data.DataTable)
        Public Property SelectedItem As String
        Public Property SelectedValue As String
    End Class

    ''' <summary>
    ''' Thread entry point for the combined upload. The 1094-C list becomes the first table list,
    ''' TableList the second, SelectedItem the form type and SelectedValue the filter id.
    ''' </summary>
    Public Function ExportFor9495C(ByVal param As Params) As String
        ExportFor9495C(param.TableListFor94C, param.TableList, param.SelectedItem, param.SelectedValue)
    End Function

    ''' <summary>
    ''' Thread entry point for a single-form upload, with SelectedItem as the form type and
    ''' SelectedValue as the filter id.
    ''' </summary>
    Public Function Export(ByVal param As Params) As String
        Export(param.TableList, param.SelectedItem, param.SelectedValue)
    End Function

    ''' <summary>
    ''' Returns the first result table of the GetPayerByFormType procedure for the form type and
    ''' e-file flag. A database error is shown in a message box instead of being thrown.
    ''' </summary>
    Public Function GetFilterByFormType(ByRef FormType As String, ByRef IsEfile As Integer) As System.Data.DataTable

        Try
            Dim SqlParam(1) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            SqlParam(1) = New Data.SqlClient.SqlParameter("@IsEfile", IsEfile)
            Return DBUtils.ExecuteDataset(DBConnString, System.Data.CommandType.StoredProcedure, "GetPayerByFormType", SqlParam).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function UpdateFormToEfile(ByRef FormType As String, ByRef FormId As String, ByRef IsEfile As Integer, ByRef FilterId As String) As System.Data.DataTable

        Try
            Dim SqlParam(3) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            SqlParam(1) = New Data.SqlClient.SqlParameter("@FormId", FormId)
            SqlParam(2) = New Data.SqlClient.SqlParameter("@IsEfile", IsEfile)
            SqlParam(3) = New Data.SqlClient.SqlParameter("@FilerId", FilterId)
            DBUtils.ExecuteNonQuery(DBConnString, System.Data.CommandType.StoredProcedure, "UpdateFormToEfile", SqlParam)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Clears the e-file mark on every row of every table by calling UpdateFormToEfile with 0 for
    ''' each value in the table's Id column. A non-empty FilterId is used for all rows; otherwise
    ''' each row's FilerId column supplies it, so that column must exist. An exception ends the
    ''' whole pass and is shown in a message box, so rows after the failing one keep their mark.
    ''' </summary>
    Public Function Reset(ByRef tables As System.Collections.Generic.List(Of System.Data.DataTable), ByRef FormType As String, ByRef FilterId As String) As String
        Try
            For Each tbl As System.Data.DataTable In tables
                ' The Id column is located by name in each table, so tables may hold it at
                ' different positions.
                For colIndex As Integer = 0 To tbl.Columns.Count - 1
                    If tbl.Columns(colIndex).ColumnName = "Id" Then
                        For Each row In tbl.Rows
                            If Not String.IsNullOrEmpty(FilterId) Then
                                UpdateFormToEfile(FormType, row.Item(colIndex).ToString(), 0, FilterId)
                            Else
                                UpdateFormToEfile(FormType, row.Item(colIndex).ToString(), 0, row.Item("FilerId").ToString())
                            End If

                        Next

                    End If
                Next

            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Keeps only ASCII letters, digits, whitespace and hyphens by joining every regex match in
    ''' order. Example: "O'Brien &amp; Co., Inc." becomes "OBrien  Co Inc", and both spaces around
    ''' the removed ampersand are kept. An empty name gives an empty string.
    ''' </summary>
    Protected Function NameStrip(ByRef name As String) As String
        Dim strPattern As String = "[0-9A-Za-z\s\-]"
        Dim rXP As New Regex(strPattern)
        Dim mCol As MatchCollection = rXP.Matches(name)
        Dim NewChar As String = ""
        For Each m As Object In mCol
            NewChar = NewChar & m.ToString
        Next
        Return NewChar
    End Function

    ''' <summary>
    ''' Drops a leading "DBA/", "DBA " or "/DBA", in any letter case, from a company name and strips
    ''' the rest with NameStrip; other names are only stripped. Example: "dba Joe's Cafe" gives
    ''' "Joes Cafe". A name that is only one of these four-character prefixes gives an empty string.
    ''' </summary>
    Protected Function MoveDBAFromCompanyName(ByRef CompanyName As String) As String
        MoveDBAFromCompanyName = ""
        If UCase(Left(CompanyName, 4)) = "DBA/" Or UCase(Left(CompanyName, 4)) = "DBA " Or UCase(Left(CompanyName, 4)) = "/DBA" Then
            If Len(CompanyName) >= 5 Then
                MoveDBAFromCompanyName = NameStrip(Mid(CompanyName, 5, Len(CompanyName) - 4))
            End If
        Else
            MoveDBAFromCompanyName = NameStrip(CompanyName)
        End If
    End Function

    ''' <summary>
    ''' Builds one tab-separated file for the form type, turns it into a workbook from the template,
    ''' uploads it and opens the partner page returned by the service. Failures are reported with
    ''' message boxes or in the efile.log file rather than thrown to the caller.
    ''' </summary>
    Public Function Export(ByRef tables As System.Collections.Generic.List(Of System.Data.DataTable), ByRef FormType As String, ByRef FilterId As String) As String

        Try
            Dim AppPath As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase

            Dim TblTemplateRelation As System.Data.DataTable
            ' Maps form column names to sheet headers. A row whose FormBoxName equals a column
            ' name supplies the header text from its third column.
            TblTemplateRelation = GetTemplateRelation(FormType)

            ' Nothing is written, marked or uploaded unless the E-file folder exists under the
            ' application base directory.
            Dim destinationFolder = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "E-file"
            If Not Directory.Exists(destinationFolder) Then
                MsgBox("The Folder " & destinationFolder & " not exist.", , "Warnning!")
                Exit Function
            End If

            Dim CsvFilePath = AppPath & "E-file\" & FormType & ".csv"
            ' The writer opens the file in append mode, so an earlier file of the same name is
            ' deleted first to start empty. Despite the .csv name, the fields are separated by
            ' tabs.
            If File.Exists(CsvFilePath) Then
                File.Delete(CsvFilePath)
            End If
            Using writer As New System.IO.StreamWriter(AppPath & "E-file\" & FormType & ".csv", True)
            Dim sb As String = String.Empty
            ' The header row comes from the first table only. An empty table list makes tables(0)
            ' throw, and that exception ends up in the general handler.
            For colIndex As Integer = 0 To tables(0).Columns.Count - 1

                Dim rowsRelation() As System.Data.DataRow = TblTemplateRelation.Select("FormBoxName='" & tables(0).Columns(colIndex).ColumnName & "'")
                Dim strExcelHeader As String

                If rowsRelation.Length > 0 Then
                    strExcelHeader = rowsRelation.ToList()(0)(2)

                Else
                    strExcelHeader = tables(0).Columns(colIndex).ColumnName
                End If

                ' This check is made on the header text after mapping, while the data rows below
                ' skip these columns by their column name.
                If strExcelHeader <> "Id" And strExcelHeader <> "RecipientId" Then
                    ' Each header gets a leading tab. The Trim before writing removes the tab in
                    ' front of the first header.
                    sb = sb + vbTab + strExcelHeader.Trim()
                End If
            Next
            '----------------------------------20190308-----------------------
            If FormType = "1095-B" Then
                Dim Count1 As Integer = tables(0).Columns.Count
                sb = sb & vbTab & "f15b"
            End If
            '------------------------------20190308-----------------------------
            writer.WriteLine(sb.Trim())
            Dim cnt As Integer = 0

            '--------------20180111----------------------
            Dim Number7 As String = String.Empty
            '----------------20180111----------------------
            For Each tbl As System.Data.DataTable In tables
                For Each row As System.Data.DataRow In tbl.Rows

                    ' values, Number7 and DBA are reset for each row, so nothing carries over from
                    ' one recipient to the next.
                    Dim values As String = String.Empty
                    '----------20180111-----------
                    Number7 = String.Empty
                    '----------20180111-----------
                    Dim DBA As String = String.Empty

                    For colIndex As Integer = 0 To tbl.Columns.Count - 1

                        Dim ColumnValue As String = ""
                        ' The Id column only triggers the e-file mark and is never written to the
                        ' file. The RecipientId column is skipped entirely.
                        If tbl.Columns(colIndex).ColumnName = "Id" Then

                            ' Forms are marked as e-filed while their rows are written, before
                            ' anything is uploaded. An unsuccessful upload response or a failed
                            ' connection clears the marks again; the other exception handlers
                            ' below leave them set.
                            If Not String.IsNullOrEmpty(FilterId) Then
                                UpdateFormToEfile(FormType, row.Item(colIndex).ToString(), 1, FilterId)
                            Else
                                UpdateFormToEfile(FormType, row.Item(colIndex).ToString(), 1, row.Item("FilerId").ToString)

                            End If
                        ElseIf tbl.Columns(colIndex).ColumnName = "RecipientId" Then
                        Else
                            If tbl.Columns(colIndex).ColumnName = "PFIN" Or tbl.Columns(colIndex).ColumnName = "RFIN" Then
                                ' Payer and recipient tax IDs are stored encrypted and are written
                                ' to the file decrypted.
                                ColumnValue = DataEncryption.Decrypt(row.Item(colIndex).ToString())
                            ElseIf tbl.Columns(colIndex).ColumnName = "PayerKind" Then

                                ' Maps the payer kind label to a one-letter code. A label that is
                                ' not listed leaves the field empty.
                                Select Case row.Item(colIndex).ToString()
                                    Case "941 (Regular)"
                                        ColumnValue = "R"
                                    Case "943 (Agricultural)"
                                        ColumnValue = "A"
                                    Case "944 (Annual)"
                                        ColumnValue = "F"
                                    Case "Military"
                                        ColumnValue = "M"
                                    Case "Railroad (CT-1)"
                                        ColumnValue = "X"
                                    Case "Medicare Govt. Emp."
                                        ColumnValue = "Q"
                                    Case "Household Employer"
                                        ColumnValue = "H"
                                End Select

                            ElseIf tbl.Columns(colIndex).ColumnName = "PName" Or tbl.Columns(colIndex).ColumnName = "RName2" Then
                                ' DBA is only non-empty here when the RName1 column came earlier
                                ' in the same row. So the DBA name replaces PName or RName2 only
                                ' in columns that follow RName1.
                                ColumnValue = NameStrip(row.Item(colIndex).ToString())
                                '------------------20180111--------------------
                                If DBA <> "" Then
                                    ColumnValue = DBA
                                End If
                                '------------------20180111--------------------
                            ElseIf tbl.Columns(colIndex).ColumnName = "EmployerKind" Then

                                ' Maps the employer kind label to a one-letter code. A label that
                                ' is not listed leaves the field empty.
                                Select Case row.Item(colIndex).ToString()
                                    Case "None Apply"
                                        ColumnValue = "N"
                                    Case "501c non-govt."
                                        ColumnValue = "T"
                                    Case "State/local 501c"
                                        ColumnValue = "Y"
                                    Case "State/local non-501c"
                                        ColumnValue = "S"
                                    Case "Federal govt."
                                        ColumnValue = "F"
                                End Select

                                'BOF For RName1
                            ElseIf tbl.Columns(colIndex).ColumnName = "RName1" Then
                                ' RName2 and RcompName come from the same row. Both names empty
                                ' gives the company name without its DBA prefix. RName2 alone
                                ' moves into RName1 and saves the company name as DBA. RName1
                                ' alone stays. RName1 with a company name joins RName1 and RName2
                                ' and saves DBA. Example: "Ann", "Lee" and "DBA Lee's Shop" write
                                ' "Ann Lee" here and, if RName2 follows, "Lees Shop" there.
                                If String.IsNullOrEmpty(row.Item(colIndex).ToString()) Then
                                    If String.IsNullOrEmpty(row.Item("RName2").ToString()) Then
                                        ColumnValue = MoveDBAFromCompanyName(row.Item("RcompName").ToString())
                                    Else
                                        ColumnValue = NameStrip(row.Item("RName2").ToString())
                                        DBA = MoveDBAFromCompanyName(row.Item("RcompName").ToString())
                                    End If
                                Else
                                    If String.IsNullOrEmpty(row.Item("RcompName").ToString()) Then
                                        ColumnValue = NameStrip(row.Item(colIndex).ToString())
                                    Else
                                        ColumnValue = NameStrip(row.Item(colIndex).ToString()) & " " & NameStrip(row.Item("RName2").ToString())
                                        DBA = MoveDBAFromCompanyName(row.Item("RcompName").ToString())
                                    End If
                                End If
                                'EOF For RName1
                            ElseIf FormType = "1095-B" And tbl.Columns(colIndex).ColumnName = "EmployerPostal" Then
                                ' EmployerPostal may hold two values joined by a pipe. The part
                                ' before the pipe is written here, and the part after it goes into
                                ' the extra f15b column. Example: "12345|ABC" writes 12345 here
                                ' and ABC under f15b. Without a pipe, f15b stays empty.
                                If Not String.IsNullOrEmpty(row.Item(colIndex).ToString.Trim()) Then
                                    Dim myarray As String()
                                    myarray = row.Item(colIndex).ToString.Split("|")
                                    ColumnValue = myarray(0)
                                    If myarray.Count > 1 Then
                                        Number7 = myarray(1)
                                    End If
                                End If
                            ElseIf FormType = "1098" And (tbl.Columns(colIndex).ColumnName = "PropertyAddress1" Or tbl.Columns(colIndex).ColumnName = "PropertyAddress2") Then
                                ' When a third property address line exists, PropertyAddress1
                                ' holds the first two lines joined and cut to 39 characters, and
                                ' PropertyAddress3 moves into PropertyAddress2. Otherwise both
                                ' columns are written as stored.
                                If Not String.IsNullOrEmpty(row.Item("PropertyAddress3").ToString()) Then

                                    If tbl.Columns(colIndex).ColumnName = "PropertyAddress1" Then
                                        Dim tmp As String = row.Item(colIndex).ToString.Trim() & " " & row.Item("PropertyAddress2").ToString.Trim()
                                        ColumnValue = Mid(tmp, 1, If(Len(tmp) > 39, 39, Len(tmp)))
                                    Else
                                        ColumnValue = row.Item("PropertyAddress3").ToString.Trim()
                                    End If
                                Else
                                    ColumnValue = row.Item(colIndex).ToString()

                                End If
                            ElseIf FormType = "1099-C" And tbl.Columns(colIndex).ColumnName = "Description1" Then


                                ' Description1 and Description2 are joined by a space and cut to
                                ' 39 characters; Description2 is still written in its own column
                                ' as well. Example: two 25-character parts give 51 characters, of
                                ' which the first 39 are kept.
                                Dim tmp As String = row.Item(colIndex).ToString.Trim() & " " & row.Item("Description2").ToString.Trim()
                                ColumnValue = Mid(tmp, 1, If(Len(tmp) > 39, 39, Len(tmp)))

                            ElseIf FormType = "1099-S" And tbl.Columns(colIndex).ColumnName = "Description1" Then


                                ' Same 39-character cut, here over three descriptions joined by
                                ' spaces.
                                Dim tmp As String = row.Item(colIndex).ToString.Trim() & " " & row.Item("Description2").ToString.Trim() & " " & row.Item("Description3").ToString.Trim()
                                ColumnValue = Mid(tmp, 1, If(Len(tmp) > 39, 39, Len(tmp)))
                            Else
                                ColumnValue = row.Item(colIndex).ToString()
                            End If

                            values = values + vbTab + ColumnValue.Trim()
                        End If

                    Next
                    '----------------------------------------20190308---------------------------
                    If FormType = "1095-B" Then
                        ' Appended after all other columns so that it lines up with the extra f15b
                        ' header.
                        values = values & vbTab & Number7.Trim
                    End If
                    '----------------------------------------20190308---------------------------
                    cnt += 1
                    writer.WriteLine(values.Trim())

                Next
            Next

            writer.Close()
            End Using

            ' The template is copied to a new workbook with a GUID name in the E-file folder, so
            ' each run writes into its own copy and the template stays unchanged.
            Dim fileExcelTemplateName = AppPath & "ExcelTemplate\" & "template.xlsx"
            Dim destFile As String = System.IO.Path.GetDirectoryName(CsvFilePath)

            Dim fileGuid = Guid.NewGuid
            Dim FileExcelName As String = Path.Combine(destFile, fileGuid.ToString & ".xlsx")
            System.IO.File.Copy(fileExcelTemplateName, FileExcelName)

            Dim cfr As TaxSoftware.ExcelConvertor.CsvReader = New TaxSoftware.ExcelConvertor.CsvReader()
            ' The tab-separated file is read back, and its contents are written into the workbook
            ' copy.
            Dim efd As TaxSoftware.ExcelConvertor.ConvertedExcelFileData = cfr.ReadHeader(CsvFilePath)

            Dim excelWriter As TaxSoftware.ExcelConvertor.ExcelFileWriter = New TaxSoftware.ExcelConvertor.ExcelFileWriter()
            excelWriter.UpdateExcel(FileExcelName, efd)
            GC.Collect()


            Dim excelBase64 As String = ConvertFileToBase64(FileExcelName)
            ' The CSV file and the workbook hold the decrypted tax IDs. Only excelBase64 is sent,
            ' so they are deleted here.
            File.Delete(CsvFilePath)
            File.Delete(FileExcelName)
            Dim eFileService As TaxSoftware.EfileService.EfileServiceClient
            ' The preparer record from GetPreparer, read through a separately configured
            ' connection string, supplies the user id and the partner host. Only its first row is
            ' used.
            Dim csConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString()
            Dim userDT As System.Data.DataSet = DBUtils.ExecuteDataset(csConnString, CommandType.StoredProcedure, "GetPreparer")
            Dim UserId As String = userDT.Tables(0).Rows(0)("UserId").ToString
            Dim eFileServiceAddress As String = "https://" + userDT.Tables(0).Rows(0)("PartnerSite").ToString + "/WebService/TaxFormImportService.svc"
            ' The service endpoint is the fixed service path, over https, on the partner host.
            eFileService = New TaxSoftware.EfileService.EfileServiceClient(eFileServiceAddress)

            Dim uploaded As TaxSoftware.EfileService.UploadFileResponse = eFileService.UploadFile(UserId, CdSoftware, excelBase64)
            If Not uploaded.Successful Then
                Reset(tables, FormType, FilterId)
                MsgBox("Efile Fail!", , FormType)
                Exit Function
            End If
            ' On success, the partner web address from the response is opened with the system's
            ' default handler.
            Process.Start(uploaded.PartnerWebAddress)
        Catch ex As TimeoutException
            Dim csConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString()
            Dim userDT As System.Data.DataSet = DBUtils.ExecuteDataset(csConnString, CommandType.StoredProcedure, "GetPreparer")
            MsgBox("Your forms are in import queue. Visit https://" + userDT.Tables(0).Rows(0)("PartnerSite").ToString + " to check their status.", , "Time Out")

        Catch ex As ServiceModel.EndpointNotFoundException
            Reset(tables, FormType, FilterId)
            MsgBox("Cannot connect to the service.", , "Connection Error")
        Catch ex As ServiceModel.CommunicationException
            Reset(tables, FormType, FilterId)
            MsgBox("Cannot connect to E-file site. Please check your network connection.", , "Connection Error")
        Catch ex As Exception
            ' Every other error is appended to efile.log in the E-file folder with its message,
            ' stack trace, type and the chain of inner exceptions. The user sees only a generic
            ' message.
            Dim MsgError As String = vbNullString
            MsgError = "Unknown Efiling Error."
            Dim destinationFolder = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "E-file"
            Dim sw As New System.IO.StreamWriter(destinationFolder & "\efile.log", True)
            sw.WriteLine(ex.Message)
            sw.WriteLine(ex.StackTrace)
            sw.WriteLine(ex.[GetType]())
            sw.Flush()
            If ex.InnerException IsNot Nothing Then
                GetInnerExcetionMessage(ex.InnerException, sw)
            End If
            sw.Close()
            sw = Nothing
            MsgBox(MsgError, , "Efiling Error")

            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Combined upload: tables holds the 1094-C rows and tables1 the rows of FormType. Two
    ''' tab-separated files are written, both go into one workbook, and that workbook is uploaded
    ''' once. Only the FormType rows are marked as e-filed, so only tables1 is passed to Reset.
    ''' </summary>
    Public Function ExportFor9495C(ByRef tables As System.Collections.Generic.List(Of System.Data.DataTable), ByRef tables1 As System.Collections.Generic.List(Of System.Data.DataTable), ByRef FormType As String, ByRef FilterId As String) As String
        Try
            Dim FORM94C As String = "1094-C"
            Dim TblTemplateRelation As System.Data.DataTable
            ' The first file always uses the 1094-C template mapping and the 1094-C file name,
            ' whatever FormType is.
            TblTemplateRelation = GetTemplateRelation(FORM94C)

            Dim AppPath As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
            Dim destinationFolder = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "E-file"
            If Not Directory.Exists(destinationFolder) Then
                MsgBox("The Folder " & destinationFolder & " not exist.", , "Warnning!")
                Exit Function
            End If
            Dim CsvFilePath = AppPath & "E-file\" & FORM94C & ".csv"
            If File.Exists(CsvFilePath) Then
                File.Delete(CsvFilePath)
            End If
            Using writer As New System.IO.StreamWriter(AppPath & "E-file\" & FORM94C & ".csv", True)
            Dim sb As String = String.Empty
            For colIndex As Integer = 0 To tables(0).Columns.Count - 1


                Dim rowsRelation() As System.Data.DataRow = TblTemplateRelation.Select("FormBoxName='" & tables(0).Columns(colIndex).ColumnName & "'")
                Dim strExcelHeader As String

                If rowsRelation.Length > 0 Then
                    strExcelHeader = rowsRelation.ToList()(0)(2)

                Else
                    strExcelHeader = tables(0).Columns(colIndex).ColumnName
                End If

                If strExcelHeader <> "Id" And strExcelHeader <> "RecipientId" Then
                    sb = sb + vbTab + strExcelHeader.Trim()
                End If
            Next
            writer.WriteLine(sb.Trim())
            Dim MySentence As String = String.Empty
            For Each tbl As System.Data.DataTable In tables
                For Each row As System.Data.DataRow In tbl.Rows

                    Dim values As String = String.Empty
                    MySentence = String.Empty
                    For colIndex As Integer = 0 To tbl.Columns.Count - 1

                        Dim ColumnValue As String = ""
                        ' 1094-C rows skip Id and RecipientId and, unlike the FormType rows below,
                        ' set no e-file mark.
                        If tbl.Columns(colIndex).ColumnName = "Id" Or tbl.Columns(colIndex).ColumnName = "RecipientId" Then
                        Else
                            If tbl.Columns(colIndex).ColumnName = "PFIN" Or tbl.Columns(colIndex).ColumnName = "RFIN" Then
                                ColumnValue = DataEncryption.Decrypt(row.Item(colIndex).ToString())
                            ElseIf tbl.Columns(colIndex).ColumnName = "ProviderPostal" Then
                                If Not String.IsNullOrEmpty(row.Item(colIndex).ToString.Trim()) Then
                                    Dim myarray As String()
                                    myarray = row.Item(colIndex).ToString.Split("|")
                                    ColumnValue = myarray(0)
                                    If myarray.Count > 1 Then
                                        MySentence = myarray(1)
                                    End If
                                End If
                            ElseIf tbl.Columns(colIndex).ColumnName = "RecipientId" Then
                                ColumnValue = ""

                            ElseIf tbl.Columns(colIndex).ColumnName = "PName" Or tbl.Columns(colIndex).ColumnName = "RName1" Or tbl.Columns(colIndex).ColumnName = "RName2" Then
                                Dim txt = row.Item(colIndex).ToString()
                                ColumnValue = NameStrip(txt)

                            Else
                                ColumnValue = row.Item(colIndex).ToString()
                            End If

                            ' Example: a ProviderPostal of "12345|Yes" writes 12345 in that column
                            ' and Yes under f14a.
                            If tbl.Columns(colIndex).ColumnName = "f14a" Then
                                values = values + vbTab + MySentence.Trim()
                            Else
                                values = values + vbTab + ColumnValue.Trim()
                            End If
                        End If

                    Next
                    writer.WriteLine(values.Trim())

                Next
            Next

            writer.Close()
            End Using
            '9494C The end
            '946C from here
            TblTemplateRelation = GetTemplateRelation(FormType)
            Dim CsvFilePath1 = AppPath & "E-file\" & FormType & ".csv"
            If File.Exists(CsvFilePath1) Then
                File.Delete(CsvFilePath1)
            End If

            Using writer1 As New System.IO.StreamWriter(AppPath & "E-file\" & FormType & ".csv", True)

            Dim sb1 As String = String.Empty

            ' The header comes from the first table of tables1, with the same exclusion of Id and
            ' RecipientId by header text.
            For colIndex As Integer = 0 To tables1(0).Columns.Count - 1
                Dim rowsRelation() As System.Data.DataRow = TblTemplateRelation.Select("FormBoxName='" & tables1(0).Columns(colIndex).ColumnName & "'")
                Dim strExcelHeader As String

                If rowsRelation.Length > 0 Then
                    strExcelHeader = rowsRelation.ToList()(0)(2)
                Else
                    strExcelHeader = tables1(0).Columns(colIndex).ColumnName
                End If

                If strExcelHeader <> "Id" And strExcelHeader <> "RecipientId" Then
                    sb1 = sb1 + vbTab + strExcelHeader.Trim()
                End If
            Next

            writer1.WriteLine(sb1.Trim())

            For Each tbl As System.Data.DataTable In tables1
                For Each row As System.Data.DataRow In tbl.Rows
                    Dim values As String = String.Empty

                    For colIndex As Integer = 0 To tbl.Columns.Count - 1
                        Dim ColumnValue As String
                        If tbl.Columns(colIndex).ColumnName = "Id" Then
                            If Not String.IsNullOrEmpty(FilterId) Then
                                UpdateFormToEfile(FormType, row.Item(colIndex).ToString(), 1, FilterId)
                            Else
                                UpdateFormToEfile(FormType, row.Item(colIndex).ToString(), 1, row.Item("FilerId").ToString)

                            End If
                        ElseIf tbl.Columns(colIndex).ColumnName = "RecipientId" Then
                        Else
                            If tbl.Columns(colIndex).ColumnName = "PFIN" Or tbl.Columns(colIndex).ColumnName = "RFIN" Then
                                ColumnValue = DataEncryption.Decrypt(row.Item(colIndex).ToString())
                            ElseIf tbl.Columns(colIndex).ColumnName = "PName" Or (tbl.Columns(colIndex).ColumnName = "RName1" And Not String.IsNullOrEmpty(row.Item(colIndex).ToString())) Or tbl.Columns(colIndex).ColumnName = "RName2" Then
                                Dim txt = row.Item(colIndex).ToString()
                                ColumnValue = NameStrip(txt)
                            ElseIf tbl.Columns(colIndex).ColumnName = "RName1" Then
                                ' An empty RName1 takes RcompName minus a leading "DBA/" or "DBA "
                                ' in any case. Unlike in Export, "/DBA" is not removed and the
                                ' result is not passed through NameStrip. Example: "dba/Acme, LLC"
                                ' gives "Acme, LLC".
                                If String.IsNullOrEmpty(row.Item(colIndex).ToString()) Then

                                    If UCase(Left(row.Item("RcompName").ToString(), 4)) = "DBA/" Or UCase(Left(row.Item("RcompName").ToString(), 4)) = "DBA " Then
                                        ColumnValue = Mid(row.Item("RcompName").ToString(), 5, Len(row.Item("RcompName").ToString()) - 4)
                                    Else
                                        ColumnValue = row.Item("RcompName").ToString()
                                    End If

                                Else
                                    ColumnValue = row.Item(colIndex).ToString()
                                End If

                            ElseIf tbl.Columns(colIndex).ColumnName = "RecipientId" Then
                                ColumnValue = ""

                            Else
                                ' A RecipientId never reaches the branch above.
                                ' That name is caught earlier, so every other column is written
                                ' unchanged.
                                ColumnValue = row.Item(colIndex).ToString()
                            End If
                            values = values + vbTab + ColumnValue.Trim()
                        End If


                    Next
                    writer1.WriteLine(values.Trim())

                Next

            Next

            writer1.Close()
            End Using

            ' Same template copy as in Export, but both files go into this one workbook.
            Dim fileExcelTemplateName = AppPath & "ExcelTemplate\" & "template.xlsx"
            Dim destFile As String = System.IO.Path.GetDirectoryName(CsvFilePath1)

            Dim fileGuid = Guid.NewGuid
            Dim FileExcelName As String = Path.Combine(destFile, fileGuid.ToString & ".xlsx")
            System.IO.File.Copy(fileExcelTemplateName, FileExcelName)

            Dim cfr As TaxSoftware.ExcelConvertor.CsvReader = New TaxSoftware.ExcelConvertor.CsvReader()
            Dim efd1 As TaxSoftware.ExcelConvertor.ConvertedExcelFileData = cfr.ReadHeader(CsvFilePath)
            ' The 1094-C data gets the fixed sheet name 1094-C, and the FormType data keeps
            ' whatever sheet name ReadHeader gives it. The FormType sheet is written first, then
            ' the 1094-C sheet.
            efd1.SheetName = "1094-C"
            Dim efd2 = cfr.ReadHeader(CsvFilePath1)
            Dim excelWriter As TaxSoftware.ExcelConvertor.ExcelFileWriter = New TaxSoftware.ExcelConvertor.ExcelFileWriter()
            excelWriter.UpdateExcel(FileExcelName, efd2)
            excelWriter.UpdateExcel(FileExcelName, efd1)
            GC.Collect()


            Dim excelBase64 As String = ConvertFileToBase64(FileExcelName)
            ' Both tab-separated files and the workbook are deleted once the Base64 copy exists.
            File.Delete(CsvFilePath)
            File.Delete(CsvFilePath1)
            File.Delete(FileExcelName)
            Dim eFileService As TaxSoftware.EfileService.EfileServiceClient
            Dim csConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString()
            Dim userDT As System.Data.DataSet = DBUtils.ExecuteDataset(csConnString, CommandType.StoredProcedure, "GetPreparer")
            Dim UserId As String = userDT.Tables(0).Rows(0)("UserId").ToString
            Dim eFileServiceAddress As String = "https://" + userDT.Tables(0).Rows(0)("PartnerSite").ToString + "/WebService/TaxFormImportService.svc"
            eFileService = New TaxSoftware.EfileService.EfileServiceClient(eFileServiceAddress)

            Dim uploaded As TaxSoftware.EfileService.UploadFileResponse = eFileService.UploadFile(UserId, CdSoftware, excelBase64)
            If Not uploaded.Successful Then
                Reset(tables1, FormType, FilterId)
                MsgBox("Efile Fail!", , FormType)
                Exit Function
            End If
            Process.Start(uploaded.PartnerWebAddress)
        Catch ex As TimeoutException
            Dim csConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString()
            Dim userDT As System.Data.DataSet = DBUtils.ExecuteDataset(csConnString, CommandType.StoredProcedure, "GetPreparer")
            MsgBox("Your forms are in import queue. Visit https://" + userDT.Tables(0).Rows(0)("PartnerSite").ToString + " to check their status.", , "Time Out")

        Catch ex As ServiceModel.EndpointNotFoundException
            Reset(tables1, FormType, FilterId)
            MsgBox("Cannot connect to the service.", , "Connection Error")
        Catch ex As ServiceModel.CommunicationException
            Reset(tables1, FormType, FilterId)
            MsgBox("Cannot connect to E-file site. Please check your network connection.", , "Connection Error")
        Catch ex As Exception
            Dim MsgError As String = vbNullString
            MsgError = "Unknown Efiling Error."
            Dim destinationFolder = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "E-file"
            Dim sw As New System.IO.StreamWriter(destinationFolder & "\efile.log", True)
            sw.WriteLine(ex.Message)
            sw.WriteLine(ex.StackTrace)
            sw.WriteLine(ex.[GetType]())
            sw.Flush()
            If ex.InnerException IsNot Nothing Then
                GetInnerExcetionMessage(ex.InnerException, sw)
            End If
            sw.Close()
            sw = Nothing
            MsgBox(MsgError, , "Efiling Error")

            Exit Function
        End Try

    End Function
    ''' <summary>
    ''' Reads the whole file into memory and returns it as one Base64 string. A missing file raises
    ''' FileNotFoundException, which the exports' general handler logs. Closing the BinaryReader
    ''' also closes the underlying FileStream. The length goes through Convert.ToInt32, so a file
    ''' over Int32.MaxValue bytes throws OverflowException.
    ''' </summary>
    Private Function ConvertFileToBase64(fileName As String) As String
        If Not File.Exists(fileName) Then
            Throw New FileNotFoundException(
                "Excel file for upload '{0}' was not found",
                fileName)
        End If
        Dim stream As New FileStream(fileName, FileMode.Open)
        Dim reader As New BinaryReader(stream)
        Dim toEncode As Byte() = reader.ReadBytes(Convert.ToInt32(stream.Length))
        Dim base64String As String = Convert.ToBase64String(toEncode)
        reader.Close()
        Return base64String
    End Function

    ''' <summary>
    ''' Returns the template mapping rows for a form type from the GetTemplateRelation procedure.
    ''' The exports match FormBoxName against column names and take the header text from column
    ''' index 2. Errors are shown in a message box.
    ''' </summary>
    Public Function GetTemplateRelation(ByRef FormType As String) As System.Data.DataTable

        Try
            Dim SqlParam(1) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            Return DBUtils.ExecuteDataset(DBConnString, System.Data.CommandType.StoredProcedure, "GetTemplateRelation", SqlParam).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the tax data of one form, names the table after the form type and appends it to
    ''' TableList, which the caller must already have created. The table is added to the list rather
    ''' than returned.
    ''' </summary>
    Public Function GetTaxDataByRecipient(ByRef FormType As String, ByRef FormId As String) As System.Data.DataTable

        Try
            Dim SqlParam(1) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            SqlParam(1) = New Data.SqlClient.SqlParameter("@FormId", FormId)
            Dim tbl As System.Data.DataTable = DBUtils.ExecuteDataset(DBConnString, System.Data.CommandType.StoredProcedure, "GetTaxDataByRecipient", SqlParam).Tables(0)
            tbl.TableName = FormType
            TableList.Add(tbl)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads all forms that match the filter and the e-file flag, names the table after the form
    ''' type and appends it to TableList for a later Update.
    ''' </summary>
    Public Function GetTaxDataByFilter(ByRef FormType As String, ByRef FilterId As String, ByRef IsEfile As Integer) As System.Data.DataTable

        Try
            Dim SqlParam(2) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            SqlParam(1) = New Data.SqlClient.SqlParameter("@FilterId", FilterId)
            SqlParam(2) = New Data.SqlClient.SqlParameter("@IsEfile", IsEfile)
            Dim tbl As System.Data.DataTable = DBUtils.ExecuteDataset(DBConnString, System.Data.CommandType.StoredProcedure, "GetTaxDataByFilter", SqlParam).Tables(0)
            tbl.TableName = FormType
            TableList.Add(tbl)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct rows of the GetEmployeeByFormType procedure, with the encrypted tax ID
    ''' in TaxIdAndEntityName replaced by its decrypted value.
    ''' </summary>
    Public Function GetEmployeeByFormType(ByRef FormType As String, ByRef IsEfile As Integer, ByRef FilterId As String, ByRef Sort As String) As System.Data.DataTable
        Try
            Dim tbl As System.Data.DataTable
            Dim SqlParam(3) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            SqlParam(1) = New Data.SqlClient.SqlParameter("@FilterId", FilterId)
            SqlParam(2) = New Data.SqlClient.SqlParameter("@IsEfile", IsEfile)
            SqlParam(3) = New Data.SqlClient.SqlParameter("@Sort", Sort)
            tbl = DBUtils.ExecuteDataset(DBConnString, System.Data.CommandType.StoredProcedure, "GetEmployeeByFormType", SqlParam).Tables(0)
            ' ToTable(True) keeps only one copy of rows that are equal in every column.
            tbl = tbl.DefaultView.ToTable(True)
            For i = 0 To tbl.Rows.Count - 1

                ' The column holds an encrypted tax ID and the entity name joined by a hyphen. An
                ' empty or single-space ID leaves only the text after the first hyphen, up to any
                ' next hyphen. Otherwise every occurrence of the encrypted part is replaced by its
                ' decrypted value. Example: " -Acme" becomes "Acme".
                Dim parts() As String = tbl.Rows(i)("TaxIdAndEntityName").ToString.Split("-")

                Dim taxId As String
                If (String.IsNullOrEmpty(parts(0).ToString) Or parts(0).ToString = " ") Then
                    taxId = String.Empty
                    tbl.Rows(i)("TaxIdAndEntityName") = parts(1)

                Else
                    taxId = DataEncryption.Decrypt(parts(0))
                    tbl.Rows(i)("TaxIdAndEntityName") = tbl.Rows(i)("TaxIdAndEntityName").ToString.Replace(parts(0), taxId)
                End If
            Next
            Return tbl

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the 1094-C data for the filter through GetTaxData1094CByFilter and appends it to
    ''' TableListFor94C, which makes the next Update use ExportFor9495C.
    ''' </summary>
    Public Function GetTaxDataByFilterFor94C(ByRef FormType As String, ByRef FilterId As String) As System.Data.DataTable

        Try
            Dim SqlParam(1) As Data.SqlClient.SqlParameter
            SqlParam(0) = New Data.SqlClient.SqlParameter("@FormType", FormType)
            SqlParam(1) = New Data.SqlClient.SqlParameter("@FilterId", FilterId)
            Dim tbl As System.Data.DataTable = DBUtils.ExecuteDataset(DBConnString, System.Data.CommandType.StoredProcedure, "GetTaxData1094CByFilter", SqlParam).Tables(0)
            tbl.TableName = FormType
            TableListFor94C.Add(tbl)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

End Class
