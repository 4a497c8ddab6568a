' Checks a 1094-B title and returns the inherited RetErrors dictionary, adding one entry when the
' trimmed title is empty or contains characters outside the allowed set.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Public Class Validator1094B
    Inherits ValidatorBase

    Public Sub New()
    End Sub

#Region "Public Methods"

    Public Function Valid(ByRef title As String) As Dictionary(Of String, String)

        If String.IsNullOrEmpty(title.Trim()) Then
            RetErrors.Add("Validation Title", "Title is required.")
        Else 'Special Character check
            ' Allows letters, digits, spaces, apostrophes, hyphens, periods, commas and
            ' ampersands.
            If Not Regex.IsMatch(title.Trim(), "(^[a-zA-Z0-9' '\'\-\.\,\&]*$)") Then
                RetErrors.Add("Validation title",
                    "Title may only contain A-Z, 0-9, hyphens (-), apostrophes ('), period (.), comma (,) and ampersand (&).")
            End If
        End If

        Return RetErrors
    End Function

#End Region


End Class
