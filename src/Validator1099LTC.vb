' Checks a Form 1099-LTC view model and gathers error messages in the inherited RetErrors
' dictionary. Each key pairs a label with a box code after the pipe. Valid runs the payer,
' recipient and form checks in that order, and ValidImport drops the payer step. ValidForm first
' writes each box back from the base Check helpers, so every later rule reads the returned values.
' It then applies the cross-box rules and last the insured-person rules. Nothing here clears
' RetErrors, so each call adds to what earlier calls on the same instance left there.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Public Class Validator1099Ltc
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1099LtcVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function


    ''' <summary>
    ''' Validates IRS From 1099-LTC 
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099LtcVm)
        formVm.AmtGrossBenefits = CheckAmtField(formVm.AmtGrossBenefits, "BOX1", formVm.IsCorrected, "")
        formVm.AmtDeathBenefits = CheckAmtField(formVm.AmtDeathBenefits, "BOX2", formVm.IsCorrected, "")
        formVm.InsuredName1 = CheckStringField(formVm.InsuredName1, "INSURED_NAME")
        formVm.InsuredAddress1 = CheckStringField(formVm.InsuredAddress1, "INSURED_ADDRESS")
        formVm.InsuredCity = CheckCityField(formVm.InsuredCity, "INSURED_CITY")
        SharedValidations(formVm)
        CheckInsuredData(formVm)
    End Sub

    ''' <summary>
    ''' Cross-box rules for Boxes 1 to 5 and the certification date. Example: Box 2 holds a valid
    ''' amount, Terminally ill is checked and Per diem is checked, so the Box 2 message is set. If
    ''' Chronically ill were checked instead, Box 3 could stay set.
    ''' </summary>
    Private Sub SharedValidations(ByRef formVm As IrsForm1099LtcVm)
        Dim dateCertifiedValue As DateTime
        Dim dateBegin As DateTime = DateTime.Parse(FirstDayOf1900)
        Dim dateEnd As DateTime = DateTime.Parse(LastDayOfTaxYear)
        ' Only emptiness is tested here, not the amount's value.
        If String.IsNullOrEmpty(formVm.AmtGrossBenefits) And String.IsNullOrEmpty(formVm.AmtDeathBenefits) Then
            RetErrors.Add("Validation Box 1 amount|BOX1", "An amount is required in either Box 1 or 2.")
        End If
        ' The Box 3 restriction needs a non-empty Box 2 that also passes IsValidIrsAmount, so a
        ' malformed Box 2 does not raise this message.
        If Not String.IsNullOrEmpty(formVm.AmtDeathBenefits) AndAlso IsValidIrsAmount(formVm.AmtDeathBenefits, "") AndAlso formVm.IsTerminally Then
            If formVm.IsPerDiem OrElse formVm.IsReimbursed Then
                RetErrors.Add("Validation Box 2 amount|BOX2", "Do not check a box in Box 3 when a value is entered in Box 2 and Terminally ill is checked in Box 5.")
            End If
        End If
        If formVm.IsPerDiem AndAlso formVm.IsReimbursed Then
            RetErrors.Add("Validation PerDiem|BOX3_PERDIEM", "One selection in Box 3 - Per Diem or Reimbursed amount - is allowed.")
        End If
        If formVm.IsChronically AndAlso formVm.IsTerminally Then
            RetErrors.Add("Validation Chronically|BOX5_CHRONICALLY", "One selection in Box 5 - Chronically ill or Terminally ill - is allowed.")
        End If
        ' A certification date is demanded once either illness box is ticked, including when both
        ' are, which the previous check already flags.
        If (formVm.IsChronically OrElse formVm.IsTerminally) Then
            If String.IsNullOrEmpty(formVm.DateCertified) Then
                RetErrors.Add("Validation DateCertified|DATE_CERTIFIED", "Date Certified is required if Box 5 - Chronically ill or Terminally ill is checked.")
            End If
        End If
        ' The date checks run whenever a date is present, even when neither illness box is ticked.
        If Not String.IsNullOrEmpty(formVm.DateCertified) Then
            If Not DateTime.TryParse(formVm.DateCertified, dateCertifiedValue) Then
                RetErrors.Add("Valid not full date information|DATE_CERTIFIED", "Date Certified is invalid.")
                ' Leaving here skips only the range test, which needs a parsed value.
                ' CheckInsuredData still runs because ValidForm calls it separately.
                Exit Sub
            End If
            ' Both bounds are inclusive, because only a strictly earlier or strictly later Compare
            ' result is an error. The bounds are base-class strings parsed with the current
            ' culture.
            If DateTime.Compare(dateCertifiedValue, dateBegin) < 0 OrElse DateTime.Compare(dateCertifiedValue, dateEnd) > 0 Then
                RetErrors.Add("Valid not full date DateCertified|DATE_CERTIFIED", $"Date Certified must be between 1/1/1900 and {LastDayOfTaxYear}.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' A TIN that is present must pass the tax-id validator, and six insured fields must all be
    ''' non-empty.
    ''' </summary>
    Private Sub CheckInsuredData(ByRef formVm As IrsForm1099LtcVm)
        Dim msgValidInsuredData As String = "Insured's TIN, Insured's name, street address, city or town, state or province, country, and ZIP or foreign postal are all required."
        If Not String.IsNullOrEmpty(formVm.InsuredTaxId) Then
            If Not ValidationTaxId.IsValidTaxId(formVm.InsuredTaxId, True, False) Then
                RetErrors.Add("Validation InsuredTaxId|INSURED_TIN", "INSURED'S TIN is invalid.")
            End If
        End If
        ' A present but invalid TIN gives only the TIN message, and a missing TIN gives only the
        ' combined message. The indexer replaces any earlier entry under this key instead of
        ' failing on a duplicate.
        If String.IsNullOrEmpty(formVm.InsuredTaxId) OrElse String.IsNullOrEmpty(formVm.InsuredName1) OrElse String.IsNullOrEmpty(formVm.InsuredAddress1) OrElse
        String.IsNullOrEmpty(formVm.InsuredCity) OrElse String.IsNullOrEmpty(formVm.InsuredProvince) OrElse String.IsNullOrEmpty(formVm.InsuredPostal) Then
            RetErrors("Validation Insured Data|INSURED_NAME") = msgValidInsuredData
        End If
    End Sub

    ''' <summary>
    ''' Runs the same recipient and form checks as Valid without ValidPayer, so this path never
    ''' reports payer errors.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099LtcVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
