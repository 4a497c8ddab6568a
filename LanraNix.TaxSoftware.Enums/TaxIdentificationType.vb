''' <summary>
''' The kind of a taxpayer identification number.
''' </summary>
Public Enum TaxIdentificationType
    Ein
    Ssn
End Enum
