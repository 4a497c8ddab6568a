Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports System.IO
Imports LanraNix.Utilities

Partial Public Class EfileFormsVm
    Inherits Base

    ''' <summary>
    ''' These are Shared, so every instance reads and writes the same two lists.
    ''' </summary>
    Private Shared _Result1095C As List(Of Object)
    Private Shared _Result1094C As List(Of Object)
    Private _RecipientsEfiled As DataTable
    Private _TableList As List(Of DataTable)
    Private _TableListFor94C As List(Of DataTable)
    Private _CdSoftware As String
    Private _SelectedItem As String
    Private _Oldpayer As String
    Private _SelectedValue As String
    Property RecipientsEfiled As DataTable
        Get
            Return _RecipientsEfiled
        End Get
        Set(value As DataTable)
            _RecipientsEfiled = value
        End Set
    End Property
    ''' <summary>
    ''' Each lookup method below appends its result table here, named by role or by form type, and
    ''' Update hands this same list to the worker thread. It must be assigned before the first
    ''' lookup runs, because each lookup calls Add on it directly.
    ''' </summary>
    Property TableList As List(Of DataTable)
        Get
            Return _TableList
        End Get
        Set(value As List(Of DataTable))
            _TableList = value
        End Set
    End Property
    ''' <summary>
    ''' Get1094CByFiler appends here. Update passes this list to ExportFor9495C as its first list
    ''' argument, ahead of TableList.
    ''' </summary>
    Property TableListFor94C As List(Of DataTable)
        Get
            Return _TableListFor94C
        End Get
        Set(value As List(Of DataTable))
            _TableListFor94C = value
        End Set
    End Property

    Shared Property Result1095C As List(Of Object)
        Get
            Return _Result1095C
        End Get
        Set(value As List(Of Object))
            _Result1095C = value
        End Set
    End Property

    Shared Property Result1094C As List(Of Object)
        Get
            Return _Result1094C
        End Get
        Set(value As List(Of Object))
            _Result1094C = value
        End Set
    End Property

    Private _Is1095C As Boolean = False
    ''' <summary>
    ''' Update reads this once, when it creates the worker thread. False runs Export with TableList
    ''' only. True runs ExportFor9495C with both TableListFor94C and TableList.
    ''' </summary>
    Property Is1095C As Boolean
        Get
            Return _Is1095C
        End Get
        Set(value As Boolean)
            _Is1095C = value
        End Set
    End Property

    Property CdSoftware As String
        Get
            Return _CdSoftware
        End Get
        Set(value As String)
            _CdSoftware = value
        End Set
    End Property


    ''' <summary>
    ''' Update passes this to the worker as the form type. It has to equal one of the names the
    ''' dispatch chains below test, such as "W-2" or "1095-C". Any other value builds no
    ''' spreadsheet, and the run stops with "Cannot collect tax data".
    ''' </summary>
    Property SelectedItem As String
        Get
            Return _SelectedItem
        End Get
        Set(value As String)
            _SelectedItem = value
        End Set
    End Property

    Property Oldpayer As String
        Get
            Return _Oldpayer
        End Get
        Set(value As String)
            _Oldpayer = value
        End Set
    End Property

    Private _EfileStatus As String
    Property EfileStatus As String
        Get
            Return _EfileStatus
        End Get
        Set(value As String)
            _EfileStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Update passes this to the worker as the filter id. When it is empty, MoveDataToEfiledList
    ''' and Reset take each row's own CompFedId as the filer for the status update.
    ''' </summary>
    Property SelectedValue As String
        Get
            Return _SelectedValue
        End Get
        Set(value As String)
            _SelectedValue = value
        End Set
    End Property

    Private _DataFileName As String
    ''' <summary>
    ''' GenerateTaxDataExcel stores the spreadsheet path here and also returns it. Export reads the
    ''' returned path, uploads that file and then deletes it.
    ''' </summary>
    Property DataFileName As String
        Get
            Return _DataFileName
        End Get
        Set(value As String)
            _DataFileName = value
        End Set
    End Property

    Private _SessionExpired As Boolean
    ''' <summary>
    ''' Both export paths clear this at their start. They set it to True when no spreadsheet could
    ''' be built, and when an upload fails with text that lacks "Bad Request". It is left for the
    ''' caller to read after the worker finishes.
    ''' </summary>
    Property SessionExpired As Boolean
        Get
            Return _SessionExpired
        End Get
        Set(value As Boolean)
            _SessionExpired = value
        End Set
    End Property

    Private _BaseUrl As String
    ''' <summary>
    ''' This is passed as the API site to the WebApiCall upload, import start, import status and
    ''' delete calls.
    ''' </summary>
    Property BaseUrl As String
        Get
            Return _BaseUrl
        End Get
        Set(value As String)
            _BaseUrl = value
        End Set
    End Property

    Private _PartnerSite As String
    ''' <summary>
    ''' This is passed as the client site to the same WebApiCall calls. After a completed import it
    ''' is also passed to ImportPreviewPage.
    ''' </summary>
    Property PartnerSite As String
        Get
            Return _PartnerSite
        End Get
        Set(value As String)
            _PartnerSite = value
        End Set
    End Property

    Private _ProductKey As String
    ''' <summary>
    ''' Both export paths pass this to GenerateTaxDataExcel, where it becomes part of the
    ''' spreadsheet file name.
    ''' </summary>
    Property ProductKey As String
        Get
            Return _ProductKey
        End Get
        Set(value As String)
            _ProductKey = value
        End Set
    End Property


    Private _UploadMessage As String
    ''' <summary>
    ''' StartUploadDataProcess clears this message and the next two at its start. It then fills them
    ''' with the raw replies of the upload call, the import start call and the import status call,
    ''' in that order.
    ''' </summary>
    Property UploadMessage As String
        Get
            Return _UploadMessage
        End Get
        Set(value As String)
            _UploadMessage = value
        End Set
    End Property
    Private _StartImportMessage As String
    Property StartImportMessage As String
        Get
            Return _StartImportMessage
        End Get
        Set(value As String)
            _StartImportMessage = value
        End Set
    End Property
    Private _ImportStatusMessage As String
    Property ImportStatusMessage As String
        Get
            Return _ImportStatusMessage
        End Get
        Set(value As String)
            _ImportStatusMessage = value
        End Set
    End Property
    Private _EfileResult As String
    ''' <summary>
    ''' Holds the current step of an export as text. Export and ExportFor9495C compare it to
    ''' "Completed", "Starting Import", "Loading data" and to text containing "Saving". Any other
    ''' value, and every failure, ends with it set to "Error".
    ''' </summary>
    Property EfileResult As String
        Get
            Return _EfileResult
        End Get
        Set(value As String)
            _EfileResult = value
        End Set
    End Property

    ''' <summary>
    ''' Every entry here has a matching branch in GetFilerByFormType, GetTaxDataByFiler,
    ''' GetTaxDataByRecipient and GenerateTaxDataExcel, so each listed form can be looked up and
    ''' turned into a spreadsheet.
    ''' </summary>
    Private _LSLForms() As String = {"1099-MISC", "1099-NEC", "W-2", "1099-B", "1099-C", "1099-DIV", "1099-G", "1099-INT", "1099-R", "1099-S", "1098", "1098-E", "1098-T", "5498"} 'forms currently supported by LSL API
    Property LSLForms As String()
        Get
            Return _LSLForms
        End Get
        Set(value As String())
            _LSLForms = value
        End Set
    End Property
    ''' <summary>
    ''' This is a subset of LSLForms. 1099-G, 1098-E and 5498 are not in it.
    ''' </summary>
    Private _TRForms() As String = {"1099-MISC", "1099-NEC", "W-2", "1099-B", "1099-C", "1099-DIV", "1099-INT", "1099-R", "1099-S", "1098", "1098-T"} 'forms currently supported by Tax-Rack API
    Property TRForms As String()
        Get
            Return _TRForms
        End Get
        Set(value As String())
            _TRForms = value
        End Set
    End Property

    ''' <summary>
    ''' Both ACA forms have a branch in every dispatch chain below. The separate 1094-C data goes
    ''' through Get1094CByFiler and Generate1094CExcel instead.
    ''' </summary>
    Private _ACAForms() As String = {"1095-B", "1095-C"}
    Property ACAForms As String()
        Get
            Return _ACAForms
        End Get
        Set(value As String())
            _ACAForms = value
        End Set
    End Property

    Private _CurrMdiHostVm As MdiHostVm
    Property CurrMdiHostVm As MdiHostVm
        Get
            Return _CurrMdiHostVm
        End Get
        Set(value As MdiHostVm)
            _CurrMdiHostVm = value
        End Set
    End Property


