' Checks the 1096 summary: both amount fields are passed through CheckAmtField and written back.
' Then the contact name, phone, fax and email are tested. Every failure is added to the inherited
' RetErrors dictionary, which is returned.
Namespace Validation

    Public Class Validator1096
        Inherits ValidatorBase

        Public Function ValidForm(ByRef formVm As IrsForm1096Vm) As Dictionary(Of String, String)
            formVm.Federal = CheckAmtField(formVm.Federal, "f1", False, "")
            formVm.TotalAmout = CheckAmtField(formVm.TotalAmout, "f2", False, "")

            ' Accepts only the exact shape "(ddd) ddd-dddd" with one whitespace character after
            ' the parenthesis. For example, "(555) 123-4567" matches and "555-123-4567" does not.
            ' Phone and fax share this pattern.
            Dim pattern As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
            Dim reg As New Text.RegularExpressions.Regex(pattern)

            ' An empty name and a one-character name give the same key and message. The Else keeps
            ' Add from meeting that key twice.
            If String.IsNullOrEmpty(formVm.ContactName) Then
                RetErrors.Add("Validation of ContactPerson", "Name of Person to Contact is required.")
            Else
                If formVm.ContactName.Length < 2 Then
                    RetErrors.Add("Validation of ContactPerson", "Name of Person to Contact is required.")
                End If
            End If
            If String.IsNullOrEmpty(formVm.ContactNum) Then
                RetErrors.Add("Validation of Number", "The phone is required.")
            Else
                If Not (reg.IsMatch(formVm.ContactNum) Or formVm.ContactNum.Length = 0) Then
                    RetErrors.Add("Validation_Phone", "The phone is not valid.")
                End If
            End If
            ' Fax and email are optional and are tested only when non-empty.
            If Not String.IsNullOrEmpty(formVm.ContactFaxNum) Then
                If Not (reg.IsMatch(formVm.ContactFaxNum) Or formVm.ContactFaxNum.Length = 0) Then
                    RetErrors.Add("Validation_Fax", "The fax number is not valid.")
                End If
            End If
            If Not String.IsNullOrEmpty(formVm.ContactEmail) Then
                If Not ValidateEmail(formVm.ContactEmail) Then
                    RetErrors.Add("Validation_Email", "The email is not valid.")
                End If
            End If

            Return RetErrors
        End Function
    End Class

End Namespace
