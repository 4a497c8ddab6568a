' Sets the e-file prompt flag to 'True' for the preparer whose entity id is 1. It runs a raw
' UPDATE over the connection of a data context that the class creates for itself.
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient


Public Class EfileEncourageVm

    Protected _Context As TaxSoftwareDataEntities = New TaxSoftwareDataEntities()

    Public Sub UpdateEfilePopUp()
        Dim cmd = _Context.Database.Connection.CreateCommand()
        Dim Query As String = "UPDATE Preparer SET IsEfilePopUp = 'True' WHERE PreparerEntityId = 1"

        _Context.Database.Connection.Open()
        cmd.Connection = _Context.Database.Connection
        cmd.CommandText = Query
        cmd.ExecuteNonQuery()
    End Sub


End Class
