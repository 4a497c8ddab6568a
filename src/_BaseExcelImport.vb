Imports System.Text
Imports LanraNix.TaxSoftware.Enums
Imports System.Data.SqlClient
Imports System.IO
Imports LanraNix.ExcelConvertor
Imports System.Data

''' <summary>
''' Base for spreadsheet import view models. Derived classes supply the worksheet, settings and each
''' import step; this class holds shared state and the blank-row removal.
''' </summary>
Public MustInherit Class _BaseExcelImport
    Inherits _BaseVM

#Region "Protected variables"

    Protected CurrFilerVm As FilerVm
    Protected Filers As New List(Of FilerVm)
    Private _CorrectedYear As String

#End Region
#Region "Private variables"


    Private _CountOfRecordsRequested As Integer
    Private _CountOfInstructionRows As Integer
    Private _EndCell As String
    Private _FirstRow As String
    Private _StartCell As String
    Private _StrValidationResult As String
    Private _StrErrorResult As New StringBuilder
    ''' <summary>
    ''' Created with the instance, so derived classes never find these tables Nothing unless they
    ''' reassign them.
    ''' </summary>
    Protected DtError As New DataTable
    Protected DtImportedExcel As New DataTable

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the name of the excel worksheet.
    ''' </summary>
    ''' <value>
    ''' The name of the excel work sheet that contains the data that user will import the system
    ''' </value>
    Protected MustOverride Property NameOfExcelWorksheet() As Object

#End Region


#Region "Public Properties"

    ''' <summary>
    ''' Gets or sets the corrected year.
    ''' </summary>
    ''' <value>
    ''' The corrected year.
    ''' </value>
    Public Property CorrectedYear() As String
        Get
            Return _CorrectedYear
        End Get
        Set(ByVal value As String)
            _CorrectedYear = value
        End Set
    End Property

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Gets or sets the count of records requested.
    ''' </summary>
    ''' <value>The count of records requested.</value>
    Protected Property CountOfRecordsRequested() As Integer
        Get
            Return _CountOfRecordsRequested
        End Get
        Set(ByVal value As Integer)
            _CountOfRecordsRequested = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the count of instruction rows.
    ''' </summary>
    ''' <value>The count of instruction rows.</value>
    Protected Property CountOfInstructionRows() As Integer
        Get
            Return _CountOfInstructionRows
        End Get
        Set(ByVal value As Integer)
            _CountOfInstructionRows = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the end cell.
    ''' </summary>
    ''' <value>The end cell.</value>
    Protected Property EndCell() As String
        Get
            Return _EndCell
        End Get
        Set(ByVal value As String)
            _EndCell = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the first row.
    ''' </summary>
    ''' <value>The first row.</value>
    Protected Property FirstRow() As String
        Get
            Return _FirstRow
        End Get
        Set(ByVal value As String)
            _FirstRow = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the start cell.
    ''' </summary>
    ''' <value>The start cell.</value>
    Protected Property StartCell() As String
        Get
            Return _StartCell
        End Get
        Set(ByVal value As String)
            _StartCell = value
        End Set
    End Property

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Gets or sets the validation result.
    ''' </summary>
    ''' <value>The validation result.</value>
    Protected Property StrValidationResult() As String
        Get
            Return _StrValidationResult
        End Get
        Set(ByVal value As String)
            _StrValidationResult = value
        End Set
    End Property

    Protected Property StrErrorResult() As StringBuilder
        Get
            Return _StrErrorResult
        End Get
        Set(ByVal value As StringBuilder)
            _StrErrorResult = value
        End Set
    End Property


#End Region

#Region "MustOverride Methods"

    ''' <summary>
    ''' Sets the import settings.
    ''' </summary>
    Protected Overloads MustOverride Sub SetSettings()

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Gets the excel data.
    ''' </summary>
    ''' <param name="excelFileLocation">The excel file location.</param>
    ''' <param name="CountOfRecordsRequested">The count of records requested.</param>
    ''' <returns>Excel Data in a Data Table.</returns>
    Public Overloads MustOverride Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String

    Public MustOverride Sub DeleteData()

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Removes the import instruction rows.
    ''' </summary>
    ''' <returns></returns>
    Protected Overloads MustOverride Function RemoveImportInstructionRows() As String

    Protected MustOverride Function CreateImportDataTableFields() As String

    Protected MustOverride Function CreateImportDataErrors() As String
#End Region


    Public MustOverride Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

    Public MustOverride Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function SaveData(ByRef excelDataTable As DataTable) As String

    Public Overloads MustOverride Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

    Public MustOverride Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

    Public MustOverride Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

    ''' <summary>
    ''' Only stores the filer. SetSettings is not called here, so StartCell, EndCell and FirstRow
    ''' stay Nothing until derived code sets them.
    ''' </summary>
    Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub


    Public MustOverride Sub PrepareData()

    ''' <summary>
    ''' Removes, in place, every row whose cells are all empty or DBNull, and returns the same
    ''' table. A row with any filled cell is kept; with no columns, nothing is removed.
    ''' </summary>
    Public Function DeleteExtraNum(ByRef excelDataTable As DataTable) As DataTable
        Dim flag As Boolean
        ' Walks rows from last to first so RemoveAt never shifts a row not yet checked. With five
        ' rows where rows 2 and 4 are blank, index 3 goes first, then index 1, leaving three rows
        ' in order.
        For i As Integer = excelDataTable.Rows.Count To 1 Step -1
            ' Reset for each row; if no cell is examined it stays False and the row is kept.
            flag = False
            For j As Integer = excelDataTable.Columns.Count To 1 Step -1
                ' DBNull.Value is not Nothing and its ToString is empty, so it counts as a blank
                ' cell.
                If excelDataTable.Rows(i - 1)(j - 1) IsNot Nothing Then
                    If Not String.IsNullOrEmpty(excelDataTable.Rows(i - 1)(j - 1).ToString) Then
                        flag = False
                        ' One filled cell is enough to keep the row, so the remaining columns are
                        ' skipped.
                        Exit For
                    Else
                        flag = True
                    End If
                End If
            Next
            If flag Then excelDataTable.Rows.RemoveAt(i - 1)
        Next
        Return excelDataTable
    End Function


End Class
