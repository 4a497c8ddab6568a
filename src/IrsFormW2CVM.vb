Imports System.Data.SqlClient
Imports System.Text
Imports LanraNix.Utilities
''' <summary>
''' View model behind the W2C correction screen. It holds each box twice, as the amount first
''' reported and as the corrected amount. It reads and writes the rows of the IrsFormDataW2C table
''' through stored procedures.
''' </summary>
Public Class IrsFormW2CVM
    Inherits _BaseIrsFormVM
    Private _CurrentRecipientVM As RecipientVM
    Private _strSQL As StringBuilder

#Region "Properties "
    ''' <summary>
    ''' Protected rather than Public, so derived view models can reach the builder but callers
    ''' outside the class hierarchy cannot.
    ''' </summary>
    Protected Property strSQL() As StringBuilder
        Get
            Return _strSQL
        End Get
        Set(ByVal value As StringBuilder)
            _strSQL = value
        End Set
    End Property
    ''' <summary>
    ''' Identifies the recipient. Delete, RetrieveTaxData and UpdateTaxData all use it to pick the
    ''' form row, and UpdateTaxData also uses it to find the next ClientId.
    ''' </summary>
    Private _RecipientId As Integer
    Public Property RecipientId() As Integer
        Get
            Return _RecipientId
        End Get
        Set(ByVal value As Integer)
            _RecipientId = value
        End Set
    End Property

    Private _TransId As String
    Public Property TransId() As String
        Get
            Return _TransId
        End Get
        Set(ByVal value As String)
            _TransId = value
        End Set
    End Property

    Private _FormTableName As String
    Private Property FormTableName() As String
        Get
            Return _FormTableName
        End Get
        Set(value As String)
            _FormTableName = value
        End Set
    End Property

    'true if corrected SSN or EIN is different from that on the form previously filed 

    Private _IsCorrectedNameOrSSN As Boolean
    ''' <summary>
    ''' Sent in slot 1 on both save paths. Nothing in this class derives it by comparing ReportedSSN
    ''' with Corr_SSN, so the saved value is whatever the caller last set.
    ''' </summary>
    Public Property IsCorrectedNameOrSSN() As Boolean
        Get
            Return _IsCorrectedNameOrSSN
        End Get
        Set(ByVal value As Boolean)
            _IsCorrectedNameOrSSN = value
        End Set
    End Property
    ''' <summary>
    ''' Held as plain text here. UpdateTaxData encrypts it with DataEncryption.Encrypt only at the
    ''' moment it builds the save parameters.
    ''' </summary>
    Private _ReportedSSN As String
    Public Property ReportedSSN() As String
        Get
            Return _ReportedSSN
        End Get
        Set(ByVal value As String)
            _ReportedSSN = value
        End Set
    End Property

    Private _ReportedName As String
    ''' <summary>
    ''' Goes out in slot 3 as plain text, unlike the SSN beside it in slot 2.
    ''' </summary>
    Public Property ReportedName() As String
        Get
            Return _ReportedName
        End Get
        Set(ByVal value As String)
            _ReportedName = value
        End Set
    End Property
    ''' <summary>
    ''' Money amounts are kept as text and go to the save procedures unchanged. This class does no
    ''' parsing, rounding or range checking on them.
    ''' </summary>
    Private _WagesReported As String
    ''' <summary>
    ''' Pairs with WagesCorrect in slots 4 and 5. Because no parsing happens, a value typed as
    ''' "1,250.00" reaches the procedure with its comma and decimal point intact.
    ''' </summary>
    Public Property WagesReported() As String
        Get
            Return _WagesReported
        End Get
        Set(ByVal value As String)
            _WagesReported = value
        End Set
    End Property
    Private _WagesCorrect As String
    Public Property WagesCorrect() As String
        Get
            Return _WagesCorrect
        End Get
        Set(ByVal value As String)
            _WagesCorrect = value
        End Set
    End Property
    Private _FederalTaxReported As String
    ''' <summary>
    ''' The federal tax pair takes slots 6 and 7. YearCorrected sits at slot 8, between this pair
    ''' and the social security wages pair.
    ''' </summary>
    Public Property FederalTaxReported() As String
        Get
            Return _FederalTaxReported
        End Get
        Set(ByVal value As String)
            _FederalTaxReported = value
        End Set
    End Property
    Private _FederalTaxCorrect As String
    Public Property FederalTaxCorrect() As String
        Get
            Return _FederalTaxCorrect
        End Get
        Set(ByVal value As String)
            _FederalTaxCorrect = value
        End Set
    End Property


    Private _SSwagesReported As String
    ''' <summary>
    ''' Social security wages, reported and corrected, go to slots 9 and 10 on both save paths, as
    ''' text.
    ''' </summary>
    Public Property SSwagesReported() As String
        Get
            Return _SSwagesReported
        End Get
        Set(ByVal value As String)
            _SSwagesReported = value
        End Set
    End Property
    Private _SSwagesCorrect As String
    Public Property SSwagesCorrect() As String
        Get
            Return _SSwagesCorrect
        End Get
        Set(ByVal value As String)
            _SSwagesCorrect = value
        End Set
    End Property
    Private _SStaxReported As String
    ''' <summary>
    ''' The social security tax pair fills slots 11 and 12. Like every amount here, it is sent as
    ''' the exact string held.
    ''' </summary>
    Public Property SStaxReported() As String
        Get
            Return _SStaxReported
        End Get
        Set(ByVal value As String)
            _SStaxReported = value
        End Set
    End Property
    Private _SStaxCorrect As String
    Public Property SStaxCorrect() As String
        Get
            Return _SStaxCorrect
        End Get
        Set(ByVal value As String)
            _SStaxCorrect = value
        End Set
    End Property

    Private _MedicareWagesReported As String
    ''' <summary>
    ''' Medicare wages use slots 13 and 14. A blank and a "0" reach the procedure as different
    ''' strings, because this class does not normalise them.
    ''' </summary>
    Public Property MedicareWagesReported() As String
        Get
            Return _MedicareWagesReported
        End Get
        Set(ByVal value As String)
            _MedicareWagesReported = value
        End Set
    End Property
    Private _MedicareWagesCorrect As String
    Public Property MedicareWagesCorrect() As String
        Get
            Return _MedicareWagesCorrect
        End Get
        Set(ByVal value As String)
            _MedicareWagesCorrect = value
        End Set
    End Property
    Private _MedicareTaxReported As String
    ''' <summary>
    ''' The Medicare tax pair goes to slots 15 and 16.
    ''' </summary>
    Public Property MedicareTaxReported() As String
        Get
            Return _MedicareTaxReported
        End Get
        Set(ByVal value As String)
            _MedicareTaxReported = value
        End Set
    End Property
    Private _MedicareTaxCorrect As String
    Public Property MedicareTaxCorrect() As String
        Get
            Return _MedicareTaxCorrect
        End Get
        Set(ByVal value As String)
            _MedicareTaxCorrect = value
        End Set
    End Property

    Private _SStipsReported As String
    ''' <summary>
    ''' Social security tips use slots 17 and 18. The allocated tips pair that follows takes 19 and
    ''' 20.
    ''' </summary>
    Public Property SStipsReported() As String
        Get
            Return _SStipsReported
        End Get
        Set(ByVal value As String)
            _SStipsReported = value
        End Set
    End Property
    Private _SStipsCorrect As String
    Public Property SStipsCorrect() As String
        Get
            Return _SStipsCorrect
        End Get
        Set(ByVal value As String)
            _SStipsCorrect = value
        End Set
    End Property
    Private _AllocatedTipsReported As String
    ''' <summary>
    ''' The allocated tips pair fills slots 19 and 20 on both save paths.
    ''' </summary>
    Public Property AllocatedTipsReported() As String
        Get
            Return _AllocatedTipsReported
        End Get
        Set(ByVal value As String)
            _AllocatedTipsReported = value
        End Set
    End Property
    Private _AllocatedTipsCorrect As String
    Public Property AllocatedTipsCorrect() As String
        Get
            Return _AllocatedTipsCorrect
        End Get
        Set(ByVal value As String)
            _AllocatedTipsCorrect = value
        End Set
    End Property

    Private _DependentCareReported As String
    ''' <summary>
    ''' Dependent care benefits go to slots 21 and 22.
    ''' </summary>
    Public Property DependentCareReported() As String
        Get
            Return _DependentCareReported
        End Get
        Set(ByVal value As String)
            _DependentCareReported = value
        End Set
    End Property
    Private _DependentCareCorrect As String
    Public Property DependentCareCorrect() As String
        Get
            Return _DependentCareCorrect
        End Get
        Set(ByVal value As String)
            _DependentCareCorrect = value
        End Set
    End Property

    Private _NonqualifiedPlansReported As String
    ''' <summary>
    ''' The nonqualified plans pair takes slots 23 and 24, the last of the contiguous money slots
    ''' before the code and amount groups.
    ''' </summary>
    Public Property NonqualifiedPlansReported() As String
        Get
            Return _NonqualifiedPlansReported
        End Get
        Set(ByVal value As String)
            _NonqualifiedPlansReported = value
        End Set
    End Property
    Private _NonqualifiedPlansCorrect As String
    Public Property NonqualifiedPlansCorrect() As String
        Get
            Return _NonqualifiedPlansCorrect
        End Get
        Set(ByVal value As String)
            _NonqualifiedPlansCorrect = value
        End Set
    End Property

    Private _ReportedCodeA As String
    ''' <summary>
    ''' The CodeA pair is placed at slots 95 and 96 rather than next to codes B to D at 25 to 30.
    ''' Both branches use these same two slots.
    ''' </summary>
    Public Property ReportedCodeA() As String
        Get
            Return _ReportedCodeA
        End Get
        Set(ByVal value As String)
            _ReportedCodeA = value
        End Set
    End Property

    Private _CorrectCodeA As String
    Public Property CorrectCodeA() As String
        Get
            Return _CorrectCodeA
        End Get
        Set(ByVal value As String)
            _CorrectCodeA = value
        End Set
    End Property
    Private _ReportedCodeB As String
    ''' <summary>
    ''' Codes B, C and D, reported then corrected, fill slots 25 to 30 in that order.
    ''' </summary>
    Public Property ReportedCodeB() As String
        Get
            Return _ReportedCodeB
        End Get
        Set(ByVal value As String)
            _ReportedCodeB = value
        End Set
    End Property

    Private _CorrectCodeB As String
    Public Property CorrectCodeB() As String
        Get
            Return _CorrectCodeB
        End Get
        Set(ByVal value As String)
            _CorrectCodeB = value
        End Set
    End Property
    Private _ReportedCodeC As String
    ''' <summary>
    ''' The CodeC pair goes to slots 27 and 28.
    ''' </summary>
    Public Property ReportedCodeC() As String
        Get
            Return _ReportedCodeC
        End Get
        Set(ByVal value As String)
            _ReportedCodeC = value
        End Set
    End Property

    Private _CorrectCodeC As String
    Public Property CorrectCodeC() As String
        Get
            Return _CorrectCodeC
        End Get
        Set(ByVal value As String)
            _CorrectCodeC = value
        End Set
    End Property
    Private _ReportedCodeD As String
    ''' <summary>
    ''' The CodeD pair takes slots 29 and 30, directly before the amount pairs begin at 31.
    ''' </summary>
    Public Property ReportedCodeD() As String
        Get
            Return _ReportedCodeD
        End Get
        Set(ByVal value As String)
            _ReportedCodeD = value
        End Set
    End Property

    Private _CorrectCodeD As String
    Public Property CorrectCodeD() As String
        Get
            Return _CorrectCodeD
        End Get
        Set(ByVal value As String)
            _CorrectCodeD = value
        End Set
    End Property
    Private _ReportedAmtA As String
    ''' <summary>
    ''' The amount for code A sits in slots 31 and 32, even though its code pair sits at 95 and 96.
    ''' Code and amount are linked only by their names, not by adjacent slots.
    ''' </summary>
    Public Property ReportedAmtA() As String
        Get
            Return _ReportedAmtA
        End Get
        Set(ByVal value As String)
            _ReportedAmtA = value
        End Set
    End Property

    Private _CorrectAmtA As String
    Public Property CorrectAmtA() As String
        Get
            Return _CorrectAmtA
        End Get
        Set(ByVal value As String)
            _CorrectAmtA = value
        End Set
    End Property
    Private _ReportedAmtB As String
    ''' <summary>
    ''' The AmtB pair goes to slots 33 and 34.
    ''' </summary>
    Public Property ReportedAmtB() As String
        Get
            Return _ReportedAmtB
        End Get
        Set(ByVal value As String)
            _ReportedAmtB = value
        End Set
    End Property

    Private _CorrectAmtB As String
    Public Property CorrectAmtB() As String
        Get
            Return _CorrectAmtB
        End Get
        Set(ByVal value As String)
            _CorrectAmtB = value
        End Set
    End Property
    Private _ReportedAmtC As String
    ''' <summary>
    ''' The AmtC pair goes to slots 35 and 36.
    ''' </summary>
    Public Property ReportedAmtC() As String
        Get
            Return _ReportedAmtC
        End Get
        Set(ByVal value As String)
            _ReportedAmtC = value
        End Set
    End Property

    Private _CorrectAmtC As String
    Public Property CorrectAmtC() As String
        Get
            Return _CorrectAmtC
        End Get
        Set(ByVal value As String)
            _CorrectAmtC = value
        End Set
    End Property
    Private _ReportedAmtD As String
    ''' <summary>
    ''' The AmtD pair takes slots 37 and 38, which closes the run that starts at 25.
    ''' </summary>
    Public Property ReportedAmtD() As String
        Get
            Return _ReportedAmtD
        End Get
        Set(ByVal value As String)
            _ReportedAmtD = value
        End Set
    End Property

    Private _CorrectAmtD As String
    Public Property CorrectAmtD() As String
        Get
            Return _CorrectAmtD
        End Get
        Set(ByVal value As String)
            _CorrectAmtD = value
        End Set
    End Property

    Private _ReportedCodeAyear As String
    Public Property ReportedCodeAyear() As String
        Get
            Return _ReportedCodeAyear
        End Get
        Set(ByVal value As String)
            _ReportedCodeAyear = value
        End Set
    End Property

    Private _CorrectCodeAyear As String
    Public Property CorrectCodeAyear() As String
        Get
            Return _CorrectCodeAyear
        End Get
        Set(ByVal value As String)
            _CorrectCodeAyear = value
        End Set
    End Property
    Private _ReportedCodeBYear As String
    Public Property ReportedCodeBYear() As String
        Get
            Return _ReportedCodeBYear
        End Get
        Set(ByVal value As String)
            _ReportedCodeBYear = value
        End Set
    End Property

    Private _CorrectCodeBYear As String
    Public Property CorrectCodeBYear() As String
        Get
            Return _CorrectCodeBYear
        End Get
        Set(ByVal value As String)
            _CorrectCodeBYear = value
        End Set
    End Property
    Private _ReportedCodeCYear As String
    Public Property ReportedCodeCYear() As String
        Get
            Return _ReportedCodeCYear
        End Get
        Set(ByVal value As String)
            _ReportedCodeCYear = value
        End Set
    End Property

    Private _CorrectCodeCYear As String
    Public Property CorrectCodeCYear() As String
        Get
            Return _CorrectCodeCYear
        End Get
        Set(ByVal value As String)
            _CorrectCodeCYear = value
        End Set
    End Property
    Private _ReportedCodeDYear As String
    Public Property ReportedCodeDYear() As String
        Get
            Return _ReportedCodeDYear
        End Get
        Set(ByVal value As String)
            _ReportedCodeDYear = value
        End Set
    End Property

    Private _CorrectCodeDYear As String
    Public Property CorrectCodeDYear() As String
        Get
            Return _CorrectCodeDYear
        End Get
        Set(ByVal value As String)
            _CorrectCodeDYear = value
        End Set
    End Property
    ''' <summary>
    ''' These Boolean flags reach the procedures as SqlParameter values of type Boolean, which
    ''' SqlClient maps to bit.
    ''' </summary>
    Private _IsStatutoryEmployeeReported As Boolean
    ''' <summary>
    ''' The statutory employee pair is slots 47 and 48. A Boolean field starts as False, so a flag
    ''' the caller never sets is saved as False.
    ''' </summary>
    Public Property IsStatutoryEmployeeReported() As Boolean
        Get
            Return _IsStatutoryEmployeeReported
        End Get
        Set(ByVal value As Boolean)
            _IsStatutoryEmployeeReported = value
        End Set
    End Property
    Private _IsStatutoryEmployeeCorrect As Boolean
    Public Property IsStatutoryEmployeeCorrect() As Boolean
        Get
            Return _IsStatutoryEmployeeCorrect
        End Get
        Set(ByVal value As Boolean)
            _IsStatutoryEmployeeCorrect = value
        End Set
    End Property

    Private _IsRetirementPlanReported As Boolean
    ''' <summary>
    ''' The retirement plan pair takes slots 49 and 50, sent as Boolean values.
    ''' </summary>
    Public Property IsRetirementPlanReported() As Boolean
        Get
            Return _IsRetirementPlanReported
        End Get
        Set(ByVal value As Boolean)
            _IsRetirementPlanReported = value
        End Set
    End Property
    Private _IsRetirementPlanCorrect As Boolean
    Public Property IsRetirementPlanCorrect() As Boolean
        Get
            Return _IsRetirementPlanCorrect
        End Get
        Set(ByVal value As Boolean)
            _IsRetirementPlanCorrect = value
        End Set
    End Property
    Private _IsThirdPartySickPayReported As Boolean
    ''' <summary>
    ''' The third-party sick pay pair goes to slots 51 and 52.
    ''' </summary>
    Public Property IsThirdPartySickPayReported() As Boolean
        Get
            Return _IsThirdPartySickPayReported
        End Get
        Set(ByVal value As Boolean)
            _IsThirdPartySickPayReported = value
        End Set
    End Property
    Private _IsThirdPartySickPayCorrect As Boolean
    Public Property IsThirdPartySickPayCorrect() As Boolean
        Get
            Return _IsThirdPartySickPayCorrect
        End Get
        Set(ByVal value As Boolean)
            _IsThirdPartySickPayCorrect = value
        End Set
    End Property

    Private _OtherLine1Reported As String
    ''' <summary>
    ''' The three "other" lines, reported and corrected, fill slots 53 to 58 in line order, as free
    ''' text.
    ''' </summary>
    Public Property OtherLine1Reported() As String
        Get
            Return _OtherLine1Reported
        End Get
        Set(ByVal value As String)
            _OtherLine1Reported = value
        End Set
    End Property

    Private _OtherLine1Correct As String
    Public Property OtherLine1Correct() As String
        Get
            Return _OtherLine1Correct
        End Get
        Set(ByVal value As String)
            _OtherLine1Correct = value
        End Set
    End Property
    Private _OtherLine2Reported As String
    Public Property OtherLine2Reported() As String
        Get
            Return _OtherLine2Reported
        End Get
        Set(ByVal value As String)
            _OtherLine2Reported = value
        End Set
    End Property

    Private _OtherLine2Correct As String
    Public Property OtherLine2Correct() As String
        Get
            Return _OtherLine2Correct
        End Get
        Set(ByVal value As String)
            _OtherLine2Correct = value
        End Set
    End Property
    Private _OtherLine3Reported As String
    Public Property OtherLine3Reported() As String
        Get
            Return _OtherLine3Reported
        End Get
        Set(ByVal value As String)
            _OtherLine3Reported = value
        End Set
    End Property

    Private _OtherLine3Correct As String
    Public Property OtherLine3Correct() As String
        Get
            Return _OtherLine3Correct
        End Get
        Set(ByVal value As String)
            _OtherLine3Correct = value
        End Set
    End Property
    ''' <summary>
    ''' RetrievePayerData overwrites this and StateId1Reported with the filer's first state row. It
    ''' sets both to empty strings when the filer has no state row.
    ''' </summary>
    Private _StateCode1Reported As String
    ''' <summary>
    ''' Slots 59 and 60. A value the user types here is lost if RetrievePayerData runs again
    ''' afterwards, because that call overwrites it.
    ''' </summary>
    Public Property StateCode1Reported() As String
        Get
            Return _StateCode1Reported
        End Get
        Set(ByVal value As String)
            _StateCode1Reported = value
        End Set
    End Property

    Private _StateCode1Correct As String
    ''' <summary>
    ''' The corrected state code is never seeded. It holds only what the caller sets.
    ''' </summary>
    Public Property StateCode1Correct() As String
        Get
            Return _StateCode1Correct
        End Get
        Set(ByVal value As String)
            _StateCode1Correct = value
        End Set
    End Property
    Private _StateId1Reported As String
    ''' <summary>
    ''' The StateId1 pair takes slots 61 and 62. RetrievePayerData fills the reported side from the
    ''' StateID column, trimmed.
    ''' </summary>
    Public Property StateId1Reported() As String
        Get
            Return _StateId1Reported
        End Get
        Set(ByVal value As String)
            _StateId1Reported = value
        End Set
    End Property

    Private _StateId1Correct As String
    Public Property StateId1Correct() As String
        Get
            Return _StateId1Correct
        End Get
        Set(ByVal value As String)
            _StateId1Correct = value
        End Set
    End Property
    Private _AmtStateWages1Reported As String
    ''' <summary>
    ''' The first state wages pair takes slots 63 and 64. The state tax, local wages and local tax
    ''' pairs that follow run through slot 70.
    ''' </summary>
    Public Property AmtStateWages1Reported() As String
        Get
            Return _AmtStateWages1Reported
        End Get
        Set(ByVal value As String)
            _AmtStateWages1Reported = value
        End Set
    End Property

    Private _AmtStateWages1Correct As String
    Public Property AmtStateWages1Correct() As String
        Get
            Return _AmtStateWages1Correct
        End Get
        Set(ByVal value As String)
            _AmtStateWages1Correct = value
        End Set
    End Property
    Private _AmtStateTax1Reported As String
    ''' <summary>
    ''' The first state tax pair uses slots 65 and 66.
    ''' </summary>
    Public Property AmtStateTax1Reported() As String
        Get
            Return _AmtStateTax1Reported
        End Get
        Set(ByVal value As String)
            _AmtStateTax1Reported = value
        End Set
    End Property

    Private _AmtStateTax1Correct As String
    Public Property AmtStateTax1Correct() As String
        Get
            Return _AmtStateTax1Correct
        End Get
        Set(ByVal value As String)
            _AmtStateTax1Correct = value
        End Set
    End Property

    Private _AmtLocalWages1Reported As String
    ''' <summary>
    ''' The first local wages pair uses slots 67 and 68.
    ''' </summary>
    Public Property AmtLocalWages1Reported() As String
        Get
            Return _AmtLocalWages1Reported
        End Get
        Set(ByVal value As String)
            _AmtLocalWages1Reported = value
        End Set
    End Property

    Private _AmtLocalWages1Correct As String
    Public Property AmtLocalWages1Correct() As String
        Get
            Return _AmtLocalWages1Correct
        End Get
        Set(ByVal value As String)
            _AmtLocalWages1Correct = value
        End Set
    End Property

    Private _AmtLocalTax1Reported As String
    ''' <summary>
    ''' The first local tax pair uses slots 69 and 70.
    ''' </summary>
    Public Property AmtLocalTax1Reported() As String
        Get
            Return _AmtLocalTax1Reported
        End Get
        Set(ByVal value As String)
            _AmtLocalTax1Reported = value
        End Set
    End Property

    Private _AmtLocalTax1Correct As String
    Public Property AmtLocalTax1Correct() As String
        Get
            Return _AmtLocalTax1Correct
        End Get
        Set(ByVal value As String)
            _AmtLocalTax1Correct = value
        End Set
    End Property

    Private _LocalityName1Reported As String
    ''' <summary>
    ''' The first locality name pair takes slots 71 and 72, closing the first state block.
    ''' </summary>
    Public Property LocalityName1Reported() As String
        Get
            Return _LocalityName1Reported
        End Get
        Set(ByVal value As String)
            _LocalityName1Reported = value
        End Set
    End Property

    Private _LocalityName1Correct As String
    Public Property LocalityName1Correct() As String
        Get
            Return _LocalityName1Correct
        End Get
        Set(ByVal value As String)
            _LocalityName1Correct = value
        End Set
    End Property
    Private _StateCode2Reported As String
    ''' <summary>
    ''' The second state block starts here at slots 73 and 74. Unlike the first block,
    ''' RetrievePayerData never seeds it.
    ''' </summary>
    Public Property StateCode2Reported() As String
        Get
            Return _StateCode2Reported
        End Get
        Set(ByVal value As String)
            _StateCode2Reported = value
        End Set
    End Property

    Private _StateCode2Correct As String
    Public Property StateCode2Correct() As String
        Get
            Return _StateCode2Correct
        End Get
        Set(ByVal value As String)
            _StateCode2Correct = value
        End Set
    End Property
    Private _StateId2Reported As String
    ''' <summary>
    ''' The second state ID pair takes slots 75 and 76.
    ''' </summary>
    Public Property StateId2Reported() As String
        Get
            Return _StateId2Reported
        End Get
        Set(ByVal value As String)
            _StateId2Reported = value
        End Set
    End Property

    Private _StateId2Correct As String
    Public Property StateId2Correct() As String
        Get
            Return _StateId2Correct
        End Get
        Set(ByVal value As String)
            _StateId2Correct = value
        End Set
    End Property
    Private _AmtStateWages2Reported As String
    ''' <summary>
    ''' The second state wages pair uses slots 77 and 78.
    ''' </summary>
    Public Property AmtStateWages2Reported() As String
        Get
            Return _AmtStateWages2Reported
        End Get
        Set(ByVal value As String)
            _AmtStateWages2Reported = value
        End Set
    End Property

    Private _AmtStateWages2Correct As String
    Public Property AmtStateWages2Correct() As String
        Get
            Return _AmtStateWages2Correct
        End Get
        Set(ByVal value As String)
            _AmtStateWages2Correct = value
        End Set
    End Property

    Private _AmtStateTax2Reported As String
    ''' <summary>
    ''' The second state tax pair uses slots 79 and 80.
    ''' </summary>
    Public Property AmtStateTax2Reported() As String
        Get
            Return _AmtStateTax2Reported
        End Get
        Set(ByVal value As String)
            _AmtStateTax2Reported = value
        End Set
    End Property

    Private _AmtStateTax2Correct As String
    Public Property AmtStateTax2Correct() As String
        Get
            Return _AmtStateTax2Correct
        End Get
        Set(ByVal value As String)
            _AmtStateTax2Correct = value
        End Set
    End Property

    Private _AmtLocalWages2Reported As String
    ''' <summary>
    ''' The second local wages pair uses slots 81 and 82.
    ''' </summary>
    Public Property AmtLocalWages2Reported() As String
        Get
            Return _AmtLocalWages2Reported
        End Get
        Set(ByVal value As String)
            _AmtLocalWages2Reported = value
        End Set
    End Property

    Private _AmtLocalWages2Correct As String
    Public Property AmtLocalWages2Correct() As String
        Get
            Return _AmtLocalWages2Correct
        End Get
        Set(ByVal value As String)
            _AmtLocalWages2Correct = value
        End Set
    End Property

    Private _AmtLocalTax2Reported As String
    ''' <summary>
    ''' Sent from slot 39 on both paths, far from its partner AmtLocalTax2Correct at slot 83.
    ''' </summary>
    Public Property AmtLocalTax2Reported() As String
        Get
            Return _AmtLocalTax2Reported
        End Get
        Set(ByVal value As String)
            _AmtLocalTax2Reported = value
        End Set
    End Property

    Private _AmtLocalTax2Correct As String
    ''' <summary>
    ''' Slot 83 on both save paths, while the reported side uses slot 39.
    ''' </summary>
    Public Property AmtLocalTax2Correct() As String
        Get
            Return _AmtLocalTax2Correct
        End Get
        Set(ByVal value As String)
            _AmtLocalTax2Correct = value
        End Set
    End Property

    Private _LocalityName2Reported As String
    ''' <summary>
    ''' The locality name pair for the second state takes slots 84 and 85. Leaving out ByVal in the
    ''' setter changes nothing, because Visual Basic passes by value by default.
    ''' </summary>
    Public Property LocalityName2Reported() As String
        Get
            Return _LocalityName2Reported
        End Get
        Set(value As String)
            _LocalityName2Reported = value
        End Set
    End Property

    Private _YearCorrected As String
    Public Property YearCorrected() As String
        Get
            Return _YearCorrected
        End Get
        Set(value As String)
            _YearCorrected = value
        End Set
    End Property


    Private _LocalityName2Correct As String
    Public Property LocalityName2Correct() As String
        Get
            Return _LocalityName2Correct
        End Get
        Set(ByVal value As String)
            _LocalityName2Correct = value
        End Set
    End Property

    Private _IsPrinted As Boolean
    Public Property IsPrinted() As Boolean
        Get
            Return _IsPrinted
        End Get
        Set(ByVal value As Boolean)
            _IsPrinted = value
        End Set
    End Property

    Private _ClientId As String
    ''' <summary>
    ''' UpdateTaxData neither reads nor sets this property. The ClientId it saves comes from TransId
    ''' on update and from its local counter on create.
    ''' </summary>
    Public Property ClientId() As String
        Get
            Return _ClientId
        End Get
        Set(ByVal value As String)
            _ClientId = value
        End Set
    End Property

    Private _IsFinished As Boolean
    Public Property IsFinished() As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    Private _IsEFile As Boolean
    Public Property IsEFile() As Boolean
        Get
            Return _IsEFile
        End Get
        Set(ByVal value As Boolean)
            _IsEFile = value
        End Set
    End Property

    Private _Corr_SSN As String
    ''' <summary>
    ''' Encrypted with DataEncryption.Encrypt into slot 97 at save time, like ReportedSSN. It is
    ''' kept here in plain text until then.
    ''' </summary>
    Public Property Corr_SSN() As String
        Get
            Return _Corr_SSN
        End Get
        Set(ByVal value As String)
            _Corr_SSN = value
        End Set
    End Property

    Private _Corr_FirstName As String
    ''' <summary>
    ''' The corrected name parts take slots 98 to 101, first name through suffix, and are sent
    ''' unencrypted.
    ''' </summary>
    Public Property Corr_FirstName() As String
        Get
            Return _Corr_FirstName
        End Get
        Set(ByVal value As String)
            _Corr_FirstName = value
        End Set
    End Property

    Private _Corr_MI As String
    Public Property Corr_MI() As String
        Get
            Return _Corr_MI
        End Get
        Set(ByVal value As String)
            _Corr_MI = value
        End Set
    End Property

    Private _Corr_LastName As String
    Public Property Corr_LastName() As String
        Get
            Return _Corr_LastName
        End Get
        Set(ByVal value As String)
            _Corr_LastName = value
        End Set
    End Property

    Private _Corr_Suffix As String
    Public Property Corr_Suffix() As String
        Get
            Return _Corr_Suffix
        End Get
        Set(ByVal value As String)
            _Corr_Suffix = value
        End Set
    End Property

    Private _Address1 As String
    ''' <summary>
    ''' The address fields fill slots 102 to 107, the last indexes of the save array. Index 107 is
    ''' the upper bound declared by Dim sqlParameters(107) on both paths.
    ''' </summary>
    Public Property Address1() As String
        Get
            Return _Address1
        End Get
        Set(ByVal value As String)
            _Address1 = value
        End Set
    End Property

    Private _Address2 As String
    Public Property Address2() As String
        Get
            Return _Address2
        End Get
        Set(ByVal value As String)
            _Address2 = value
        End Set
    End Property

    Private _AddressCity As String
    Public Property AddressCity() As String
        Get
            Return _AddressCity
        End Get
        Set(ByVal value As String)
            _AddressCity = value
        End Set
    End Property

    Private _AddressStateOrProvince As String
    Public Property AddressStateOrProvince() As String
        Get
            Return _AddressStateOrProvince
        End Get
        Set(ByVal value As String)
            _AddressStateOrProvince = value
        End Set
    End Property

    Private _AddressCountryCode As String
    Public Property AddressCountryCode() As String
        Get
            Return _AddressCountryCode
        End Get
        Set(ByVal value As String)
            _AddressCountryCode = value
        End Set
    End Property

    Private _AddressPostalCode As String
    ''' <summary>
    ''' Slot 107, the highest index. A new save field needs a larger bound in both branches.
    ''' </summary>
    Public Property AddressPostalCode() As String
        Get
            Return _AddressPostalCode
        End Get
        Set(ByVal value As String)
            _AddressPostalCode = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' The base class receives the recipient view model. The table name must be set here before any
    ''' load, save or delete, because all of them send it or depend on it.
    ''' </summary>
    Sub New(ByVal CurrentRecipientVM As RecipientVM)
        ' Visual Basic requires MyBase.New to be the first statement of a constructor, so the base
        ' receives the recipient view model before strSQL and FormTableName are assigned.
        MyBase.New(CurrentRecipientVM)
        ' Each instance gets its own builder, so strSQL is not Nothing once construction finishes.
        strSQL = New StringBuilder
        ' Sent verbatim as @FormTable by Delete and RetrieveTaxData. Changing it redirects those
        ' calls, while the ClientId numbering in UpdateTaxData still queries IrsFormDataW2c
        ' through _Context.
        FormTableName = "IrsFormDataW2C"
    End Sub

    ''' <summary>
    ''' Deletes the current form. It shows a confirmation only when the procedure reports at least
    ''' one affected row. Any exception is shown to the user and not rethrown.
    ''' </summary>
    Public Overrides Function Delete() As String
        ' On success the function ends without a Return, so the caller gets Nothing. Only the
        ' failure path returns text, which lets a caller treat any non-Nothing result as the error
        ' message.
        Try
            ' A Visual Basic array bound is the upper index, not the length, so (3) allocates
            ' slots 0 to 3.
            Dim SQLParameters(3) As SqlParameter
            ' Carries FormTableName, which for this class is the W2C table set in the constructor.
            SQLParameters(0) = New SqlParameter("@FormTable", FormTableName)
            ' The form is identified by TransId, sent as @ClientId, together with RecipientId.
            SQLParameters(1) = New SqlParameter("@ClientId", TransId)
            ' The property value is used, not an argument, so RecipientId and TransId must both be
            ' set before Delete is called.
            SQLParameters(2) = New SqlParameter("@RecipientId", RecipientId)
            ' The integer returned by DBUtils.ExecuteNonQuery is the only thing the confirmation
            ' below depends on. It is compared with zero and used for nothing else.
            Dim retVal As Integer = Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormByRecipient", SQLParameters)
            ' When zero rows are affected nothing is shown, so a missing form looks the same to
            ' the user as a cancelled action.
            If (retVal > 0) Then
                Dim msg As String = "Tax form deleted."
                ' The dialog result goes into StringUtil.RetVar. Delete does not inspect it, so
                ' the button pressed has no effect on what Delete returns.
                StringUtil.RetVar = MyMsg.xMsgBox(msg, "W2C", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, String.Empty, String.Empty, "OK", Nothing, 0)
            End If
        Catch ex As Exception
            ' The error is shown in a message box and returned, not rethrown.
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads the filer's details into DtFiler and, as a side effect, seeds the first reported state
    ''' code and state ID from that filer's state setup.
    ''' </summary>
    Public Function RetrievePayerData(ByRef filerId As Integer) As DataTable
        ' filerId is declared ByRef but only read, so the caller's variable is not changed.
        Try
            ' Clear runs on the table from the previous call before DtFiler is replaced. Any
            ' caller still holding that earlier table sees it emptied.
            DtFiler.Clear()
            Dim SQLParameters(1) As SqlParameter
            ' The filer ID is the only input GetFilerInfo receives.
            SQLParameters(0) = New SqlParameter("@FilerId", filerId)
            ' Only the first result set is kept. If the DataSet holds no tables, Tables(0) throws
            ' and the catch path leaves the result as Nothing.
            DtFiler = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFilerInfo", SQLParameters).Tables(0)
            ' A new StateCodeVM is built on every call, so no state data carries over from an
            ' earlier filer.
            Dim tmpStateCodeVM As New StateCodeVM
            ' The filer ID is the only value handed to the StateCodeVM before GetStateCode is read
            ' below.
            tmpStateCodeVM.Filerld = filerId
            ' Only the first state row is used. Any further state rows for the filer are ignored
            ' here.
            If tmpStateCodeVM.GetStateCode.Rows.Count > 0 Then
                ' Trim removes leading and trailing spaces, so a code stored as "CA  " is kept as
                ' "CA". Later reads in the form then compare without padding.
                Me.StateCode1Reported = tmpStateCodeVM.GetStateCode.Rows(0).Item("StateCode").ToString.Trim
                Me.StateId1Reported = tmpStateCodeVM.GetStateCode.Rows(0).Item("StateID").ToString.Trim
            Else
                Me.StateCode1Reported = String.Empty
                Me.StateId1Reported = String.Empty
            End If
            Return DtFiler
        Catch ex As Exception
            ' After the message the function reaches its end without a Return, so the caller
            ' receives Nothing.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the country name for a code. On any failure it returns the code itself, so the
    ''' caller always gets a displayable string.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String

        ' The input is copied before the Try so the catch can hand it back unchanged, and that
        ' includes Nothing when Nothing was passed in.
        Dim resultCode As String = CountryCode
        Try
            ' When no row matches, FirstOrDefault yields Nothing and calling ToString on it
            ' throws. The catch then returns the input, so an unknown code such as "ZZ" comes back
            ' as "ZZ".
            Dim DescShort As String = (From form In _Context.lkupCountries
                                       Where form.Code = CountryCode
                                       Select form.Name).FirstOrDefault.ToString
            ' With a match, the first Name the query yields is returned. The query has no Order
            ' By, so if several rows share one code, which name comes first is not fixed here.
            Return DescShort
        Catch ex As Exception
            ' Any other failure in the query, such as a context or connection error, also lands
            ' here and returns the code unchanged.
            Return resultCode
        End Try

    End Function


    Public Function RetrieveTaxData(ByRef RecipientId As Integer, ByRef FilerId As Integer, ByRef Transaction As String) As DataTable
        Try
            ' DtTax is shared with RetrieveRecipientData. Each call empties the table the other
            ' call returned and then replaces it.
            DtTax.Clear()
            ' Four slots, 0 to 3, and all four are filled below.
            Dim SQLParameters(3) As SqlParameter
            SQLParameters(0) = New SqlParameter("@RecipientId", RecipientId)
            SQLParameters(1) = New SqlParameter("@FilerId", FilerId)
            SQLParameters(2) = New SqlParameter("@ClientId", Transaction)
            ' Without @FormTable the shared RetrieveTaxData procedure would not know to read the
            ' W2C table.
            SQLParameters(3) = New SqlParameter("@FormTable", FormTableName)
            ' Only the first result set is kept. A call that returns no result sets throws at
            ' Tables(0) and ends in the catch.
            DtTax = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "RetrieveTaxData", SQLParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            ' On failure the caller receives Nothing after the message box.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the recipient row for this filer into DtTax, replacing any tax data loaded before.
    ''' </summary>
    Public Function RetrieveRecipientData(ByRef RecipientId As Integer, ByRef FilerId As Integer) As DataTable
        Try
            ' The table returned by an earlier RetrieveTaxData call is emptied here, because both
            ' methods use DtTax.
            DtTax.Clear()
            Dim SQLParameters(2) As SqlParameter
            SQLParameters(0) = New SqlParameter("@FilerId", FilerId)
            SQLParameters(1) = New SqlParameter("@RecipientId", RecipientId)
            ' The recipient row lands in DtTax, not in a separate table, so code that reads DtTax
            ' after this call sees recipient columns rather than form columns.
            DtTax = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientByFilerAndRecipient", SQLParameters).Tables(0)
            Return DtTax
        Catch ex As Exception
            ' On failure the caller receives Nothing after the message box.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves the form by updating it when TransId is set and creating it otherwise. It returns a
    ''' dictionary that is empty unless the database call threw.
    ''' </summary>
    Public Function UpdateTaxData() As Dictionary(Of String, String)

        ' Created before any database work so one object can be returned from both paths. Callers
        ' test its Count to learn whether the save threw.
        Dim errors As New Dictionary(Of String, String)
        ' The next ClientId is one more than the value this query ranks first for the recipient.
        ' With no earlier W2C row j becomes "1". With a top value of "7" it becomes "8".
        Dim j = (From form In _Context.IrsFormDataW2c
                 Where form.RecipientId = RecipientId
                 Order By form.ClientId.Length Descending, form.ClientId Descending
                 Take 1
                 Select form.ClientId).FirstOrDefault
        ' This numbering runs before the Try. If the stored ClientId is not numeric, Integer.Parse
        ' throws to the caller instead of being added to the errors dictionary.
        If String.IsNullOrWhiteSpace(j) Then
            ' j holds text, taken from the ClientId query, so with implicit conversion this stores
            ' "1" rather than an integer.
            j = 1
        Else
            ' Ordering by length first ranks digit strings numerically. With stored "9" and "10",
            ' "10" is longer and is taken, so j becomes "11". Plain text ordering would rank "9"
            ' first and give "10" again.
            j = Integer.Parse(j) + 1
        End If

        ' Building the parameters also happens inside the Try. A failure while preparing values,
        ' for example in DataEncryption.Encrypt, is reported through the errors dictionary rather
        ' than thrown.
        Try
            ' A non-empty TransId takes the update path with UpdateFormW2C. An empty one takes the
            ' create path with CreateFormW2C.
            If Not String.IsNullOrWhiteSpace(TransId) Then
                ' On update the form keeps its existing ClientId, so the number computed above is
                ' discarded.
                j = TransId
                ' Slots 0 to 107. Both branches must fill the same slots with the same names. A
                ' new field has to be added in both, or creates and updates will send different
                ' parameter sets.
                Dim sqlParameters(107) As SqlParameter
                sqlParameters(1) = New SqlParameter("@IsCorrectedNameOrSSN", IsCorrectedNameOrSSN)
                ' Both SSNs, reported and corrected, are encrypted before they leave this class.
                ' All other values, names included, are sent as entered.
                sqlParameters(2) = New SqlParameter("@ReportedSSN", DataEncryption.Encrypt(ReportedSSN))
                sqlParameters(3) = New SqlParameter("@ReportedName", ReportedName)
                sqlParameters(4) = New SqlParameter("@WagesReported", WagesReported)
                sqlParameters(5) = New SqlParameter("@WagesCorrect", WagesCorrect)
                sqlParameters(6) = New SqlParameter("@FederalTaxReported", FederalTaxReported)
                sqlParameters(7) = New SqlParameter("@FederalTaxCorrect", FederalTaxCorrect)
                ' Slot numbers do not follow property order. YearCorrected sits at 8, between the
                ' federal tax pair and the social security wages pair.
                sqlParameters(8) = New SqlParameter("@YearCorrected", YearCorrected)
                sqlParameters(9) = New SqlParameter("@SSwagesReported", SSwagesReported)
                sqlParameters(10) = New SqlParameter("@SSwagesCorrect", SSwagesCorrect)
                sqlParameters(11) = New SqlParameter("@SStaxReported", SStaxReported)
                sqlParameters(12) = New SqlParameter("@SStaxCorrect", SStaxCorrect)
                sqlParameters(13) = New SqlParameter("@MedicareWagesReported", MedicareWagesReported)
                sqlParameters(14) = New SqlParameter("@MedicareWagesCorrect", MedicareWagesCorrect)
                sqlParameters(15) = New SqlParameter("@MedicareTaxReported", MedicareTaxReported)
                sqlParameters(16) = New SqlParameter("@MedicareTaxCorrect", MedicareTaxCorrect)
                sqlParameters(17) = New SqlParameter("@SStipsReported", SStipsReported)
                sqlParameters(18) = New SqlParameter("@SStipsCorrect", SStipsCorrect)
                sqlParameters(19) = New SqlParameter("@AllocatedTipsReported", AllocatedTipsReported)
                sqlParameters(20) = New SqlParameter("@AllocatedTipsCorrect", AllocatedTipsCorrect)
                sqlParameters(21) = New SqlParameter("@DependentCareReported", DependentCareReported)
                sqlParameters(22) = New SqlParameter("@DependentCareCorrect", DependentCareCorrect)
                sqlParameters(23) = New SqlParameter("@NonqualifiedPlansReported", NonqualifiedPlansReported)
                sqlParameters(24) = New SqlParameter("@NonqualifiedPlansCorrect", NonqualifiedPlansCorrect)
                ' The CodeA pair sits in slots 95 and 96, away from B to D. The stored procedure
                ' call matches on the @ names, not on slot numbers.
                sqlParameters(95) = New SqlParameter("@ReportedCodeA", ReportedCodeA)
                sqlParameters(96) = New SqlParameter("@CorrectCodeA", CorrectCodeA)

                ' Codes B to D come first here, then amounts A to D, filling 25 to 38 in that
                ' order on both paths.
                sqlParameters(25) = New SqlParameter("@ReportedCodeB", ReportedCodeB)
                sqlParameters(26) = New SqlParameter("@CorrectCodeB", CorrectCodeB)
                sqlParameters(27) = New SqlParameter("@ReportedCodeC", ReportedCodeC)
                sqlParameters(28) = New SqlParameter("@CorrectCodeC", CorrectCodeC)
                sqlParameters(29) = New SqlParameter("@ReportedCodeD", ReportedCodeD)
                sqlParameters(30) = New SqlParameter("@CorrectCodeD", CorrectCodeD)
                sqlParameters(31) = New SqlParameter("@ReportedAmtA", ReportedAmtA)
                sqlParameters(32) = New SqlParameter("@CorrectAmtA", CorrectAmtA)

                sqlParameters(33) = New SqlParameter("@ReportedAmtB", ReportedAmtB)
                sqlParameters(34) = New SqlParameter("@CorrectAmtB", CorrectAmtB)
                sqlParameters(35) = New SqlParameter("@ReportedAmtC", ReportedAmtC)
                sqlParameters(36) = New SqlParameter("@CorrectAmtC", CorrectAmtC)
                sqlParameters(37) = New SqlParameter("@ReportedAmtD", ReportedAmtD)
                sqlParameters(38) = New SqlParameter("@CorrectAmtD", CorrectAmtD)

                ' These flags go as Boolean values. Further down, @IsFinished and @IsPrinted are
                ' sent as the text "True" and "False".
                sqlParameters(47) = New SqlParameter("@IsStatutoryEmployeeReported", IsStatutoryEmployeeReported)
                sqlParameters(48) = New SqlParameter("@IsStatutoryEmployeeCorrect", IsStatutoryEmployeeCorrect)
                sqlParameters(49) = New SqlParameter("@IsRetirementPlanReported", IsRetirementPlanReported)
                sqlParameters(50) = New SqlParameter("@IsRetirementPlanCorrect", IsRetirementPlanCorrect)
                sqlParameters(51) = New SqlParameter("@IsThirdPartySickPayReported", IsThirdPartySickPayReported)
                sqlParameters(52) = New SqlParameter("@IsThirdPartySickPayCorrect", IsThirdPartySickPayCorrect)

                ' The other lines are sent in order 1, 2, 3, reported before corrected, in slots
                ' 53 to 58.
                sqlParameters(53) = New SqlParameter("@OtherLine1Reported", OtherLine1Reported)
                sqlParameters(54) = New SqlParameter("@OtherLine1Correct", OtherLine1Correct)
                sqlParameters(55) = New SqlParameter("@OtherLine2Reported", OtherLine2Reported)
                sqlParameters(56) = New SqlParameter("@OtherLine2Correct", OtherLine2Correct)
                sqlParameters(57) = New SqlParameter("@OtherLine3Reported", OtherLine3Reported)
                sqlParameters(58) = New SqlParameter("@OtherLine3Correct", OtherLine3Correct)

                ' These hold whatever RetrievePayerData last seeded, or what the caller wrote
                ' afterwards. Calling RetrievePayerData after the user has edited them replaces
                ' those edits before the save.
                sqlParameters(59) = New SqlParameter("@StateCode1Reported", StateCode1Reported)
                sqlParameters(60) = New SqlParameter("@StateCode1Correct", StateCode1Correct)
                sqlParameters(61) = New SqlParameter("@StateId1Reported", StateId1Reported)
                sqlParameters(62) = New SqlParameter("@StateId1Correct", StateId1Correct)

                ' The first state's wages and tax, then its local wages and tax, run from slot 63
                ' to slot 70 as text.
                sqlParameters(63) = New SqlParameter("@AmtStateWages1Reported", AmtStateWages1Reported)
                sqlParameters(64) = New SqlParameter("@AmtStateWages1Correct", AmtStateWages1Correct)
                sqlParameters(65) = New SqlParameter("@AmtStateTax1Reported", AmtStateTax1Reported)
                sqlParameters(66) = New SqlParameter("@AmtStateTax1Correct", AmtStateTax1Correct)
                sqlParameters(67) = New SqlParameter("@AmtLocalWages1Reported", AmtLocalWages1Reported)
                sqlParameters(68) = New SqlParameter("@AmtLocalWages1Correct", AmtLocalWages1Correct)
                sqlParameters(69) = New SqlParameter("@AmtLocalTax1Reported", AmtLocalTax1Reported)
                sqlParameters(70) = New SqlParameter("@AmtLocalTax1Correct", AmtLocalTax1Correct)
                sqlParameters(71) = New SqlParameter("@LocalityName1Reported", LocalityName1Reported)
                sqlParameters(72) = New SqlParameter("@LocalityName1Correct", LocalityName1Correct)
                ' The second state block starts at slot 73 and mirrors the first block's layout
                ' through slot 85, apart from AmtLocalTax2Reported at slot 39.
                sqlParameters(73) = New SqlParameter("@StateCode2Reported", StateCode2Reported)
                sqlParameters(74) = New SqlParameter("@StateCode2Correct", StateCode2Correct)
                sqlParameters(75) = New SqlParameter("@StateId2Reported", StateId2Reported)
                sqlParameters(76) = New SqlParameter("@StateId2Correct", StateId2Correct)

                sqlParameters(77) = New SqlParameter("@AmtStateWages2Reported", AmtStateWages2Reported)
                sqlParameters(78) = New SqlParameter("@AmtStateWages2Correct", AmtStateWages2Correct)
                sqlParameters(79) = New SqlParameter("@AmtStateTax2Reported", AmtStateTax2Reported)
                sqlParameters(80) = New SqlParameter("@AmtStateTax2Correct", AmtStateTax2Correct)
                sqlParameters(81) = New SqlParameter("@AmtLocalWages2Reported", AmtLocalWages2Reported)
                sqlParameters(82) = New SqlParameter("@AmtLocalWages2Correct", AmtLocalWages2Correct)
                ' AmtLocalTax2Reported uses slot 39 on both paths. Keep it in step with the create
                ' branch if slots are rearranged.
                sqlParameters(39) = New SqlParameter("@AmtLocalTax2Reported", AmtLocalTax2Reported)
                sqlParameters(83) = New SqlParameter("@AmtLocalTax2Correct", AmtLocalTax2Correct)
                sqlParameters(84) = New SqlParameter("@LocalityName2Reported", LocalityName2Reported)
                sqlParameters(85) = New SqlParameter("@LocalityName2Correct", LocalityName2Correct)

                ' Every save sends these fixed flag values. The IsEFile, IsFinished and IsPrinted
                ' properties are not read here, so a saved form is always marked finished, not
                ' printed and not e-filed.
                sqlParameters(86) = New SqlParameter("@IsEFIle", False)

                ' A string, not a Boolean, unlike @IsEFIle two slots earlier.
                sqlParameters(89) = New SqlParameter("@IsFinished", "True")
                ' On this path j holds TransId.
                sqlParameters(90) = New SqlParameter("@ClientId", j)
                ' The property value, which Delete and the ClientId numbering above also use.
                sqlParameters(91) = New SqlParameter("@RecipientId", RecipientId)

                sqlParameters(93) = New SqlParameter("@IsPrinted", "False")

                ' Encrypted like ReportedSSN. The corrected name parts in the next four slots stay
                ' plain text.
                sqlParameters(97) = New SqlParameter("@Corr_SSN", DataEncryption.Encrypt(Corr_SSN))
                sqlParameters(98) = New SqlParameter("@Corr_FirstName", Corr_FirstName)
                sqlParameters(99) = New SqlParameter("@Corr_MI", Corr_MI)
                sqlParameters(100) = New SqlParameter("@Corr_LastName", Corr_LastName)
                sqlParameters(101) = New SqlParameter("@Corr_Suffix", Corr_Suffix)

                ' The address block closes the array at slot 107, the declared upper bound. A
                ' field added after it needs a larger bound on both paths.
                sqlParameters(102) = New SqlParameter("@Address1", Address1)
                sqlParameters(103) = New SqlParameter("@Address2", Address2)
                sqlParameters(104) = New SqlParameter("@AddressCity", AddressCity)
                sqlParameters(105) = New SqlParameter("@AddressStateOrProvince", AddressStateOrProvince)
                sqlParameters(106) = New SqlParameter("@AddressCountryCode", AddressCountryCode)
                sqlParameters(107) = New SqlParameter("@AddressPostalCode", AddressPostalCode)

                ' The confirmation appears only when rows were affected. A save that touches no
                ' row returns an empty errors dictionary without a message.
                Dim retVal As Integer = Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "UpdateFormW2C", sqlParameters)
                If (retVal > 0) Then
                    ' MsgBox is modal, so UpdateTaxData does not return until the user dismisses
                    ' the confirmation.
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "W2C")
                End If
            Else
                ' The create path sends the same parameters as the update path, in a different
                ' assignment order, with the new ClientId.
                Dim sqlParameters(107) As SqlParameter
                ' Each statement writes a fixed index, so the order of assignment does not matter.
                ' What must match the update branch is the set of slots and the names in them.
                sqlParameters(39) = New SqlParameter("@AmtLocalTax2Reported", AmtLocalTax2Reported)
                sqlParameters(95) = New SqlParameter("@ReportedCodeA", ReportedCodeA)
                sqlParameters(96) = New SqlParameter("@CorrectCodeA", CorrectCodeA)
                sqlParameters(1) = New SqlParameter("@IsCorrectedNameOrSSN", IsCorrectedNameOrSSN)
                ' Encrypted again on this path. Any change to how SSNs are prepared has to be
                ' repeated in both branches.
                sqlParameters(2) = New SqlParameter("@ReportedSSN", DataEncryption.Encrypt(ReportedSSN))
                sqlParameters(3) = New SqlParameter("@ReportedName", ReportedName)
                sqlParameters(4) = New SqlParameter("@WagesReported", WagesReported)
                sqlParameters(5) = New SqlParameter("@WagesCorrect", WagesCorrect)
                sqlParameters(6) = New SqlParameter("@FederalTaxReported", FederalTaxReported)
                sqlParameters(7) = New SqlParameter("@FederalTaxCorrect", FederalTaxCorrect)
                ' YearCorrected takes slot 8 here as well, between the federal tax and social
                ' security wages pairs.
                sqlParameters(8) = New SqlParameter("@YearCorrected", YearCorrected)
                sqlParameters(9) = New SqlParameter("@SSwagesReported", SSwagesReported)
                sqlParameters(10) = New SqlParameter("@SSwagesCorrect", SSwagesCorrect)
                sqlParameters(11) = New SqlParameter("@SStaxReported", SStaxReported)
                sqlParameters(12) = New SqlParameter("@SStaxCorrect", SStaxCorrect)
                sqlParameters(13) = New SqlParameter("@MedicareWagesReported", MedicareWagesReported)
                sqlParameters(14) = New SqlParameter("@MedicareWagesCorrect", MedicareWagesCorrect)
                sqlParameters(15) = New SqlParameter("@MedicareTaxReported", MedicareTaxReported)
                sqlParameters(16) = New SqlParameter("@MedicareTaxCorrect", MedicareTaxCorrect)
                sqlParameters(17) = New SqlParameter("@SStipsReported", SStipsReported)
                sqlParameters(18) = New SqlParameter("@SStipsCorrect", SStipsCorrect)
                sqlParameters(19) = New SqlParameter("@AllocatedTipsReported", AllocatedTipsReported)
                sqlParameters(20) = New SqlParameter("@AllocatedTipsCorrect", AllocatedTipsCorrect)
                sqlParameters(21) = New SqlParameter("@DependentCareReported", DependentCareReported)
                sqlParameters(22) = New SqlParameter("@DependentCareCorrect", DependentCareCorrect)
                sqlParameters(23) = New SqlParameter("@NonqualifiedPlansReported", NonqualifiedPlansReported)
                sqlParameters(24) = New SqlParameter("@NonqualifiedPlansCorrect", NonqualifiedPlansCorrect)

                sqlParameters(25) = New SqlParameter("@ReportedCodeB", ReportedCodeB)
                sqlParameters(26) = New SqlParameter("@CorrectCodeB", CorrectCodeB)
                sqlParameters(27) = New SqlParameter("@ReportedCodeC", ReportedCodeC)
                sqlParameters(28) = New SqlParameter("@CorrectCodeC", CorrectCodeC)
                sqlParameters(29) = New SqlParameter("@ReportedCodeD", ReportedCodeD)
                sqlParameters(30) = New SqlParameter("@CorrectCodeD", CorrectCodeD)
                sqlParameters(31) = New SqlParameter("@ReportedAmtA", ReportedAmtA)
                sqlParameters(32) = New SqlParameter("@CorrectAmtA", CorrectAmtA)

                sqlParameters(33) = New SqlParameter("@ReportedAmtB", ReportedAmtB)
                sqlParameters(34) = New SqlParameter("@CorrectAmtB", CorrectAmtB)
                sqlParameters(35) = New SqlParameter("@ReportedAmtC", ReportedAmtC)
                sqlParameters(36) = New SqlParameter("@CorrectAmtC", CorrectAmtC)
                sqlParameters(37) = New SqlParameter("@ReportedAmtD", ReportedAmtD)
                sqlParameters(38) = New SqlParameter("@CorrectAmtD", CorrectAmtD)

                ' The same Boolean flag pairs as the update path, in slots 47 to 52.
                sqlParameters(47) = New SqlParameter("@IsStatutoryEmployeeReported", IsStatutoryEmployeeReported)
                sqlParameters(48) = New SqlParameter("@IsStatutoryEmployeeCorrect", IsStatutoryEmployeeCorrect)
                sqlParameters(49) = New SqlParameter("@IsRetirementPlanReported", IsRetirementPlanReported)
                sqlParameters(50) = New SqlParameter("@IsRetirementPlanCorrect", IsRetirementPlanCorrect)
                sqlParameters(51) = New SqlParameter("@IsThirdPartySickPayReported", IsThirdPartySickPayReported)
                sqlParameters(52) = New SqlParameter("@IsThirdPartySickPayCorrect", IsThirdPartySickPayCorrect)

                sqlParameters(53) = New SqlParameter("@OtherLine1Reported", OtherLine1Reported)
                sqlParameters(54) = New SqlParameter("@OtherLine1Correct", OtherLine1Correct)
                sqlParameters(55) = New SqlParameter("@OtherLine2Reported", OtherLine2Reported)
                sqlParameters(56) = New SqlParameter("@OtherLine2Correct", OtherLine2Correct)
                sqlParameters(57) = New SqlParameter("@OtherLine3Reported", OtherLine3Reported)
                sqlParameters(58) = New SqlParameter("@OtherLine3Correct", OtherLine3Correct)

                ' As on the update path, the reported state values may have been seeded by
                ' RetrievePayerData.
                sqlParameters(59) = New SqlParameter("@StateCode1Reported", StateCode1Reported)
                sqlParameters(60) = New SqlParameter("@StateCode1Correct", StateCode1Correct)
                sqlParameters(61) = New SqlParameter("@StateId1Reported", StateId1Reported)
                sqlParameters(62) = New SqlParameter("@StateId1Correct", StateId1Correct)

                sqlParameters(63) = New SqlParameter("@AmtStateWages1Reported", AmtStateWages1Reported)
                sqlParameters(64) = New SqlParameter("@AmtStateWages1Correct", AmtStateWages1Correct)
                sqlParameters(65) = New SqlParameter("@AmtStateTax1Reported", AmtStateTax1Reported)
                sqlParameters(66) = New SqlParameter("@AmtStateTax1Correct", AmtStateTax1Correct)
                sqlParameters(67) = New SqlParameter("@AmtLocalWages1Reported", AmtLocalWages1Reported)
                sqlParameters(68) = New SqlParameter("@AmtLocalWages1Correct", AmtLocalWages1Correct)
                sqlParameters(69) = New SqlParameter("@AmtLocalTax1Reported", AmtLocalTax1Reported)
                sqlParameters(70) = New SqlParameter("@AmtLocalTax1Correct", AmtLocalTax1Correct)
                sqlParameters(71) = New SqlParameter("@LocalityName1Reported", LocalityName1Reported)
                sqlParameters(72) = New SqlParameter("@LocalityName1Correct", LocalityName1Correct)
                sqlParameters(73) = New SqlParameter("@StateCode2Reported", StateCode2Reported)
                sqlParameters(74) = New SqlParameter("@StateCode2Correct", StateCode2Correct)
                sqlParameters(75) = New SqlParameter("@StateId2Reported", StateId2Reported)
                sqlParameters(76) = New SqlParameter("@StateId2Correct", StateId2Correct)

                sqlParameters(77) = New SqlParameter("@AmtStateWages2Reported", AmtStateWages2Reported)
                sqlParameters(78) = New SqlParameter("@AmtStateWages2Correct", AmtStateWages2Correct)
                sqlParameters(79) = New SqlParameter("@AmtStateTax2Reported", AmtStateTax2Reported)
                sqlParameters(80) = New SqlParameter("@AmtStateTax2Correct", AmtStateTax2Correct)
                sqlParameters(81) = New SqlParameter("@AmtLocalWages2Reported", AmtLocalWages2Reported)
                sqlParameters(82) = New SqlParameter("@AmtLocalWages2Correct", AmtLocalWages2Correct)
                ' Slot 83 here, while @AmtLocalTax2Reported went to slot 39 at the top of this
                ' branch.
                sqlParameters(83) = New SqlParameter("@AmtLocalTax2Correct", AmtLocalTax2Correct)
                sqlParameters(84) = New SqlParameter("@LocalityName2Reported", LocalityName2Reported)
                sqlParameters(85) = New SqlParameter("@LocalityName2Correct", LocalityName2Correct)

                ' The name is spelled @IsEFIle exactly as on the update path. Keep both spellings
                ' identical if either is changed.
                sqlParameters(86) = New SqlParameter("@IsEFIle", False)

                ' Sent as the text "True", the same fixed value as on the update path.
                sqlParameters(89) = New SqlParameter("@IsFinished", "True")
                ' j is the ClientId derived above from the recipient's existing W2C rows.
                sqlParameters(90) = New SqlParameter("@ClientId", j)
                ' The same RecipientId that filtered the ClientId query above, so the new number
                ' is counted within this recipient's rows.
                sqlParameters(91) = New SqlParameter("@RecipientId", RecipientId)

                sqlParameters(93) = New SqlParameter("@IsPrinted", "False")

                ' Encrypted with the same call as on the update path.
                sqlParameters(97) = New SqlParameter("@Corr_SSN", DataEncryption.Encrypt(Corr_SSN))
                sqlParameters(98) = New SqlParameter("@Corr_FirstName", Corr_FirstName)
                sqlParameters(99) = New SqlParameter("@Corr_MI", Corr_MI)
                sqlParameters(100) = New SqlParameter("@Corr_LastName", Corr_LastName)
                sqlParameters(101) = New SqlParameter("@Corr_Suffix", Corr_Suffix)

                ' The address block fills slots 102 to 107, as on the update path.
                sqlParameters(102) = New SqlParameter("@Address1", Address1)
                sqlParameters(103) = New SqlParameter("@Address2", Address2)
                sqlParameters(104) = New SqlParameter("@AddressCity", AddressCity)
                sqlParameters(105) = New SqlParameter("@AddressStateOrProvince", AddressStateOrProvince)
                sqlParameters(106) = New SqlParameter("@AddressCountryCode", AddressCountryCode)
                sqlParameters(107) = New SqlParameter("@AddressPostalCode", AddressPostalCode)

                ' Success is shown the same way as on the update path, only when the procedure
                ' reports affected rows.
                Dim retVal As Integer = Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "CreateFormW2C", sqlParameters)
                If (retVal > 0) Then
                    ' Same text and title as the update path, so the message does not tell the
                    ' user whether a new row was created or an existing one changed.
                    MsgBox("Tax form saved.", MsgBoxStyle.OkOnly, "W2C")
                End If
            End If
        Catch ex As Exception
            ' Only one entry can ever be added, because a single exception ends the Try. The key
            ' is fixed and the value is the exception message.
            errors.Add("Database Update Exception", ex.Message)
        End Try
        ' An empty dictionary means no exception was thrown. It does not prove that a row was
        ' written.
        Return errors
    End Function

#End Region

End Class
