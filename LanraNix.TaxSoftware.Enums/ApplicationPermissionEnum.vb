''' <summary>
''' The edition the program runs as. MdiHostVm.GetApplicationSettings sets one of the SoftwareVersion
''' members from the settings; the other names the code compares with are the same editions.
''' MyTest is the value before the settings are read.
''' </summary>
Public Enum ApplicationPermissionEnum
    MyTest
    Employer
    SoftwareVersionLsLink
    SoftwareVersionTaxRight
    SoftwareVersionAcaOnly
    LaserLink = SoftwareVersionLsLink
    TaxRight = SoftwareVersionTaxRight
    ACA = SoftwareVersionAcaOnly
    ACASW = SoftwareVersionAcaOnly
End Enum
