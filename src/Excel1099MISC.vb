' Declares a public class that has no members or behaviour of its own.
Imports LanraNix.TaxSoftware.EfileService
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities.Helpers

Public Class Excel1099MISC

End Class
