''' <summary>
''' Pairs an integer EinPrefix with a Location text and an Id.
''' </summary>
Public Class EinValidPrefixInfo
    Public Property Id() As System.Int32
    Public Property EinPrefix() As System.Int32
    Public Property Location() As System.String

End Class
