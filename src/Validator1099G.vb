' Checks a 1099-G form view model and collects error messages in the inherited RetErrors
' dictionary. Each key is a description, a bar and a box name, such as "Valid State|BOX10A_1".
' Valid and ValidImport are the entry points, and both return that dictionary. ValidForm first
' writes back each box's normalized value from the base-class field checkers. It then runs
' cross-field rules in SharedValidations and state rules in StateValidations, which read those
' rewritten values. StateValidations looks up both state codes in a SQLite table, then checks each
' of the two state lines for state/ID pairing, per-state ID format and the state and ID that a Box
' 12 amount requires.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Adds 1099-G rules on top of ValidatorBase, using its field checkers, its payer and recipient
''' checks and its RetErrors dictionary. Every stage writes into that one dictionary, so the caller
''' gets payer, recipient and form errors together.
''' </summary>
Public Class Validator1099G
    Inherits ValidatorBase

    ''' <summary>
    ''' Runs the payer, recipient and form checks in that order and returns RetErrors. The payer is
    ''' reached through CurrRecipientVm.ParentFilerVm, so both must be set before calling.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099GVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ' ValidForm mutates formVm as well as adding errors, so the caller's view model is left
        ' holding the normalized box values.
        ValidForm(formVm)

        ' Returns the dictionary the checks above filled; an empty result means no stage recorded
        ' an error.
        Return RetErrors
    End Function

    ''' <summary>
    ''' Normalizes every box first and only then runs the cross-field and state rules. Moving
    ''' SharedValidations or StateValidations above these assignments would make them read raw,
    ''' unnormalized text.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099GVm)
        ' Each CheckAmtField result replaces the property it checked, and the form's IsCorrected
        ' flag is passed through to each call.
        formVm.AmtUnemployment = CheckAmtField(formVm.AmtUnemployment, "BOX1", formVm.IsCorrected, "")
        formVm.AmtStateRefunds = CheckAmtField(formVm.AmtStateRefunds, "BOX2", formVm.IsCorrected, "")
        ' Box2TaxYear holds the value that the messages call Box 3, so its checks are keyed BOX3.
        formVm.Box2TaxYear = CheckNumeric(formVm.Box2TaxYear, "BOX3")
        ' Box 4 alone is passed True where the other boxes pass IsCorrected, so it is checked the
        ' same way whatever the form's corrected state.
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", True, "")
        formVm.AmtRtaa = CheckAmtField(formVm.AmtRtaa, "BOX5", formVm.IsCorrected, "")
        formVm.AmtGrants = CheckAmtField(formVm.AmtGrants, "BOX6", formVm.IsCorrected, "")
        formVm.AmtAgriculture = CheckAmtField(formVm.AmtAgriculture, "BOX7", formVm.IsCorrected, "")
        ' There is no amount for Box 8, which is the IsTradeIncome flag checked in
        ' SharedValidations, so the amount keys jump from BOX7 to BOX9.
        formVm.AmtMarketGain = CheckAmtField(formVm.AmtMarketGain, "BOX9", formVm.IsCorrected, "")
        formVm.AmtFamilyLeave = CheckAmtField(formVm.AmtFamilyLeave, "BOX10", formVm.IsCorrected, "")
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "BOX12_1", formVm.IsCorrected, "")
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "BOX12_2", formVm.IsCorrected, "")
        formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "BOX11B_1")
        formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "BOX11B_2")
        SharedValidations(formVm)
        StateValidations(formVm)
    End Sub

    ''' <summary>
    ''' Cross-field rules: the account number, the at-least-one-amount rule, the link between the
    ''' Box 3 year and the Box 2 amount, and the Box 8 requirement.
    ''' </summary>
    Private Sub SharedValidations(ByRef formVm As IrsForm1099GVm)
        ' The account number is checked only when one was entered. The check also receives the
        ' payer's TaxId and the recipient's formatted TaxId.
        If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
            Dim result = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-G")
            ' IsAcctNumberValid returns the literal "Valid" on success, or else a message that is
            ' stored unchanged. Indexer assignment replaces any earlier entry under the same key.
            If result <> "Valid" Then
                RetErrors("Valid accountNumber|ACCOUNT_NO") = result
            End If
        End If

        ' Needs at least one of boxes 1, 2, 5, 6, 7, 9 or 10. Box 4 and the Box 12 state
        ' withholding don't count. The test looks only for empty text, so a normalized "0" counts
        ' as present here.
        If String.IsNullOrEmpty(formVm.AmtUnemployment) AndAlso
        String.IsNullOrEmpty(formVm.AmtStateRefunds) AndAlso
        String.IsNullOrEmpty(formVm.AmtRtaa) AndAlso
        String.IsNullOrEmpty(formVm.AmtGrants) AndAlso
        String.IsNullOrEmpty(formVm.AmtAgriculture) AndAlso
        String.IsNullOrEmpty(formVm.AmtMarketGain) AndAlso
        String.IsNullOrEmpty(formVm.AmtFamilyLeave) Then
            ' Only the wording depends on IsCorrected, and both branches use the same key. Add
            ' throws if the key already exists, so nothing earlier may record "Validation
            ' Amounts|BOX1".
            If formVm.IsCorrected Then
                RetErrors.Add("Validation Amounts|BOX1", "An amount is required in Box 1, 2, 5, 6, 7, 9, or 10. Zero is accepted.")
            Else
                RetErrors.Add("Validation Amounts|BOX1", "An amount greater than zero is required in Box 1, 2, 5, 6, 7, 9, or 10.")
            End If
        End If

        ' Box 3 is examined only when it is non-empty and numeric, so non-numeric text gets no
        ' error from this block.
        If Not String.IsNullOrEmpty(formVm.Box2TaxYear) AndAlso IsNumeric(formVm.Box2TaxYear) Then
            ' The length is counted after any "$" is removed. "1234" and "$1234" both count four
            ' characters and go on to the Box 2 check, while "123" falls to the Box 3 error below.
            If Replace(formVm.Box2TaxYear, "$", "").Length = 4 Then
                ' When Box 3 holds a four-character value, Box 2 must hold a non-zero amount. An
                ' empty Box 2 fails too, because IsNullOrZero covers both cases.
                If IsNullOrZero(formVm.AmtStateRefunds) Then
                    RetErrors.Add("Valid not full box2 amount|BOX2", "Box 2 must be greater than zero when a year is entered in Box 3.") ' should have a value
                End If
            Else
                ' Indexer assignment, so this replaces an existing entry under the same key
                ' instead of throwing as Add would.
                RetErrors("Invalid numeric value|BOX3") = "Invalid value in Box 3."
            End If
        End If

        ' The Box 8 checkbox makes Box 2 mandatory and non-zero. The error is keyed BOX8 so that
        ' it points at the checkbox that caused it.
        If formVm.IsTradeIncome Then
            If IsNullOrZero(formVm.AmtStateRefunds) Then
                RetErrors.Add("Valid not full state credit information|BOX8", "Box 2 is required to be greater than zero, alternatively uncheck Box 8.")
            End If
        End If
    End Sub

    Private Sub StateValidations(ByRef formVm As IrsForm1099GVm)
        ' A bound of (1) gives two slots, but only slot 0 is filled, with the upper-cased state
        ' code for the lookup query.
        Dim sqlParameters(1) As SQLiteParameter
        ' ToUpper is called directly, so State1 here, and State2 below, must not be Nothing. The
        ' lookup always uses the upper-cased code, whatever case was typed.
        sqlParameters(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper)
        Dim ds As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetUSstateRecordByCode, sqlParameters)

        Dim sqlParameters2(1) As SQLiteParameter
        sqlParameters2(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper)
        Dim ds2 As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetUSstateRecordByCode, sqlParameters2)

        ' The block is skipped only when both first tables are Nothing. Because And evaluates both
        ' sides, both tables are always tested.
        If Not (ds.Tables(0) Is Nothing And ds2.Tables(0) Is Nothing) Then
            ' An unknown code is reported only if State1 is non-empty. An empty State1 with no row
            ' falls to the Else branch, where Rows.Count > 0 fails, so an empty state gives no
            ' error here.
            If ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State|BOX10A_1", $"State '{formVm.State1}' is invalid.")
            Else
                ' Direct state filing is refused when the code exists but IsStateEligible1099G
                ' rejects it. The message shows the Name column of the first row found together
                ' with the upper-cased code.
                If ds.Tables(0).Rows.Count > 0 And formVm.IsStateFiling1 And Not IsStateEligible1099G(formVm.State1) Then
                    RetErrors.Add("Invalid StateDirect|BOXD2S_1", $"Direct State Filing is not supported for the State of {ds.Tables(0).Rows(0).Item("Name").ToString} ({UCase(formVm.State1)}).")
                End If
            End If

            If ds2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State|BOX10A_2", $"State '{formVm.State2}' is invalid.")
            Else
                If ds2.Tables(0).Rows.Count > 0 And formVm.IsStateFiling2 And Not IsStateEligible1099G(formVm.State2) Then
                    RetErrors.Add("Invalid StateDirect|BOXD2S_2", $"Direct State Filing is not supported for the State of {ds2.Tables(0).Rows(0).Item("Name").ToString} ({UCase(formVm.State2)}).")
                End If
            End If
        End If

        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
            If Not String.IsNullOrWhiteSpace(formVm.State1) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Payer's State Identification no. in Box 11b (Line 1) is missing."
            ElseIf String.IsNullOrWhiteSpace(formVm.State1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11A_1") = "State in Box 11a (Line 1) is missing."
            End If
        End If

        ' State1 is compared upper-cased, as for the lookup, against each
        ' DirectStateFilingList description. At most one state can match. The GoTo after a
        ' failure only skips the remaining comparisons.
        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OREGON) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidOregonID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ARKANSAS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidArkansasID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.COLORADO) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidColoradoID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If


        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GEORGIA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidGeorgiaID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If


        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IOWA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            ' Iowa, South Carolina and Virginia also pass the payer's TaxId to their ID checks,
            ' unlike most of the states here.
            If Not ValidationStateID.ValidIowaID(formVm.StateIdNo1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KANSAS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidKansasID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        ' Kentucky follows the same key and jump flow as the other states; only its error wording
        ' differs.
        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KENTUCKY) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidKentuckyID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer's State ID No. in Box 11b. If your number has six digits, add three leading zeros to the beginning of the Payer's State ID No."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LOUISIANA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidLouisianaID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If


        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MASSACHUSETTS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidMassachusettsID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MAINE) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidMaineID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MICHIGAN) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            ' Michigan's check takes a second argument like Iowa's, but it is passed an empty
            ' string rather than the payer's TaxId.
            If Not ValidationStateID.ValidMichiganID(formVm.StateIdNo1, "") Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MINNESOTA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidMinnesotaID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MONTANA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidMontanaID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTH_DAKOTA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidNorthDakotaID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RHODE_ISLAND) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidRhodeIslandID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If


        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SOUTH_CAROLINA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidSouthCarolinaID(formVm.StateIdNo1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UTAH) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidUtahID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VIRGINIA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidVirginiaID(formVm.StateIdNo1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VERMONT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidVermontID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation
            End If
        End If

        ' Wisconsin is last, so failing it needs no GoTo: falling through reaches SkipValidation
        ' anyway.
        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WISCONSIN) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            If Not ValidationStateID.ValidWisconsinID(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|BOX11B_1") = "Please enter a valid Payer’s State Identification No. in Box 11b."
            End If
        End If

' This point is reached after one failed ID check or after all the comparisons, so everything
' below runs in every case.
SkipValidation:

        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
            If IsValidIrsAmount(formVm.StateTaxWithheld1, "") Then
                If String.IsNullOrWhiteSpace(formVm.State1) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                    ' Add is safe here within this method. The earlier BOX11B_1 writes need either
                    ' a blank Box 12 (the pairing rule) or a non-blank state and ID (the ID
                    ' checks), and neither can hold when this branch runs.
                    RetErrors.Add("Valid not full state information|BOX11B_1", "Box 11a and Box 11b are required if Box 12 (Line 1) is filled out.")
                End If
            End If
        End If

        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
            If Not String.IsNullOrWhiteSpace(formVm.State2) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Payer's State Identification no. in Box 11b (Line 2) is missing."
            ElseIf String.IsNullOrWhiteSpace(formVm.State2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11A_2") = "State in Box 11a (Line 2) is missing."
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OREGON) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidOregonID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ARKANSAS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidArkansasID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.COLORADO) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidColoradoID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If


        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GEORGIA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidGeorgiaID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If


        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IOWA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidIowaID(formVm.StateIdNo2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KANSAS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidKansasID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KENTUCKY) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidKentuckyID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer's State ID No. in Box 11b. If your number has six digits, add three leading zeros to the beginning of the Payer's State ID No."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LOUISIANA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidLouisianaID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If


        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MASSACHUSETTS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidMassachusettsID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MAINE) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidMaineID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MICHIGAN) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidMichiganID(formVm.StateIdNo2, "") Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MINNESOTA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidMinnesotaID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MONTANA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidMontanaID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTH_DAKOTA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidNorthDakotaID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RHODE_ISLAND) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidRhodeIslandID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If


        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SOUTH_CAROLINA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidSouthCarolinaID(formVm.StateIdNo2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UTAH) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidUtahID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VIRGINIA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidVirginiaID(formVm.StateIdNo2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VERMONT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidVermontID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
                GoTo SkipValidation2
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WISCONSIN) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            If Not ValidationStateID.ValidWisconsinID(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|BOX11B_2") = "Please enter a valid Payer’s State Identification No. in Box 11b."
            End If
        End If

SkipValidation2:

        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
            If IsValidIrsAmount(formVm.StateTaxWithheld2, "") Then
                If String.IsNullOrWhiteSpace(formVm.State2) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors.Add("Valid not full state information|BOX11B_2", "Box 11a and Box 11b are required if Box 12 (Line 2) is filled out.")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The import path checks only the recipient and the form; ValidPayer is not called. It returns
    ''' the same RetErrors dictionary as Valid.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099GVm) As Dictionary(Of String, String)
        ' CurrRecipientVm must be set. The form checks still read ParentFilerVm.TaxId for the
        ' account number and for some state ID checks.
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function
End Class
