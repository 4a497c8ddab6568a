' Validates a Form 5498 view model and collects messages in the RetErrors dictionary, each keyed
' by a label and a field name joined with "|". Valid checks payer, recipient and form, while
' ValidImport skips the payer. ValidForm first rewrites every amount box through CheckAmtField, so
' the later rules read the returned values. It then checks that amounts are present, compares Box
' 6 with Box 1, checks the Box 7 choice, dates and years, and the codes in boxes 14b and 15b
' against their amounts.
Namespace Validation
Public Class Validator5498
    Inherits ValidatorBase

    ''' <summary>
    ''' All three stages add to the same dictionary, and the whole dictionary is returned at the
    ''' end.
    ''' </summary>
    Function Valid(ByRef formVm As IrsForm5498Vm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Function ValidForm(ByRef formVm As IrsForm5498Vm)
        ' Each box is replaced by what CheckAmtField returns for it, so the emptiness, zero and
        ' comparison checks below read the rewritten values.
        formVm.AmtIraContributions = CheckAmtField(formVm.AmtIraContributions, "BOX1", formVm.IsCorrected, "")
        formVm.AmtRollover = CheckAmtField(formVm.AmtRollover, "BOX2", formVm.IsCorrected, "")
        formVm.AmtRothIraConversion = CheckAmtField(formVm.AmtRothIraConversion, "BOX3", formVm.IsCorrected, "")
        formVm.AmtRecharacterized = CheckAmtField(formVm.AmtRecharacterized, "BOX4", formVm.IsCorrected, "")
        formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX5", formVm.IsCorrected, "")
        formVm.AmtLifeInsurance = CheckAmtField(formVm.AmtLifeInsurance, "BOX6", formVm.IsCorrected, "")
        formVm.AmtSep = CheckAmtField(formVm.AmtSep, "BOX8", formVm.IsCorrected, "")
        formVm.AmtSimple = CheckAmtField(formVm.AmtSimple, "BOX9", formVm.IsCorrected, "")
        formVm.AmtRothIra = CheckAmtField(formVm.AmtRothIra, "BOX10", formVm.IsCorrected, "")
        formVm.AmtRmd = CheckAmtField(formVm.AmtRmd, "BOX12B", formVm.IsCorrected, "")
        formVm.AmtPostponed = CheckAmtField(formVm.AmtPostponed, "BOX13A", formVm.IsCorrected, "")
        formVm.AmtRepayments = CheckAmtField(formVm.AmtRepayments, "BOX14A", formVm.IsCorrected, "")
        formVm.AmtAssetFairMarket = CheckAmtField(formVm.AmtAssetFairMarket, "BOX15A", formVm.IsCorrected, "")

        ' Date variables
        Dim tempDate As DateTime ' Used for TryParse.
        ' These two bounds limit the Box 12a date, and each side has its own message.
        Dim firstDate As DateTime = DateTime.Parse(FirstDayOf1900)
        Dim lastDate As DateTime = DateTime.Parse(LastDayOfTheYear)
        ' A corrected form needs at least one amount (zero allowed) in the amount boxes.
        If formVm.IsCorrected AndAlso Not ValidationList.CheckAmtZero(formVm.AmtIraContributions.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtRollover.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtRothIraConversion.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtRecharacterized.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtFairMarket.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtLifeInsurance.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtSep.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtSimple.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtRothIra.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtRmd.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtPostponed.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtRepayments.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtAssetFairMarket.Trim) Then
            ' Reached only when the form is corrected and none of the thirteen boxes holds zero or
            ' a positive amount. A box with only a negative value therefore does not count.
            Dim msg As String = "Please provide at least one amount. You can enter $0 as an amount."
            RetErrors.Add("Validation Correction|fCorrect", msg)
        End If

        ' For an original form the test is plain emptiness, so "0" counts as an amount. The
        ' non-short-circuit And evaluates all thirteen tests.
        If Not formVm.IsCorrected AndAlso (String.IsNullOrEmpty(formVm.AmtIraContributions) And String.IsNullOrEmpty(formVm.AmtRollover) And String.IsNullOrEmpty(formVm.AmtRothIraConversion) And String.IsNullOrEmpty(formVm.AmtRecharacterized) And String.IsNullOrEmpty(formVm.AmtFairMarket) And String.IsNullOrEmpty(formVm.AmtLifeInsurance) And String.IsNullOrEmpty(formVm.AmtSep) And String.IsNullOrEmpty(formVm.AmtSimple) And String.IsNullOrEmpty(formVm.AmtRothIra) And String.IsNullOrEmpty(formVm.AmtRmd) And
            String.IsNullOrEmpty(formVm.AmtPostponed) And String.IsNullOrEmpty(formVm.AmtRepayments) And String.IsNullOrEmpty(formVm.AmtAssetFairMarket)) Then
            RetErrors.Add("Validation Box 1|BOX1", "Please provide at least one amount.")
        End If
        ' Check amount box 6 greater than amount box 1
        If CDec(Val(formVm.AmtLifeInsurance)) > CDec(Val(formVm.AmtIraContributions)) Then
            ' Val reads each box up to its first non-numeric character. With Box 1 at 300 and Box
            ' 6 at 500 this message is added, and an empty Box 1 reads as 0.
            RetErrors.Add("Validation BOX6|BOX6", "Only enter the amount included in Box 1 allocable to the cost of the life insurance.")
        End If
        ' IRA, SEP, SIMPLE and Roth IRA must have no more than one selection.
        If (formVm.IsIra AndAlso formVm.IsSep) OrElse (formVm.IsSimple AndAlso formVm.IsRothIra) OrElse (formVm.IsIra AndAlso formVm.IsSimple) OrElse
            (formVm.IsIra AndAlso formVm.IsRothIra) OrElse (formVm.IsSep AndAlso formVm.IsSimple) OrElse (formVm.IsSep AndAlso formVm.IsRothIra) Then
            ' The six pair tests cover every pairing of the four flags. Any two selected, such as
            ' IRA with SEP, fail, while one selection or none passes.
            RetErrors.Add("Validation BOX7|BOX7_IRA", "Only one checkbox in Box 7 is allowed.")
        End If
        ' Date validation
        If formVm.DateRmd.Trim.Length = 10 Or formVm.DateRmd.Trim.Length = 8 Or formVm.DateRmd.Trim.Length = 9 Or formVm.DateRmd.Trim.Length = 0 Then  ' Date validation only if the string has 8 to 10 characters or user didn't input any character (for clear)
            If Not String.IsNullOrEmpty(formVm.DateRmd) Then
                If Not DateTime.TryParse(formVm.DateRmd, tempDate) Then
                    RetErrors.Add("Validation BOX 12A format|BOX12A", "Invalid date format for 'Box 12a'.")
                ElseIf tempDate < firstDate Then
                    RetErrors.Add("Validation BOX 12A format|BOX12A", "Box 12a must be after 01/01/1900.")
                ElseIf tempDate > lastDate Then
                    RetErrors.Add("Validation BOX 12A format|BOX12A", "Box 12a cannot be greater than current year.")
                End If
            End If
        Else
            RetErrors.Add("Validation BOX 12A format|BOX12A", "Invalid date format for 'Box 12a'.")
        End If
        ' Year Postponed validation
        If Not String.IsNullOrEmpty(formVm.YearPostponed) Then
            Dim tempYr As Long
            ' The year must parse as a whole number. "2020.0" fails the parse rather than the
            ' range check.
            If Not Long.TryParse(formVm.YearPostponed, tempYr) Then
                RetErrors.Add("Validation YearPostponed format|BOX13B", "Invalid year format for Box 13b.")
            ElseIf tempYr < BeginningYear Then
                RetErrors.Add("Validation YearPostponed format|BOX13B", "Box 13b must be after 1900.")
            ElseIf tempYr > BaseVm.SoftwareTaxYear Then
                RetErrors.Add("Validation YearPostponed format|BOX13B", "Box 13b cannot be greater than current year.")
            End If
        End If
        ' Box 13 amt validation
        If String.IsNullOrEmpty(formVm.AmtPostponed) Then
            ' Boxes 13b and 13c need a Box 13a amount, but 13a on its own passes.
            If Not String.IsNullOrEmpty(formVm.YearPostponed) OrElse Not String.IsNullOrEmpty(formVm.CodePostponed) Then
                RetErrors.Add("Validation AmtPostponed|BOX13A", "Only enter values in box 13b and 13c if box 13a has a value.")
            End If
        End If
        ' Box 14b - Repayments/ Code validation
        If Not String.IsNullOrEmpty(formVm.CodeRepayments) Then
            ' The code is upper-cased before comparison, so "qr" and "Dd" are accepted. An invalid
            ' code still triggers the Box 14a amount check below.
            If Not UCase(formVm.CodeRepayments).Equals("QR") And Not UCase(formVm.CodeRepayments).Equals("DD") Then
                RetErrors.Add("Validation Code|BOX14B", "Box 14b - The only valid choices are: QR or DD.")
            End If
            If String.IsNullOrEmpty(formVm.AmtRepayments) Then
                RetErrors.Add("Validation Code|BOX14A", "An amount is required in Box 14a if selecting a code in Box 14b.")
            End If
        End If
        ' Box 15b - Asset / Code validation
        If Not String.IsNullOrEmpty(formVm.CodeAsset) Then
            ' The pattern is unanchored, but for a single character it can only match a letter A
            ' to H in either case.
            If formVm.CodeAsset.Length = 1 Then
                If Not Text.RegularExpressions.Regex.IsMatch(formVm.CodeAsset, "[a-h]|[A-H]") Then
                    RetErrors.Add("Validation Code|BOX15B", "Box 15b should have code(s) from the following list: A, B, C, D, E, F, G or H.")
                End If
            Else
                ' The pattern is anchored: it passes only when every character is a letter A to G.
                ' For example "AB" passes and "AH" does not.
                Dim pattern As String = "^([a-g]|[A-G])([a-g]|[A-G])+$"
                If Not Text.RegularExpressions.Regex.IsMatch(formVm.CodeAsset, pattern) Then
                    Dim codeAsset As String = UCase(formVm.CodeAsset)
                    ' Reached only after the multi-letter check failed. An H at either end gets
                    ' the combination message. Other failures, such as "A1", or "AHB" with H in
                    ' the middle, get the list message.
                    If codeAsset.EndsWith("H") Or codeAsset.StartsWith("H") Then
                        RetErrors.Add("Validation Code|BOX15B", "Code H cannot be present with any other codes.")
                    Else
                        RetErrors.Add("Validation Code|BOX15B", "Box 15b should have code(s) from the following list: A, B, C, D, E, F, G or H.")
                    End If
                End If
            End If
            ' Any non-empty code, valid or not, requires a Box 15a amount.
            If String.IsNullOrEmpty(formVm.AmtAssetFairMarket) Then
                RetErrors.Add("Validation Code|BOX15A", "An amount is required in Box 15a if selecting a code(s) in Box 15b.")
            End If
        End If
        Return RetErrors
    End Function
    ''' <summary>
    ''' Same as Valid without the payer check.
    ''' </summary>
    Function ValidImport(ByRef formVm As IrsForm5498Vm) As Dictionary(Of String, String)

        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
End Namespace
