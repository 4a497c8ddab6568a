' Validates a 1099-CAP form view model and adds each failed rule to RetErrors, the collection that
' every method here appends to and returns. Valid checks the payer, then the recipient, then the
' form; ValidImport leaves out the payer. ValidForm first passes each box through the Check
' helpers and writes the results back onto the model, so the later rules read the normalized text.
' Each error key pairs a message id with a field key after the pipe, matching the field keys given
' to the Check helpers.
Namespace Validation
Public Class Validator1099Cap
Inherits ValidatorBase


#Region "Validation"

    ''' <summary>
    ''' All three steps add to the same RetErrors, so the returned dictionary holds payer, recipient
    ''' and form errors together, and ValidForm rewrites the box values on the ByRef model.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099CapVm) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function


    Public Function ValidForm(ByRef formVm As IrsForm1099CapVm) As Dictionary(Of String, String)
        ' Each Check helper's result replaces the model value; Box 2 also receives the corrected
        ' flag.
        formVm.AmtAggregate = CheckAmtField(formVm.AmtAggregate, "BOX2", formVm.IsCorrected, "")
        formVm.NumberOfShares = CheckIntField(formVm.NumberOfShares, "BOX3")
        formVm.StockClass = CheckStateField(formVm.StockClass, "BOX4")
        formVm.Description1 = CheckStringField1099Cap(formVm.Description1, "BOX5_1")
        formVm.Description2 = CheckStringField1099Cap(formVm.Description2, "BOX5_2")

        Dim errorMessage As String
        Dim exchangeDate As Date
        ' Lower bound for Box 1: a parsed date earlier than this gets the 'after 01/01/1900'
        ' error.
        Dim boxDate As DateTime = DateTime.Parse(FirstDayOf1900)
        'if corrected then box2 must be 0 must have amount
        If formVm.IsCorrected Then

            ' A non-blank Box 1 that does not parse gets the format error; a blank Box 1 passes
            ' with no error in either branch.
            If Not String.IsNullOrEmpty(formVm.ExchangeDate) AndAlso Date.TryParse(formVm.ExchangeDate, exchangeDate) = False Then
                If Not String.IsNullOrEmpty(formVm.ExchangeDate) Then
                    RetErrors.Add("Validation Box 1 format|BOX1", "Invalid date format in Box 1.")
                End If
            End If
            If Date.TryParse(formVm.ExchangeDate, exchangeDate) Then
                ' CDate re-reads the string TryParse just accepted, so it equals exchangeDate; the
                ' upper bound is tested first, so a date gets either the Max error or the
                ' lower-bound error, never both.
                If (CDate(formVm.ExchangeDate) > Convert.ToDateTime(LastDayOfTheYear)) Then
                    RetErrors.Add("Validation Box 1Max|BOX1", "Date has to be on or before 12/31/2019.")
                Else
                    If (exchangeDate < boxDate) Then
                        RetErrors.Add("Validation Box 1 format|BOX1", "Box 1 must be after 01/01/1900.")
                    End If
                End If
            End If

            ' Corrected forms need Box 2 to pass CheckAmtZero, and the message allows $0;
            ' uncorrected forms below only reject blank or whitespace text.
            If Not ValidationList.CheckAmtZero(formVm.AmtAggregate.Trim()) Then
                errorMessage = "Please enter an amount in Box 2. You can enter $0 for an amount."
                RetErrors.Add("Validation Correction|BOX2", errorMessage)
            End If
        End If

        If Not formVm.IsCorrected Then
            If Not String.IsNullOrEmpty(formVm.ExchangeDate) AndAlso Date.TryParse(formVm.ExchangeDate, exchangeDate) = False Then
                If Not String.IsNullOrEmpty(formVm.ExchangeDate) Then
                    RetErrors.Add("Validation Box 1 format|BOX1", "Invalid date format in Box 1.")
                End If
            End If
            If Date.TryParse(formVm.ExchangeDate, exchangeDate) Then
                If (CDate(formVm.ExchangeDate) > Convert.ToDateTime(LastDayOfTheYear)) Then
                    RetErrors.Add("Validation Box 1Max|BOX1", "Date has to be on or before 12/31/2019.")
                Else
                    If (exchangeDate < boxDate) Then
                        RetErrors.Add("Validation Box 1 format|BOX1", "Box 1 must be after 01/01/1900.")
                    End If
                End If
            End If
            If String.IsNullOrWhiteSpace(formVm.AmtAggregate) Then
                RetErrors.Add("Valid not full amount information|BOX2", "Please enter an amount in Box 2.")
            End If
        End If
        'shares
        If Not String.IsNullOrEmpty(formVm.NumberOfShares) AndAlso Not IsNumeric(formVm.NumberOfShares) Then
            ' Box 3 is optional: only non-blank text that IsNumeric rejects is flagged, and this
            ' runs on the value CheckIntField already returned.
            RetErrors.Add("Valid shareNumber Invalid|BOX3", "Number of shares of Box 3 is invalid.")
        End If

        'descriptionT
        Dim maximumCharacters As Integer
        ' Len gives 0 for Nothing, so a missing part counts as empty. Example: 40 + 20 = 60
        ' characters exceeds 59 and is flagged; 30 + 29 = 59 passes.
        maximumCharacters = Len(formVm.Description1) + Len(formVm.Description2)
        If maximumCharacters > 59 Then
            ' Set through the indexer rather than Add, so an existing entry under this key is
            ' overwritten instead of raising a duplicate-key exception.
            RetErrors("Validation BOX5_1|BOX5_1") = "The maximum characters allowed in Box 5 is 59 characters."
        End If
        Return RetErrors
    End Function


    ''' <summary>
    ''' Runs the recipient and form checks only; ValidPayer is not called.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099CapVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
#End Region


End Class
End Namespace
