' Shared groundwork for the information-return form view models: fixed message and state-filing
' texts, instruction PDF names, lookups that turn country, state and province codes into names
' through DataAccess tables, number formatting, and two combo box handlers. Filer and recipient
' text is copied from a RecipientVm once, by the constructor that takes one; the parameterless
' constructor leaves it empty. Each Shared lookup wraps its work in Try/Catch and falls back to
' its input or a fixed code. The combo handlers form a pair: KeyUp proposes a completion while
' typing, and Leave snaps the text to an exact item or clears the selection.
Imports LanraNix.TaxSoftware.Common
Imports LanraNix.TaxSoftware.Common.CommonTypes
Imports System.Windows.Forms
Imports LanraNix.Utilities.CommonFunctions
Imports Microsoft.VisualBasic.CompilerServices
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Enums.Enums
Public Class BaseIrsFormVm
    Inherits BaseVm
    'Used for Printing
    Public Shared DtFiler As New DataTable
    ''' <summary>
    ''' These tables are Shared, so whatever one instance puts in them is seen by every other
    ''' instance until it is replaced.
    ''' </summary>
    Public Shared DtRecip As New DataTable
    Public Shared DtTax As New DataTable

    ''' <summary>
    ''' Lists the three actions a CommandEventArgs can report.
    ''' </summary>
    Public Enum CommandTypeEnum
        Delete
        Save
        Undelete
    End Enum

    ''' <summary>
    ''' Carries which command was raised, so one handler can branch on CommandType instead of
    ''' needing one event per action.
    ''' </summary>
    Public Class CommandEventArgs
        Inherits EventArgs
        Public Property CommandType As CommandTypeEnum
    End Class

    'Commands for Save and Delete
    Public Property CanDelete As Boolean
    Public Property CanCreateNew As Boolean
    Public Property CanSave As Boolean

    ''' <summary>The data file as the program setting "TaxSoftwareConnection" and as the EF context see it.</summary>
    Protected ReadOnly Property Context As New LanraNix.TaxSoftware.Model.TaxSoftwareDataEntities()
    Protected ReadOnly Property DbConnString() As String
        Get
            ' The entry is read on every call. If no entry has that name, the indexer yields
            ' Nothing and ToString throws.
            Return Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
        End Get
    End Property
    'View Model Functions
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(fid As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(fid As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Shared initializers run once when the type is initialized, so this text keeps the
    ''' SoftwareTaxYear value from that moment.
    ''' </summary>
    Public Shared NoticeSpecificYear As String = "For Privacy Act and Paperwork Reduction Act Notice, see the " & SoftwareTaxYear.ToString & " General Instructions for Certain Information Returns."
    Public Shared NoticeGeneral As String = "For filing information, Privacy Act, and Paperwork Reduction Act Notice, see the " & vbCrLf & "General" & vbCrLf & "Instructions for Certain Information Returns."

    ''' <summary>
    ''' These texts differ by the form's state (printed W-2, printed, e-filed, corrected, or
    ''' ordinary); only the last is phrased as a yes/no confirmation.
    ''' </summary>
    Public Shared VoidPrintedW2 As String = "This form was previously printed. If you have already provided this form to the recipient and filed to the IRS, please file a W-2C instead."
    Public Shared VoidPrintedForm As String = "This form was previously printed. If you have already provided this form to the recipient, please make a correction to the form instead."
    Public Shared VoidEfiledForm As String = "This form was previously e-filed. Therefore, you cannot delete this form."
    Public Shared VoidCorrectedForm As String = "This is a corrected form. Therefore, you cannot delete this form."
    Public Shared VoidRegularForm As String = "Are you sure you want to delete this form?"
    'ref: https://www.irs.gov/taxtopics/tc103
    Public Shared StateFilingList_1099G As String = "You may check File Direct* if you want to electronically file your State Tax information directly to your State." & vbCrLf & "Supported states are:  AR, CO, GA, IA, KS, KY, LA, ME, MI, MN, MT, ND, OR, RI, SC, UT, VA, VT, and WI."
    ''' <summary>
    ''' The MISC and NEC lists are identical. The 1099R list is the MISC list without OK, and the W2
    ''' list adds NE and PA.
    ''' </summary>
    Public Shared StateFilingList_INT As String = "You may check File Direct* if you want to electronically file your State Tax information directly to your State." & vbCrLf & "Supported states are:  AR, DC, KS, ME, MT, ND, RI, and WI."
    Public Shared StateFilingList_MISC As String = "You may check File Direct* if you want to electronically file your State Tax information directly to your State.  Supported states are:  AR, CO, DC, DE, GA, IA, IL, KS, KY, LA, ME, MI, MN, MO, MS, MT, NC, ND, OK, OR, RI, SC, UT, VA, VT, and WI."
    Public Shared StateFilingList_NEC As String = "You may check File Direct* if you want to electronically file your State Tax information directly to your State.  Supported states are:  AR, CO, DC, DE, GA, IA, IL, KS, KY, LA, ME, MI, MN, MO, MS, MT, NC, ND, OK, OR, RI, SC, UT, VA, VT, and WI."
    Public Shared StateFilingList_1099R As String = "You may check File Direct* if you want to electronically file your State Tax information directly to your State.  Supported states are:  AR, CO, DC, DE, GA, IA, IL, KS, KY, LA, ME, MI, MN, MO, MS, MT, NC, ND, OR, RI, SC, UT, VA, VT, and WI."
    Public Shared StateFilingList_W2 As String = "You may check File Direct* if you want to electronically file your State Tax information directly to your State.  Supported states are:  AR, CO, DC, DE, GA, IA, IL, KS, KY, LA, ME, MI, MN, MO, MS, MT, NC, ND, NE, OK, PA, RI, SC, UT, VA, VT, and WI."

    'Related Forms
    Public Property Id As Integer = -1
    Public Property CurrRecipientVm As RecipientVm
    Public Property IsFiled As Boolean
    Public Property IsFilled As Boolean
    Public Property IsVoided As Boolean
    'Common Data Elements
    Public Property FilerAddressLine1 As String = If(CurrRecipientVm?.ParentFilerVm?.AddressLine1, String.Empty)
    Public Property FilerAddressLine2 As String = If(CurrRecipientVm?.ParentFilerVm?.AddressLine2, String.Empty)
    Public Property FilerAddressCityStatePostalCode As String = If(CurrRecipientVm?.ParentFilerVm?.CityStateZip, String.Empty)
    Public Property FilerEntityName1 As String = If(CurrRecipientVm?.ParentFilerVm?.EntityName1, String.Empty)
    Public Property FilerEntityName2 As String = If(CurrRecipientVm?.ParentFilerVm?.EntityName2, String.Empty)
    ''' <summary>
    ''' Only ParentFilerVm is null-checked here; Phone itself is dereferenced directly.
    ''' </summary>
    Public Property FilerPhone As String = If(CurrRecipientVm?.ParentFilerVm?.Phone.Number, String.Empty)
    Public Property FilerFederalTaxId As String = If(CurrRecipientVm?.ParentFilerVm?.TaxId, String.Empty)
    Public Property RecipientTaxId As String = If(CurrRecipientVm?.TaxId, String.Empty)
    Public Property RecipientEntityName1 As String = If(CurrRecipientVm?.EntityName1, String.Empty)
    Public Property RecipientEntityName2 As String = If(CurrRecipientVm?.EntityName2, String.Empty)
    Public Property RecipientNameFirst As String = If(CurrRecipientVm?.PersonNameFirst, String.Empty)
    Public Property RecipientNameLast As String = If(CurrRecipientVm?.PersonNameLast, String.Empty)
    Public Property RecipientNameMiddleInitial As String = If(CurrRecipientVm?.PersonNameMiddle, String.Empty)
    Public Property RecipientNameSuffix As String = If(CurrRecipientVm?.PersonNameSuffix, String.Empty)
    Public Property RecipientAddressCityStateCountryPostalCode As String = If(CurrRecipientVm?.CityStateZip, String.Empty)
    Public Property RecipientAddressLines1And2 As String = If(CurrRecipientVm?.AddressLines1And2, String.Empty)

    Public Property StrFolder As String
    Public Property F1099Pub As String
    Public Property F1095BInstruction As String
    Public Property F1095CInstuction As String
    Public Property F1096Instruction As String
    Public Property F1098Instruction As String
    Public Property F1098TInstruction As String
    Public Property F1099AInstruction As String
    Public Property F1099BInstruction As String
    Public Property F1099CInstruction As String
    Public Property F1099CapInstruction As String
    Public Property F1099DivInstruction As String
    Public Property F1099GInstruction As String
    Public Property F1099IntInstruction As String
    Public Property F1099LtcInstruction As String
    Public Property F1099MiscInstruction As String
    Public Property F1099OidInstruction As String
    Public Property F1099PatrInstruction As String
    Public Property F1099QInstruction As String
    Public Property F1099RInstruction As String
    Public Property F1099SInstruction As String
    Public Property F1099SaInstruction As String
    Public Property F9854EsaInstruction As String
    Public Property Fw2GInstruction As String
    Public Property F3921Instruction As String
    Public Property Fw2Instruction As String

    Public Sub New()
        ' The same file names are repeated in the other constructor, so any change to a name has
        ' to be made in both places. The 1099-A and 1099-C entries share one file, as do 1099-INT
        ' and 1099-OID.
        Me.StrFolder = "Instructions"
        Me.F1099Pub = "p1099.pdf"
        Me.F1095BInstruction = "i109495b.pdf"
        Me.F1095CInstuction = "i109495c.pdf"
        Me.F1096Instruction = "f1096.pdf"
        Me.F1098Instruction = "i1098.pdf"
        Me.F1098TInstruction = "i1098e and 1098t.pdf"
        Me.F1099AInstruction = "i1099a and 1099c.pdf"
        Me.F1099BInstruction = "i1099b.pdf"
        Me.F1099CInstruction = "i1099a and 1099c.pdf"
        Me.F1099CapInstruction = "i1099CAP.pdf"
        Me.F1099DivInstruction = "i1099div.pdf"
        Me.F1099GInstruction = "i1099g.pdf"
        Me.F1099IntInstruction = "i1099int.pdf"
        Me.F1099LtcInstruction = "i1099ltc.pdf"
        Me.F1099MiscInstruction = "i1099msc.pdf"
        Me.F1099OidInstruction = "i1099int.pdf"
        Me.F1099PatrInstruction = "i1099patr.pdf"
        Me.F1099QInstruction = "i1099Q.pdf"
        Me.F1099RInstruction = "i1099r and 5498.pdf"
        Me.F1099SInstruction = "i1099s.pdf"
        Me.F1099SaInstruction = "i1099sa.pdf"
        Me.F9854EsaInstruction = "i5498esa.pdf"
        Me.Fw2GInstruction = "iw2g.pdf"
        Me.F3921Instruction = "i3921.pdf"
        Me.Fw2Instruction = "iw2-w3-w2c-w3c.pdf"
    End Sub
    Public Sub New(currentRecipientVm As RecipientVm)
        Me.StrFolder = "Instructions"
        Me.F1099Pub = "p1099.pdf"
        Me.F1095BInstruction = "i109495b.pdf"
        Me.F1095CInstuction = "i109495c.pdf"
        Me.F1096Instruction = "f1096.pdf"
        Me.F1098Instruction = "i1098.pdf"
        Me.F1098TInstruction = "i1098e and 1098t.pdf"
        Me.F1099AInstruction = "i1099a and 1099c.pdf"
        Me.F1099BInstruction = "i1099b.pdf"
        Me.F1099CInstruction = "i1099a and 1099c.pdf"
        Me.F1099CapInstruction = "i1099CAP.pdf"
        Me.F1099DivInstruction = "i1099div.pdf"
        Me.F1099GInstruction = "i1099g.pdf"
        Me.F1099IntInstruction = "i1099int.pdf"
        Me.F1099LtcInstruction = "i1099ltc.pdf"
        Me.F1099MiscInstruction = "i1099msc.pdf"
        Me.F1099OidInstruction = "i1099int.pdf"
        Me.F1099PatrInstruction = "i1099patr.pdf"
        Me.F1099QInstruction = "i1099Q.pdf"
        Me.F1099RInstruction = "i1099r and 5498.pdf"
        Me.F1099SInstruction = "i1099s.pdf"
        Me.F1099SaInstruction = "i1099sa.pdf"
        Me.F9854EsaInstruction = "i5498esa.pdf"
        Me.Fw2GInstruction = "iw2g.pdf"
        Me.F3921Instruction = "i3921.pdf"
        Me.Fw2Instruction = "iw2-w3-w2c-w3c.pdf"
        ' This runs after the property initializers, so the Filer and Recipient properties
        ' above are filled again here.
        _CurrRecipientVm = currentRecipientVm
        ' A Nothing recipient, or a Nothing parent filer, leaves the matching fields as
        ' String.Empty through the If fallback.
        FilerAddressLine1 = If(CurrRecipientVm?.ParentFilerVm?.AddressLine1, String.Empty)
        FilerAddressLine2 = If(CurrRecipientVm?.ParentFilerVm?.AddressLine2, String.Empty)
        FilerAddressCityStatePostalCode = If(CurrRecipientVm?.ParentFilerVm?.CityStateZip, String.Empty)
        FilerEntityName1 = If(CurrRecipientVm?.ParentFilerVm?.EntityName1, String.Empty)
        FilerEntityName2 = If(CurrRecipientVm?.ParentFilerVm?.EntityName2, String.Empty)
        FilerPhone = If(CurrRecipientVm?.ParentFilerVm?.Phone.Number, String.Empty)
        FilerFederalTaxId = If(CurrRecipientVm?.ParentFilerVm?.TaxId, String.Empty)
        RecipientTaxId = If(CurrRecipientVm?.TaxId, String.Empty)
        RecipientEntityName1 = If(CurrRecipientVm?.EntityName1, String.Empty)
        RecipientEntityName2 = If(CurrRecipientVm?.EntityName2, String.Empty)
        RecipientNameFirst = If(CurrRecipientVm?.PersonNameFirst, String.Empty)
        RecipientNameLast = If(CurrRecipientVm?.PersonNameLast, String.Empty)
        RecipientNameMiddleInitial = If(CurrRecipientVm?.PersonNameMiddle, String.Empty)
        RecipientNameSuffix = If(CurrRecipientVm?.PersonNameSuffix, String.Empty)
        RecipientAddressCityStateCountryPostalCode = If(CurrRecipientVm?.CityStateZip, String.Empty)
        RecipientAddressLines1And2 = If(CurrRecipientVm?.AddressLines1And2, String.Empty)
    End Sub

    ''' <summary>
    ''' Turns a numeric string into grouped two-decimal text, with null or empty giving an empty
    ''' string. For example, "1234.5" becomes "1,234.50" and "0" becomes "0.00", because the
    ''' trailing 0 placeholders force a leading digit.
    ''' </summary>
    Public Shared Function GetNumEmpty(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            GetNumEmpty = String.Empty
        Else
            ' CDec parses with the current culture and throws for non-numeric text; this function
            ' has no Catch.
            GetNumEmpty = CDec(value).ToString("#,###,###,##0.00")
        End If
    End Function

    ''' <summary>
    ''' Looks the code up in the IRS country table and returns its ShortName. Only the input is
    ''' upper-cased, so a row whose stored Code is not upper case never matches.
    ''' </summary>
    Public Shared Function GetIRSCountryName(code As String) As String
        Try
            If String.IsNullOrEmpty(code) Then Return String.Empty
            Dim dt As DataTable = DataAccess.IRSCountryList()
            Dim countryname As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("Code") = code.ToUpper Select r.Field(Of String)("ShortName")
            ' An unmatched code gives Nothing from FirstOrDefault, and ToString on Nothing throws,
            ' so the Catch returns the code as passed in.
            Return countryname.FirstOrDefault.ToString
        Catch ex As Exception
            Return code
        End Try
    End Function

    ''' <summary>
    ''' Same path as GetIRSCountryName, but it uses the general country table and its Name column.
    ''' </summary>
    Public Shared Function GetCountryName(countryCode As String) As String
        Try
            If String.IsNullOrEmpty(countryCode) Then Return String.Empty
            Dim dt As DataTable = DataAccess.CountryList()
            Dim countryname As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("Code") = countryCode.ToUpper Select r.Field(Of String)("Name")
            Return countryname.FirstOrDefault.ToString
        Catch ex As Exception
            Return countryCode
        End Try
    End Function

    ''' <summary>
    ''' Returns the upper-cased code when the country table has a row for it. An unmatched or
    ''' Nothing code throws inside the Try and ends in the Catch, which returns "UN".
    ''' </summary>
    Public Shared Function ValidCountryCode(countryCode As String) As String
        Try
            Dim dt As DataTable = DataAccess.CountryList()
            Dim countryname As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("Code") = countryCode.ToUpper Select r.Field(Of String)("Name")
            If countryname.FirstOrDefault.ToString IsNot Nothing Then Return countryCode.ToUpper
            Return "UN"
        Catch ex As Exception
            Return "UN"
        End Try
    End Function

    ''' <summary>
    ''' Maps a US state code to its Name from the state table.
    ''' </summary>
    Public Shared Function GetStateName(stateCode As String) As String
        Try
            Dim dt As DataTable = DataAccess.USStateList()
            ' In Visual Basic, Nothing compares equal to String.Empty, so a Nothing code takes the
            ' Else branch and returns an empty string.
            If stateCode <> String.Empty Then
                Dim statename As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("StateOrProvinceCode") = stateCode.ToUpper Select r.Field(Of String)("Name")
                ' With no matching row, ToString on the Nothing result throws, and the Catch
                ' returns the code unchanged.
                Dim nameIS As String = statename.FirstOrDefault.ToString
                If statename IsNot Nothing Then Return nameIS
                Return stateCode
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return stateCode
        End Try
    End Function

    ''' <summary>
    ''' Same path as GetStateName, but it searches the combined state-and-province table.
    ''' </summary>
    Public Shared Function GetStateProvinceName(stateCode As String) As String
        Try
            Dim dt As DataTable = DataAccess.StateProvinceList()
            If stateCode <> String.Empty Then
                Dim statename As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("StateOrProvinceCode") = stateCode.ToUpper Select r.Field(Of String)("Name")
                Dim nameIS As String = statename.FirstOrDefault.ToString
                If statename IsNot Nothing Then Return nameIS
                Return stateCode
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return stateCode
        End Try
    End Function

    ''' <summary>
    ''' The reverse lookup: it matches a state name case-insensitively and returns its code in upper
    ''' case. For example, "texas" finds a row named Texas and returns that row's code. An unmatched
    ''' name ends in the Catch, which hands the name back.
    ''' </summary>
    Public Shared Function ValidState(statename As String) As String
        Try
            Dim dt As DataTable = DataAccess.USStateList()
            Dim stateCode As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("Name").ToUpper = statename.ToUpper Select r.Field(Of String)("StateOrProvinceCode")
            Dim ReturnState As String = stateCode.FirstOrDefault.ToString
            If stateCode IsNot Nothing Then Return ReturnState.ToUpper
            Return statename
        Catch ex As Exception
            Return statename
        End Try
    End Function

    ''' <summary>
    ''' Returns the matched province's Name in upper case, not its code. An unmatched or Nothing
    ''' code ends in the Catch, which returns the input.
    ''' </summary>
    Public Shared Function ValidCanadaProvince(provinceCode As String) As String
        Try
            Dim dt As DataTable = DataAccess.CanadaProvinceList()
            Dim provinceName As EnumerableRowCollection(Of String) = From r In dt Where r.Field(Of String)("Code") = provinceCode.ToUpper Select r.Field(Of String)("Name")
            Dim ReturnProvince As String = provinceName.FirstOrDefault.ToString
            If ReturnProvince IsNot Nothing Then Return ReturnProvince.ToUpper
            Return provinceCode
        Catch ex As Exception
            Return provinceCode
        End Try
    End Function

    ''' <summary>
    ''' Gives inline completion. With items Alabama and Alaska, typing "Ala" makes FindString
    ''' (prefix, case-insensitive) pick Alabama at index 0, so rest is "bama". The text becomes
    ''' "Alabama" with "bama" selected, and the next keystroke overwrites it.
    ''' </summary>
    Public Sub AutoCompleteCombo_KeyUp(cbo As ComboBox, e As KeyEventArgs)
        'ref: https://www.codeproject.com/Articles/34324/Auto-Complete-ComboBox-Windows-Forms
        Select Case e.KeyCode
            ' Editing and navigation keys are skipped so that Backspace or Delete can remove the
            ' selected suggestion without it being proposed again at once.
            Case Keys.Back, Keys.Tab, Keys.Delete, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                'don't auto complete
            Case Else
                Dim inputText = cbo.Text
                Dim matchIndex = cbo.FindString(inputText)
                If matchIndex >= 0 Then
                    Dim matchItem = cbo.Items(matchIndex)
                    Dim rest = cbo.GetItemText(matchItem).Substring(inputText.Length)
                    ' The user's typed casing is kept for the prefix; only the completed tail
                    ' comes from the item.
                    cbo.Text = inputText & rest
                    cbo.SelectionStart = inputText.Length
                    cbo.SelectionLength = rest.Length
                End If
        End Select
    End Sub

    Public Sub AutoCompleteCombo_Leave(cbo As ComboBox)
        Dim matchIndex = cbo.FindStringExact(cbo.Text)
        ' FindStringExact ignores case, so "alaska" selects Alaska and the text takes the item's
        ' casing. No match gives -1, which clears the selection.
        cbo.SelectedIndex = matchIndex
    End Sub

End Class
