''' <summary>
''' The 1099-B "applicable checkbox on Form 8949" codes. The validators accept the member names; None and
''' NoValue (value 0) stand for a blank code.
''' </summary>
Public Enum _99BCodesEnum
    None = 0
    NoValue = 0
    A
    B
    D
    E
    X
End Enum
