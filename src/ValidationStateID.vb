' Validates state withholding or tax account IDs, and decides which state codes are eligible for
' each federal form type. The Protected IsStateEligible functions test a two-letter code against a
' fixed list per form. They are reachable only from derived classes, since the class is
' MustInherit. Each Public Shared Valid*ID function stands alone: it builds its own Regex and
' lookup arrays on every call, usually checks for an exact length, matches a pattern, and then
' rejects listed prefixes or placeholder values. No state is shared between calls, and although
' the parameters are ByRef, none of the functions assigns to them; Kansas and North Dakota also
' pass the embedded nine-digit number, reformatted as ##-#######, to
' ValidationTaxId.IsValidEmployeeTaxId.
Imports RestSharp.Extensions
Imports System.Text.RegularExpressions

Public MustInherit Class ValidationStateID
    ''' <summary>
    ''' True only when statecode appears in the list below. The VB = operator treats Nothing as
    ''' equal to String.Empty, so both Nothing and "" return False before Contains runs. Contains
    ''' uses exact, case-sensitive equality, so "ar" or "AR " is rejected; callers must pass trimmed
    ''' upper-case codes.
    ''' </summary>
    Protected Function IsStateEligible1099G(ByRef statecode As String) As Boolean
        Dim _stateEligible() As String = {"AR", "CO", "GA", "IA", "KS", "KY",
               "LA", "ME", "MI", "MN", "MT", "ND", "OR", "RI", "SC", "UT", "VA", "VT", "WI"}
        Dim result As Boolean
        If statecode = String.Empty Then
            result = False
        ElseIf Not _stateEligible.Contains(statecode) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same three-way test as the 1099G check, against a shorter eight-code list. DC is accepted
    ''' here even though the 1099G list does not contain it.
    ''' </summary>
    Protected Function IsStateEligible1099INT(ByRef statecode As String) As Boolean
        Dim _stateEligible() As String = {"AR", "DC", "KS", "ME", "MT", "ND", "RI", "WI"}
        Dim result As Boolean
        If statecode = String.Empty Then
            result = False
        ElseIf Not _stateEligible.Contains(statecode) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' The MISC list is identical to the NEC list below, so a code passes both or neither. For
    ''' example, "MO" is accepted here but rejected by the 1099G check.
    ''' </summary>
    Protected Function IsStateEligibleMISC(ByRef statecode As String) As Boolean
        Dim _stateEligible() As String = {"AR", "CO", "DC", "DE", "GA", "IA", "IL", "KS", "KY",
               "LA", "ME", "MI", "MN", "MO", "MS", "MT", "NC", "ND", "OK", "OR", "RI", "SC", "UT", "VA", "VT", "WI"}
        Dim result As Boolean
        If statecode = String.Empty Then
            result = False
        ElseIf Not _stateEligible.Contains(statecode) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' Same list as MISC, 26 codes. Any change to one list has to be mirrored in the other if the
    ''' two forms are to stay in step.
    ''' </summary>
    Protected Function IsStateEligibleNEC(ByRef statecode As String) As Boolean
        Dim _stateEligible() As String = {"AR", "CO", "DC", "DE", "GA", "IA", "IL", "KS", "KY",
               "LA", "ME", "MI", "MN", "MO", "MS", "MT", "NC", "ND", "OK", "OR", "RI", "SC", "UT", "VA", "VT", "WI"}
        Dim result As Boolean
        If statecode = String.Empty Then
            result = False
        ElseIf Not _stateEligible.Contains(statecode) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' The MISC/NEC list without OK, so "OK" returns False here and True for MISC and NEC.
    ''' </summary>
    Protected Function IsStateEligible1099R(ByRef statecode As String) As Boolean
        Dim _stateEligible() As String = {"AR", "CO", "DC", "DE", "GA", "IA", "IL", "KS", "KY",
               "LA", "ME", "MI", "MN", "MO", "MS", "MT", "NC", "ND", "OR", "RI", "SC", "UT", "VA", "VT", "WI"}
        Dim result As Boolean
        If statecode = String.Empty Then
            result = False
        ElseIf Not _stateEligible.Contains(statecode) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' The MISC/NEC list plus NE and PA, which makes it the largest list in the class. Empty and
    ''' unlisted codes return False in the same way as the other eligibility checks.
    ''' </summary>
    Protected Function IsStateEligibleForW2(ByRef statecode As String) As Boolean
        Dim _stateEligible() As String = {"AR", "CO", "DC", "DE", "GA", "IA", "IL", "KS", "KY", "LA", "ME", "MI", "MN",
                                          "MO", "MS", "MT", "NC", "ND", "NE", "OK", "PA", "RI", "SC", "UT", "VA", "VT", "WI"}
        Dim result As Boolean
        If statecode = String.Empty Then
            result = False
        ElseIf Not _stateEligible.Contains(statecode) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Accepts exactly eight digits followed by the letters whw. The input is lower-cased before
    ''' matching, so "12345678WHW" passes, while "12345678WTH" and a nine-digit variant do not. The
    ''' length test of 11 agrees with the anchored pattern. Because .Length is read first,
    ''' inputStateId must not be Nothing.
    ''' </summary>
    Public Shared Function ValidArkansasID(ByRef inputStateId As String) As Boolean
        Const _REGEX_Arkansas As String = "^([0-9]{8}(whw))$"
        Dim _regexArkansas As New Regex(_REGEX_Arkansas)

        ValidArkansasID = False

        If inputStateId.Length = 11 Then
            ValidArkansasID = _regexArkansas.IsMatch(inputStateId.ToLower())
        End If
        Return ValidArkansasID
    End Function

    ''' <summary>
    ''' Accepts the federal EIN shape ##-#######. It rejects two-digit prefixes in the false-range
    ''' list, then the eleven listed placeholder values. The result starts as False and becomes True
    ''' only when every check passes.
    ''' </summary>
    Public Shared Function ValidArizonaID(ByRef inputStateId As String) As Boolean
        '	In addition the Arizona system will reject the following invalid numbers too:
        '	12-3456789
        '	11-1111111
        '	22-2222222
        '	33-3333333
        '	44-4444444
        '	55-5555555
        '	66-6666666
        '	77-7777777
        '	88-8888888
        '	99-9999999
        '	98-7654321

        Dim _arrayFalseRange As String() = {"00", "07", "08", "09", "17", "18", "19",
                                            "28", "29", "49", "69", "70", "78", "79",
                                            "89"}

        ' The values are compared with the dash included, so they only match input already in the
        ' 10-character dashed form.
        Dim InvalidValues As String() = {"12-3456789", "11-1111111", "22-2222222", "33-3333333", "44-4444444",
           "55-5555555", "66-6666666", "77-7777777", "88-8888888", "99-9999999", "98-7654321"}

        Const _REGEX_Arizona As String = "^([0-9]{2}-[0-9]{7})$"

        Dim _regexArizona As New Regex(_REGEX_Arizona)

        ValidArizonaID = False

        ' 10 characters is two digits, a dash and seven digits, so other lengths skip the regex
        ' and stay False.
        If inputStateId.Length = 10 Then
            If _regexArizona.IsMatch(inputStateId) Then
                ' The prefix test runs first. "07-1234567" fails on its prefix, while "12-3456789"
                ' passes the prefix check (12 is not in the range list) but is then caught by the
                ' InvalidValues list.
                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidArizonaID = False
                ElseIf InvalidValues.Contains(inputStateId) Then
                    ValidArizonaID = False
                Else
                    ValidArizonaID = True
                End If
            End If
        End If
        Return ValidArizonaID
    End Function

    ''' <summary>
    ''' Eight plain digits with no dash. All-same-digit strings and the two sequential values
    ''' 12345678 and 87654321 are rejected, so "12345670" passes and "44444444" does not.
    ''' </summary>
    Public Shared Function ValidColoradoID(ByRef inputStateId As String) As Boolean
        Dim _invalidValues As String() = {"12345678", "87654321", "00000000", "11111111",
                                        "22222222", "33333333", "44444444", "55555555",
                                        "66666666", "77777777", "88888888", "99999999"}
        Const _regxcolorado = "^([0-9]{8})$"
        Dim _regexColorado As New Regex(_regxcolorado)

        ValidColoradoID = False

        If inputStateId.Length = 8 Then
            If _regexColorado.IsMatch(inputStateId) Then
                If _invalidValues.Contains(inputStateId) Then
                    ValidColoradoID = False
                Else
                    ValidColoradoID = True
                End If
            End If
        End If
        Return ValidColoradoID
    End Function

    Public Shared Function ValidConnecticutID(ByRef inputStateId As String) As Boolean
        ' Three anchored alternatives. First: eight or nine digits plus "-000", unless the digits
        ' are all one repeated digit. Second: ##-####### whose start is not a listed prefix and
        ' which is not a listed placeholder. Third: ###-##-#### not starting with 9 or 666 and not
        ' a listed placeholder. For example, "12345678-000" and "10-1234567" match, "11111111-000"
        ' and "07-1234567" do not.
        Dim regexConnecticut As New Regex("^(?![0]{8}-|[1]{8}-|[2]{8}-|[3]{8}-|[4]{8}-|[5]{8}-|[6]{8}-|[7]{8}-|[8]{8}-|[9]{8}-|" +
                                          "[0]{9}-|[1]{9}-|[2]{9}-|[3]{9}-|[4]{9}-|[5]{9}-|[6]{9}-|[7]{9}-|[8]{9}-|[9]{9}-)" +
                                          "([0-9]{8,9}-(000))$|^(?!00|07|08|09|17|18|19|" +
                                          "28|29|49|69|70|78|79|89|12-3456789|" +
                                          "98-7654321|00-0000000|11-1111111|22-2222222|33-3333333|44-4444444|" +
                                          "55-5555555|66-6666666|77-7777777|88-8888888|99-9999999)" +
                                          "([0-9]{2}-[0-9]{7})$|^(?!9|666|123-45-6789|987-65-4321|078-05-1120|219-09-9999|" +
                                          "721-07-4426|111-11-1111|222-22-2222|333-33-3333|" +
                                          "444-44-4444|555-55-5555|666-66-6666|777-77-7777|888-88-8888|999-99-9999)" +
                                          "([0-9]{3}-[0-9]{2}-[0-9]{4})$")
        ' There is no length check, so the anchored pattern alone decides. An empty string matches
        ' none of the three branches and returns False.
        Return regexConnecticut.IsMatch(inputStateId)
    End Function
    ''' <summary>
    ''' Requires exactly 12 digits beginning with 300 or 305. For example, "300123456789" passes and
    ''' "301123456789" fails on its prefix.
    ''' </summary>
    Public Shared Function ValidWashingtonDcID(ByRef inputStateId As String) As Boolean
        'The Washington Dc employer identification number is 12 digits long and starts with either 300 or 305.
        Const _REGEX_WashingtonDc As String = "^(300|305)[0-9]{9}$"
        Dim _regexWashingtonDc As New Regex(_REGEX_WashingtonDc)

        ValidWashingtonDcID = False

        ' IsNumeric and the length test run before the regex. Only a 12-character numeric string
        ' reaches the pattern, which then enforces digits only and the two allowed prefixes.
        If inputStateId.Length = 12 AndAlso IsNumeric(inputStateId) Then
            ValidWashingtonDcID = _regexWashingtonDc.IsMatch(inputStateId)
        End If
        Return ValidWashingtonDcID
    End Function
    ''' <summary>
    ''' Same structure as the Arizona check: ##-####### format, false-range prefix test, then a
    ''' placeholder list. This list has ten entries and does not contain 98-7654321, so that value
    ''' is accepted here while Arizona rejects it.
    ''' </summary>
    Public Shared Function ValidDelawareID(ByRef inputStateId As String) As Boolean
        Dim _arrayFalseRange As String() = {"00", "07", "08", "09", "17", "18", "19",
                                            "28", "29", "49", "69", "70", "78", "79",
                                            "89"}
        Dim _InvalidValues1 As String() = {"12-3456789", "11-1111111", "22-2222222", "33-3333333", "44-4444444",
           "55-5555555", "66-6666666", "77-7777777", "88-8888888", "99-9999999"}
        Const _REGEX_Delaware As String = "^([0-9]{2}-[0-9]{7})$"
        Dim _regexDelaware As New Regex(_REGEX_Delaware)

        ValidDelawareID = False

        If inputStateId.Length = 10 Then
            If _regexDelaware.IsMatch(inputStateId) Then
                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidDelawareID = False
                ElseIf _InvalidValues1.Contains(inputStateId) Then
                    ValidDelawareID = False
                Else
                    ValidDelawareID = True
                End If
            End If
        End If
        Return ValidDelawareID
    End Function
    ''' <summary>
    ''' Seven digits followed by two letters of either case. The pattern lists both cases, so no
    ''' case conversion is needed; "1234567AB" and "1234567ab" both pass.
    ''' </summary>
    Public Shared Function ValidGeorgiaID(ByRef inputStateId As String) As Boolean
        Const _REGEX_Georgia As String = "^([0-9]{7}[a-zA-Z]{2})$"

        Dim _regexGeorgia As New Regex(_REGEX_Georgia)

        ValidGeorgiaID = False

        If inputStateId.Length = 9 Then
            ValidGeorgiaID = _regexGeorgia.IsMatch(inputStateId)
        End If
        Return ValidGeorgiaID
    End Function
    ''' <summary>
    ''' Four digits, a dash, four digits; the dash at index 4 accounts for the length of 9.
    ''' Repeated-digit values and 1234-5678 are rejected, so "1234-5679" passes.
    ''' </summary>
    Public Shared Function ValidMississippiID(ByRef inputStateId As String) As Boolean
        Dim _invalidValues As String() = {"1234-5678", "0000-0000", "1111-1111", "2222-2222", "3333-3333",
                                          "4444-4444", "5555-5555", "6666-6666", "7777-7777", "8888-8888", "9999-9999"}
        Const _regxMississippi = "^([0-9]{4}-[0-9]{4})$"
        Dim _regexMississippi As New Regex(_regxMississippi)

        ValidMississippiID = False

        If inputStateId.Length = 9 Then
            If _regexMississippi.IsMatch(inputStateId) Then
                If _invalidValues.Contains(inputStateId) Then
                    ValidMississippiID = False
                Else
                    ValidMississippiID = True
                End If
            End If
        End If
        Return ValidMississippiID
    End Function
    ''' <summary>
    ''' Accepts WTH-########-##. The input is lower-cased before matching the lower-case pattern, so
    ''' "WTH-12345678-01" and "wth-12345678-01" are both accepted. The length 15 is 3 letters, a
    ''' dash, 8 digits, a dash and 2 digits.
    ''' </summary>
    Public Shared Function ValidOklahomaID(ByRef inputStateId As String) As Boolean
        Const _REGEX_Oklahoma As String = "^(wth)-[0-9]{8}-[0-9]{2}$"
        Dim _regexOklahoma As New Regex(_REGEX_Oklahoma)

        ValidOklahomaID = False

        If inputStateId.Length = 15 Then
            ValidOklahomaID = _regexOklahoma.IsMatch(inputStateId.ToLower())
        End If
        Return ValidOklahomaID
    End Function
    ''' <summary>
    ''' Accepts a leading 0, seven more digits, a dash and one check digit, for example
    ''' "01234567-8". A value whose digits are all zero is then turned back to False.
    ''' </summary>
    Public Shared Function ValidOregonID(ByRef inputStateId As String) As Boolean
        Const _regxOregon = "^(0)[0-9]{7}-[0-9]{1}$"
        Dim regexOregon As New Regex(_regxOregon)
        ValidOregonID = False
        If inputStateId.Length = 10 Then
            ' The regex result can still be overridden below, so a match here is not final.
            ValidOregonID = regexOregon.IsMatch(inputStateId)
            Dim temp As String
            ' The dash is stripped so Val reads one continuous run of digits: "00000000-0" becomes
            ' "000000000".
            temp = inputStateId.Replace("-", "")
            If IsNumeric(StringExtensions.HasValue(temp)) Then
                ' Val gives 0 only when the digit string is all zeros. That input matches the
                ' pattern but is rejected here; any other matching value keeps its True result.
                If Val(temp) = 0 Then
                    ValidOregonID = False
                End If
            End If
        End If

        Return ValidOregonID
    End Function
    ''' <summary>
    ''' Eight digits, with a negative lookahead that rejects a single digit repeated eight times and
    ''' the two sequences. "12345679" passes and "00000000" fails.
    ''' </summary>
    Public Shared Function ValidPennsylvaniaID(ByRef inputStateId As String) As Boolean
        'This field cannot be all the same digit repeated, 12345678 or 87654321.
        Const _regxPennsylvania = "^(?!1{8}|2{8}|3{8}|4{8}|5{8}|6{8}|7{8}|8{8}|9{8}|0{8}|12345678|87654321)[0-9]{8}$"
        Dim regexPennsylvania As New Regex(_regxPennsylvania)
        ' An empty string skips the match, and the function returns the default False of its
        ' Boolean return variable.
        If inputStateId.Length > 0 Then
            ValidPennsylvaniaID = regexPennsylvania.IsMatch(inputStateId)
        End If

        Return ValidPennsylvaniaID
    End Function

    ''' <summary>
    ''' Accepts either nine digits or twelve digits, with no dashes or letters. The nine-digit form
    ''' is also rejected when it equals the filer EIN with dashes removed. The filer EIN is read
    ''' only on the nine-character path.
    ''' </summary>
    Public Shared Function ValidIowaID(ByRef inputStateId As String, ByRef inputFilerEin As String) As Boolean
        '	Any alpha characters will be invalid.
        '	Any dashes in the employer identification number will result in this message.
        '	A 9 digit number that equals the filer's employer identification number is considered invalid.
        '	A 12 digit number is also accepted.
        '	The states system will reject the following invalid numbers too:
        '	123456789
        '	987654321
        '	111111111
        '	222222222
        '	333333333
        '	444444444
        '	555555555
        '	666666666
        '	777777777
        '	888888888
        '	999999999

        Dim _invalidValues As String() = {"123456789", "987654321", "111111111", "222222222",
                                          "333333333", "444444444", "555555555", "666666666",
                                          "777777777", "888888888", "999999999"}

        ' The twelve-digit list holds repeated digits 1 to 9 only; all-zero and sequential
        ' twelve-digit values are not listed.
        Dim _invalidValues12 As String() = {"111111111111", "222222222222", "333333333333", "444444444444",
                                             "555555555555", "666666666666", "777777777777", "888888888888",
                                             "999999999999"}
        'The Iowa employer identification number must be 9 or 12 digits long and can not contain any dashes.

        Const _REGEX_Iowa As String = "^([0-9]{9})$"
        Const _REGEX_Iowa12 As String = "^([0-9]{12})$"

        Dim _regexIowa As New Regex(_REGEX_Iowa)
        Dim _regexIowa12 As New Regex(_REGEX_Iowa12)

        ValidIowaID = False
        Dim inputFilerEinNoDash As String

        ' With inputFilerEin "12-3456780" and inputStateId "123456780", the dash-stripped EIN
        ' equals the ID, so the result is False before any pattern is tried.
        If inputStateId.Length = 9 Then
            inputFilerEinNoDash = inputFilerEin.Replace("-", "")

            If String.Compare(inputStateId, inputFilerEinNoDash) = 0 Then
                ValidIowaID = False
            Else

                ' Repeats the comparison already known to be non-zero in this branch, then
                ' requires nine digits. "12345678A" fails the pattern even though its length is 9.
                If String.Compare(inputStateId, inputFilerEinNoDash) <> 0 AndAlso _regexIowa.IsMatch(inputStateId) Then

                    If _invalidValues.Contains(inputStateId) Then
                        ValidIowaID = False
                    Else
                        ValidIowaID = True
                    End If
                End If
            End If
        ElseIf inputStateId.Length = 12 AndAlso _regexIowa12.IsMatch(inputStateId) Then

            ' The twelve-digit path never looks at the filer EIN; only the pattern and this
            ' repeated-digit list apply.
            If _invalidValues12.Contains(inputStateId) Then
                ValidIowaID = False
            Else
                ValidIowaID = True
            End If

        End If

        Return ValidIowaID
    End Function
    ''' <summary>
    ''' Nine digits, not a repeated digit and not 123456789 or 987654321. The comment block lists
    ''' the same twelve values as the array.
    ''' </summary>
    Public Shared Function ValidIdahoID(ByRef inputStateId As String) As Boolean
        Dim _invalidValues As String() = {"123456789", "987654321", "000000000", "111111111",
                                          "222222222", "333333333", "444444444", "555555555",
                                          "666666666", "777777777", "888888888", "999999999"}
        'Idaho Tax ID number is 9 digits long. 
        '     
        'Invalid Values given by Idaho state. This will be used for validation
        '	123456789
        '	987654321
        '	000000000
        '	111111111
        '	222222222
        '	333333333
        '	444444444
        '	555555555
        '	666666666
        '	777777777
        '	888888888
        '	999999999
        Const _REGEX_Idaho As String = "^([0-9]{9})$"

        Dim _regexIdaho As New Regex(_REGEX_Idaho)

        ValidIdahoID = False

        If inputStateId.Length = 9 Then
            If _regexIdaho.IsMatch(inputStateId) Then
                If _invalidValues.Contains(inputStateId) Then
                    ValidIdahoID = False
                Else
                    ValidIdahoID = True
                End If
            End If
        End If
        Return ValidIdahoID
    End Function
    ''' <summary>
    ''' Accepts ##-#######-###, where the first ten characters carry the EIN shape and a three-digit
    ''' suffix follows. The prefix and placeholder checks apply only to that first part.
    ''' </summary>
    Public Shared Function ValidIllinoisID(ByRef inputStateId As String) As Boolean
        Dim _arrayFalseRange As String() = {"00", "07", "08", "09", "17", "18", "19",
                                            "28", "29", "49", "69", "70", "78", "79",
                                            "89"}

        Dim _InvalidValues1 As String() = {"12-3456789", "98-7654321", "11-1111111", "22-2222222",
           "33-3333333", "44-4444444", "55-5555555", "66-6666666", "77-7777777", "88-8888888", "99-9999999"}

        ' The length 14 is 2 digits, a dash, 7 digits, a dash and 3 digits.
        Const _REGEX_Illinois As String = "^([0-9]{2}-[0-9]{7}-[0-9]{3})$"

        Dim _regexIllinois As New Regex(_REGEX_Illinois)

        ValidIllinoisID = False

        If inputStateId.Length = 14 Then
            If _regexIllinois.IsMatch(inputStateId) Then
                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidIllinoisID = False
                ElseIf _InvalidValues1.Contains(inputStateId.Substring(0, 10)) Then
                    ValidIllinoisID = False
                Else
                    ValidIllinoisID = True
                End If
            End If

        End If
        Return ValidIllinoisID
    End Function
    ''' <summary>
    ''' Two formats are accepted. The 9-character form 11-####-X needs "11", four digits and one
    ''' letter. The 17-character form 036-#########F-## needs nine embedded digits that pass the EIN
    ''' check, are not listed placeholders, and end in 01, 02 or 03. Any other length returns False.
    ''' </summary>
    Public Shared Function ValidKansasID(ByRef inputStateId As String) As Boolean

        'If not issued, 11-0000-X 
        'Begins with the office designator followed by the serial number, then the dash(-), 
        'and the suffix letter. The alpha prefix designates the district issuing the SWT number. 
        'The alphabetic  prefixes and code numbers are as follows:
        '01-Sedgwick, 02-Johnson, 03-Wyandotte
        '	12-3456789
        '	98-7654321
        '	11-1111111
        '	22-2222222
        '	33-3333333
        '	44-4444444
        '	55-5555555
        '	66-6666666
        '	77-7777777
        '	88-8888888
        '	99-9999999

        Dim _arrayfalseRange As String() = {"01", "02", "03"}

        Dim _InvalidValues1 As String() = {"12-3456789", "98-7654321", "11-1111111", "22-2222222",
           "33-3333333", "44-4444444", "55-5555555", "66-6666666", "77-7777777", "88-8888888", "99-9999999"}

        ' Length 17 is "036", a dash, nine digits, an F in either case, a dash and two digits.
        Const _REGEX_Kansas As String = "^(036)-[0-9]{9}[fF]-[0-9]{2}$"
        ' Any four digits and any single letter pass, so "11-0000-A" and "11-1234-z" both match.
        Const _REGEX_Kansas_NotIssued As String = "^(11)-[0-9]{4}-[a-zA-Z]{1}$"

        Dim embeddedEin As String
        Dim _regexKansas As New Regex(_REGEX_Kansas)
        Dim _regexKansas_NonIssued As New Regex(_REGEX_Kansas_NotIssued)

        ValidKansasID = False

        ' For the short form, the regex result is returned as is; no placeholder or EIN checks
        ' apply.
        If inputStateId.Length = 9 Then
            ValidKansasID = _regexKansas_NonIssued.IsMatch(inputStateId)

        ElseIf inputStateId.Length = 17 Then
            If _regexKansas.IsMatch(inputStateId) Then

                ' Substring(4, 9) skips "036-" and takes the nine digits before the F; Insert(2,
                ' "-") turns "541234567" into "54-1234567" for the EIN check and the placeholder
                ' list.
                embeddedEin = inputStateId.Substring(4, 9)
                embeddedEin = embeddedEin.Insert(2, "-")

                ' The result is compared as a string, and only "Invalid" or "False" reject here.
                ' Any other returned text lets the checks below continue.
                Dim result = ValidationTaxId.IsValidEmployeeTaxId(embeddedEin, False, False)
                If result = "Invalid" OrElse result = "False" Then
                    Return False
                End If

                If _InvalidValues1.Contains(embeddedEin) Then
                    Return False
                End If

                ' The last two characters must be 01, 02 or 03, so "036-541234567F-02" can pass
                ' while "...F-04" cannot. Despite its name, this array is an allow list.
                If _arrayfalseRange.Contains(inputStateId.Substring(inputStateId.Length - 2)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
        Return ValidKansasID
    End Function
    ''' <summary>
    ''' Nine plain digits, not a repeated digit and not the two nine-digit sequences. The copies
    ''' below leave inputStateId itself untouched, and the same checks would behave identically on
    ''' it.
    ''' </summary>
    Public Shared Function ValidKentuckyID(ByRef inputStateId As String) As Boolean
        '	A Kentucky Withholding ID may not have values 123456789 or 987654321 and the state system will reject:
        '	000000000
        '	111111111
        '	222222222
        '	333333333
        '	444444444
        '	555555555
        '	666666666
        '	777777777
        '	888888888
        '	999999999 as invalid numbers too.
        Dim _invalidValues As String() = {"123456789", "987654321", "000000000", "111111111",
                                          "222222222", "333333333", "444444444", "555555555",
                                          "666666666", "777777777", "888888888", "999999999"}
        Const _REGEX_Kentucky As String = "^([0-9]{9})$"

        Dim _regexKentucky As New Regex(_REGEX_Kentucky)
        Dim temp_inputStateId As String
        Dim newStateId As String

        ValidKentuckyID = False
        temp_inputStateId = inputStateId

        If temp_inputStateId.Length = 9 Then
            newStateId = temp_inputStateId

            If _regexKentucky.IsMatch(newStateId) Then
                If _invalidValues.Contains(newStateId) Then
                    ValidKentuckyID = False
                Else
                    ValidKentuckyID = True
                End If
            End If
        End If

        Return ValidKentuckyID
    End Function
    ''' <summary>
    ''' Accepts nine or ten digits. Each length has its own placeholder list, and any other length
    ''' is explicitly False.
    ''' </summary>
    Public Shared Function ValidLouisianaID(ByRef inputStateId As String) As Boolean
        'Louisiana: may start with 0 or 9, may  not include 987654321
        Dim _invalidValues2 As String() = {"123456789", "987654321", "000000000", "111111111",
                                          "222222222", "333333333", "444444444", "555555555",
                                          "666666666", "777777777", "888888888", "999999999"}

        ' Ten-digit placeholders include "1234567890" and its reverse written with a leading zero,
        ' "0987654321", so the sequential check matches the ten-character width.
        Dim _invalidValues10 As String() = {"1234567890", "0987654321", "0000000000", "1111111111",
                                          "2222222222", "3333333333", "4444444444", "5555555555",
                                          "6666666666", "7777777777", "8888888888", "9999999999"}

        Const _REGEX_Louisiana As String = "^([0-9]{9})$"
        Const _REGEX_Louisiana10 As String = "^([0-9]{10})$"

        Dim _regexLouisiana As New Regex(_REGEX_Louisiana)
        Dim _regexLouisiana10 As New Regex(_REGEX_Louisiana10)

        ValidLouisianaID = False

        If inputStateId.Length = 9 Then
            If _regexLouisiana.IsMatch(inputStateId) Then
                If _invalidValues2.Contains(inputStateId) Then
                    ValidLouisianaID = False
                Else
                    ValidLouisianaID = True
                End If
            End If
        ElseIf inputStateId.Length = 10 Then
            If _regexLouisiana10.IsMatch(inputStateId) Then
                If _invalidValues10.Contains(inputStateId) Then
                    ValidLouisianaID = False
                Else
                    ValidLouisianaID = True
                End If
            End If
        Else
            ValidLouisianaID = False
        End If
        Return ValidLouisianaID
    End Function

    ''' <summary>
    ''' Accepts WTH-########-00N, where N is 1 to 9. There is no case conversion, so "wth-..."
    ''' fails.
    ''' </summary>
    Public Shared Function ValidMassachusettsID(ByRef inputStateId As String) As Boolean
        ' The final group needs two zeros then a non-zero digit: "WTH-12345678-001" passes, while
        ' "-010" and "-000" fail.
        Const _REGEX_Massachusetts As String = "^(WTH)-[0-9]{8}-[0]{2}[1-9]{1}$"
        Dim _regexMassachusetts As New Regex(_REGEX_Massachusetts)

        ValidMassachusettsID = False

        If inputStateId.Length = 16 Then
            ValidMassachusettsID = _regexMassachusetts.IsMatch(inputStateId)
        End If
        Return ValidMassachusettsID
    End Function

    ''' <summary>
    ''' Two formats are accepted. The first is ####-#### checked against its own placeholder list.
    ''' The second is eleven digits ending in "00", whose first two digits must not be a listed
    ''' prefix and whose first nine digits must not be a listed value.
    ''' </summary>
    Public Shared Function ValidMaineID(ByRef inputStateId As String) As Boolean
        ValidMaineID = False
        Const _REGEX_Maine As String = "^([0-9]{4}-[0-9]{4})$"
        Dim _regexMaine As New Regex(_REGEX_Maine)
        ' Nine digits followed by the literal "00", for example "12345678900".
        Const _REGEX_Maine11 As String = "^([0-9]{9}(00))$"
        Dim _regexMaine11 As New Regex(_REGEX_Maine11)
        Dim _2digitSowOnearray As String() = {"00", "07", "08", "09", "17", "18", "19", "28", "29", "49", "69", "70", "78", "79", "89"}
        Dim _9digitInvalidvalues As String() = {"1234-5678", "8765-4321", "0000-0000", "1111-1111", "2222-2222",
                                                "3333-3333", "4444-4444", "5555-5555", "6666-6666", "7777-7777",
                                                "8888-8888", "9999-9999"}
        Dim _v2020AddedvaluesNotAllowed As String() = {"078051120", "219099999", "721074426", "123456789", "987654321",
                                                        "111111111", "222222222", "333333333", "444444444", "555555555",
                                                        "666666666", "777777777", "888888888", "999999999"}

        If inputStateId.Length = 9 Then
            If _regexMaine.IsMatch(inputStateId) Then
                If _9digitInvalidvalues.Contains(inputStateId) Then
                    ValidMaineID = False
                Else
                    ValidMaineID = True
                End If
            End If
        ElseIf inputStateId.Length = 11 AndAlso _regexMaine11.IsMatch(inputStateId) Then
            ' The eleven-digit path starts as True, and the two checks below can only turn it back
            ' to False.
            ValidMaineID = True
            ' tempState is the first two digits, checked as a prefix; firstNineDigits drops the
            ' trailing "00" before the list lookup, so "98765432100" is rejected.
            Dim tempState = inputStateId.Substring(0, 2)
            Dim firstNineDigits = inputStateId.Substring(0, 9)
            If _2digitSowOnearray.Contains(tempState) Then
                ValidMaineID = False
            ElseIf _v2020AddedvaluesNotAllowed.Contains(firstNineDigits) Then
                ValidMaineID = False
            End If
        End If

        Return ValidMaineID
    End Function
    ''' <summary>
    ''' Eight plain digits; repeated digits and the two sequences are rejected, the same rule as
    ''' Colorado and Missouri.
    ''' </summary>
    Public Shared Function ValidMarylandID(ByRef inputStateId As String) As Boolean
        Dim _invalidValues As String() = {"12345678", "87654321", "00000000", "11111111",
                                          "22222222", "33333333", "44444444", "55555555",
                                          "66666666", "77777777", "88888888", "99999999"}

        Const _regxMaryland = "^([0-9]{8})$"
        Dim _regexMaryland As New Regex(_regxMaryland)

        ValidMarylandID = False

        If inputStateId.Length = 8 Then
            If _regexMaryland.IsMatch(inputStateId) Then
                If _invalidValues.Contains(inputStateId) Then
                    ValidMarylandID = False
                Else
                    ValidMarylandID = True
                End If
            End If
        End If

        Return ValidMarylandID
    End Function

    ''' <summary>
    ''' Three shapes are accepted: nine digits, the dashed ##-#######, or a social-security-style
    ''' ###-##-####. The last is refused when taxform is "w2" or "w2c". The nine- and ten-character
    ''' paths apply the same prefix list but separate placeholder lists.
    ''' </summary>
    Public Shared Function ValidMichiganID(ByRef inputStateId As String, Optional ByRef taxform As String = "") As Boolean
        Dim _arrayFalseRange As String() = {"00", "07", "08", "09", "17", "18", "19",
                                            "28", "29", "49", "69", "70", "78", "79",
                                            "89"}

        Dim _InvalidValues1 As String() = {"123456789", "987654321", "111111111", "222222222",
           "333333333", "444444444", "555555555", "666666666", "777777777", "888888888", "999999999"}

        Dim _InvalidValues2 As String() = {"12-3456789", "98-7654321", "11-1111111", "22-2222222",
           "33-3333333", "44-4444444", "55-5555555", "66-6666666", "77-7777777", "88-8888888", "99-9999999"}

        Const _REGEX_Michigan As String = "^([0-9]{9})$"
        Const _REGEX_Michigan2 As String = "^([0-9]{2}-[0-9]{7})$"
        ' The lookaheads reject the listed values, an area of 000 or 666, a group of 00 and a
        ' serial of 0000. For example, "123-45-6788" passes and "666-12-3456" fails.
        Const _REGEX_Michigan3 As String = "^(?!219-09-9999|078-05-1120|721-07-4426|123-45-6789|987-65-4321|111-11-1111|222-22-2222|333-33-3333|444-44-4444|555-55-5555|666-66-6666|777-77-7777|888-88-8888|999-99-9999)(?!666|000)\d{3}-(?!00)\d{2}-(?!0{4})\d{4}$"

        Dim _regexMichigan As New Regex(_REGEX_Michigan)
        Dim _regexMichigan2 As New Regex(_REGEX_Michigan2)
        Dim _regexMichigan3 As New Regex(_REGEX_Michigan3)

        ValidMichiganID = False

        If inputStateId.Length = 9 Then
            If _regexMichigan.IsMatch(inputStateId) Then

                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidMichiganID = False
                ElseIf _InvalidValues1.Contains(inputStateId) Then
                    ValidMichiganID = False
                Else
                    ValidMichiganID = True
                End If
            End If

        ElseIf inputStateId.Length = 10 Then
            If _regexMichigan2.IsMatch(inputStateId) Then

                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidMichiganID = False
                ElseIf _InvalidValues2.Contains(inputStateId) Then
                    ValidMichiganID = False
                Else
                    ValidMichiganID = True
                End If
            End If

        ElseIf inputStateId.Length = 11 Then

            ' The comparison is case-sensitive, so "W2" does not match and falls through to the
            ' pattern check.
            If taxform = "w2" OrElse taxform = "w2c" Then

                ValidMichiganID = False

            Else

                ValidMichiganID = _regexMichigan3.IsMatch(inputStateId)

            End If

        End If

        Return ValidMichiganID

    End Function
    ''' <summary>
    ''' Seven digits; repeated digits and 1234567 are rejected. The length and the pattern are
    ''' tested together in a single condition.
    ''' </summary>
    Public Shared Function ValidMinnesotaID(ByRef inputStateId As String) As Boolean

        Dim _invalidValues As String() = {"1234567", "0000000", "1111111", "2222222",
                                          "3333333", "4444444", "5555555", "6666666",
                                          "7777777", "8888888", "9999999"}

        Const _regxMinnesota = "^([0-9]{7})$"
        Dim _regexMinnesota As New Regex(_regxMinnesota)

        ValidMinnesotaID = False

        If inputStateId.Length = 7 AndAlso _regexMinnesota.IsMatch(inputStateId) Then
            If _invalidValues.Contains(inputStateId) Then
                ValidMinnesotaID = False
            Else
                ValidMinnesotaID = True

            End If

        End If
        Return ValidMinnesotaID
    End Function
    ''' <summary>
    ''' Eight digits with the same placeholder list as Maryland and Colorado.
    ''' </summary>
    Public Shared Function ValidMissouriID(ByRef inputStateId As String) As Boolean
        Dim _invalidValues As String() = {"12345678", "87654321", "00000000", "11111111",
                                          "22222222", "33333333", "44444444", "55555555",
                                          "66666666", "77777777", "88888888", "99999999"}

        Const _regxMissouri = "^([0-9]{8})$"
        Dim _regexMissouri As New Regex(_regxMissouri)

        ValidMissouriID = False

        If inputStateId.Length = 8 Then
            If _regexMissouri.IsMatch(inputStateId) Then
                If _invalidValues.Contains(inputStateId) Then
                    ValidMissouriID = False
                Else
                    ValidMissouriID = True

                End If
            End If
        End If
        Return ValidMissouriID
    End Function
    ''' <summary>
    ''' Accepts #######-###-WTH. The input is upper-cased before matching, so a lower-case "wth"
    ''' suffix is accepted. Only the first seven digits are compared against the placeholder list.
    ''' </summary>
    Public Shared Function ValidMontanaID(ByRef inputStateId As String) As Boolean
        Dim _invalidValues As String() = {"1234567", "7654321", "0000000",
                                          "1111111", "2222222", "3333333",
                                          "4444444", "5555555", "6666666",
                                          "7777777", "8888888", "9999999"}

        Dim _regexMontana As New Regex("^[0-9]{7}-[0-9]{3}-(WTH)$")

        ValidMontanaID = False

        If inputStateId.Length = 15 Then
            If _regexMontana.IsMatch(inputStateId.ToUpper()) Then
                ' Substring(0, 7) is the leading seven-digit block; "1234567-001-WTH" is rejected
                ' whatever its middle group.
                If _invalidValues.Contains(inputStateId.Substring(0, 7)) Then
                    ValidMontanaID = False
                Else
                    ValidMontanaID = True
                End If
            End If
        End If

        Return ValidMontanaID
    End Function
    ''' <summary>
    ''' Only the shape is checked: any nine digits pass, including repeated digits, since there is
    ''' no placeholder list.
    ''' </summary>
    Public Shared Function ValidNorthCarolinaID(ByRef inputStateId As String) As Boolean
        Const _REGEX_NorthCarolina As String = "^([0-9]{9})$"
        Dim _regexNorthCarolina As New Regex(_REGEX_NorthCarolina)

        ValidNorthCarolinaID = False

        If inputStateId.Length = 9 Then
            ValidNorthCarolinaID = _regexNorthCarolina.IsMatch(inputStateId)
        End If
        Return ValidNorthCarolinaID
    End Function
    ''' <summary>
    ''' Eleven digits. The first nine form an EIN-like number checked for prefix, placeholders and
    ''' EIN validity; the last two must be 01 to 09.
    ''' </summary>
    Public Shared Function ValidNorthDakotaID(ByRef inputStateId As String) As Boolean
        'The ID consists of nine digits followed by two more digits (XXXXXXXXXXX),
        'and the last two digits cannot be a double zero ("00").
        '	987654321 is the state success. next is each invalid
        '	000000000
        '	111111111
        '	222222222
        '	333333333
        '	444444444
        '	555555555
        '	666666666
        '	777777777
        '	888888888
        '	999999999 as invalid numbers too.
        Dim _arrayFalseRange As String() = {"00", "07", "08", "09", "17", "18", "19",
                                            "28", "29", "49", "69", "70", "78", "79",
                                            "89"}

        Dim _invalidValues As String() = {"123456789", "987654321", "111111111",
                                          "222222222", "333333333", "444444444",
                                          "555555555", "666666666", "777777777",
                                          "888888888", "999999999"}
        ' The tenth character must be 0 and the eleventh 1 to 9, so "12345678901" is accepted by
        ' the pattern and "12345678910" is not.
        Const _REGEX_NorthDakota As String = "^([0-9]{9}0[1-9]{1})$"
        Dim _regexNorthDakota As New Regex(_REGEX_NorthDakota)

        ValidNorthDakotaID = False

        If inputStateId.Length = 11 Then
            If _regexNorthDakota.IsMatch(inputStateId) Then
                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidNorthDakotaID = False
                ElseIf _invalidValues.Contains(inputStateId.Substring(0, 9)) Then
                    ValidNorthDakotaID = False
                Else
                    ' The first nine digits with a dash inserted after two, e.g. "54-1234567", go
                    ' to the shared EIN check. A result of "Invalid" or "False" returns False
                    ' immediately.
                    Dim result = ValidationTaxId.IsValidEmployeeTaxId(inputStateId.Substring(0, 9).Insert(2, "-"), False, False)
                    If result = "Invalid" OrElse result = "False" Then
                        Return False
                    End If

                    ValidNorthDakotaID = True
                End If
            End If
        End If
        Return ValidNorthDakotaID
    End Function
    ''' <summary>
    ''' Accepts 3 to 9 digits as long as they are not all zeros. There is no separate length gate;
    ''' the quantifier {3,9} alone sets the range.
    ''' </summary>
    Public Shared Function ValidNebraskaID(ByRef inputStateId As String) As Boolean
        ValidNebraskaID = False

        Const _regexNebraska As String = "^[0-9]{3,9}$"
        Dim regex1 As New Regex(_regexNebraska)

        Const _regexNebraska2 As String = "^[0]{3,9}$"
        Dim regex2 As New Regex(_regexNebraska2)

        ' "000" matches both patterns and is rejected, "0012" matches only the first and is
        ' accepted, and "12" matches neither.
        If regex1.IsMatch(inputStateId) AndAlso Not regex2.IsMatch(inputStateId) Then
            ValidNebraskaID = True
        End If
        Return ValidNebraskaID
    End Function

    ''' <summary>
    ''' Needs exactly nine characters that VB's IsNumeric accepts. No regex is used, so the check is
    ''' not limited to a plain run of digits.
    ''' </summary>
    Public Shared Function ValidRhodeIslandID(ByRef inputStateId As String) As Boolean
        If inputStateId.Length = 9 Then
            Return IsNumeric(inputStateId)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Nine digits that are not a listed placeholder and not equal to the filer EIN with its dashes
    ''' removed. An empty filer EIN leaves the comparison string empty, so that test can never match
    ''' a nine-character ID.
    ''' </summary>
    Public Shared Function ValidSouthCarolinaID(ByRef inputStateId As String, ByRef inputFilerEin As String) As Boolean
        '	123456789 is the state success and is invalid as is.
        '	000000000
        '	111111111
        '	222222222
        '	333333333
        '	444444444
        '	555555555
        '	666666666
        '	777777777
        '	888888888
        '	999999999 as invalid numbers too.
        Dim _invalidValues As String() = {"123456789", "987654321",
                                          "000000000", "111111111",
                                          "222222222", "333333333",
                                          "444444444", "555555555",
                                          "666666666", "777777777",
                                          "888888888", "999999999"}

        Const _REGEX_SouthCarolina As String = "^([0-9]{9})$"
        Dim _regexSouthCarolina As New Regex(_REGEX_SouthCarolina)
        Dim inputEinNoDash As String = String.Empty

        ValidSouthCarolinaID = False
        ' Dashes are stripped so "54-1234567" compares equal to the state ID "541234567".
        If inputFilerEin.Length > 0 Then
            inputEinNoDash = inputFilerEin.Replace("-", "")
        End If
        ' The placeholder and EIN tests run before the regex, so a non-digit nine-character string
        ' reaches the pattern and fails there.
        If inputStateId.Length = 9 Then
            If _invalidValues.Contains(inputStateId) Then
                ValidSouthCarolinaID = False
            ElseIf (String.Compare(inputEinNoDash, inputStateId) = 0) Then
                ValidSouthCarolinaID = False
            Else
                ValidSouthCarolinaID = _regexSouthCarolina.IsMatch(inputStateId)
            End If
        End If
        Return ValidSouthCarolinaID
    End Function
    ''' <summary>
    ''' Two formats are accepted: the 17-character 30-#########F-### and the 10-character
    ''' ##-#######. Both get the prefix check and a placeholder check. inputFilerEin is never read.
    ''' </summary>
    Public Shared Function ValidVirginiaID(ByRef inputStateId As String, ByRef inputFilerEin As String) As Boolean
        '      Any alpha characters will be invalid.
        '	* A Virginia Withholding ID may not begin with 00, 07, 08, 09, 17, 18, 19, 28,
        '	* 29, 49, 69, 70, 78, 79 or 89 and the state will reject
        '	*  12-3456789
        '	*  98-7654321
        '	*  11-1111111
        '	*  22-2222222
        '	*  33-3333333
        '	*  44-4444444
        '	*  55-5555555
        '	*  66-6666666
        '	*  77-7777777
        '	*  88-8888888
        '	*  99-9999999 as invalid numbers too.

        Dim _arrayFalseRange As String() = {"00", "07", "08", "09", "17", "18", "19",
                                            "28", "29", "49", "69", "70", "78", "79",
                                            "89"}

        Dim _InvalidValues1 As String() = {"12-3456789", "98-7654321", "11-1111111", "22-2222222",
           "33-3333333", "44-4444444", "55-5555555", "66-6666666", "77-7777777", "88-8888888", "99-9999999"}

        Dim _InvalidValues2 As String() = {"123456789", "987654321", "000000000", "111111111",
                                            "222222222", "333333333", "444444444", "555555555",
                                            "666666666", "777777777", "888888888", "999999999"}

        ' Length 17 is "30", a dash, nine digits, an F in either case, a dash and three digits.
        Const _REGEX_Virginia As String = "^(30)-[0-9]{9}[fF]-[0-9]{3}$"
        Const _REGEX_Virginia2 As String = "^([0-9]{2}-[0-9]{7})$"

        Dim _regexVirginia As New Regex(_REGEX_Virginia)
        Dim _regexVirginia2 As New Regex(_REGEX_Virginia2)

        ValidVirginiaID = False

        If inputStateId.Length = 17 Then
            If _regexVirginia.IsMatch(inputStateId) Then
                ValidVirginiaID = True
                Dim _inputStateIdNoDash As String
                ' Removing the dashes makes the positions fixed: "30-541234567F-001" becomes
                ' "30541234567F001".
                _inputStateIdNoDash = inputStateId.Replace("-", "")

                ' Substring(2, 2) gives the first two embedded digits ("54") for the prefix test;
                ' Substring(2, 9) gives all nine ("541234567") for the undashed placeholder list.
                Dim _state As String = _inputStateIdNoDash.Substring(2, 2)
                Dim temp_982_state As String = _inputStateIdNoDash.Substring(2, 9)

                If _arrayFalseRange.Contains(_state) Then
                    ValidVirginiaID = False
                ElseIf _InvalidValues2.Contains(temp_982_state) Then
                    ValidVirginiaID = False
                End If
            End If

        ElseIf inputStateId.Length = 10 Then
            ' The ten-character form follows the same rules as Arizona, with a placeholder list
            ' that includes 98-7654321.
            If _regexVirginia2.IsMatch(inputStateId) Then
                If _arrayFalseRange.Contains(inputStateId.Substring(0, 2)) Then
                    ValidVirginiaID = False

                ElseIf _InvalidValues1.Contains(inputStateId) Then
                    ValidVirginiaID = False
                Else
                    ValidVirginiaID = True
                End If
            End If
        End If
        Return ValidVirginiaID

    End Function

    ''' <summary>
    ''' Eleven digits followed by WTH. The input is upper-cased first, so "12345678901wth" is
    ''' accepted.
    ''' </summary>
    Public Shared Function ValidUtahID(ByRef inputStateId As String) As Boolean

        'Utah		
        'Must begin with 11 numeric digits followed by WTH 			
        'format:  XXXXXXXXXXXWTH		
        Const _REGEX_Utah As String = "^[0-9]{11}(WTH)$" '11 digits followed by string WTH

        Dim _regexUtah As New Regex(_REGEX_Utah)

        ValidUtahID = False

        ' 14 is 11 digits plus the 3-letter suffix; other lengths return False without matching.
        If inputStateId.Length = 14 Then
            ValidUtahID = _regexUtah.IsMatch(inputStateId.ToUpper())
        End If
        Return ValidUtahID
    End Function

    ''' <summary>
    ''' WHT followed by eight digits, with the case ignored through ToUpper, for example
    ''' "wht12345678". Note the letter order WHT here, unlike the WTH used by other states.
    ''' </summary>
    Public Shared Function ValidVermontID(ByRef inputStateId As String) As Boolean
        'Vermont ID must be 11 characters and begin with "WHT" 
        'Vermont ID format: WHTXXXXXXXX 
        Const _REGEX_Vermont As String = "^(WHT)[0-9]{8}$" 'string WHT followed by 8 digits

        Dim _regexVermont As New Regex(_REGEX_Vermont)

        ValidVermontID = False

        If inputStateId.Length = 11 Then
            ValidVermontID = _regexVermont.IsMatch(inputStateId.ToUpper())
        End If
        Return ValidVermontID
    End Function
    ''' <summary>
    ''' Accepts "036", a dash, ten digits, a dash and two digits. A value of any length other than
    ''' 17, or a 17-character value that fails the pattern, returns False.
    ''' </summary>
    Public Shared Function ValidWisconsinID(ByRef inputStateId As String) As Boolean
        '•	The Wisconsin Tax ID Number consists of 17 characters.
        '•	The first 3 is always 0 3 6: 
        Const _REGEX_Wisconsin As String = "^(036)-[0-9]{10}-[0-9]{2}$"
        Dim _regexWisconsin As New Regex(_REGEX_Wisconsin)
        ValidWisconsinID = False
        ' 17 is 3 + 1 + 10 + 1 + 2 characters, so only strings of exactly the pattern's length
        ' reach the regex.
        If inputStateId.Length = 17 Then
            If _regexWisconsin.IsMatch(inputStateId) Then
                Return True
            End If
        Else
            Return False
        End If

        Return ValidWisconsinID
    End Function


End Class
