' Lists and clears rows of the ErrorExcel table, grouped by filer and by file type. It sends SQL
' text through the MdiHostVM passed to the second constructor, and the parameterless one leaves
' that host unset. A screen can go from filers to their form types, then to the error rows, and
' then delete one filer/type pair.
Imports LanraNix.TaxSoftware.Model

Public Class ExcelErrorVm
    Inherits _BaseVM

    Public Event RefreshDataFilers()

    Public Property CurrMdiHostVm() As MdiHostVM

    Public Sub New()
        MyBase.New()
	End Sub

	Public Sub New(currentMdiHostVm As MdiHostVM)
		Me.New()
		Me.CurrMdiHostVm = currentMdiHostVm
	End Sub

    Public Function GetFilerAndErrCount() As DataTable
        ' The || operator joins the two entity names in the host's SQL dialect. Grouping by filer
        ' id and both names gives one row per filer that has at least one error row.
        Dim sql As String = "Select f.Id, be.EntityName1 || ' ' || be.EntityName2 " &
                "as FilerAndErrCount from Filer f join ErrorExcel err On f.Id = err.FilerId " &
                "join BusinessEntity be On f.FilerEntityId = be.Id " &
                "group by be.EntityName1, be.EntityName2, f.Id"

        Return CurrMdiHostVm.GetDetails(sql)
    End Function

    Public Function GetFormTypes(filerId As Integer) As DataTable
        Dim sql As String = "select FileType from ErrorExcel where FilerId = " & filerId & " group by FileType"

        Return CurrMdiHostVm.GetDetails(sql)
    End Function

    Public Function GetErrorList(filerId As Integer, formType As String) As DataTable
        ' Single quotes in the form type are doubled so the value stays inside its quoted literal.
        ' The filer id is an Integer and is inserted unquoted.
        Dim sql As String = "select TaxId as SSN, FirstName, LastName, CompanyName, Address1, Address2, City, State, Zip from ErrorExcel where FilerId = " & filerId & " and FileType = '" & Replace(formType, "'", "''") & "'"

        Return CurrMdiHostVm.GetDetails(sql)
    End Function

    Public Sub DeleteErrors(filerId As Integer, formType As String)
        Dim sql As String = "delete from ErrorExcel where FilerId = " & filerId & " and FileType = '" & Replace(formType, "'", "''") & "'"

        CurrMdiHostVm.UpdateDetails(sql)
    End Sub

End Class
