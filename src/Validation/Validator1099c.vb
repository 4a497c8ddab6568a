' Validates a 1099-C form view model and records each failure in RetErrors under a 'message
' id|field key' entry. Valid checks the payer, recipient and form; ValidImport leaves out the
' payer. ValidForm rewrites boxes 2, 3, 7, 4a and 4b through the Check helpers. It then checks the
' Box 1 event date and the Box 2 to Box 3 relation, with rules that differ for corrected forms.
' For every form it also checks the Box 4 description and the Box 6 code.
Namespace Validation
Public Class Validator1099C
Inherits ValidatorBase


#Region "Validation"

    ''' <summary>
    ''' Errors from the three steps build up in the same RetErrors, which is returned as the result.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099CVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function


    Public Sub ValidForm(ByRef formVm As IrsForm1099CVm)
        formVm.AmtDebt = CheckAmtField(formVm.AmtDebt, "f2", formVm.IsCorrected, "")
        formVm.AmtInterest = CheckAmtField(formVm.AmtInterest, "f3", formVm.IsCorrected, "")
        formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "f7", formVm.IsCorrected, "")
        formVm.Description1 = CheckStringField(formVm.Description1, "f4a")
        formVm.Description2 = CheckStringField(formVm.Description2, "f4b")
        Dim eventDate As Date
        ' Box 1 must fall between the FirstDayOf1900 and LastDayOfTheYear bounds parsed here.
        Dim boxDate As DateTime = DateTime.Parse(FirstDayOf1900)
        Dim maxDate As DateTime = DateTime.Parse(LastDayOfTheYear)

        If formVm.IsCorrected Then
            ' In the corrected branch a blank date gets the 'must not be blank' error and an
            ' unparseable one the format error. The TryParse below only range-checks dates that
            ' parsed, so each case adds at most one Box 1 entry.
            If Not String.IsNullOrEmpty(formVm.EventDate) Then
                If Date.TryParse(formVm.EventDate, eventDate) = False Then
                    If Not String.IsNullOrEmpty(formVm.EventDate) Then
                        RetErrors.Add("Validation Box 1 format|f1_date", "Invalid date format in Box 1.")
                    End If
                End If
            Else
                RetErrors.Add("Valid not full date information|f1_date", "Date of identifiable event must not be blank and must not be after 12/31/2019.")
            End If
            If Date.TryParse(formVm.EventDate, eventDate) Then
                If (CDate(formVm.EventDate) > Convert.ToDateTime(LastDayOfTheYear)) Then
                    RetErrors.Add("Validation Box 1Max|f1_date", "Date has to be on or before 12/31/2019.")
                Else
                    If (eventDate < boxDate) Then
                        RetErrors.Add("Validation Box 1 format|f1_date", "Box 1 must be after 01/01/1900.")
                    End If
                End If
            End If

            ' The error needs CheckAmtZero to reject all three of boxes 2, 3 and 7; one accepted
            ' box passes. Trim requires each value to be non-null.
            If Not ValidationList.CheckAmtZero(formVm.AmtDebt.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtInterest.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtFairMarket.Trim()) Then
                Dim errorMessage As String
                errorMessage = "Please enter an amount in corrected box. The corrected amount could be zero."
                RetErrors.Add("Validation Correction|fCorrect", errorMessage)
            End If

            ' Box 3 without Box 2 is reported against f2, while the comparison below is reported
            ' against f3, so both keys can appear together.
            If String.IsNullOrEmpty(formVm.AmtDebt) AndAlso Not String.IsNullOrEmpty(formVm.AmtInterest) Then
                RetErrors.Add("Valid box2 and box3 not full state information|f2", "Please enter amount in Box 2 if you have an amount in Box 3.")
            End If
            If ValidationList.IsValidIrsAmount(formVm.AmtInterest) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtDebt) AndAlso Not String.IsNullOrEmpty(formVm.AmtDebt) AndAlso Not String.IsNullOrEmpty(formVm.AmtInterest) Then
                ' A positive Box 3 must be strictly less than Box 2. Example: debt 1000 with
                ' interest 1000 gives 1000 <= 1000 and is flagged; interest 999.99 passes.
                If Val(formVm.AmtInterest) > 0 AndAlso Val(formVm.AmtDebt) <= Val(formVm.AmtInterest) Then
                    RetErrors.Add("Valid box2 and box3 not full state information|f3", "Amount in Box 3 should be less than Box 2.")
                End If
            End If
        End If

        If Not formVm.IsCorrected Then
            ' Uncorrected dates are checked in one chain, so only one of blank, bad format, too
            ' early or too late is reported, always under the same key.
            If Not String.IsNullOrEmpty(formVm.EventDate) Then
                If Date.TryParse(formVm.EventDate, eventDate) = False Then
                    RetErrors.Add("Valid not full date information|f1_date", "Invalid date format for Box 1.")
                Else
                    If (eventDate < boxDate) Then
                        RetErrors.Add("Valid not full date information|f1_date", "Box 1 must be after 01/01/1900.")
                    ElseIf (eventDate > maxDate) Then
                        RetErrors.Add("Valid not full date information|f1_date", "Date of identifiable event must not be blank and must not be after 12/31/2019.")
                    End If
                End If
            Else
                RetErrors.Add("Valid not full date information|f1_date", "Date of identifiable event must not be blank and must not be after 12/31/2019.")
            End If

            If String.IsNullOrEmpty(formVm.AmtDebt) AndAlso Not String.IsNullOrEmpty(formVm.AmtInterest) Then
                RetErrors.Add("Valid box2 and box3 not full state information|f2", "Please enter amount in Box 2 if you have an amount in Box 3.")
            End If
            ' Unlike the corrected branch, Box 2 need not be non-empty here. Val reads blank text
            ' as 0, so a blank Box 2 with a positive Box 3 fails the comparison if
            ' IsValidIrsAmount accepts both.
            If ValidationList.IsValidIrsAmount(formVm.AmtInterest) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtDebt) AndAlso Not String.IsNullOrEmpty(formVm.AmtInterest) Then
                If Val(formVm.AmtInterest) > 0 AndAlso Val(formVm.AmtDebt) <= Val(formVm.AmtInterest) Then
                    RetErrors.Add("Valid box2 and box3 not full state information|f3", "Amount in Box 3 should be less than Box 2.")
                End If
            End If
        End If

        ' And evaluates both sides; the description is required unless 4a or 4b has non-whitespace
        ' text.
        If String.IsNullOrWhiteSpace(formVm.Description1) And String.IsNullOrWhiteSpace(formVm.Description2) Then
            RetErrors.Add("Valid not full desc information|f4a", "Description in Box 4 is required.")
        End If

        ' An empty code gets the selection error, and only a non-empty code reaches the pattern
        ' test, so Box 6 adds at most one entry.
        If String.IsNullOrEmpty(formVm.EventCode) Then
            RetErrors.Add("Valid not full code information|f6", "Please select a code for box 6.")
        Else
            ' The pattern accepts a single letter from A to H, in either case.
            If System.Text.RegularExpressions.Regex.IsMatch(formVm.EventCode, "(^[a-hA-H]$)") = False Then
                RetErrors.Add("Valid not full code information|f6", "Code of Box 6 must be A, B, C, D, E, F, G or H.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the recipient and form checks only; ValidPayer is not called.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099CVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
#End Region

End Class
End Namespace
