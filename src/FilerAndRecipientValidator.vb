' Validates input from the filer/payer and recipient screens by forwarding each call either to
' validation routines inherited from ValidatorBase or to the per-state checks on
' ValidationStateID. The payer, recipient, email and password methods each run one check and then
' return the inherited RetErrors dictionary, so what a caller receives is whatever that collection
' holds on this instance once the check has run. The other methods return a Boolean straight from
' the check they call. The StateFilingDirect functions pick an eligibility check by form type, and
' the state ID functions pick one by state.
Imports LanraNix.TaxSoftware

''' <summary>
''' validate data from Filer/Payer and Recipient screen
''' </summary>
Public Class FilerAndRecipientValidator
	Inherits ValidatorBase

	Public Sub New()

	End Sub

	''' <summary>
	''' The optional form type is passed through unchanged. Because every dictionary-returning
	''' method here returns the same RetErrors member, a caller that reuses one validator instance
	''' reads the collection as it stands after this call.
	''' </summary>
	Public Function PayerValid(ByRef filerVm As FilerVm, Optional formType As String = Nothing) As Dictionary(Of String, String)
		ValidPayer(filerVm, formType)
		Return RetErrors
	End Function

	Public Function RecipientValid(ByRef recipientVm As RecipientVm, Optional formType As String = Nothing) As Dictionary(Of String, String)
		' Only "ACA", "w2" and "w2c" reach ValidRecipient as given. Any other value, including
		' Nothing, is sent as Nothing, so a form type of "1099" is validated exactly as if no form
		' type were supplied.
		If formType = "ACA" Then
			ValidRecipient(recipientVm, formType)
		ElseIf formType = "w2" OrElse formType = "w2c" Then
			ValidRecipient(recipientVm, formType)
		Else
			ValidRecipient(recipientVm, Nothing)
		End If
		Return RetErrors
	End Function

	Public Function EmailValid(ByRef email As String) As Dictionary(Of String, String)
		' The address is lowercased before the format check, so letter case alone cannot change
		' the outcome. ToLower returns a new string, so the caller's variable keeps its original
		' case despite ByRef. A Nothing email throws before any check runs.
		ValidateEmailFormat(email.ToLower)
		Return RetErrors
	End Function

	Public Function PasswordValid(ByRef password As String) As Dictionary(Of String, String)
		' The password is passed exactly as entered, so any trimming or case handling is up to
		' IsValidPassword.
		IsValidPassword(password)
		Return RetErrors
	End Function

	''' <summary>
	''' Each StateFilingDirect function ties one form type to its own inherited eligibility check,
	''' so adding a form type means adding both a function here and a matching check.
	''' </summary>
	Public Function StateFilingDirect1099G(ByRef stateCode As String) As Boolean
		Return IsStateEligible1099G(stateCode)
	End Function

	Public Function StateFilingDirectINT(ByRef stateCode As String) As Boolean
		Return IsStateEligible1099INT(stateCode)
	End Function
	Public Function StateFilingDirectMISC(ByRef stateCode As String) As Boolean
		Return IsStateEligibleMISC(stateCode)
	End Function
	Public Function StateFilingDirectNEC(ByRef stateCode As String) As Boolean
		Return IsStateEligibleNEC(stateCode)
	End Function

	Public Function StateFilingDirectR(ByRef stateCode As String) As Boolean
		Return IsStateEligible1099R(stateCode)
	End Function

	Public Function StateFilingDirectForW2(ByRef stateCode As String) As Boolean
		Return IsStateEligibleForW2(stateCode)
	End Function


	''' <summary>
	''' Each state ID function returns the ValidationStateID result as is, with no change to the ID
	''' and no entry added to RetErrors here.
	''' </summary>
	Public Function ArkansasStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidArkansasID(stateID)
	End Function
	Public Function ArizonaStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidArizonaID(stateID)
	End Function
	Public Function ColoradoStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidColoradoID(stateID)
	End Function
	Public Function ConnecticutStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidConnecticutID(stateID)
	End Function
	Public Function WashingtonDcID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidWashingtonDcID(stateID)
	End Function
	Public Function DelawareStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidDelawareID(stateID)
	End Function
	Public Function GeorgiaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidGeorgiaID(stateID)
	End Function
	''' <summary>
	''' Iowa also receives the filer's EIN and passes it on, so its ID rule can depend on that
	''' number as well as on the ID.
	''' </summary>
	Public Function IowaID(ByRef stateID As String, ByRef filerEin As String) As Boolean
		Return ValidationStateID.ValidIowaID(stateID, filerEin)
	End Function
	Public Function IdahoID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidIdahoID(stateID)
	End Function
	Public Function IllinoisID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidIllinoisID(stateID)
	End Function
	Public Function KansasID(ByRef stateID As String, ByRef payerEin As String) As Boolean
		Return ValidationStateID.ValidKansasID(stateID)
	End Function
	Public Function KentuckyID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidKentuckyID(stateID)
	End Function
	Public Function LouisianaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidLouisianaID(stateID)
	End Function
	Public Function MassachusettsID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMassachusettsID(stateID)
	End Function
	Public Function MarylandID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMarylandID(stateID)
	End Function
	Public Function MaineID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMaineID(stateID)
	End Function
	Public Function MichiganID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMichiganID(stateID, "")
	End Function
	Public Function MinnesotaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMinnesotaID(stateID)
	End Function
	Public Function MissouriID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMissouriID(stateID)
	End Function
	Public Function MississippiStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMississippiID(stateID)
	End Function
	Public Function MontanaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidMontanaID(stateID)
	End Function
	Public Function NorthCarolinaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidNorthCarolinaID(stateID)
	End Function
	Public Function NorthDakotaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidNorthDakotaID(stateID)
	End Function
	Public Function NebraskaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidNebraskaID(stateID)
	End Function
	Public Function OklahomaID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidOklahomaID(stateID)
	End Function
	Public Function OregonStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidOregonID(stateID)
	End Function
	Public Function PennsylvaniaStateID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidPennsylvaniaID(stateID)
	End Function
	''' <summary>
	''' South Carolina is one of the state checks that takes the filer's EIN alongside the state ID.
	''' </summary>
	Public Function SouthCarolinaStateID(ByRef stateID As String, ByRef filerEin As String) As Boolean
		Return ValidationStateID.ValidSouthCarolinaID(stateID, filerEin)
	End Function
	Public Function RhodeIslandID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidRhodeIslandID(stateID)
	End Function
	Public Function UtahID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidUtahID(stateID)
	End Function
	''' <summary>
	''' Virginia's check also receives the filer's EIN, the same as the Iowa and South Carolina
	''' checks.
	''' </summary>
	Public Function VirginiaID(ByRef stateID As String, ByRef filerEin As String) As Boolean
		Return ValidationStateID.ValidVirginiaID(stateID, filerEin)
	End Function
	Public Function VermontID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidVermontID(stateID)
	End Function
	Public Function WisconsinID(ByRef stateID As String) As Boolean
		Return ValidationStateID.ValidWisconsinID(stateID)
	End Function
End Class
