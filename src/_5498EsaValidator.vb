' Validates a Form 5498-ESA view model and collects the problems in the inherited RetErrors
' dictionary. Valid runs payer, recipient and form checks, while ValidImport leaves out the payer
' check. ValidForm passes both boxes through CheckAmtField and writes them back before testing
' them.
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Model.ModelConvertor
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.Utilities

Public Class _5498EsaValidator
    Inherits ValidatorBase

    Sub New()
        MyBase.New()
    End Sub
    Public Function Valid(ByRef formVm As IrsForm5498EsaVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As IrsForm5498EsaVM)

        formVm.ESA = CheckAmtField(formVm.ESA, "BOX1", False)
        formVm.Rollover = CheckAmtField(formVm.Rollover, "BOX2", False)

        Dim correctedSuffix As String = String.Empty
        If (formVm.IsCorrected) Then
            correctedSuffix = " or all amounts should be zero"
        End If
        If (formVm.ExsitingCount > 0) Then
            RetErrors.Add("Validation fullname Valid|BOX1", "This recipient has an existing data for this form type in record.")
        End If
        ' The pattern is unanchored, so any TaxId containing 3-2-4 dash groups, such as
        ' "123-45-6789", is rejected. A 2-7 grouping like "12-3456789" is not.
        If System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a 5498-Esa form.")
        End If
        If formVm.RowinExcelCount > 0 Then

            RetErrors.Add("Validation fullname Invalid|BOX1", "Duplicate entry for the same person.")
        End If

        ' It is an error only when both boxes are empty; a value in either one is enough.
        If String.IsNullOrEmpty(formVm.ESA) And String.IsNullOrEmpty(formVm.Rollover) Then
            RetErrors.Add("Validation Box 1|BOX1", "Please enter an amount in Box 1 and/or Box 2" + correctedSuffix + ".")
        End If

    End Sub

    Public Function ValidImport(ByRef formVm As IrsForm5498EsaVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
