' Adds one error to the inherited RetErrors dictionary when the title is blank or only whitespace,
' then returns that dictionary.
Namespace Validation
Public Class Validator1094B
    Inherits ValidatorBase

    Public Function Valid(ByRef Title As String) As Dictionary(Of String, String)
        If String.IsNullOrEmpty(Title.Trim) Then
            RetErrors.Add("Validation Title", "Title is required.")
            Return RetErrors
        End If
        Return RetErrors
    End Function

End Class
End Namespace
