Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Reads the texts attached to enum members.
''' </summary>
Public Class EnumUtil

    ''' <summary>
    ''' The member's Description attribute, or its name when it has none.
    ''' </summary>
    Public Shared Function GetEnumDescription(value As [Enum]) As String
        Dim field As FieldInfo = value.GetType().GetField(value.ToString())
        Dim description As DescriptionAttribute = If(field Is Nothing, Nothing, field.GetCustomAttribute(Of DescriptionAttribute)())
        Return If(description Is Nothing, value.ToString(), description.Description)
    End Function

End Class
