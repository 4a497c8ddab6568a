Imports System.ComponentModel

''' <summary>
''' US states by postal code and by name; the description is the state's name.
''' </summary>
Public Enum UsaStateEnum
    <Description("Virginia")> VA
    <Description("Virginia")> Virginia
End Enum
