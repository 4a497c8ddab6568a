' Shared settings and helpers for printing tax forms: display texts, the saved tax form printer
' and a check of its name, opening instruction files, and a FormAlignment table of per-form print
' offsets. FormAlignmentList seeds that table with one row per form, and only when the table is
' empty. Each row's AlignmentMeasure holds "form;line;column;line" as text. UpdateAlignment
' rewrites a row and DisplayAlignment reads one, both by finding "form;" inside that text, so they
' only find a row after seeding has run. The shared members supply sheet layout labels, calendar
' year field names keyed by PrintIndex, tax year digits, amount parsing and unique output file
' names.
Imports LanraNix.Utilities.DBUtils

Public Class PrintTaxForms
    Inherits _BaseVM

    ''' <summary>
    ''' Display texts for the print screens; values with "&amp;&amp;" appear as a single ampersand
    ''' when shown in a WinForms label or menu, because a lone ampersand there marks a mnemonic.
    ''' </summary>
    Public Property SelectPayer As String = "Select Payer"
    Public Property SelectSortOption As String = "Select Sort Option"
    Public Property SelectTaxForm As String = "Select Tax Form"
    Public Property SelectPayeesToPrint As String = " payee(s) selected to print."
    Public Property SelectAllPayeesToPrint As String = " payee(s) selected."
    Public Property SelectAllPrintedRecipients As String = " PRINTED payee(s) selected."
    Public Property SelectAllRecipients As String = "Select  All Recipients"
    Public Property DeselectAllRecipients As String = "Deselect  All Recipients"
    Public Property DefaultThresholdValue As String = "0"
    Public Property SearchRecipient As String = "Search for Recipient"
    Public Property TestPrintTitle As String = "How-to Test Print Alignment"
    Public Property SecondFormTitle As String = "Second Form Align"
    Public Property ThirdFormTitle As String = "2nd && 3rd forms"
    Public Property EfileMethod As String = "E-File"
    Public Property PaperMethod As String = "Paper"
    Public Property Title1096 As String = "1096 Information"
    Public Property TitleW3 As String = "W3 Information"
    ''' <summary>
    ''' These two texts are the same default offsets that FormAlignmentList writes into every seeded
    ''' alignment row.
    ''' </summary>
    Public Property DefaultColumn As String = "0.00 Column"
    Public Property DefaultLine As String = "0.00 Line"
    Public Property ValueOfTransIdForVoid As String = "98"
    Public Property ValueOfTransIdForTotals As String = "99"
    Public Property TaxCopyViewerTitle As String = "View Copy "
    Public Property ACAViewerTitle As String = "View "
    Public Property CopyIRS As String = "IRS Copy"
    Public Property CopyEmployee As String = "Employee Copy"
    Public Property CopyEmployer As String = "Employer Copy"
    Public Property CopyA As String = "Copy A"
    Public Property CopyB As String = "Copy B"
    Public Property CopyC As String = "Copy C"
    Public Property CopyD As String = "Copy D"
    Public Property Copy1 As String = "Copy 1"
    Public Property Copy2 As String = "Copy 2"

    Private _currMdiHostVm As MdiHostVM

    Protected CurrFilerVm As FilerVm

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Reads the "Tax Form Printer" value from the Settings section saved under SoftwareTitle,
    ''' using the VB GetSetting store; returns an empty string when nothing was ever saved.
    ''' </summary>
    Public Shared Function GetPrinterName() As String
        Return GetSetting(SoftwareTitle, "Settings", "Tax Form Printer", "")
    End Function

    ''' <summary>
    ''' The result is PrinterSettings.IsValid for the given name, which is true when the name refers
    ''' to a printer installed on this machine; any exception while setting the name also yields
    ''' False.
    ''' </summary>
    Public Shared Function isPrinterOnline(printerName As String) As Boolean
        Dim isAvailable As Boolean = False
        Try
            Dim pdoc As New System.Drawing.Printing.PrintDocument
            pdoc.PrinterSettings.PrinterName = printerName
            isAvailable = pdoc.PrinterSettings.IsValid
        Catch  'If check fails, printer is offline.
            isAvailable = False
        End Try
        Return isAvailable
    End Function

    ''' <summary>
    ''' Opens the named file from the Instructions folder beside the executable with its associated
    ''' program, e.g. "1099-MISC.pdf" becomes "&lt;app dir&gt;\Instructions\1099-MISC.pdf"; the
    ''' argument is not changed despite ByRef, and a missing file raises an exception that is not
    ''' caught here.
    ''' </summary>
    Public Sub PrintInstructions(ByRef taxInstruction As String)
        Dim myFolder As String = "Instructions"
        System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\" & myFolder & "\" & taxInstruction)
    End Sub

    ''' <summary>
    ''' Seeds FormAlignment once: it reads the whole table and inserts the default rows only when no
    ''' row exists, so later calls leave saved alignments alone.
    ''' </summary>
    Public Sub FormAlignmentList()
        Try
            Dim mdiVM As New MdiHostVM
            Dim sqlStr As String = "Select * From FormAlignment"
            Dim formData As DataTable = mdiVM.GetDetails(sqlStr)
            'To prevent to sub form records from being inserted more than once
            If formData.Rows.Count = 0 Then
                'clear table
                formData.Clear()

                'FIRST CREATE REQUIRED ROWS
                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (1,'1096;0.00 Line;0.00 Column;0.00 Line');"
                ' Ids run from 1 to 33, one per form, each with text "<form>;0.00 Line;0.00
                ' Column;0.00 Line"; UpdateAlignment and DisplayAlignment later find a row by its
                ' "<form>;" prefix, so the form names here are the keys callers must pass.
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                'INSERT RECORDS NEEDED TO HOLD FORM ALIGNMENT
                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (2,'1098;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (3,'1098-E;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (4,'1098-T;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (5,'1099-A;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (6,'1099-B;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (7,'1099-C;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (8,'1099-CAP;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (9,'1099-DIV;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (10,'1099-G;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (11,'1099-INT;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (12,'1099-LTC;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (13,'1099-MISC;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (14,'1099-OID;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (15,'1099-PATR;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (16,'1099-Q;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (17,'1099-R;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (18,'1099-S;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (19,'1099-SA;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (20,'3921;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (21,'3922;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (22,'5498;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (23,'5498-ESA;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (24,'5498-SA;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (25,'W-2;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (26,'W-2C;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (27,'W-2G;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (28,'W-3;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (29,'W-3C;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (30,'1095-B;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (31,'1095-C;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (32,'1094-B;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)

                sqlStr = "INSERT INTO FormAlignment (Id, AlignmentMeasure) VALUES (33,'1094-C;0.00 Line;0.00 Column;0.00 Line');"
                LanraNix.Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.Text, sqlStr, Nothing)
            End If
        Catch ex As Exception
            ' Any failure is shown to the user; rows inserted before the failing statement remain,
            ' since each insert runs as its own call.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the whole AlignmentMeasure text of one form's row; topmargin, leftright and
    ''' secondform are expected in the seeded "n Line" / "n Column" / "n Line" shape so that readers
    ''' of DisplayAlignment can split them on semicolons.
    ''' </summary>
    Public Sub UpdateAlignment(ByRef taxform As String, ByRef topmargin As String, ByRef leftright As String, secondform As String)
        ' Any exception is caught and ignored, so a failed update leaves the row unchanged and the
        ' caller is not told.
        Try
            Dim mdiVM As New MdiHostVM

            Dim sqlStr As String
            ' Example: "1099-R", "0.25 Line", "-0.10 Column", "0.00 Line" gives "1099-R;0.25
            ' Line;-0.10 Column;0.00 Line".
            Dim val As String = taxform & ";" & topmargin & ";" & leftright & ";" & secondform
            Dim key As String = taxform & ";"
            ' Single quotes are doubled to keep the values inside SQL string literals. The
            ' trailing semicolon in the key stops one form name from matching a longer one that
            ' begins with it: "%1099-S;%" does not match the row starting "1099-SA;".
            sqlStr = "UPDATE FormAlignment SET AlignmentMeasure = '" & val.Replace("'", "''") & "' WHERE AlignmentMeasure Like '%" & key.Replace("'", "''") & "%'"
            mdiVM.UpdateDetails(sqlStr)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the stored "form;line;column;line" text for the given form, e.g. "1099-R;0.00
    ''' Line;0.00 Column;0.00 Line" right after seeding.
    ''' </summary>
    Public Function DisplayAlignment(ByRef taxform As String) As String
        Dim strAlignment As String
        Try
            Dim mdiVM As New MdiHostVM
            strAlignment = String.Empty
            Dim sqlStr As String
            Dim key As String = taxform & ";"

            ' Same LIKE search on "form;" as UpdateAlignment, so both methods address the same
            ' row.
            sqlStr = "SELECT AlignmentMeasure FROM FormAlignment WHERE AlignmentMeasure Like '%" & key.Replace("'", "''") & "%'"
            ' When no row matches, Rows(0) throws; the exception is caught and the method returns
            ' the empty string set above, so callers must treat "" as no saved alignment.
            strAlignment = mdiVM.GetDetails(sqlStr).Rows(0).Item("AlignmentMeasure").ToString()

        Catch ex As Exception

        End Try
        Return strAlignment
    End Function

    ''' <summary>
    ''' Shared helpers of the current FireForm print classes: list padding, totals label, two-up and
    ''' three-up sheet choices, the calendar year fields of a sheet, amounts and unique PDF names.
    ''' </summary>
    Public Shared ExtraSpaces As String = New String(" "c, 100)
    ''' <summary>
    ''' Labels for the choices of what to do with each slot of a two-up or three-up sheet when one
    ''' form has already been used; "&amp;&amp;" shows as one ampersand in a WinForms label or menu.
    ''' </summary>
    Public Shared NumberOfRecipients As String = "Number of recipients:"
    Public Shared TwoUpKeepPrint As String = "Keep 1st, Print 2nd"
    Public Shared TwoUpVoidPrint As String = "Void 1st, Print 2nd"
    Public Shared ThreeUpKeepPrintBlank As String = "Keep 1st, Print 2nd, Blank 3rd"
    Public Shared ThreeUpKeepPrintPrint As String = "Keep 1st, Print 2nd && 3rd"
    Public Shared ThreeUpVoidPrintBlank As String = "Void 1st, Print 2nd, Blank 3rd"
    Public Shared ThreeUpVoidPrintPrint As String = "Void 1st, Print 2nd && 3rd"
    Public Shared ThreeUpKeepKeepPrint As String = "Keep 1st && 2nd, Print 3rd"
    Public Shared ThreeUpVoidVoidPrint As String = "Void 1st && 2nd, Print 3rd"
    ' Slots of the sheet still to get the calendar year: 0 all, 1 the second of two, 12 the
    ' second and third of three, 2 the third of three.
    Public Shared PrintIndex As Integer = 0

    ''' <summary>
    ''' Names of the calendar year fields for the first, second and third form on a sheet; the
    ''' lower-case set below differs only in the first letter, for sheets whose fields use that
    ''' spelling.
    ''' </summary>
    Public Shared Function GetPrintIndex0() As String
        Return "Calendar_year_#1"
    End Function

    Public Shared Function GetPrintIndex1() As String
        Return "Calendar_year_#2"
    End Function

    Public Shared Function GetPrintIndex2() As String
        Return "Calendar_year_#3"
    End Function

    Public Shared Function GetPrintIndexLower0() As String
        Return "calendar_year_#1"
    End Function

    Public Shared Function GetPrintIndexLower1() As String
        Return "calendar_year_#2"
    End Function

    Public Shared Function GetPrintIndexLower2() As String
        Return "calendar_year_#3"
    End Function

    ' The last digits of the tax year, e.g. 4 gives "2026" and 2 gives "26".
    Public Shared Function GetYearFormat(digits As Integer) As String
        Dim year As String = BaseVm.SoftwareTaxYear.ToString()
        Return year.Substring(Math.Max(0, year.Length - digits))
    End Function

    ''' <summary>
    ''' Creates a new MdiHostVM on each call and returns its IsQAPrint result; nothing is cached
    ''' here.
    ''' </summary>
    Public Shared Function IsQAPrint() As Boolean
        Return New MdiHostVM().IsQAPrint()
    End Function

    ' A stored amount as a number: "$1,200.50" gives 1200.5; empty text gives 0.
    Public Shared Function GetNumber(amount As String) As Decimal
        Dim digits As String = If(amount, "").Replace("$", "").Replace(",", "").Trim()
        If digits = "" Then Return 0D
        ' NumberStyles.Number with the invariant culture accepts a leading sign, a "." decimal
        ' point and "," separators; text such as "(12.00)" or "abc" throws a FormatException to
        ' the caller.
        Return Decimal.Parse(digits, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' The path itself when no file has it, else the first free "name(n).ext" in the same folder.
    Public Shared Function FileExistIncrementer(filePath As String) As String
        Dim folder As String = IO.Path.GetDirectoryName(filePath)
        Dim name As String = IO.Path.GetFileNameWithoutExtension(filePath)
        Dim ext As String = IO.Path.GetExtension(filePath)
        Dim result As String = filePath
        Dim n As Integer = 0
        ' The file is only checked, not created, so another writer can take the same name before
        ' the caller uses it.
        While IO.File.Exists(result)
            n += 1
            result = IO.Path.Combine(folder, name & "(" & n & ")" & ext)
        End While
        Return result
    End Function
End Class
