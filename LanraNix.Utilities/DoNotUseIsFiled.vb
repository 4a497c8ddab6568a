''' <summary>
''' Names an IsFiled column of IrsFormData1096 for NameOf; the values are not used.
''' </summary>
Public Enum DoNotUseIsFiled
    IsFiled1099G
End Enum
