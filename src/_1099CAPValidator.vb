' Checks a 1099-CAP form view model and gathers errors in the inherited RetErrors dictionary.
' Valid runs the payer, recipient and form checks, while ValidImport leaves out the payer.
' ValidForm passes each box through the base Check* helpers, then validates the Box 1 exchange
' date and requires an amount in Box 2.
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.TaxSoftware.Enums
Public Class _1099CAPValidator
    Inherits Validation.ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1099CAPVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    Public Function ValidForm(ByRef formVm As IrsForm1099CAPVM) As Dictionary(Of String, String)

        ' The number of shares goes through the integer helper, and the stock class through the
        ' helper the other validators use for state numbers. Each result replaces its field before
        ' the later checks.
        formVm.AmtAggregate = CheckAmtField(formVm.AmtAggregate, "BOX2", False)
        formVm.NumberOfShares = CheckINTField(formVm.NumberOfShares, "BOX3")
        formVm.StockClass = CheckStateField(formVm.StockClass, "BOX4")
        formVm.Description1 = CheckStringField(formVm.Description1, "BOX5_1")
        formVm.Description2 = CheckStringField(formVm.Description2, "BOX5_2")

        Dim isCorrectedMessage As String = String.Empty
        If formVm.IsCorrected = True Then
            isCorrectedMessage = " or Box 2 should be zero"
        End If

        Dim currentDate As Date
        Dim minDate As Date = Date.Parse("1900-1-1")

        ' Blank, or never set (Nothing), is allowed. A nonblank value must have a length of
        ' 8 to 10, parse, and be on or after 1900-01-01.
        If formVm.ExchangeDate Is Nothing OrElse (formVm.ExchangeDate.Trim().Length = 10 Or
                formVm.ExchangeDate.Trim().Length = 8 Or
                formVm.ExchangeDate.Trim().Length = 9 Or
                formVm.ExchangeDate.Trim().Length = 0) Then
            If Not String.IsNullOrEmpty(formVm.ExchangeDate) Then
                If Not Date.TryParse(formVm.ExchangeDate, currentDate) Then
                    RetErrors.Add("Validation Box 1 format" & "|" & "BOX1", "Invalid date format for Box 1.")
                Else
                    If currentDate < minDate Then
                        RetErrors.Add("Validation Box 1 format" & "|" & "BOX1", "Box 1 must be after 01/01/1900.")
                    End If
                End If
            End If
        Else
            RetErrors.Add("Validation Box 1 format" & "|" & "BOX1", "Invalid date format for Box 1.")
        End If

        '2. If Xm|BOX2 is empty, then please note that the authorized error message 
        '   is "Please enter an amount in Box 2 [With or Without] Amounts of Zero..." 
        If String.IsNullOrEmpty(formVm.AmtAggregate) = True Then
            ' Runs after CheckAmtField has replaced the value, so this tests the helper's result.
            ' The corrected-form suffix ends up only in this message.
            RetErrors.Add("Validation Box 2" & "|" & "BOX2", "Please enter an amount in Box 2" + isCorrectedMessage + ".")
        End If

        Return RetErrors
    End Function
    ''' <summary>
    ''' Import path: omits ValidPayer and runs the recipient and form checks only.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099CAPVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