#Region "Events and Fucntions"

#Region "Data Export"
    ''' <summary>
    ''' Update calls this with 0, 20, 40, 60, 80 and finally 100 while the export runs. It passes
    ''' the same ValueEventArgs instance each time, so only its Value differs between calls.
    ''' </summary>
    Protected Sub OnValueChanged(ByVal e As ValueEventArgs)
    End Sub

    Protected Sub OnUploadFileCompleted(
    ByVal sender As Object,
    ByVal e As AsyncCompletedEventArgs)

    End Sub
    ''' <summary>
    ''' ParameterizedThreadStart passes a single object, so the four inputs for the worker travel
    ''' together in this class.
    ''' </summary>
    Class Params
        Property TableListFor94C As List(Of DataTable)
        Property TableList As List(Of DataTable)
        Property SelectedItem As String
        Property SelectedValue As String
    End Class
    ''' <summary>
    ''' Value carries a progress figure from 0 to 100, in steps of 20 and then 100.
    ''' </summary>
    Class ValueEventArgs
        Inherits EventArgs
        Public Value As Integer
    End Class
    'Exporting
    Public Function Update() As String
        ' The worker runs Export or ExportFor9495C depending on Is1095C, and this thread only
        ' reports progress. The Params object passes the list references themselves, so the worker
        ' fills and reads the same TableList and TableListFor94C this instance holds.
        Dim t As New Threading.Thread(If(Is1095C = False, New Threading.ParameterizedThreadStart(AddressOf Export), New Threading.ParameterizedThreadStart(AddressOf ExportFor9495C)))
        ' A single args object is reused for every progress report. Because of that, its Value
        ' after the loop shows which way the loop ended.
        Dim p_EventArgs As ValueEventArgs = New ValueEventArgs 'CreateObject of ValueEventArgs Class
        Dim p_Params As New Params
        p_Params.TableListFor94C = TableListFor94C
        p_Params.TableList = TableList
        p_Params.SelectedItem = SelectedItem
        p_Params.SelectedValue = SelectedValue
        ' Start hands p_Params to the worker as its single object argument. From here on, the
        ' worker and the polling loop below run at the same time.
        t.Start(p_Params)
        Dim i As Integer = 0
        ' The loop polls once a second and reports 0, 20, 40, 60 and 80, which takes about five
        ' seconds at most. If the worker has stopped when it is checked, 100 is reported and the
        ' loop exits early.
        Do While i <= 80
            Threading.Thread.Sleep(1000)
            ' The state is checked only after each one-second sleep. An export that ends within
            ' the first second therefore still reports 100 only after that sleep, without any 0
            ' report first.
            If t.ThreadState = Threading.ThreadState.Stopped Then
                p_EventArgs.Value = 100
                OnValueChanged(p_EventArgs)
                Exit Do
            End If
            p_EventArgs.Value = i
            OnValueChanged(p_EventArgs)
            ' Example: i takes the values 0, 20, 40, 60 and 80. After that it becomes 100, which
            ' fails the i <= 80 test and ends the loop after five reports.
            i += 20
        Loop
        ' Value is still 80 only when all five ticks ran without seeing the worker stop. In that
        ' case this blocks until the export finishes and then reports 100. If the worker stopped
        ' earlier, Value is already 100 and the join is skipped.
        If p_EventArgs.Value = 80 Then
            t.Join()
            p_EventArgs.Value = 100
            OnValueChanged(p_EventArgs)
        End If
        ' The empty string is the only return value. Progress goes out through OnValueChanged, and
        ' the outcome is found in EfileResult, SessionExpired and the database flags.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Worker entry for the ACA path. It unpacks Params in the order the four-argument
    ''' ExportFor9495C expects, putting TableListFor94C first and TableList second.
    ''' </summary>
    Public Function ExportFor9495C(ByVal param As Params) As String
        ExportFor9495C(param.TableListFor94C, param.TableList, param.SelectedItem, param.SelectedValue)
        Return String.Empty
    End Function
    ''' <summary>
    ''' Worker entry for all other forms. TableList, SelectedItem and SelectedValue become the
    ''' tables, formType and filterId of the three-argument Export.
    ''' </summary>
    Public Function Export(ByVal param As Params) As String
        Export(param.TableList, param.SelectedItem, param.SelectedValue)
        Return String.Empty
    End Function

    'Export
    Public Function GetPayersToExport(ByRef isExport As Integer) As DataTable
        ' ds starts as an empty DataSet. If the query throws, the message box is shown, and
        ' Tables(0) below then throws to the caller because no table exists.
        Dim ds As DataSet = New DataSet()
        Try
            ds = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetPayersToExport(isExport), Nothing)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Payers To Export")
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' filerId and isExport go into the QueryBuilder query. The rows are not returned but added to
    ''' TableList under the name "RecipientsPayers", and the method always returns Nothing.
    ''' </summary>
    Public Function GetRecipientsOfPayersToExport(ByRef filerId As String, ByRef isExport As Integer) As DataTable
        Try
            Dim dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientsOfPayersToExport(filerId, isExport), Nothing).Tables(0)
            dt.TableName = "RecipientsPayers"
            ' These lookups add their table to TableList, which must already exist, and return
            ' Nothing. The table name tells later steps which role the rows have.
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Payers List")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same pattern for one payer, whose table is stored as "Payer". On an error the message box is
    ''' shown and nothing is added to TableList.
    ''' </summary>
    Public Function GetSinglePayerToExport(ByRef filerId As String, ByRef isExport As Integer) As DataTable
        Try
            Dim dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetSinglePayerToExport(filerId, isExport), Nothing).Tables(0)
            dt.TableName = "Payer"
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Payer List")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Each form type uses its own EfileTax class to build the filer query, filtered by isEfiled.
    ''' "W-2G" has a branch that runs nothing. Like any type not listed, it leaves ds empty, so
    ''' Tables(0) throws after the chain.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef formType As String, ByRef isEfiled As Integer) As DataTable
        Dim ds As DataSet = New DataSet()

        Try
            If formType = "1099-MISC" Then
                Dim objTax1099Misc = New EfileTax1099Misc
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Misc.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-NEC" Then
                Dim objTax1099Nec = New EfileTax1099Nec
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Nec.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "W-2" Then
                Dim objTaxW2 = New EfileTaxW2
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTaxW2.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-R" Then
                Dim objTax1099R = New EfileTax1099R
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099R.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-S" Then
                Dim objTax1099S = New EfileTax1099S
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099S.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-B" Then
                Dim objTax1099B = New EfileTax1099B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099B.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-C" Then
                Dim objTax1099C = New EfileTax1099C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099C.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-DIV" Then
                Dim objTax1099Div = New EfileTax1099Div
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Div.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-INT" Then
                Dim objTax1099Int = New EfileTax1099Int
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Int.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1098" Then
                Dim objTax1098 = New EfileTax1098
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1098-E" Then
                Dim objTax1098E = New EfileTax1098E
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098E.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1098-T" Then
                Dim objTax1098T = New EfileTax1098T
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098T.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1099-G" Then
                Dim objTax1099G = New EfileTax1099G
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099G.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "5498" Then
                Dim objTax5498 = New EfileTax5498
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax5498.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "W-2G" Then
            ElseIf formType = "1095-B" Then
                Dim objTax1095B = New EfileTax1095B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095B.GetFilerByFormType(isEfiled), Nothing)
            ElseIf formType = "1095-C" Then
                Dim objTax1095C = New EfileTax1095C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095C.GetFilerByFormType(isEfiled), Nothing)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Get Filer By Form Type")
        End Try

        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Sets the export flag of the business entity formId to isExport. ResetExport passes 0 here.
    ''' The Nothing return carries no data.
    ''' </summary>
    Public Function UpdateBusinessEntityExport(ByRef formId As String, ByRef isExport As Integer) As DataTable
        Try
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBusinessEntityExport(formId, isExport), Nothing)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal)

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Deletes the temporary export rows for formId. ResetExport calls this right after clearing
    ''' the export flag for the same id.
    ''' </summary>
    Public Function RemoveTempExportData(ByRef formId As String) As DataTable
        Try
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.DeleteTempExportData(formId), Nothing)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the status update for one form row. formId is bound as a number through Val, so "42"
    ''' and "42abc" both bind 42, and text with no leading digits binds 0. formType is trimmed and
    ''' upper-cased, so " w-2" binds "W-2".
    ''' </summary>
    Public Function UpdateFormToEfile(ByRef formType As String, ByRef formId As String, ByRef isEfile As Integer, ByRef filerId As String) As DataTable
        Try
            ' "Payers_Recipients" tables never change form status, whatever the caller passes.
            If Not formType = "Payers_Recipients" Then
                DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateFormToEfile(formType, formId, isEfile, filerId),
                    {New SQLiteParameter("@FormType", formType.Trim().ToUpperInvariant()), New SQLiteParameter("@FormId", CLng(Val(formId)))})
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' This is the reverse of MoveDataToEfiledList and sets the e-file flag to 0. "IdTax" columns
    ''' are always used. "Id" columns use filerId, or the row's CompFedId when filerId is empty.
    ''' Errors are ignored.
    ''' </summary>
    Public Function Reset(ByRef tables As List(Of DataTable), ByRef formType As String, ByRef filerId As String) As String
        Try
            ' The walk goes column by column: for each matching column, all rows are updated
            ' before the next column is checked. A table with both an IdTax and an Id column gets
            ' two updates for each row.
            For Each item As DataTable In tables
                For i As Integer = 0 To item.Columns.Count() - 1
                    If item.Columns(i).ColumnName = "IdTax" Then
                        ' Rows are typed as Object, so Item(i) and Item("CompFedId") are resolved
                        ' at run time. On the CompFedId path, a table without that column throws,
                        ' and the outer Try then ends the whole reset.
                        For Each objrow1 As Object In item.Rows
                            UpdateFormToEfile(formType, objrow1.Item(i).ToString(), 0, filerId)
                        Next
                    ElseIf item.Columns(i).ColumnName = "Id" Then
                        For Each objrow1 As Object In item.Rows
                            If (Not String.IsNullOrEmpty(filerId)) Then
                                UpdateFormToEfile(formType, objrow1.Item(i).ToString(), 0, filerId)
                            Else
                                UpdateFormToEfile(formType, objrow1.Item(i).ToString(), 0, objrow1.Item("CompFedId").ToString())
                            End If
                        Next
                    End If
                Next
            Next

            ' FlushMemory runs only when every table has been walked without an exception.
            MyMsg.FlushMemory()
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' For each "Id" value, the export flag is cleared and the temporary export data for that id is
    ''' deleted, in that order.
    ''' </summary>
    Public Function ResetExport(ByRef tables As List(Of DataTable)) As String
        Try
        ' Only columns named exactly "Id" count, and each value is passed as text to both calls.
        ' Both calls catch and show their own errors, so the loop moves on to the next row after
        ' one of them fails.
        For Each item As DataTable In tables
            For i As Integer = 0 To item.Columns.Count() - 1
                    If item.Columns(i).ColumnName = "Id" Then
                        For Each objrow1 As Object In item.Rows
                            UpdateBusinessEntityExport(objrow1.Item(i).ToString(), 0)
                            RemoveTempExportData(objrow1.Item(i).ToString())
                        Next
                    End If
                Next
            Next

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal)
        End Try

        Return String.Empty
    End Function


    Protected Function RemoveParentheses(ByRef name As String) As String
        ' The opening parenthesis is dropped and ") " becomes a hyphen. For example, "(555) 123"
        ' becomes "555-123".
        Return name.Replace("(", "").Replace(") ", "-")
    End Function


    Protected Function NameStrip(ByRef name As String) As String
        ' Only ASCII letters, digits, whitespace and hyphens are kept, in their original order.
        ' For example, "O'Neil & Co." becomes "ONeil  Co". An empty name gives an empty result.
        Dim NameRegex = New Regex("[0-9A-Za-z\s\-]")
        Dim matchResults As MatchCollection = NameRegex.Matches(name)
        Dim properName As String = New String("")
        For Each match As Object In matchResults
            properName = properName & match.ToString
        Next
        Return properName
    End Function

    Protected Function MoveDbaFromCompanyName(ByRef companyName As String) As String
        ' result stays empty when one of the prefixes is found but the name has no characters
        ' after it.
        Dim result As String = New String("")
        ' The prefix check ignores case and looks only at the first four characters for "DBA/",
        ' "DBA " or "/DBA".
        If UCase(Left(companyName, 4)) = "DBA/" Or UCase(Left(companyName, 4)) = "DBA " Or UCase(Left(companyName, 4)) = "/DBA" Then
            If (Len(companyName) >= 5) Then
                ' The first four characters are dropped before stripping. For example, "dba Joe's
                ' Cafe" becomes "Joes Cafe". A name of exactly four characters with such a prefix
                ' returns an empty string.
                Dim companyNameWithoutDbaPrefix As String = Mid(companyName, 5, Len(companyName) - 4)
                ' The stripped text is not trimmed. For example, "/dba Foo" loses its first four
                ' characters and becomes " Foo", keeping the leading space.
                result = NameStrip(companyNameWithoutDbaPrefix)
            End If
        Else
            ' Names without one of the three prefixes are only stripped. For example, "Smith/DBA
            ' Cafe" becomes "SmithDBA Cafe", because the prefix check looks only at the start of
            ' the name.
            result = NameStrip(companyName)
        End If
        Return result
    End Function

    '=========================================== Efile Start here ===========================================
    Public Function Export(ByRef tables As List(Of DataTable), ByRef formType As String, ByRef filterId As String) As String
        Try
            ' SessionExpired is cleared first, so a flag left by an earlier run does not carry
            ' into this one.
            SessionExpired = False
            ' All spreadsheets in the e-file folder are removed first, so only the one generated
            ' in this run is there when the upload starts.
            Dim xlsx As String() = Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx")
            For Each file As String In xlsx
                IO.File.Delete(file)
            Next

            'Check status log
            If Not File.Exists(BaseVm.EfileFolderPath & "efile.log") Then
                ' Close releases the handle File.Create returns, so the later AppendText calls can
                ' open the log.
                File.Create(BaseVm.EfileFolderPath & "efile.log").Close()
            End If

            'Generate data file
            Wait(1000)
            DataFileName = String.Empty
            ' Each step writes its text to EfileResult before it starts, so the property shows the
            ' step the export has reached.
            EfileResult = "Preparing tax data ..."
            DataFileName = GenerateTaxDataExcel(formType, ProductKey)
            ' An empty file name is treated as an expired session. SessionExpired is set so the
            ' caller can ask for a new login.
            If String.IsNullOrEmpty(DataFileName) Then
                MsgBox("Cannot collect tax data.  Please log in and try again.", MsgBoxStyle.Exclamation, "E-file My Forms")
                SessionExpired = True
                EfileResult = "Error"
                Return String.Empty
            End If

            'Upload data 
            Try
                EfileResult = "Uploading tax data ..."
                ' If this throws, EfileResult stays at "Uploading tax data ...". That text matches
                ' no success or in-progress value, so the run goes to the error branch.
                EfileResult = StartUploadDataProcess(BaseUrl, PartnerSite, DataFileName, formType)
            Catch ex As Exception
            End Try
            ' The spreadsheet and its copy in the e-file folder hold the decrypted tax IDs. The
            ' upload was their last use, so they are deleted here.
            File.Delete(DataFileName)
            For Each file As String In Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx")
                IO.File.Delete(file)
            Next


            ' Two seconds pass before the result is examined. The status text was already fetched
            ' inside StartUploadDataProcess and does not change during this pause.
            Wait(2000)
            ' Only "Completed" marks the rows as e-filed and opens the import preview. "Starting
            ' Import", "Loading data" and any text containing "Saving" get one more status check
            ' after three seconds. Everything else is a failure.
            If EfileResult = "Completed" Then
                ' The rows of the passed tables get e-file flag 1. When the run starts from
                ' Update, filterId is the instance's SelectedValue.
                MoveDataToEfiledList(tables, formType, filterId)
                SessionExpired = False
                Wait(3000)
                ' ImportPreviewPage builds the preview target from the partner site and the two
                ' current tokens, and OpenSite opens it. This happens only after a "Completed"
                ' result.
                Dim go = WebApiCall.ImportPreviewPage(PartnerSite, WebApiCall.UserToken, WebApiCall.SessionToken)
                WebApiCall.OpenSite(go)
            ElseIf EfileResult = "Starting Import" OrElse EfileResult = "Loading data" OrElse EfileResult.Contains("Saving") Then
                Wait(3000)
                ' One more status check replaces EfileResult. Only "Completed" counts here. A
                ' second in-progress reply is treated as an error, and no further check follows.
                EfileResult = WebApiCall.ImportFileStatus(BaseUrl, PartnerSite, formType)
                If EfileResult = "Completed" Then
                    MoveDataToEfiledList(tables, formType, filterId)
                    SessionExpired = False

                    Dim go = WebApiCall.ImportPreviewPage(PartnerSite, WebApiCall.UserToken, WebApiCall.SessionToken)
                    WebApiCall.OpenSite(go)
                Else
                    EfileResult = "Error"
                    ' On failure the e-file flag of every listed row goes back to 0, so the same
                    ' forms can be sent again.
                    Reset(tables, formType, filterId)
                    ' The box shows the text "Error", because EfileResult was set to that value
                    ' just before Reset.
                    MsgBox(EfileResult, MsgBoxStyle.Critical, "E-File")
                End If
            Else
                ' The reply is saved in uploadError before EfileResult is overwritten. The box and
                ' the log therefore show the actual reply, such as a "Data Upload: " or "Error: "
                ' text from StartUploadDataProcess.
                Dim uploadError As String = EfileResult
                EfileResult = "Error"
                Reset(tables, formType, filterId)
                MsgBox(uploadError, MsgBoxStyle.Critical, "E-File")

                ' Replies containing "Bad Request" are shown but not logged, and they leave
                ' SessionExpired False. Every other failure is logged here and sets SessionExpired
                ' to True.
                If Not uploadError.Contains("Bad Request") Then
                    ' AppendText opens the log that was created at the start of this method and
                    ' adds one block per failure, ending with a blank line.
                    Using w As StreamWriter = File.AppendText(BaseVm.EfileFolderPath & "efile.log")
                        w.WriteLine("==========  DATA UPLOAD  ============")
                        w.WriteLine("Date: " & Now())
                        w.WriteLine("Email: " & WebApiCall.AutoEmail)
                        w.WriteLine("Site: " & WebApiCall.AutoClientUrl)
                        w.WriteLine("Form: " & formType)
                        w.WriteLine("Error: " & uploadError)
                        w.WriteLine("=============  END  =================")
                        w.WriteLine("")
                    End Using

                    SessionExpired = True
                End If
            End If

            ' A TimeoutException from any step skips FlushMemory, the log and the message box. Its
            ' Catch is empty and comes before the general one, so it takes that exception first.
            MyMsg.FlushMemory()
        Catch te As TimeoutException
        Catch ex As Exception
            ' Any other exception is appended to efile.log with its type, stack trace and inner
            ' exception, and the user sees only a generic message.
            Using w As StreamWriter = File.AppendText(BaseVm.EfileFolderPath & "efile.log")
                w.WriteLine("==========  Unknown E-filing Error  ============")
                w.WriteLine("Date: " & Now())
                w.WriteLine(ex.Message)
                w.WriteLine(ex.StackTrace)
                w.WriteLine(ex.GetType)
                ' WriteLine on the inner exception writes its ToString text, which includes its
                ' own message and stack trace.
                If ex.InnerException IsNot Nothing Then
                    w.WriteLine(ex.InnerException)
                End If
                w.WriteLine("=============  END  =================")
                w.WriteLine("")
            End Using

            MsgBox("Unknown Efiling Error.", MsgBoxStyle.ApplicationModal, "E-file Error")
        End Try

        ' Export always returns an empty string. Results are reported through EfileResult,
        ' SessionExpired and the database flags.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Update calls this with TableListFor94C as tables and TableList as tables1. The flagging and
    ''' resetting below work on tables1.
    ''' </summary>
    Public Function ExportFor9495C(ByRef tables As List(Of DataTable), ByRef tables1 As List(Of DataTable), ByRef formType As String, ByRef filterId As String) As String
        Try
            SessionExpired = False
            ' The same cleanup as Export, with the search limited to the top folder.
            Dim xlsx As String() = Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx", SearchOption.TopDirectoryOnly)
            For Each file As String In xlsx
                IO.File.Delete(file)
            Next

            ' This clears the spreadsheet left in the user temp folder under the name from the
            ' previous run.
            Dim tempSpreadsheets As String() = Directory.GetFiles(BaseVm.UserTempPath, BaseVm.EfileSpreadsheet, SearchOption.TopDirectoryOnly)
            For Each file As String In tempSpreadsheets
                IO.File.Delete(file)
            Next

            'Check status log
            If Not File.Exists(BaseVm.EfileFolderPath & "efile.log") Then
                ' The log file is created up front, so the failure paths below can append to it.
                File.Create(BaseVm.EfileFolderPath & "efile.log").Close()
            End If

            'Generate data file
            DataFileName = String.Empty
            EfileResult = "Preparing tax data ..."
            ' The 1094-C spreadsheet is built only after the 1095-C one succeeds. If either comes
            ' back empty, the run stops before anything is uploaded.
            DataFileName = GenerateTaxDataExcel(formType, ProductKey)
            Dim DataFileName1094 As String = String.Empty
            If Not String.IsNullOrEmpty(DataFileName) Then
                ' This runs right after GenerateTaxDataExcel, so BaseVm.EfileSpreadsheet still
                ' holds the name that call set from the product key.
                DataFileName1094 = Generate1094CExcel()
            End If
            If String.IsNullOrEmpty(DataFileName) OrElse String.IsNullOrEmpty(DataFileName1094) Then
                MsgBox("Cannot collect tax data.  Please log in and try again.", MsgBoxStyle.Exclamation, "E-file My Forms")
                SessionExpired = True
                EfileResult = "Error"
                Return String.Empty
            End If

            'Upload data 
            Try
                EfileResult = "Uploading tax data ..."
                ' Only the 1094-C spreadsheet path is passed to the upload.
                EfileResult = StartUploadDataProcess(BaseUrl, PartnerSite, DataFileName1094, formType)
            Catch ex As Exception
            End Try
            ' Only the uploaded 1094-C file is deleted by name. The folder sweep then removes any
            ' spreadsheet left in the e-file folder.
            File.Delete(DataFileName1094)
            For Each file As String In Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx")
                IO.File.Delete(file)
            Next

            ' This path waits longer than Export before checking the result, three seconds here
            ' and five before the preview.
            Wait(3000)
            ' The same decision as in Export, but the rows flagged as e-filed or reset are those
            ' in tables1.
            If EfileResult = "Completed" Then
                MoveDataToEfiledList(tables1, formType, filterId)
                SessionExpired = False
                Wait(5000)
                Dim go = WebApiCall.ImportPreviewPage(PartnerSite, WebApiCall.UserToken, WebApiCall.SessionToken)
                WebApiCall.OpenSite(go)

            ElseIf EfileResult = "Starting Import" OrElse EfileResult = "Loading data" OrElse EfileResult.Contains("Saving") Then
                ' This path waits five seconds before its one extra status check, where Export
                ' waits three.
                Wait(5000)
                EfileResult = WebApiCall.ImportFileStatus(BaseUrl, PartnerSite, formType)
                If EfileResult = "Completed" Then
                    MoveDataToEfiledList(tables1, formType, filterId)
                    SessionExpired = False

                    Dim go = WebApiCall.ImportPreviewPage(PartnerSite, WebApiCall.UserToken, WebApiCall.SessionToken)
                    WebApiCall.OpenSite(go)
                Else
                    EfileResult = "Error"
                    Reset(tables1, formType, filterId)
                    MsgBox(EfileResult, MsgBoxStyle.Critical, "E-File")
                End If
            Else
                ' As in Export, the reply is saved before EfileResult becomes "Error". Replies
                ' containing "Bad Request" skip the log and leave SessionExpired False.
                Dim uploadError As String = EfileResult
                EfileResult = "Error"
                Reset(tables1, formType, filterId)
                MsgBox(uploadError, MsgBoxStyle.Critical, "E-File")

                If Not uploadError.Contains("Bad Request") Then
                    Using w As StreamWriter = File.AppendText(BaseVm.EfileFolderPath & "efile.log")
                        w.WriteLine("==========  DATA UPLOAD  ============")
                        w.WriteLine("Date: " & Now())
                        w.WriteLine("Email: " & WebApiCall.AutoEmail)
                        w.WriteLine("Site: " & WebApiCall.AutoClientUrl)
                        w.WriteLine("Form: " & formType)
                        w.WriteLine("Error: " & uploadError)
                        w.WriteLine("=============  END  =================")
                    End Using

                    SessionExpired = True
                End If
            End If
            MyMsg.FlushMemory()
        Catch ex As Exception
            ' Unlike Export, this method has no separate Catch for TimeoutException, so a timeout
            ' is logged and reported like any other exception.
            Using w As StreamWriter = File.AppendText(BaseVm.EfileFolderPath & "efile.log")
                w.WriteLine("==========  Unknown E-filing Error  ============")
                w.WriteLine("Date: " & Now())
                w.WriteLine(ex.Message)
                w.WriteLine(ex.StackTrace)
                w.WriteLine(ex.GetType)
                If ex.InnerException IsNot Nothing Then
                    w.WriteLine(ex.InnerException)
                End If
                w.WriteLine("=============  END  =================")
            End Using

            MsgBox("Unknown E-file Error.", MsgBoxStyle.ApplicationModal, "E-file Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads the whole spreadsheet into memory and returns it as one Base64 string.
    ''' </summary>
    Private Function ConvertFileToBase64(ByVal fileName As String) As String
        If Not File.Exists(fileName) Then
            ' A missing file throws instead of returning an empty string.
            Throw New FileNotFoundException("Excel file for upload '{0}' was not found", fileName)
        Else
            ' If the file disappears between the Exists check and this line, FileMode.Open throws,
            ' and that exception goes to the caller.
            Dim fStream As New FileStream(fileName, FileMode.Open)

            Dim binReader As New BinaryReader(fStream)
            ' The whole file is read at once, and Convert.ToInt32 throws for files of 2 GB or
            ' more. Base64 output is four thirds of the input size, so 300 KB becomes 400 KB.
            Dim fileContents As Byte() = binReader.ReadBytes(Convert.ToInt32(fStream.Length))
            ' Assigning to the function name sets the return value. Closing the reader afterwards
            ' also closes fStream under it.
            ConvertFileToBase64 = Convert.ToBase64String(fileContents)
            binReader.Close()
        End If

    End Function

    ''' <summary>
    ''' Each branch runs the per-recipient query for formId and merges the rows into that form
    ''' class's shared Dt. The same query table is then added to TableList under the form name.
    ''' </summary>
    Public Function GetTaxDataByRecipient(ByRef formType As String, ByRef formId As String) As DataTable
        Try
            Dim ds As DataSet = New DataSet()
            Dim dt As DataTable
            If formType = "1099-MISC" Then
                Dim objTax1099Misc = New EfileTax1099Misc
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Misc.Prepare1099MiscByRecipients(formId), Nothing)
                ' The Dt being merged into is reached through the type name, so it is shared. Rows
                ' from repeated calls pile up until ResetDataTable clears them.
                EfileTax1099Misc.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-NEC" Then
                Dim objTax1099Nec = New EfileTax1099Nec
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Nec.Prepare1099NecByRecipients(formId), Nothing)
                EfileTax1099Nec.Dt.Merge(ds.Tables(0))
            ElseIf formType = "W-2" Then
                Dim objTaxW2 = New EfileTaxW2
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTaxW2.PrepareW2ByRecipients(formId), Nothing)
                EfileTaxW2.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-R" Then
                Dim objTax1099R = New EfileTax1099R
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099R.Prepare1099RByRecipients(formId), Nothing)
                EfileTax1099R.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-S" Then
                Dim objTax1099S = New EfileTax1099S
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099S.Prepare1099SByRecipients(formId), Nothing)
                EfileTax1099S.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-B" Then
                Dim objTax1099B = New EfileTax1099B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099B.Prepare1099BByRecipients(formId), Nothing)
                EfileTax1099B.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-C" Then
                Dim objTax1099C = New EfileTax1099C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099C.Prepare1099CByRecipients(formId), Nothing)
                EfileTax1099C.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-DIV" Then
                Dim objTax1099Div = New EfileTax1099Div
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Div.Prepare1099DivByRecipients(formId), Nothing)
                EfileTax1099Div.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-INT" Then
                Dim objTax1099Int = New EfileTax1099Int
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Int.Prepare1099IntByRecipients(formId), Nothing)
                EfileTax1099Int.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1098" Then
                Dim objTax1098 = New EfileTax1098
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098.Prepare1098ByRecipients(formId), Nothing)
                EfileTax1098.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1098-E" Then
                Dim objTax1098E = New EfileTax1098E
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098E.Prepare1098EByRecipients(formId), Nothing)
                EfileTax1098E.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1098-T" Then
                Dim objTax1098T = New EfileTax1098T
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098T.Prepare1098TByRecipients(formId), Nothing)
                EfileTax1098T.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-G" Then
                Dim objTax1099G = New EfileTax1099G
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099G.Prepare1099GByRecipients(formId), Nothing)
                EfileTax1099G.Dt.Merge(ds.Tables(0))
            ElseIf formType = "5498" Then
                Dim objTax5498 = New EfileTax5498
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax5498.Prepare5498ByRecipients(formId), Nothing)
                EfileTax5498.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1095-B" Then
                Dim objTax1095B = New EfileTax1095B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095B.Prepare1095BByRecipients(formId), Nothing)
                EfileTax1095B.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1095-C" Then
                Dim objTax1095C = New EfileTax1095C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095C.Prepare1095CByRecipients(formId), Nothing)
                EfileTax1095C.Dt.Merge(ds.Tables(0))
            End If

            ' For a form type not listed above, ds has no tables, so this throws and the user sees
            ' the message box instead of a table being added.
            dt = ds.Tables(0)
            ' The table is named after the form type. The export methods later look in these
            ' tables for IdTax or Id columns when they set or clear the e-file flag.
            dt.TableName = formType
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Tax Data By Recipient")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The same dispatch as GetTaxDataByRecipient, but the query selects every form of filerId that
    ''' has e-file flag isEfile. One call can therefore add many rows.
    ''' </summary>
    Public Function GetTaxDataByFiler(ByRef formType As String, ByRef filerId As String, ByRef isEfile As Integer) As DataTable
        Try
            Dim ds As DataSet = New DataSet()
            Dim dt As DataTable
            If formType = "1099-MISC" Then
                Dim objTax1099Misc = New EfileTax1099Misc
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Misc.Prepare1099MiscByFiler(filerId, isEfile), Nothing)
                EfileTax1099Misc.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-NEC" Then
                Dim objTax1099Nec = New EfileTax1099Nec
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Nec.Prepare1099NecByFiler(filerId, isEfile), Nothing)
                EfileTax1099Nec.Dt.Merge(ds.Tables(0))
            ElseIf formType = "W-2" Then
                Dim objTaxW2 = New EfileTaxW2
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTaxW2.PrepareW2ByFiler(filerId, isEfile), Nothing)
                EfileTaxW2.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-R" Then
                Dim objTax1099R = New EfileTax1099R
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099R.Prepare1099RByFiler(filerId, isEfile), Nothing)
                EfileTax1099R.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-S" Then
                Dim objTax1099S = New EfileTax1099S
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099S.Prepare1099SByFiler(filerId, isEfile), Nothing)
                EfileTax1099S.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-B" Then
                Dim objTax1099B = New EfileTax1099B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099B.Prepare1099BByFiler(filerId, isEfile), Nothing)
                EfileTax1099B.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-C" Then
                Dim objTax1099C = New EfileTax1099C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099C.Prepare1099CByFiler(filerId, isEfile), Nothing)
                EfileTax1099C.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-DIV" Then
                Dim objTax1099Div = New EfileTax1099Div
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Div.Prepare1099DivByFiler(filerId, isEfile), Nothing)
                EfileTax1099Div.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-INT" Then
                Dim objTax1099Int = New EfileTax1099Int
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Int.Prepare1099IntByFiler(filerId, isEfile), Nothing)
                EfileTax1099Int.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1098" Then
                Dim objTax1098 = New EfileTax1098
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098.Prepare1098ByFiler(filerId, isEfile), Nothing)
                EfileTax1098.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1098-E" Then
                Dim objTax1098E = New EfileTax1098E
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098E.Prepare1098EByFiler(filerId, isEfile), Nothing)
                EfileTax1098E.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1098-T" Then
                Dim objTax1098T = New EfileTax1098T
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098T.Prepare1098TByFiler(filerId, isEfile), Nothing)
                EfileTax1098T.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1099-G" Then
                Dim objTax1099G = New EfileTax1099G
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099G.Prepare1099GByFiler(filerId, isEfile), Nothing)
                EfileTax1099G.Dt.Merge(ds.Tables(0))
            ElseIf formType = "5498" Then
                Dim objTax5498 = New EfileTax5498
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax5498.Prepare5498ByFiler(filerId, isEfile), Nothing)
                EfileTax5498.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1095-B" Then
                Dim objTax1095B = New EfileTax1095B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095B.Prepare1095BByFiler(filerId, isEfile), Nothing)
                EfileTax1095B.Dt.Merge(ds.Tables(0))
            ElseIf formType = "1095-C" Then
                Dim objTax1095C = New EfileTax1095C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095C.Prepare1095CByFiler(filerId, isEfile), Nothing)
                EfileTax1095C.Dt.Merge(ds.Tables(0))
            End If

            ' As in GetTaxDataByRecipient, an unlisted form type leaves ds without tables, so this
            ' line throws and the message box is shown.
            dt = ds.Tables(0)
            dt.TableName = formType
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Tax Data By Filer")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Only filerId is passed to the 1094-C query. formType only names the table that is added to
    ''' TableListFor94C.
    ''' </summary>
    Public Function Get1094CByFiler(ByRef formType As String, ByRef filerId As String, ByRef isEfile As Integer) As DataTable
        Try
            Dim ds As DataSet = New DataSet()
            Dim Obj1094C = New EfileTax1094C
            ds = DbUtils.ExecuteSqLiteDataset(DataConnString, Obj1094C.Prepare1094CByFiler(filerId), Nothing)
            ' A filer with no 1094-C rows adds nothing to TableListFor94C.
            If ds.Tables(0).Rows.Count > 0 Then
                EfileTax1094C.Dt.Merge(ds.Tables(0))
                Dim dt = ds.Tables(0)
                dt.TableName = formType
                TableListFor94C.Add(dt)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Tax Data By Filer")
            ' On error the shared 1094-C table is cleared, so a partly merged result is not used
            ' later.
            EfileTax1094C.Dt.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one filer's recipient list for a form, with tax IDs decrypted for display and rows
    ''' sorted by the chosen field. sort goes both to the query and to the local sort below.
    ''' </summary>
    Public Function GetEmployeeByFormType(ByRef formType As String, ByRef isEfiled As Integer, ByRef filerId As String, ByRef sort As String) As DataTable
        Dim ds As DataSet = New DataSet()
        Dim dt As DataTable = New DataTable
        Dim order As String
        Try
            If formType = "1099-MISC" Then
                Dim objTax1099Misc = New EfileTax1099Misc
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Misc.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-NEC" Then
                Dim objTax1099Nec = New EfileTax1099Nec
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Nec.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "W-2" Then
                Dim objTaxW2 = New EfileTaxW2
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTaxW2.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-R" Then
                Dim objTax1099R = New EfileTax1099R
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099R.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-S" Then
                Dim objTax1099S = New EfileTax1099S
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099S.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-B" Then
                Dim objTax1099B = New EfileTax1099B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099B.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-C" Then
                Dim objTax1099C = New EfileTax1099C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099C.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-DIV" Then
                Dim objTax1099Div = New EfileTax1099Div
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Div.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-INT" Then
                Dim objTax1099Int = New EfileTax1099Int
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099Int.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1098" Then
                Dim objTax1098 = New EfileTax1098
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1098-E" Then
                Dim objTax1098E = New EfileTax1098E
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098E.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1098-T" Then
                Dim objTax1098T = New EfileTax1098T
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1098T.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1099-G" Then
                Dim objTax1099G = New EfileTax1099G
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1099G.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "5498" Then
                Dim objTax5498 = New EfileTax5498
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax5498.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1095-B" Then
                Dim objTax1095B = New EfileTax1095B
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095B.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            ElseIf formType = "1095-C" Then
                Dim objTax1095C = New EfileTax1095C
                ds = DbUtils.ExecuteSqLiteDataset(DataConnString, objTax1095C.GetRecipientByFormType(filerId, isEfiled, sort), Nothing)
            End If
            ' For an unlisted form, ds has no tables, so this throws. The method then returns the
            ' empty DataTable created above.
            dt = ds.Tables(0)
            ' ToTable(True) keeps only distinct rows, comparing all columns.
            dt = dt.DefaultView.ToTable(True)
            For i As Integer = 0 To dt.Rows.Count - 1
                ' The field is split on " - " and is expected to read as encrypted TIN, then " -
                ' ", then name. When the TIN part is "" or a single space, the cell becomes just
                ' the name. For example, " - Acme Co" becomes "Acme Co". Otherwise the TIN part is
                ' decrypted and replaced in place.
                Dim word As String() = dt.Rows(i)("TaxIdAndEntityName").ToString().Split(" - ")
                ' If the field contains no separator, word has a single element and word(1)
                ' throws. The catch then shows the message, and the table comes back with only the
                ' rows changed before that point.
                If String.IsNullOrEmpty(word(0).ToString()) Or word(0).ToString() = " " Then
                    dt.Rows(i)("TaxIdAndEntityName") = word(1)
                Else
                    Dim str As String = DataEncryption.Decrypt(word(0))
                    ' Replace swaps every occurrence of the encrypted text in the cell, not only
                    ' the one at the start.
                    dt.Rows(i)("TaxIdAndEntityName") = dt.Rows(i)("TaxIdAndEntityName").ToString().Replace(word(0), str)
                End If
            Next

            ' Sorting happens here, after decryption, so "TIN" order follows the plain tax IDs.
            ' Any unknown sort value falls back to TaxIdAndEntityName.
            order = "TaxIdAndEntityName ASC"
            If (sort = "TIN") Then
                order = "TaxIdAndEntityName ASC"
            ElseIf (sort = "First Name") Then
                order = "PersNameFirst ASC"
            ElseIf (sort = "Last Name") Then
                order = "PersNameLast ASC"
            ElseIf (sort = "Company Name") Then
                order = "EntityName2 ASC"
            Else
                order = "TaxIdAndEntityName ASC"
            End If
            dt.DefaultView.Sort = order
            ' ToTable copies the rows in view order, so the returned table is itself sorted and no
            ' longer depends on DefaultView.
            dt = dt.DefaultView.ToTable()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Recipients By Form Type")
        End Try

        Return dt
    End Function
    Public Function GetRecipientToExport(ByRef formId As String) As DataTable
        Try
            Dim dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CollectRecipientsToExport(formId), Nothing).Tables(0)
            ' The same query as CollectRecipientsToExport, but named "Payers_Recipients", so
            ' MoveDataToEfiledList and UpdateFormToEfile leave these rows alone.
            dt.TableName = "Payers_Recipients"
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "List of Recipients")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Like the other lookups, the result goes only into TableList, this time under the name
    ''' "Recipients", and the method returns Nothing.
    ''' </summary>
    Public Function CollectRecipientsToExport(ByRef formId As String) As DataTable
        Try
            Dim dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CollectRecipientsToExport(formId), Nothing).Tables(0)
            dt.TableName = "Recipients"
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "List of Recipients")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs the payer query for formId and adds its rows to TableList under the name "Payers".
    ''' </summary>
    Public Function CollectRecipientsOfPayerToExport(ByRef formId As String) As DataTable
        Try
            Dim dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.CollectRecipientsOfPayerToExport(formId), Nothing).Tables(0)
            dt.TableName = "Payers"
            TableList.Add(dt)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "List of Recipients")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the lookups above, this method returns its table instead of adding it to TableList.
    ''' On an error the message is shown, and the result is either empty or decrypted only up to the
    ''' failing row.
    ''' </summary>
    Public Function GetEmployeeToExport(ByRef isExport As Integer, ByRef filerId As String, ByRef sort As String) As DataTable
        Dim dt As DataTable = New DataTable
        Try
            dt = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetEmployeeToExport(filerId, isExport, sort), Nothing).Tables(0)
            ' Duplicate rows are dropped before decryption, comparing all columns.
            dt = dt.DefaultView.ToTable(True)
            For i As Integer = 0 To dt.Rows.Count - 1
                ' This splits on a single hyphen, unlike the " - " used in GetEmployeeByFormType.
                ' When the part before the first hyphen is blank, the cell becomes only the piece
                ' up to the next hyphen.
                Dim word As String() = dt.Rows(i)("TaxIdAndEntityName").ToString().Split("-")
                ' For example, " -Acme-West" splits into " ", "Acme" and "West", so the cell
                ' becomes "Acme". A field with no hyphen makes word(1) throw, and the catch ends
                ' the loop.
                If String.IsNullOrEmpty(word(0).ToString()) Or word(0).ToString() = " " Then
                    dt.Rows(i)("TaxIdAndEntityName") = word(1)
                Else
                    Dim str As String = DataEncryption.Decrypt(word(0))
                    dt.Rows(i)("TaxIdAndEntityName") = dt.Rows(i)("TaxIdAndEntityName").ToString().Replace(word(0), str)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, "Export Recipient List")
        End Try

        Return dt
    End Function

    Public Sub UpdateOptionToEfile(ByRef optionEfile As String)
        Dim [paramArray](1) As SQLiteParameter
        [paramArray](0) = New SQLiteParameter("@OptionToEfile", optionEfile)
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateOptionToEfilePreparer, [paramArray])
    End Sub
    ''' <summary>
    ''' An unknown form type does nothing. "1094-C" is handled here and in PrepareTaxData, but not
    ''' in the lookup and spreadsheet methods.
    ''' </summary>
    Public Sub ResetDataTable(ByRef formtype As String)
        If formtype = "1099-MISC" Then
            Dim imisc = New EfileTax1099Misc
            imisc.ClearDtTable()
        ElseIf formtype = "1099-NEC" Then
            Dim inec = New EfileTax1099Nec
            inec.ClearDtTable()
        ElseIf formtype = "W-2" Then
            Dim iw2 = New EfileTaxW2
            iw2.ClearDtTable()
        ElseIf formtype = "1099-R" Then
            Dim ir = New EfileTax1099R
            ir.ClearDtTable()
        ElseIf formtype = "1099-S" Then
            Dim isd = New EfileTax1099S
            isd.ClearDtTable()
        ElseIf formtype = "1099-B" Then
            Dim ib = New EfileTax1099B
            ib.ClearDtTable()
        ElseIf formtype = "1099-C" Then
            Dim ic = New EfileTax1099C
            ic.ClearDtTable()
        ElseIf formtype = "1099-DIV" Then
            Dim idiv = New EfileTax1099Div
            idiv.ClearDtTable()
        ElseIf formtype = "1099-INT" Then
            Dim iint = New EfileTax1099Int
            iint.ClearDtTable()
        ElseIf formtype = "1098" Then
            Dim i98 = New EfileTax1098
            i98.ClearDtTable()
        ElseIf formtype = "1098-E" Then
            Dim i98e = New EfileTax1098E
            i98e.ClearDtTable()
        ElseIf formtype = "1098-T" Then
            Dim i98t = New EfileTax1098T
            i98t.ClearDtTable()
        ElseIf formtype = "1099-G" Then
            Dim ig = New EfileTax1099G
            ig.ClearDtTable()
        ElseIf formtype = "5498" Then
            Dim i5498 = New EfileTax5498
            i5498.ClearDtTable()
        ElseIf formtype = "1095-B" Then
            Dim i1095 = New EfileTax1095B
            i1095.ClearDtTable()
        ElseIf formtype = "1095-C" Then
            Dim i1095 = New EfileTax1095C
            i1095.ClearDtTable()
        ElseIf formtype = "1094-C" Then
            Dim i1094 = New EfileTax1094C
            i1094.ClearDtTable()
        End If
    End Sub
    ''' <summary>
    ''' Runs the preparation step of the chosen form class. "1094-C" has its own branch here, and a
    ''' form type not listed does nothing.
    ''' </summary>
    Public Sub PrepareTaxData(ByRef formtype As String)
        If formtype = "1099-MISC" Then
            Dim imisc = New EfileTax1099Misc
            imisc.Prepare1099Misc()
        ElseIf formtype = "1099-NEC" Then
            Dim inec = New EfileTax1099Nec
            inec.Prepare1099Nec()
        ElseIf formtype = "W-2" Then
            Dim iw2 = New EfileTaxW2
            iw2.PrepareW2()
        ElseIf formtype = "1099-R" Then
            Dim ir = New EfileTax1099R
            ir.Prepare1099R()
        ElseIf formtype = "1099-S" Then
            Dim isd = New EfileTax1099S
            isd.Prepare1099S()
        ElseIf formtype = "1099-B" Then
            Dim ib = New EfileTax1099B
            ib.Prepare1099B()
        ElseIf formtype = "1099-C" Then
            Dim ic = New EfileTax1099C
            ic.Prepare1099C()
        ElseIf formtype = "1099-DIV" Then
            Dim idiv = New EfileTax1099Div
            idiv.Prepare1099Div()
        ElseIf formtype = "1099-INT" Then
            Dim iint = New EfileTax1099Int
            iint.Prepare1099Int()
        ElseIf formtype = "1098" Then
            Dim i98 = New EfileTax1098
            i98.Prepare1098()
        ElseIf formtype = "1098-E" Then
            Dim i98e = New EfileTax1098E
            i98e.Prepare1098E()
        ElseIf formtype = "1098-T" Then
            Dim i98t = New EfileTax1098T
            i98t.Prepare1098T()
        ElseIf formtype = "1099-G" Then
            Dim ig = New EfileTax1099G
            ig.Prepare1099G()
        ElseIf formtype = "5498" Then
            Dim i5498 = New EfileTax5498
            i5498.Prepare5498()
        ElseIf formtype = "1095-B" Then
            Dim i1095 = New EfileTax1095B
            i1095.Prepare1095B()
        ElseIf formtype = "1095-C" Then
            Dim i1095 = New EfileTax1095C
            i1095.Prepare1095C()
        ElseIf formtype = "1094-C" Then
            Dim i1094 = New EfileTax1094C
            i1094.Prepare1094C()
        End If
    End Sub
    Private Function GenerateTaxDataExcel(ByRef form As String, ByRef softwarekey As String) As String
        ' The spreadsheet name comes from the product key, so key "ABC" gives "software_ABC.xlsx".
        ' ExportFor9495C deletes the name this holds from an earlier run before this line replaces
        ' it.
        BaseVm.EfileSpreadsheet = "software_" & softwarekey & ".xlsx"

        ' The Efile calls write into the DataFileName property. An unsupported form leaves the
        ' property as the caller set it. Both export paths set it to String.Empty first, so they
        ' treat an unsupported form as "Cannot collect tax data".
        If form = "1099-MISC" Then
            Dim objTax1099Misc = New EfileTax1099Misc
            DataFileName = objTax1099Misc.Efile1099Misc()
        ElseIf form = "1099-NEC" Then
            Dim objTax1099Nec = New EfileTax1099Nec
            DataFileName = objTax1099Nec.Efile1099Nec()
        ElseIf form = "W-2" Then
            Dim objTaxW2 = New EfileTaxW2
            DataFileName = objTaxW2.EfileW2()
        ElseIf form = "1099-R" Then
            Dim objTax1099R = New EfileTax1099R
            DataFileName = objTax1099R.Efile1099R()
        ElseIf form = "1099-S" Then
            Dim objTax1099S = New EfileTax1099S
            DataFileName = objTax1099S.Efile1099S()
        ElseIf form = "1099-B" Then
            Dim objTax1099B = New EfileTax1099B
            DataFileName = objTax1099B.Efile1099B()
        ElseIf form = "1099-C" Then
            Dim objTax1099C = New EfileTax1099C
            DataFileName = objTax1099C.Efile1099C()
        ElseIf form = "1099-DIV" Then
            Dim objTax1099Div = New EfileTax1099Div
            DataFileName = objTax1099Div.Efile1099Div()
        ElseIf form = "1099-INT" Then
            Dim objTax1099Int = New EfileTax1099Int
            DataFileName = objTax1099Int.Efile1099Int()
        ElseIf form = "1098" Then
            Dim objTax1098 = New EfileTax1098
            DataFileName = objTax1098.Efile1098()
        ElseIf form = "1098-E" Then
            Dim objTax1098E = New EfileTax1098E
            DataFileName = objTax1098E.Efile1098E()
        ElseIf form = "1098-T" Then
            Dim objTax1098T = New EfileTax1098T
            DataFileName = objTax1098T.Efile1098T()
        ElseIf form = "1099-G" Then
            Dim objTax1099G = New EfileTax1099G
            DataFileName = objTax1099G.Efile1099G()
        ElseIf form = "5498" Then
            Dim objTax5498 = New EfileTax5498
            DataFileName = objTax5498.Efile5498()
        ElseIf form = "1095-B" Then
            Dim objTax1095B = New EfileTax1095B
            DataFileName = objTax1095B.Efile1095B()
        ElseIf form = "1095-C" Then
            Dim objTax1095C = New EfileTax1095C
            DataFileName = objTax1095C.Efile1095C()
        End If

        Return DataFileName
    End Function

    ''' <summary>
    ''' Unlike GenerateTaxDataExcel, this returns the path directly and leaves DataFileName as it
    ''' was. ExportFor9495C keeps that path in its own local variable.
    ''' </summary>
    Private Function Generate1094CExcel() As String
        Dim objTax1094C = New EfileTax1094C
        Return objTax1094C.Efile1094C()
    End Function

    Private Function StartUploadDataProcess(ByRef apiSite As String, ByRef clientSite As String, ByRef dataFile As String, ByRef formType As String) As String
        Try
            ' The three messages are cleared so that a reply from an earlier run cannot be
            ' mistaken for one from this run.
            UploadMessage = String.Empty
            StartImportMessage = String.Empty
            ImportStatusMessage = String.Empty

            ' A fresh token and login come before every upload attempt, so an expired session does
            ' not decide the outcome of the first try.
            WebApiCall.AutoLogin(WebApiCall.AutoGetToken())

            'Upload data
            UploadMessage = WebApiCall.GetFileUpload(apiSite, clientSite, dataFile)
            ' A successful upload is recognised only by the substring "File Uploaded", and a
            ' started import only by the exact reply "200". Any other reply counts as a failure.
            If UploadMessage.Contains("File Uploaded") Then
                ' The import is started only after the upload reply contains "File Uploaded".
                StartImportMessage = WebApiCall.StartImportFile(apiSite, clientSite)
                ' The five-second wait comes after the start request has returned and before its
                ' reply is checked, so the status query runs at least five seconds after the
                ' import was started.
                Wait(5000)
                If StartImportMessage = "200" Then
                    ' The status text returned here, for example "Completed" or "Loading data", is
                    ' what Export and ExportFor9495C branch on.
                    ImportStatusMessage = WebApiCall.ImportFileStatus(apiSite, clientSite, formType)
                    Return ImportStatusMessage
                Else
                    ' When the import fails to start after the first upload, the uploaded file is
                    ' removed on the partner side before returning.
                    WebApiCall.DeleteImportFile(apiSite, clientSite)
                    Return "Data Import: " & StartImportMessage
                End If
            Else
                'Try again if fail
                WebApiCall.AutoLogin(WebApiCall.AutoGetToken())
                UploadMessage = WebApiCall.GetFileUpload(apiSite, clientSite, dataFile)

                If UploadMessage.Contains("File Uploaded") Then
                    StartImportMessage = WebApiCall.StartImportFile(apiSite, clientSite)
                    Wait(5000)

                    If StartImportMessage = "200" Then
                        ' On this path, another five seconds pass after the status query. If the
                        ' import fails to start here, the method returns without calling
                        ' DeleteImportFile.
                        ImportStatusMessage = WebApiCall.ImportFileStatus(apiSite, clientSite, formType)
                        Wait(5000)
                        Return ImportStatusMessage
                    Else
                        Return "Data Import: " & StartImportMessage
                    End If
                Else
                    Return "Data Upload: " & UploadMessage
                End If
            End If

        Catch ex As Exception
            ' Every failure comes back as text starting with "Data Import: ", "Data Upload: " or
            ' "Error: ". None of these equals "Completed", so callers send them to their error
            ' branch.
            Return "Error: " & ex.Message
        End Try
    End Function

    Private Sub MoveDataToEfiledList(ByRef tables As List(Of DataTable), ByRef formType As String, ByRef filterId As String)
        ' Rows are flagged as e-filed (1). An "IdTax" column is always used, and an "Id" column is
        ' used except for "Payers_Recipients".
        For Each item As DataTable In tables
            ' Rows are walked before columns, the reverse of Reset's order, but each matching cell
            ' still gets exactly one update call.
            For Each objrow1 As DataRow In item.Rows
                For i As Integer = 0 To item.Columns.Count() - 1
                    If item.Columns(i).ColumnName = "IdTax" Then
                        ' The cell is read as text and passed as formId. UpdateFormToEfile turns
                        ' it into a number with Val.
                        UpdateFormToEfile(formType, objrow1(i).ToString(), 1, filterId)
                    ElseIf item.Columns(i).ColumnName = "Id" AndAlso formType <> "Payers_Recipients" Then
                        ' Without a filter id, the row's own CompFedId is used, so such tables
                        ' must carry that column.
                        If Not String.IsNullOrEmpty(filterId) Then
                            UpdateFormToEfile(formType, objrow1(i).ToString(), 1, filterId)
                        Else
                            UpdateFormToEfile(formType, objrow1(i).ToString(), 1, objrow1("CompFedId").ToString())
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' This is a busy wait. Application.DoEvents keeps processing the calling thread's message
    ''' queue until the interval has passed, and it uses CPU the whole time.
    ''' </summary>
    Sub Wait(ByRef interval As Integer)
        'interval is millisecond
        Dim sw As New Stopwatch
        ' Stopwatch measures real elapsed time, so the wait lasts at least interval milliseconds,
        ' however long each DoEvents call takes.
        sw.Start()

        ' An interval of 0 or less fails the first test, so the method returns at once without
        ' processing any messages.
        Do While sw.ElapsedMilliseconds < interval
            Application.DoEvents()
        Loop
    End Sub

#End Region

#End Region
End Class
