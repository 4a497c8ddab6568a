Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Namespace Validation
Public Module ValidationTaxId
    ''' <summary>
    ''' "Apply For" placeholders pass, case-insensitive. Otherwise the first 9 characters after
    ''' hyphens are removed must be numeric. Trimmed length is limited to 11 for an SSN and 10 for
    ''' an EIN.
    ''' </summary>
    Function IsValidTaxId(taxId As String, isTaxIdSsn As Boolean, Optional isFormLink As Boolean = False)

        ' Check against invalid values
        If {"Apply For", "Applied For", "AppliedFor"}.Any(Function(s) s.Equals(taxId, StringComparison.CurrentCultureIgnoreCase)) Then
            IsValidTaxId = True
        Else
            ' is this an integer? otherwise it can be anything during input
            If Not IsNumeric(StringUtil.GetLeft(If(taxId, String.Empty).Replace("-", ""), 9)) Then
                ' If() maps Nothing to empty, which is not numeric. The later Trim calls are
                ' reached only after this test passes, so taxId is not Nothing there.
                IsValidTaxId = False
            ElseIf isTaxIdSsn Then
                ' Check SSN
                If taxId.Trim.Length > 11 Then
                    IsValidTaxId = False
                Else
                    IsValidTaxId = IsValidSocSecNum(taxId, isFormLink)
                End If
            Else
                ' Check Business Id Nbr
                If taxId.Trim.Length > 10 Then
                    IsValidTaxId = False
                Else
                    ' The EIN pattern requires the NN-NNNNNNN shape, so "123456789" fails as a
                    ' business number.
                    IsValidTaxId = IsValidEinPrefix(taxId)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns False for five characters or fewer. A leading 9 is decided by the group digits alone
    ''' and skips the pattern. For example "912-70-1234" takes "70" from "912-70" and returns True.
    ''' </summary>
    Function IsValidSocSecNum(ssn As String, isFormLink As Boolean) As Boolean
        Dim retVal As Boolean = False
        Dim strPrefix3 As String
        Dim SsnObj As System.Text.RegularExpressions.Regex

        ' don't allow SSNs that were not issued by the Social Security Administration.
        ' no 078-05-1120
        ' no 219-09-9999
        ' no 123-45-6789
        ' no repeated-digit numbers such as 111-11-1111
        ' no area 000 or 666
        ' no group 00
        ' no serial 0000
        Dim pattern As String = "^(?!219-09-9999|078-05-1120|123-45-6789" &
                                     "|111-11-1111|222-22-2222|333-33-3333" &
                                     "|444-44-4444|555-55-5555|666-66-6666" &
                                     "|777-77-7777|888-88-8888|999-99-9999)" &
                                     "(?!666|000)\d{3}-(?!00)\d{2}-(?!0{4})\d{4}$"
        ' The pattern requires hyphens, so "123456789" fails unless it starts with 9.
        SsnObj = New System.Text.RegularExpressions.Regex(pattern)

        If ssn.Length > 5 Then
            ' check for ITIN prefix 9xx-Gx-xxxx where the group G is in the ITIN range list
            If ssn.Substring(0, 1) = "9" Then
                strPrefix3 = StringUtil.GetRight(ssn.Substring(0, 6), 2)
                If {"00", "50", "51", "52", "53", "54", "55", "56", "57", "58", "59", "60", "61", "62", "63", "64", "65", "70", "71", "72", "73", "74", "75", "76", "77", "78", "79", "80", "81", "82", "83", "84", "85", "86", "87", "88", "90", "91", "92", "94", "95", "96", "97", "98", "99"}.Contains(strPrefix3) Then
                    Return True
                Else
                    Return False
                End If
            End If
            ' 000-00-0000 can be entered in a SSN Tax Id field
            If ssn = "000-00-0000" Then
                ' This is checked before the pattern, which rejects area 000.
                Return True
            End If
            Return SsnObj.IsMatch(ssn)
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Returns "Valid", "Invalid" or "ITIN". Callers compare these exact strings. The text must be
    ''' 9 characters once hyphens are removed.
    ''' </summary>
    Function IsValidEmployeeTaxId(taxId As String, isTaxIdSsn As Boolean, isFormLink As Boolean) As String

        Dim strRetVal As String = "Invalid"

        ' Check against invalid values
        If {"Apply For", "Applied For", "AppliedFor"}.Any(Function(s) s.Equals(taxId, StringComparison.CurrentCultureIgnoreCase)) Then
            strRetVal = "Valid"
        Else
            ' format is invalid unless it is 9 digits and optionally separated with a hyphen
            If Replace(taxId, "-", "").Length <> 9 Then
                strRetVal = "Invalid"
            ElseIf isTaxIdSsn Then
                ' check for valid length
                If taxId.Trim.Length > 11 Then
                    strRetVal = "Invalid"
                Else
                    strRetVal = IsValidEmployeeSocSecNum(taxId, isFormLink)
                End If
            Else
                ' check for valid length
                If taxId.Trim.Length > 10 Then
                    strRetVal = If(IsValidEinPrefix(taxId), "Valid", "Invalid")
                ElseIf taxId.Trim.Length < 10 Then
                    ' A business number shorter than 10 characters is checked as an SSN with
                    ' formLink False, so "ITIN" can be returned here.
                    strRetVal = (IsValidEmployeeSocSecNum(taxId, False))
                ElseIf taxId.Trim.Length = 10 Then
                    ' Ten characters with a hyphen after two digits is the EIN shape.
                    If taxId.Substring(2, 1) = "-" Then
                        strRetVal = If(IsValidEinPrefix(taxId), "Valid", "Invalid")
                    Else
                        strRetVal = "Invalid"
                    End If
                End If

            End If
        End If
        Return strRetVal
    End Function

    ''' <summary>
    ''' When formLink is True, any number starting with 9 is "Invalid". Otherwise the group digits
    ''' decide whether it is "ITIN".
    ''' </summary>
    Function IsValidEmployeeSocSecNum(ssn As String, formLink As Boolean) As String
        Dim retVal As String
        Dim strPrefix3 As String
        Dim SsnObj As System.Text.RegularExpressions.Regex

        ' don't allow SSNs that were not issued by the Social Security Administration.
        ' no 078-05-1120
        ' no 219-09-9999
        ' no 123-45-6789
        ' no repeated-digit numbers such as 111-11-1111
        ' no area 000 or 666
        ' no group 00
        ' no serial 0000
        Dim pattern As String = "^(?!219-09-9999|078-05-1120|123-45-6789" &
                                     "|111-11-1111|222-22-2222|333-33-3333" &
                                     "|444-44-4444|555-55-5555|666-66-6666" &
                                     "|777-77-7777|888-88-8888|999-99-9999)" &
                                     "(?!666|000)\d{3}-(?!00)\d{2}-(?!0{4})\d{4}$"
        SsnObj = New System.Text.RegularExpressions.Regex(pattern)
        retVal = "Valid"

        ' Five characters or fewer return "Valid" without checks. IsValidEmployeeTaxId calls this
        ' only with 9 characters after hyphens are removed.
        If ssn.Length > 5 Then
            ' check for ITIN prefix 9xx-Gx-xxxx where the group G is in the ITIN range list
            If ssn.Substring(0, 1) = "9" AndAlso formLink <> False Then
                Return "Invalid"
            ElseIf ssn.Substring(0, 1) = "9" AndAlso formLink = False Then
                strPrefix3 = StringUtil.GetRight(ssn.Substring(0, 6), 2)
                If {"00", "50", "51", "52", "53", "54", "55", "56", "57", "58", "59", "60", "61", "62", "63", "64", "65", "70", "71", "72", "73", "74", "75", "76", "77", "78", "79", "80", "81", "82", "83", "84", "85", "86", "87", "88", "90", "91", "92", "94", "95", "96", "97", "98", "99"}.Contains(strPrefix3) Then
                    Return "ITIN"
                Else
                    Return "Invalid"
                End If
            End If
            ' 000-00-0000 can be entered in a SSN Tax Id field

            If ssn = "000-00-0000" Then
                Return "Valid"
            End If
            If SsnObj.IsMatch(ssn) Then
                Return "Valid"
            Else
                Return "Invalid"
            End If
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' The format is checked before the database, so malformed input never queries it. "12-3456789"
    ''' and prefix 00 are rejected by the pattern.
    ''' </summary>
    Function IsValidEinPrefix(ein As String) As Boolean
        Dim retVal As Boolean = True
        Dim EinObj As System.Text.RegularExpressions.Regex
        ' no 12-3456789
        ' no prefix 00
        Dim pattern As String = "^(?!12-3456789)((?!00)\d{2}-\d{7})$"

        EinObj = New System.Text.RegularExpressions.Regex(pattern)
        If Not EinObj.IsMatch(ein) Then
            Return False
        End If
        'check whether the prefix falls within the valid list of internal revenue service
        Dim prefix As String = StringUtil.GetLeft(ein, 2)
        ' The prefix must appear in lkupEinValidPrefixes. An empty table rejects every EIN.
        Using db As New TaxSoftwareDBModelContainer
            Return db.lkupEinValidPrefixes.Any(Function(e) e.EinPrefix.Equals(prefix, System.StringComparison.CurrentCultureIgnoreCase))
        End Using
    End Function
End Module
End Namespace
