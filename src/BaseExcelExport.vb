' Base class for importing spreadsheet data for one filer: it keeps the current filer and working
' DataTables, and leaves reading, validation, error handling, saving and tax-form updates to
' subclasses. It also offers a shared log writer and a SQL fragment that lists recipients with a
' display label.
Imports System.IO

Public MustInherit Class BaseExcelExport
    Inherits BaseVm
    Protected CurrFilerVm As FilerVm
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Public Filers As New List(Of FilerVm)
    Protected Dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    Public StrWhere As String = "0"
    Protected DtListbox As New DataTable

    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    ''' <summary>
    ''' Shared, so one table is seen by every instance of every subclass.
    ''' </summary>
    Public Shared Dt As New DataTable
    Private _FilerId As Integer


    Public Shared Sub WriteLog(ByRef formname As String, ByRef message As String, ByRef stacktrace As String, ByRef innerExceptionMessage As String)

        ' Plain concatenation, so EfileFolderPath must already end with a path separator.
        ' File.AppendText creates the log if missing and otherwise appends a block to it.
        Dim strLogFile As String = BaseVm.EfileFolderPath & "efile.log"
        Using s As StreamWriter = File.AppendText(strLogFile)
            s.WriteLine("==========  " & formname & "  ============")
            s.WriteLine("Date: " & Now())
            s.WriteLine(message)
            s.WriteLine(stacktrace)
            ' In VB, Nothing compares equal to String.Empty, so a null inner message is also
            ' skipped.
            If innerExceptionMessage <> String.Empty Then
                s.WriteLine(innerExceptionMessage)
            End If

            s.WriteLine("=============  END  =================")
            s.WriteLine("")
        End Using

    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
        ' Reads .Id at once, so passing Nothing throws here.
        FilerId = currentFilerVm.Id
    End Sub

    Public MustOverride Function GetExcelData(ByVal excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
    Public MustOverride Sub DeleteData()
    Protected MustOverride Function RemoveImportInstructionRows() As String
    Protected MustOverride Function CreateImportDataTableFields() As String
    Protected MustOverride Function CreateImportDataErrors() As String
    Public MustOverride Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
    Public MustOverride Function GetImportErrorData(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
    Public MustOverride Function SaveData(ByRef excelDataTable As DataTable) As String
    Public MustOverride Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

    Public MustOverride Sub PrepareData()


    Protected Property FilerId As Integer
        Get
            Return _FilerId
        End Get
        Set(value As Integer)
            _FilerId = value
        End Set
    End Property
    Public Shared Function RecipientsByForm() As String
        ' The label is TaxId plus entity name when first and last names are both null or empty,
        ' e.g. '12 - Shop'. Otherwise all three parts are joined with spaces, so first name 'Ann'
        ' alone gives '12 - Ann  '. The trailing space lets callers append more clauses.
        Return "Select frm.id As fid, r.id, bus.PersNameFirst, bus.PersNameLast, bus.EntityName2, 
                    case when ((bus.PersNameFirst is Null or bus.PersNameFirst = '') AND (bus.PersNameLast is Null or bus.PersNameLast = '')) 
                    then bus.TaxId || ' - ' || IFNULL(bus.EntityName2, '') 
                    else bus.TaxId || ' - ' || IFNULL(bus.PersNameFirst, '') || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName2, '') end 
                    as TaxIdAndEntityName from Recipient r INNER JOIN Filer f on r.FilerId = f.id "

    End Function


End Class
