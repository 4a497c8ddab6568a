' Stores the option-to-e-file value in the SQLite database through a parameterised update query.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities

Public Class OptionToEfileVm
    Inherits _BaseVM
    Public Sub UpdateOptionToEfile(ByRef optionEfile As String)
        Dim QueryParams(1) As SQLiteParameter
        QueryParams(0) = New SQLiteParameter("@OptionToEfile", optionEfile)
        ' Runs the prebuilt update statement against DBConnString, with the value bound as
        ' @OptionToEfile.
        DBUtils.ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.UpdateOptionToEfilePreparer, QueryParams)
    End Sub

End Class
