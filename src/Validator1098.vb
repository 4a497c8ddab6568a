' Validates a Form 1098 view model and collects error messages keyed by a label and a field code
' joined with a bar. ValidForm first runs each amount and text field through base-class checks and
' writes the results back onto the model. It then runs SharedValidations, so the cross-field rules
' see the normalized values. Every message accumulates in the inherited RetErrors dictionary,
' which both entry points return.
Option Strict On

Public Class Validator1098
  Inherits ValidatorBase

  ''' <summary>
  ''' Runs the payer, recipient and form checks in that order against the same RetErrors, so the
  ''' returned dictionary holds errors from all three.
  ''' </summary>
  Public Function Valid(ByRef formVm As IrsForm1098Vm) As Dictionary(Of String, String)

    ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)

    Return RetErrors

  End Function

  ''' <summary>
  ''' Each Check call returns the field's value after checking it, and that result replaces the
  ''' model's value. Box 2 passes True as the third argument regardless of IsCorrected, while the
  ''' other amount boxes pass the correction flag.
  ''' </summary>
  Public Sub ValidForm(ByRef formVm As IrsForm1098Vm)

    formVm.Mortage = CheckAmtField(formVm.Mortage, "f1", formVm.IsCorrected, "")
    formVm.OutStandingMor = CheckAmtField(formVm.OutStandingMor, "f2", True, "")
    formVm.RefundOverpaid = CheckAmtField(formVm.RefundOverpaid, "f4", formVm.IsCorrected, "")
    formVm.MortgageIns = CheckAmtField(formVm.MortgageIns, "f5", formVm.IsCorrected, "")
    formVm.PointPaid = CheckAmtField(formVm.PointPaid, "f6", formVm.IsCorrected, "")

    formVm.PropetyDescription1 = CheckStringField(formVm.PropetyDescription1, "f8_1")
    formVm.PropetyDescription2 = CheckStringField(formVm.PropetyDescription2, "f8_2")
    formVm.PropetyDescription3 = CheckStringField(formVm.PropetyDescription3, "f8_3")
    formVm.PropetyDescription4 = CheckStringField(formVm.PropetyDescription4, "f8_4")

    formVm.Other1 = CheckOtherField(formVm.Other1, "f10a")
    formVm.Other2 = CheckOtherField(formVm.Other2, "f10b")

    SharedValidations(formVm)

  End Sub

  Private Sub SharedValidations(ByRef formVm As IrsForm1098Vm)

    Dim errormsg As String
    ' The four description lines are joined first, so Box 8 counts as blank only when all of them
    ' are empty.
    Dim box8 = formVm.PropetyDescription1 & formVm.PropetyDescription2 & formVm.PropetyDescription3 & formVm.PropetyDescription4
    Dim tDate As Date
    Dim firstDate As Date = DateTime.Parse(FirstDayOf1800)
    Dim lastDate As Date = DateTime.Parse(LastDayOfTaxYear)

    '====================
    ' VALIDATED - Valid accountNumber
    '==============================================
    If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
      ' Any result other than the literal "Valid" is treated as the error text to show.
      errormsg = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId,
                                   formVm.CurrRecipientVm.TaxIdFormatted, "1098")
      If errormsg <> "Valid" Then
        RetErrors("Valid accountNumber|raccountno") = errormsg
      End If
    End If

    '====================
    ' VALIDATED - amounts in Boxes 1, 2, 4, 5 and 6
    '==============================================
    If Not IsValidIrsAmount(formVm.Mortage, "f1") Or
       Not IsValidIrsAmount(formVm.OutStandingMor, "f2") Or
       Not IsValidIrsAmount(formVm.RefundOverpaid, "f4") Or
       Not IsValidIrsAmount(formVm.MortgageIns, "f5") Or
       Not IsValidIrsAmount(formVm.PointPaid, "f6") Then
    End If

    '====================
    ' ****PRE-VALIDATED- In Import
    ' VALIDATED - Box 2 required 
    '==============================================
    If String.IsNullOrEmpty(formVm.OutStandingMor) Then
      ' The indexer is used, so a later Box 2 message under the same key replaces this one, as
      ' happens below when the Box 3 year matches the software tax year.
      RetErrors("Validation Box 2|f2") = "Box 2 is required. Zero is allowed."
    End If

    '====================
    ' *****PRE-VALIDATED- In Import
    ' VALIDATED - Box 3 - Invalid date in Box 3.
    ' VALIDATED - Box 3 - Box 3 is required and must be between 1/1/1800 and 12/31/2026.
    '==============================================
    If Not String.IsNullOrEmpty(formVm.OriginationDate) Then
      ' A string that parses but is shorter than eight characters is still rejected; a date
      ' written with single-digit month and day and a two-digit year has six characters and fails
      ' here.
      If Not Date.TryParse(formVm.OriginationDate, tDate) OrElse formVm.OriginationDate.Length < 8 Then
        RetErrors.Add("Validation Box 3|f3", "Invalid date in Box 3.")
      ElseIf tDate > lastDate OrElse tDate < firstDate Then
        RetErrors.Add("Validation Box 3|f3", "Box 3 is required and must be between 1/1/1800 and 12/31/2026.")
      ElseIf CType(formVm.OriginationDate, Date).Year = BaseVm.SoftwareTaxYear AndAlso
             IsNullOrZero(formVm.OutStandingMor) AndAlso Not formVm.IsCorrected Then
        RetErrors("Validation Box 2|f2") = "Box 2 is required to be greater than zero when Box 3 date is in " & BaseVm.SoftwareTaxYear.ToString & "."
      End If
    Else
      RetErrors.Add("Validation Box 3|f3", "Box 3 is required and must be between 1/1/1800 and 12/31/2026.")
    End If

    '====================
    ' VALIDATED - has same address - If Box 7 is checked, Box 8 must be blank.
    ' VALIDATED - has same address - Box 8 is required if Box 7 is not checked.
    '==============================================
    If formVm.HasSameAddress AndAlso Not String.IsNullOrEmpty(box8) Then
      RetErrors.Add("Validation Box 7|f7_bit", "If Box 7 is checked, Box 8 must be blank.")
    ElseIf Not formVm.HasSameAddress AndAlso String.IsNullOrEmpty(box8) Then
      RetErrors.Add("Validation Box 8|f8_1", "Box 8 is required if Box 7 is not checked.")
    End If

    '====================
    ' VALIDATED - num props mortgaged - Invalid value in Box 9.
    ' VALIDATED - num props mortgaged - Box 9 must be greater than 1, or left blank.
    '==============================================
    Dim tnum As Integer
    ' Blank Box 9 passes both branches because TryParse fails on it. For example, "x" gets the
    ' format error, "1", "0" or "-3" fail the greater-than-one rule, and "2" passes.
    If Not String.IsNullOrEmpty(formVm.MortgagedNum) AndAlso Not Integer.TryParse(formVm.MortgagedNum, tnum) Then
      RetErrors.Add("Validation Box 9 format|f9", "Invalid value in Box 9.")
    ElseIf Integer.TryParse(formVm.MortgagedNum, tnum) AndAlso tnum < 2 Then
      RetErrors.Add("Validation Box 9|f9", "Box 9 must be greater than 1, or left blank.")
    End If

    '====================
    ' VALIDATED - mortage start date - Invalid date in Box 11.
    ' VALIDATED - mortage start date - If entered, Box 11 must have a date between 1/1/2026 and 12/31/2026; if not, leave blank.
    '==============================================
    If Not String.IsNullOrEmpty(formVm.AcquisitionDate) Then
      ' Unlike Box 3 there is no minimum length here; any parseable date is accepted if its year
      ' equals BaseVm.SoftwareTaxYear.
      If Not Date.TryParse(formVm.AcquisitionDate, tDate) Then
        RetErrors.Add("Validation Box 11 format|f11", "Invalid date in Box 11.")
      ElseIf CType(formVm.AcquisitionDate, Date).Year <> BaseVm.SoftwareTaxYear Then
        RetErrors.Add("Validation Box 11|f11", "If entered, Box 11 must have a date between 1/1/2026 and 12/31/2026; if not, leave blank.")
      End If
    End If

  End Sub

  Private Sub OriginalValidations(ByRef formVm As IrsForm1098Vm)

  End Sub

  Private Sub CorrectedValidations(ByRef formVm As IrsForm1098Vm)

  End Sub

  ''' <summary>
  ''' Same as Valid without the payer check, so only recipient and form errors are returned.
  ''' </summary>
  Public Function ValidImport(ByRef formVm As IrsForm1098Vm) As Dictionary(Of String, String)

    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)

    Return RetErrors

  End Function

End Class
