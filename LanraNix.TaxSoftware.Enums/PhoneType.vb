''' <summary>
''' The kind of a phone number.
''' </summary>
Public Enum PhoneType
    Phone
    Fax
End Enum
