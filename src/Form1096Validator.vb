' Passes the federal and total amount fields through the base amount check, stores the returned
' values, and returns the accumulated errors.
Imports LanraNix.TaxSoftware.ViewModel.Validation

Public Class Form1096Validator
    Inherits ValidatorBase
    'Form Level Edits
    Public Function ValidForm(ByRef formVm As IrsForm1096VM) As Dictionary(Of String, String)

        formVm.Federal = CheckAmtField(formVm.Federal, "f1", False)
        formVm.TotalAmout = CheckAmtField(formVm.TotalAmout, "f2", False)

        Return RetErrors
    End Function

End Class
