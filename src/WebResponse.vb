' Wraps a typed payload with an HTTP status code, an error flag and an error message.
Imports System.Net
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.FireForm
Public Class WebResponse
    Public Class Response(Of T)
        Public Property StatusCode As HttpStatusCode
        Public Property HasError As Boolean
        Public Property ErrorMessage As String
        Public Property Data As T

        ''' <summary>
        ''' Defaults to no error and an empty, non-null message.
        ''' </summary>
        Public Sub New()
            ErrorMessage = String.Empty
            HasError = False
        End Sub
    End Class
End Class
