''' <summary>
''' The kind of a business entity: a company (EntityType "C") or a person ("P").
''' </summary>
Public Enum BusinessEntityType
    Company
    Person
End Enum
