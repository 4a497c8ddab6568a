Imports System.ComponentModel

''' <summary>
''' Kinds of payer on the W-2/W-3. The descriptions are the texts the payer's kind is stored as.
''' </summary>
Public Enum KindOfPayerEnum
    <Description("941 (Regular)")> _941
    <Description("Railroad (CT-1)")> CT1
    <Description("Railroad (CT-1)")> CT_1_or_Railroad
    <Description("Railroad (CT-1)")> Type941_MilitaryCT1
    <Description("Household Employer")> HouseholdEmployer
    <Description("Medicare Govt. Emp.")> MedicareGovtEmp
End Enum
