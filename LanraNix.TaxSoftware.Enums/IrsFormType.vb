''' <summary>
''' The IRS form a data list shows.
''' </summary>
Public Enum IrsFormType
    ''' <summary>
    ''' Values run from 0 in declaration order, ACAFormW2 being 0 and NEC 33, so inserting a member
    ''' anywhere but the end renumbers every member after it.
    ''' </summary>
    ACAFormW2
    ACAFormW2C
    CooperativeDistributions
    Dividends
    Electronic1096
    Employee1095
    Employee1095C
    FormAcquisitionOrAbandonment
    FormBrokerTransactions
    FormCancellationOfDebt
    FormCapitalGainsDistributions
    FormQualifiedTuitionProgram
    FormRealEstateTransactions
    FormRetirementPlanInfo
    FormTuitionPayments
    FormVariant1095C
    FormVariant1098E
    FormVariant5498ESA
    FormVariant5498SA
    Grant
    HealthCoverageTaxCredit3921
    HealthCoverageTaxCredit3922
    Interest
    LTC
    MISC
    MortgageInterest
    OID
    SA
    Transmittor1094
    Variant5498
    W2
    W2C
    W2G
    ''' <summary>
    ''' NEC breaks the name order of the list; its value is 33.
    ''' </summary>
    NEC
End Enum
