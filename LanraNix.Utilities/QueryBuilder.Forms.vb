''' <summary>
''' The form members of QueryBuilder: the 1096 summary, W-2 / W-3, W-2C / W-3C, the ACA transmittals 1094-B / 1094-C
''' and, for every form table, the create / update / delete / retrieve family. Column names are the parameter names the
''' view models bind. Values are bound by the callers; the only text spliced in is a typed number or a known column name.
''' The rest of the class is in QueryBuilder.vb; the work tables used here are in src/Database/04b-work-tables.sql.
''' </summary>
Partial Public Class QueryBuilder

#Region "   Form helpers"

   ''' <summary>The payer's forms: every form row of a recipient of payer @FilerId.</summary>
   Private Const PayerForms As String = "RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId)"

   ''' <summary>A form row is picked by its transaction number and its recipient.</summary>
   Private Const OneForm As String = " WHERE ClientId = @ClientId AND RecipientId = @RecipientId;"

   ''' <summary>Form tables that also keep the payer in RecipientIrsFormDataId (the state id upkeep reads it).</summary>
   Private Shared ReadOnly PayerColumnTables As String() = {
      "IrsFormData1099b", "IrsFormData1099Div", "IrsFormData1099G", "IrsFormData1099Int", "IrsFormData1099Misc",
      "IrsFormData1099Nec", "IrsFormData1099Oid", "IrsFormData1099R", "IrsFormDataW2", "IrsFormDataW2g"}

   ''' <summary>Check-box columns whose names do not start with "Is".</summary>
   Private Shared ReadOnly OtherFlagColumns As String() = {
      "P3AllMonthsEssentialOffer", "P3AllMonthsAggregatedGroup", "P3AllMonthsSection4980hRelief", "ProviderReserved"}

   ''' <summary>
   ''' Month labels of the 1094-C P3 columns, AllMonths first. Expand turns each one into names such
   ''' as P3AllMonthsEssentialOffer or P3JanEssentialOffer, so these spellings (April, June, July)
   ''' must match the table's column names exactly.
   ''' </summary>
   Private Shared ReadOnly Months As String() = {
      "AllMonths", "Jan", "Feb", "Mar", "April", "May", "June", "July", "Aug", "Sep", "Oct", "Nov", "Dec"}

   ''' <summary>
   ''' Returns first to last as texts, both ends included. NumberRange(17, 20) gives "17", "18",
   ''' "19", "20". When first is greater than last the array is empty, and Expand then returns an
   ''' empty text.
   ''' </summary>
   Private Shared Function NumberRange(ByVal first As Integer, ByVal last As Integer) As String()
      Dim items As New List(Of String)
      For i As Integer = first To last
         ' The invariant culture keeps the digits culture-independent, so they form the same
         ' column names in any locale.
         items.Add(i.ToString(Globalization.CultureInfo.InvariantCulture))
      Next
      Return items.ToArray()
   End Function

   ''' <summary>The template ("L{0}_TIN,Is{0}Jan") filled in once per item, comma separated.</summary>
   Private Shared Function Expand(ByVal template As String, ByVal items As String()) As String
      Dim parts As New List(Of String)
      ' Each item fills every {0} of the template, in order. Expand("L{0}_TIN,Is{0}Jan", {"17",
      ' "18"}) yields "L17_TIN,Is17Jan,L18_TIN,Is18Jan".
      For Each item As String In items
         parts.Add(String.Format(Globalization.CultureInfo.InvariantCulture, template, item))
      Next
      ' The parts are joined with a bare comma and no space. The lists are later split on ","
      ' without trimming, so a space would become part of a column and parameter name.
      Return String.Join(",", parts)
   End Function

   ''' <summary>
   ''' Decides which columns FlagValue and FormDefaultFlags treat as check boxes. A column counts
   ''' when it is "Is" followed by an upper-case letter or a digit, compared case-sensitively, or
   ''' when it is listed in OtherFlagColumns. IsVoid, IsCOVERAGE and Is17Jan qualify. Issue, isVoid
   ''' and P3JanEssentialOffer do not.
   ''' </summary>
   Private Shared Function IsFlagColumn(ByVal column As String) As Boolean
      ' The length test keeps column(2) in range, so a bare "Is" is not a flag.
      If column.Length > 2 AndAlso column.StartsWith("Is", StringComparison.Ordinal) AndAlso
         (Char.IsUpper(column(2)) OrElse Char.IsDigit(column(2))) Then Return True
      ' Array.IndexOf compares exactly, so names must match OtherFlagColumns letter for letter.
      Return Array.IndexOf(OtherFlagColumns, column) >= 0
   End Function

   ''' <summary>
   ''' A check box as 1 / 0: the view models bind Booleans, 0/1 or the texts of the form and the workbook ("True", "FALSE",
   ''' "X", "1"); "Null" or nothing leaves it NULL, which the UpdateBoolean members turn into 0.
   ''' </summary>
   Private Shared Function FlagValue(ByVal value As String) As String
      ' value is a parameter reference such as "@IsVoid", repeated in each test. For example, "
      ' yes " trims and upper-cases to YES and gives 1. "False", "0" and "N" fall to ELSE and give
      ' 0. "", "null" and NULL give NULL. In VB, CInt(True) is -1, which is why -1 is in the list
      ' of true values.
      Return "(CASE WHEN " & value & " IS NULL OR UPPER(TRIM(" & value & ")) IN ('', 'NULL') THEN NULL " &
             "WHEN UPPER(TRIM(" & value & ")) IN ('TRUE', 'T', 'Y', 'YES', 'X', '1', '-1', 'ON') THEN 1 ELSE 0 END)"
   End Function

   ''' <summary>The value stored for a bound column: keys as bound, check boxes as 1 / 0, and the text "Null" (the
   ''' view models' mark of a box left empty) as NULL.</summary>
   Private Shared Function ColumnValue(ByVal column As String) As String
      ' Key columns are bound unchanged, with no 'Null' mapping and no flag test, so an Id,
      ' TaxYear or FilerId reaches the table exactly as passed.
      Select Case column
         Case "ClientId", "RecipientId", "FilerId", "TaxYear", "Id"
            Return "@" & column
      End Select
      ' Check boxes go through FlagValue, so ColumnValue("IsVoid") returns the CASE over @IsVoid.
      If IsFlagColumn(column) Then Return FlagValue("@" & column)
      ' Every other column passes through NULLIF, which turns only the exact text "Null" into
      ' NULL. An empty text is stored as an empty text. ColumnValue("AmtWages") gives
      ' "NULLIF(@AmtWages, 'Null')".
      Return "NULLIF(@" & column & ", 'Null')"
   End Function

   Private Shared Function SetList(ByVal columns As IEnumerable(Of String)) As String
      Dim parts As New List(Of String)
      For Each column As String In columns
         parts.Add(column & " = " & ColumnValue(column))
      Next
      Return String.Join(", ", parts)
   End Function

   ''' <summary>F1: one new form row; every bound parameter is a column.</summary>
   Private Shared Function FormInsert(ByVal table As String, ByVal columns As String) As String
      ' The list is split on commas without trimming, so it must hold no spaces. Each name serves
      ' as both the column name and the parameter name.
      Dim names As New List(Of String)(columns.Split(","c))
      Dim values As New List(Of String)
      ' Values are built in the same order as names, one ColumnValue each, so the two lists stay
      ' aligned.
      For Each column As String In names
         values.Add(ColumnValue(column))
      Next
      ' PayerColumnTables is matched case-sensitively, so "IrsFormData1099b" matches but
      ' "IrsFormData1099B" would not. Those tables also get RecipientIrsFormDataId = @FilerId, but
      ' only when the list carries FilerId.
      If Array.IndexOf(PayerColumnTables, table) >= 0 AndAlso names.Contains("FilerId") Then
         names.Add("RecipientIrsFormDataId")
         values.Add("@FilerId")
      End If
      ' FormInsert("IrsFormData1094b", "FilerId,TotalFormCount,ContactTitle") yields "INSERT INTO
      ' IrsFormData1094b (FilerId, TotalFormCount, ContactTitle) VALUES (@FilerId,
      ' NULLIF(@TotalFormCount, 'Null'), NULLIF(@ContactTitle, 'Null'));".
      Return "INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", values) & ");"
   End Function

   ''' <summary>F2: the form row of @ClientId / @RecipientId gets every other bound column.</summary>
   Private Shared Function FormUpdate(ByVal table As String, ByVal columns As String) As String
      Dim names As New List(Of String)
      For Each column As String In columns.Split(","c)
         ' ClientId and RecipientId stay out of SET because OneForm uses them to find the row. A
         ' list holding only these two would leave SET empty, so every update list needs at least
         ' one other column.
         If column <> "ClientId" AndAlso column <> "RecipientId" Then names.Add(column)
      Next
      Dim sql As String = "UPDATE " & table & " SET " & SetList(names)
      ' This is the same payer mirror as in FormInsert. With FilerId set, RecipientIrsFormDataId
      ' is rewritten in the same statement, so both payer columns keep equal values.
      If Array.IndexOf(PayerColumnTables, table) >= 0 AndAlso names.Contains("FilerId") Then sql &= ", RecipientIrsFormDataId = @FilerId"
      ' FormUpdate("IrsFormDataW2", "ClientId,RecipientId,AmtWages,FilerId") gives "UPDATE
      ' IrsFormDataW2 SET AmtWages = NULLIF(@AmtWages, 'Null'), FilerId = @FilerId,
      ' RecipientIrsFormDataId = @FilerId WHERE ClientId = @ClientId AND RecipientId =
      ' @RecipientId;".
      Return sql & OneForm
   End Function

   Private Shared Function FormDelete(ByVal table As String) As String
      Return "DELETE FROM " & table & OneForm
   End Function

   ''' <summary>
   ''' SELECT * returns every column of the row, including RecipientIrsFormDataId on the
   ''' PayerColumnTables tables. It returns no row when the pair matches nothing.
   ''' </summary>
   Private Shared Function FormRetrieve(ByVal table As String) As String
      Return "SELECT * FROM " & table & OneForm
   End Function

   ''' <summary>F5: IsPrinted or IsEFile of one form row (a BOOLEAN column, so it reads back as True / False).</summary>
   Private Shared Function FormFlag(ByVal table As String, ByVal column As String) As String
      ' column is spliced in as given, so only the known names IsPrinted and IsEFile are passed.
      ' It yields one value or, when the form is absent, no row.
      Return "SELECT " & column & " FROM " & table & OneForm
   End Function

   ''' <summary>F7: every form row of the payer, before an Excel import replaces them.</summary>
   Private Shared Function FormDeleteByFiler(ByVal table As String) As String
      ' Two tests joined by OR. The first catches rows that carry the payer in FilerId. The second
      ' catches rows reached only through their recipient, such as a row whose FilerId is NULL but
      ' whose recipient belongs to the payer.
      Return "DELETE FROM " & table & " WHERE FilerId = @FilerId OR " & PayerForms & ";"
   End Function

   ''' <summary>F6: check boxes left NULL become 0 (False) in the whole table.</summary>
   Private Shared Function FormDefaultFlags(ByVal table As String, ByVal columns As String) As String
      Dim parts As New List(Of String)
      For Each column As String In columns.Split(","c)
         ' Only columns that pass IsFlagColumn are touched. Stored 0s and 1s stay as they are, and
         ' only NULLs become 0.
         If IsFlagColumn(column) Then parts.Add(column & " = IFNULL(" & column & ", 0)")
      Next
      ' The UPDATE has no WHERE, so every row of the table, for every payer, is defaulted. For
      ' Columns1098E the SET covers IsFeeIncluded, IsEFile, IsCorrected, IsFinished, IsVoid and
      ' IsPrinted. A list with no flag column would leave SET empty.
      Return "UPDATE " & table & " SET " & String.Join(", ", parts) & ";"
   End Function

   ''' <summary>ROUND(TOTAL(a) + TOTAL(b), 2) over the comma separated columns, or 0 when there are none.</summary>
   Private Shared Function SumOf(ByVal columns As String) As String
      ' An empty list gives the literal 0. This is box 4 of every form with no withholding column,
      ' and both boxes of the 1098T.
      If String.IsNullOrEmpty(columns) Then Return "0"
      Dim parts As New List(Of String)
      For Each column As String In columns.Split(","c)
         ' In SQLite, TOTAL returns 0.0 rather than NULL over no rows or only NULLs, so the
         ' expression is never NULL.
         parts.Add("TOTAL(" & column & ")")
      Next
      ' "AmtA,AmtB" gives "ROUND(TOTAL(AmtA) + TOTAL(AmtB), 2)". Rounding happens once, after the
      ' columns are added.
      Return "ROUND(" & String.Join(" + ", parts) & ", 2)"
   End Function

   ''' <summary>A box 12 amount that counts as deferred compensation on the W-3 / W-3C (codes D-H, S, Y, AA, BB, EE), else 0.</summary>
   Private Shared Function DeferredAmount(ByVal codeColumn As String, ByVal amountColumn As String) As String
      ' The code is trimmed and upper-cased, and a NULL code reads as ''. So " d" matches D, while
      ' NULL or "C" give 0.0. A NULL amount under a matching code also gives 0.0. For example,
      ' code "aa" with amount "500.25" gives 500.25.
      Return "(CASE WHEN UPPER(TRIM(IFNULL(" & codeColumn & ", ''))) IN ('D', 'E', 'F', 'G', 'H', 'S', 'Y', 'AA', 'BB', 'EE') " &
             "THEN IFNULL(CAST(" & amountColumn & " AS REAL), 0.0) ELSE 0.0 END)"
   End Function

#End Region

#Region "   Form 1096 summary"

   ''' <summary>
   ''' Each filed flag of IrsFormData1096 with its form table, the columns of 1096 box 4 (federal income tax withheld) and
   ''' those of box 5 (the total of the amount boxes the 1096 instructions name for that form).
   ''' </summary>
   Private Shared ReadOnly Forms1096 As String(,) = {
      {"IsFiled1098", "IrsFormData1098", "", "AmtMortgageInterest,AmtPointPaid"},
      {"IsFiled1098E", "IrsFormData1098E", "", "AmtLoanInterest"},
      {"IsFiled1098T", "IrsFormData1098t", "", ""},
      {"IsFiled1099A", "IrsFormData1099A", "", "AmtBalance,AmtFairMarket"},
      {"IsFiled1099B", "IrsFormData1099b", "AmtFederalTax",
       "AmtProceeds,AmtCurrentClosedContract,AmtPriorOpenContract,AmtCurrentOpenContract,AmtAggregateProfit"},
      {"IsFiled1099C", "IrsFormData1099c", "", "AmtDebt"},
      {"IsFiled1099Cap", "IrsFormData1099Cap", "", "AmtAggregate"},
      {"IsFiled1099Div", "IrsFormData1099Div", "AmtFederalTax",
       "AmtTotalDividends,AmtTotalCapital,AmtNonDividend,AmtCashLiquidation,AmtNonCashLiquidation,AmtExemptInterest"},
      {"IsFiled1099G", "IrsFormData1099G", "AmtFederalTax",
       "AmtUnemployment,AmtStateRefunds,AmtRTAA,AmtGrants,AmtAgriculture,AmtMarketGain"},
      {"IsFiled1099Int", "IrsFormData1099Int", "FederalIncome",
       "InterestIncome,USSavingsAndTreas,TaxExempt,MarketDiscount,BondPremium,BondPremiumOnTaxExempt"},
      {"IsFiled1099Ltc", "IrsFormData1099Ltc", "", "AmtGrossBenefits,AmtDeathBenefits"},
      {"IsFiled1099Misc", "IrsFormData1099Misc", "AmtFederalIncomeTaxWithheld",
       "AmtRent,AmtRoyalties,AmtOtherIncome,AmtFishingBoatProceeds,AmtMedicalPayments,AmtSubstitutePayInLieuDivOrInt," &
       "AmtCropInsuranceProceeds,AmtGrossProceedsPaidAttorney,AmtFishPurchased,AmtSection409ADeferrals"},
      {"IsFiled1099Nec", "IrsFormData1099Nec", "AmtFederalIncomeTaxWithheld", "AmtNonECompensation,AmtExcessGoldParachutePmt"},
      {"IsFiled1099Oid", "IrsFormData1099Oid", "AmtFederalTax",
       "AmtOriginalIssue,AmtPeriodicInterest,AmtMaketDiscount,AmtAcquisition,AmtUsTreasury,AmtBondPremium,AmtExemptOID"},
      {"IsFiled1099Patr", "IrsFormData1099Patr", "AmtFederalTax", "AmtPatronage,AmtNonPatronage,AmtPerUnit,AmtRedemption"},
      {"IsFiled1099Q", "IrsFormData1099Q", "", "AmtGrossDistribution"},
      {"IsFiled1099R", "IrsFormData1099R", "AmtFederalTax", "AmtGrossDistribution"},
      {"IsFiled1099S", "IrsFormData1099S", "", "AmtGrossProceeds"},
      {"IsFiled1099Sa", "IrsFormData1099Sa", "", "AmtGrossDistribution"},
      {"IsFiled3921", "IrsFormData3921", "", "AmtExercisePrice,AmtFairMarket"},
      {"IsFiled3922", "IrsFormData3922", "", "AmtFMVGrant,AmtFMVExercise,AmtExercisePrice"},
      {"IsFiled5498", "IrsFormData5498", "",
       "AmtIraContributions,AmtRollover,AmtRothIraConversion,AmtRecharacterized,AmtFairMarket,AmtSEP,AmtSIMPLE," &
       "AmtRothIRA,AmtRMD,AmtPostponed,AmtRepayments"},
      {"IsFiled5498Esa", "IrsFormData5498Esa", "", "AmtESA,AmtRollover"},
      {"IsFiled5498Sa", "IrsFormData5498Sa", "", "AmtTotalContributions"},
      {"IsFiledW2G", "IrsFormDataW2g", "AmtFederalTax", "AmtReportWinnings"}}

   ''' <summary>The row of Forms1096 for a filed flag (any case); anything else is refused.</summary>
   Private Shared Function Row1096(ByVal isFiledColumn As String) As Integer
      ' The match ignores case. GetUpperBound(0) is the last row index: 24 for the 25 forms
      ' listed.
      For i As Integer = 0 To Forms1096.GetUpperBound(0)
         ' The index is returned rather than the caller's text. Later code splices Forms1096(row,
         ' 0), so the table's own spelling reaches the SQL: "isfiled1099r" yields row 16 and the
         ' text "IsFiled1099R".
         If String.Equals(Forms1096(i, 0), isFiledColumn, StringComparison.OrdinalIgnoreCase) Then Return i
      Next
      ' Nothing or an unknown name matches no row and throws here, so no caller text goes past
      ' this point into the SQL.
      Throw New ArgumentException("Not a filed flag of IrsFormData1096: " & isFiledColumn, NameOf(isFiledColumn))
   End Function

   ''' <summary>The 1096 figures of payer @FilerId for one form: number of forms (voided ones left out), box 4 and box 5.</summary>
   Private Shared Function Totals1096(ByVal row As Integer, ByVal condition As String) As String
      ' Aggregates without GROUP BY return exactly one row, even for a payer with no forms (count
      ' 0, sums 0). For row 16 the select list is "COUNT(*) AS totalForms,
      ' ROUND(TOTAL(AmtFederalTax), 2) AS Federal, ROUND(TOTAL(AmtGrossDistribution), 2) AS
      ' TotalAmout". There is no semicolon, because callers nest the query in parentheses.
      ' condition must start with " AND".
      Return "SELECT COUNT(*) AS totalForms, " & SumOf(Forms1096(row, 2)) & " AS Federal, " & SumOf(Forms1096(row, 3)) &
             " AS TotalAmout FROM " & Forms1096(row, 1) & " WHERE " & PayerForms & " AND IFNULL(IsVoid, 0) = 0" & condition
   End Function

   ''' <summary>F8: the payer's 1096 figures of one form into Temp1096 (emptied first by DeleteTemp1096).</summary>
   Private Shared Function CalculateTemp1096(ByVal isFiledColumn As String) As String
      ' The flag is checked first, so an unknown name throws before any SQL text is built.
      Dim row As Integer = Row1096(isFiledColumn)
      ' Each call adds one row whatever the data, tagged with the flag name as FormType. Calling
      ' twice for one form leaves two rows for the same payer and form.
      Return "INSERT INTO Temp1096 (FilerId, FormType, TotalForms, Federal, TotalAmout) SELECT @FilerId, '" & Forms1096(row, 0) &
             "', totalForms, Federal, TotalAmout FROM (" & Totals1096(row, String.Empty) & ");"
   End Function

   ''' <summary>F9: the payer's 1096 figures of one form; getFormType "0" = forms not e-filed, "1" = e-filed, else all.</summary>
   Private Shared Function DataForAll1096(ByVal isFiledColumn As String, ByVal getFormType As String) As String
      Dim condition As String = String.Empty
      ' Nothing and surrounding blanks are tolerated, so " 1 " reads as "1". Any other text, such
      ' as "2" or "", adds no condition and totals all forms.
      Select Case If(getFormType, String.Empty).Trim()
         ' A NULL IsEFile counts as not e-filed here.
         Case "0" : condition = " AND IFNULL(IsEFile, 0) = 0"
         ' Only rows with IsEFile exactly 1 count. NULL is left out.
         Case "1" : condition = " AND IsEFile = 1"
      End Select
      ' The single totals row comes back with the bound payer id echoed as FilerId. The columns
      ' are FilerId, totalForms, Federal and TotalAmout.
      Return "SELECT @FilerId AS FilerId, totals.* FROM (" & Totals1096(Row1096(isFiledColumn), condition) & ") totals;"
   End Function

   Public Shared ReadOnly Property DeleteTemp1096 As String
      Get
         ' There is no WHERE, so the rows of every payer go, not just one. UpdateBusiness starts
         ' with the same DELETE.
         Return "DELETE FROM Temp1096;"
      End Get
   End Property

   ''' <summary>
   ''' A new IrsFormData1096 row for the payer and form in Temp1096, flagged with that form's column, with its number of
   ''' forms, box 4 / box 5 figures and the payer's contact; nothing when the payer has that row already.
   ''' </summary>
   Public Shared Function Create1096(ByVal isFiledColumn As String) As String
      ' flag is the Forms1096 spelling. It is spliced twice: as the column set to 1, and as the
      ' FormType searched in Temp1096.
      Dim flag As String = Forms1096(Row1096(isFiledColumn), 0)
      ' The LEFT JOINs keep the row even when the payer or its business entity is absent; the
      ' contact fields are then NULL. NOT EXISTS means a second run for the same payer and form
      ' adds nothing. Temp1096 rows written by UpdateBusiness have FormType NULL, which never
      ' equals the flag, so they never create rows here.
      Return "INSERT INTO IrsFormData1096 (FilerId, " & flag & ", NumberOfForms, Federal, TotalAmout, EntityName1, Phone, Email, FaxNum) " &
             "SELECT t.FilerId, 1, t.TotalForms, t.Federal, t.TotalAmout, be.CompContactName, be.Phone, be.CompContactEmail, be.Fax " &
             "FROM Temp1096 t LEFT JOIN Filer f ON f.Id = t.FilerId LEFT JOIN BusinessEntity be ON be.Id = f.FilerEntityId " &
             "WHERE t.FormType = '" & flag & "' AND NOT EXISTS " &
             "(SELECT 1 FROM IrsFormData1096 x WHERE x.FilerId = t.FilerId AND x." & flag & " = 1);"
   End Function

   ''' <summary>
   ''' The figures of the payer's IrsFormData1096 row of the form, from Temp1096: the ones CalculateTemp1096... left there
   ''' for that form, or box 4 / box 5 as UpdateBusiness left them from the 1096 screen (FormType NULL, count kept).
   ''' </summary>
   Public Shared Function Update1096(ByVal isFiledColumn As String) As String
      ' flag comes from Forms1096, so only a known column name is spliced.
      Dim flag As String = Forms1096(Row1096(isFiledColumn), 0)
      ' source matches the payer's Temp1096 rows tagged with this form, or untagged ones, because
      ' IFNULL maps a NULL FormType to the flag itself. For example, a row (FilerId 7, FormType
      ' NULL) from UpdateBusiness matches for any form, while a row tagged IsFiled1098 matches
      ' only for the 1098.
      Dim source As String = "FROM Temp1096 t WHERE t.FilerId = IrsFormData1096.FilerId AND IFNULL(t.FormType, '" & flag & "') = '" & flag & "'"
      ' NumberOfForms falls back to its stored value because rows from UpdateBusiness carry no
      ' TotalForms. Federal and TotalAmout take the Temp1096 value as it is, NULL included. LIMIT
      ' 1 reads one row, so one Temp1096 row per payer and form is expected. The outer WHERE
      ' limits the change to rows flagged for this form whose payer appears in Temp1096.
      Return "UPDATE IrsFormData1096 SET NumberOfForms = IFNULL((SELECT t.TotalForms " & source & " LIMIT 1), NumberOfForms), " &
             "Federal = (SELECT t.Federal " & source & " LIMIT 1), " &
             "TotalAmout = (SELECT t.TotalAmout " & source & " LIMIT 1) " &
             "WHERE " & flag & " = 1 AND FilerId IN (SELECT FilerId FROM Temp1096 WHERE IFNULL(FormType, '" & flag & "') = '" & flag & "');"
   End Function

   ''' <summary>Removes the payer's IrsFormData1096 row of a form once the payer has none of those forms left.</summary>
   Public Shared Function DeleteTax1096(ByVal filerId As Integer, ByVal isFiledColumn As String) As String
      ' filerId is an Integer printed with the invariant culture, so 1234 becomes the bare literal
      ' 1234. The payer's rows whose flag for this form is not 1 stay.
      Return "DELETE FROM IrsFormData1096 WHERE FilerId = " & filerId.ToString(Globalization.CultureInfo.InvariantCulture) &
             " AND " & Forms1096(Row1096(isFiledColumn), 0) & " = 1;"
   End Function

   ''' <summary>
   ''' Saves the 1096 screen of the payer of recipient @RecipientId: the contact goes on the payer's IrsFormData1096 rows, and
   ''' box 4 (@Federal) and box 5 (@TotalAmout) wait in Temp1096 for the Update1096 of the form that follows.
   ''' </summary>
   Public Shared ReadOnly Property UpdateBusiness As String
      Get
         ' Three statements run in order. The DELETE clears Temp1096 for all payers, so the
         ' following Update1096 sees only this payer's row. Commas are stripped from both amounts,
         ' so "1,200.50" is stored as "1200.50". "Null" becomes NULL, and REPLACE keeps it NULL.
         ' When no Recipient has that Id, nothing is inserted and the contact update changes no
         ' row.
         Return "DELETE FROM Temp1096; " &
                "INSERT INTO Temp1096 (FilerId, FormType, Federal, TotalAmout) SELECT FilerId, NULL, " &
                "REPLACE(NULLIF(@Federal, 'Null'), ',', ''), REPLACE(NULLIF(@TotalAmout, 'Null'), ',', '') FROM Recipient WHERE Id = @RecipientId; " &
                "UPDATE IrsFormData1096 SET EntityName1 = @EntityName1, Phone = @Phone, Email = @Email, FaxNum = @FaxNum " &
                "WHERE FilerId IN (SELECT FilerId FROM Recipient WHERE Id = @RecipientId);"
      End Get
   End Property

#End Region

#Region "   W-2 / W-3"

   ''' <summary>
   ''' Starts with " FROM" so it can follow a select list, and has no semicolon so a condition
   ''' starting with " AND" can follow. Voided W-2s never count, and a NULL IsVoid counts as not
   ''' voided.
   ''' </summary>
   Private Const W2Forms As String = " FROM IrsFormDataW2 WHERE " & PayerForms & " AND IFNULL(IsVoid, 0) = 0"

   ''' <summary>The W-2 amount columns summed on the W-3 (boxes 1-8, 10, 11).</summary>
   Private Const W3AmountColumns As String =
      "AmtWages,AmtFedIncomeTWH,AmtSSWages,AmtSSTWH,AmtMedicareWagesTips,AmtMedicareTWH,AmtSSTips,AmtAllocatedTips," &
      "AmtDependentCareBenefits,AmtNonqualifiedPlans"

   ''' <summary>
   ''' The W-3 row's own fields under the w3 alias. Through W3Data's LEFT JOIN they are NULL when
   ''' the payer has no IrsFormDataW3 row, while the totals still come back.
   ''' </summary>
   Private Const W3Columns As String =
      "w3.Id, w3.FilerId, w3.ControlNo, w3.EmployerContactPerson, w3.EmployerPhoneNum, w3.OfficeOnly, w3.EmployerFaxNum, " &
      "w3.EmployerEmailAddress, w3.IsSickPay, w3.KindOfPayer, w3.KindOfEmployer, w3.Establishment, w3.ThirdPartySickPay, " &
      "w3.AmtThirdPartyIncomeTax, w3.OtherEIN, w3.Box12Amt, w3.b941, w3.b943, w3.b944, w3.bMilitary, w3.bCT1, w3.bMedicare, " &
      "w3.bHousehold, w3.bNoneApply, w3.b501c, w3.bStateLocal, w3.bNon501c, w3.bFederal"

   ''' <summary>A state amount of the W-2s: both state slots, or (with a state) only the slots of @StateCode.</summary>
   Private Shared Function W2StateSum(ByVal stem As String, ByVal oneState As Boolean) As String
      ' Without a state, both slots count in full. Stem "AmtStateWages" gives
      ' "ROUND(TOTAL(AmtStateWages1) + TOTAL(AmtStateWages2), 2)".
      If Not oneState Then Return "ROUND(TOTAL(" & stem & "1) + TOTAL(" & stem & "2), 2)"
      ' With a state, each slot counts only when its trimmed, upper-cased code equals @StateCode.
      ' Otherwise the CASE yields NULL, which TOTAL skips. For example, slot 1 "ca" 1000 and slot
      ' 2 "OR" 200 with @StateCode "CA" give 1000.
      Return "ROUND(TOTAL(CASE WHEN UPPER(TRIM(StateCode1)) = UPPER(TRIM(@StateCode)) THEN " & stem & "1 END) + " &
             "TOTAL(CASE WHEN UPPER(TRIM(StateCode2)) = UPPER(TRIM(@StateCode)) THEN " & stem & "2 END), 2)"
   End Function

   ''' <summary>
   ''' The W-3 of payer @FilerId: its IrsFormDataW3 row (Id, contact, kind of payer ...) with the totals of the W-2s the
   ''' condition keeps (TotalW2, the W-2 amount columns, DeferredCompensation for box 12a and the state / local boxes).
   ''' </summary>
   Private Shared Function W3Data(ByVal condition As String, ByVal oneState As Boolean) As String
      ' One ROUND(TOTAL(x), 2) AS x per amount column, ten in all. The result therefore keeps the
      ' W-2 column names, such as AmtWages.
      Dim sums As New List(Of String)
      For Each column As String In W3AmountColumns.Split(","c)
         sums.Add("ROUND(TOTAL(" & column & "), 2) AS " & column)
      Next
      ' Per W-2, the four box 12 slots are added together. The results are then totalled over the
      ' W-2s and rounded once.
      Dim deferred As String = "ROUND(TOTAL(" & DeferredAmount("CodeA", "AmtA") & " + " & DeferredAmount("CodeB", "AmtB") & " + " &
                               DeferredAmount("CodeC", "AmtC") & " + " & DeferredAmount("CodeD", "AmtD") & "), 2)"
      ' The aggregate subquery always yields one row, so the W-3 figures appear even for a payer
      ' with no W-2s (TotalW2 0, sums 0). @StateCode and @StateId are only echoed, but they must
      ' be bound even when oneState is False. The LEFT JOIN keeps the totals when the payer has no
      ' IrsFormDataW3 row.
      Return "SELECT " & W3Columns & ", totals.* FROM (SELECT COUNT(*) AS TotalW2, " & String.Join(", ", sums) & ", " &
             deferred & " AS DeferredCompensation, @StateCode AS StateCode, @StateId AS StateId, " &
             W2StateSum("AmtStateWages", oneState) & " AS StateWages, " & W2StateSum("AmtStateIncome", oneState) & " AS StateIncome, " &
             W2StateSum("AmtLocalWages", oneState) & " AS LocalWages, " & W2StateSum("AmtLocalIncome", oneState) & " AS LocalIncome" &
             W2Forms & condition & ") totals LEFT JOIN IrsFormDataW3 w3 ON w3.FilerId = @FilerId;"
   End Function

   ''' <summary>After a W-2 save or delete: the payer's W-3 row exists (first filled from the payer) and counts its W-2s.</summary>
   Public Shared ReadOnly Property CreateFormW3ForAll As String
      Get
         ' The first statement adds the W-3 row only when the Filer exists and has none yet. It
         ' copies contact and kinds from the business entity, or NULLs when no entity is linked.
         ' The second statement recounts TotalW2 over the payer's non-voided W-2s, so a deleted or
         ' voided W-2 lowers it. A rerun inserts nothing new and only recounts.
         Return "INSERT INTO IrsFormDataW3 (FilerId, EmployerContactPerson, EmployerPhoneNum, EmployerFaxNum, EmployerEmailAddress, " &
                "KindOfPayer, KindOfEmployer) SELECT f.Id, be.CompContactName, be.Phone, be.Fax, be.CompContactEmail, " &
                "be.CompKindOfPayer, be.CompKindOfEmployer FROM Filer f LEFT JOIN BusinessEntity be ON be.Id = f.FilerEntityId " &
                "WHERE f.Id = @FilerId AND NOT EXISTS (SELECT 1 FROM IrsFormDataW3 WHERE FilerId = @FilerId); " &
                "UPDATE IrsFormDataW3 SET TotalW2 = (SELECT COUNT(*)" & W2Forms & ") WHERE FilerId = @FilerId;"
      End Get
   End Property

   ''' <summary>The payer's kind of payer, kind of employer and fax (texts as the payer screen stores them).</summary>
   Public Shared ReadOnly Property RetrievePayerKind As String
      Get
         ' The INNER JOIN returns no row when the payer has no business entity. Otherwise IFNULL
         ' turns empty fields into "", so the reader gets texts and not NULLs.
         Return "SELECT IFNULL(be.CompKindOfPayer, '') AS PayerType, IFNULL(be.CompKindOfEmployer, '') AS EmployerKind, " &
                "IFNULL(be.Fax, '') AS EmployerFaxNum FROM Filer f INNER JOIN BusinessEntity be ON be.Id = f.FilerEntityId " &
                "WHERE f.Id = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateKindOfPayer As String
      Get
         ' The b-boxes and the fax are written as bound, with neither FlagValue nor the 'Null'
         ' mapping. @FaxNum fills EmployerFaxNum. Every IrsFormDataW3 row of the payer is changed.
         Return "UPDATE IrsFormDataW3 SET EmployerFaxNum = @FaxNum, b941 = @b941, b943 = @b943, b944 = @b944, " &
                "bMilitary = @bMilitary, bCT1 = @bCT1, bMedicare = @bMedicare, bHousehold = @bHousehold, " &
                "bNoneApply = @bNoneApply, b501c = @b501c, bStateLocal = @bStateLocal, bNon501c = @bNon501c, " &
                "bFederal = @bFederal WHERE FilerId = @FilerId;"
      End Get
   End Property

   ''' <summary>Per W-2 of the payer, the box 12 amounts that count as deferred compensation (else 0).</summary>
   Public Shared ReadOnly Property CalculateCode12Amount As String
      Get
         ' Returns one row per non-voided W-2 with its Id and four amounts, each 0.0 unless its
         ' code counts as deferred. Their grand total is what UpdateW3Box12 stores, and it equals
         ' W3Data's DeferredCompensation.
         Return "SELECT Id, " & DeferredAmount("CodeA", "AmtA") & " AS AmtA, " & DeferredAmount("CodeB", "AmtB") & " AS AmtB, " &
                DeferredAmount("CodeC", "AmtC") & " AS AmtC, " & DeferredAmount("CodeD", "AmtD") & " AS AmtD" & W2Forms & ";"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateW3Box12 As String
      Get
         ' @Box12Amt is stored as bound on every IrsFormDataW3 row of the payer.
         Return "UPDATE IrsFormDataW3 SET Box12Amt = @Box12Amt WHERE FilerId = @FilerId;"
      End Get
   End Property

   ''' <summary>The W-3 over all the payer's W-2s (@StateCode / @StateId are only echoed).</summary>
   Public Shared ReadOnly Property GetW3TaxDataByFiler As String
      Get
         ' No condition and both state slots, so the state and local boxes cover every state of
         ' every non-voided W-2.
         Return W3Data(String.Empty, False)
      End Get
   End Property

   ''' <summary>The W-3 over the payer's W-2s whose IsEFile equals @IsNotEfile (the caller passes 0 for the paper ones).</summary>
   Public Shared ReadOnly Property GetW3TaxDataByFilerByMethod As String
      Get
         ' @IsNotEfile 1 selects the e-filed W-2s. A NULL IsEFile counts as 0, so such a W-2 falls
         ' with the paper ones.
         Return W3Data(" AND IFNULL(IsEFile, 0) = @IsNotEfile", False)
      End Get
   End Property

   ''' <summary>The W-3 of one state: the W-2s with @StateCode in a state slot (and IsEFile = @IsNotEfile unless 2).</summary>
   Public Shared ReadOnly Property CreateFormW3ForState As String
      Get
         ' @IsNotEfile 2 makes the OR true and turns the method test off. A W-2 qualifies when
         ' either slot holds the state. oneState True makes the state boxes count only the
         ' matching slot, while the federal boxes count the whole W-2. For example, slots CA 1000
         ' and OR 200 with "CA" give StateWages 1000.
         Return W3Data(" AND (@IsNotEfile = 2 OR IFNULL(IsEFile, 0) = @IsNotEfile) AND (UPPER(TRIM(StateCode1)) = UPPER(TRIM(@StateCode)) " &
                       "OR UPPER(TRIM(StateCode2)) = UPPER(TRIM(@StateCode)))", True)
      End Get
   End Property

   ''' <summary>Empties the per-state work table of the W-3 and W-3C screens.</summary>
   Public Shared ReadOnly Property DeleteTempStateData As String
      Get
         ' No WHERE, so the rows of every payer go and the state list is rebuilt from nothing.
         Return "DELETE FROM TempStateData;"
      End Get
   End Property

   ''' <summary>The total row (StateCode "X") of the W-3 state list.</summary>
   Public Shared ReadOnly Property CreateInitalTotalStateData As String
      Get
         ' The total row starts at 0 with an empty StateId. CalculateTotalStateData sums the state
         ' rows for it, and UpdateInitalTotalStateData writes that sum here.
         Return "INSERT INTO TempStateData (FilerId, StateCode, StateId, StateWages, StateTax, LocalWages, LocalTax) " &
                "VALUES (@FilerId, 'X', '', 0, 0, 0, 0);"
      End Get
   End Property

   ''' <summary>One row per state of the payer's W-2s (both state slots), summed.</summary>
   Private Shared Function CollectW2States(ByVal condition As String) As String
      ' The template is formatted once for slot 1 and once for slot 2. Both give the same six
      ' aliases, so UNION ALL stacks the two slots of every W-2 as separate rows.
      Dim slot As String = "SELECT UPPER(TRIM(StateCode{0})) AS Code, StateId{0} AS Sid, AmtStateWages{0} AS SW, AmtStateIncome{0} AS ST, " &
                           "AmtLocalWages{0} AS LW, AmtLocalIncome{0} AS LT" & W2Forms & condition
      ' Rows are grouped by the trimmed, upper-cased code, so "ca" in slot 1 of one W-2 (1000) and
      ' "CA" in slot 2 of another (500) give one CA row of 1500. Blank or NULL codes and "X" are
      ' dropped, keeping the total row unique. MAX keeps one StateId per state, the highest text
      ' when W-2s differ.
      Return "INSERT INTO TempStateData (FilerId, StateCode, StateId, StateWages, StateTax, LocalWages, LocalTax) " &
             "SELECT @FilerId, Code, MAX(IFNULL(Sid, '')), ROUND(TOTAL(SW), 2), ROUND(TOTAL(ST), 2), ROUND(TOTAL(LW), 2), ROUND(TOTAL(LT), 2) " &
             "FROM (" & String.Format(slot, "1") & " UNION ALL " & String.Format(slot, "2") & ") " &
             "WHERE IFNULL(Code, '') NOT IN ('', 'X') GROUP BY Code;"
   End Function

   ''' <summary>
   ''' Every non-voided W-2 of the payer, whatever its filing method.
   ''' </summary>
   Public Shared ReadOnly Property CollectStateDataByFiler As String
      Get
         Return CollectW2States(String.Empty)
      End Get
   End Property

   Public Shared ReadOnly Property CollectStateDataByFilerByMethod As String
      Get
         Return CollectW2States(" AND IFNULL(IsEFile, 0) = @IsNotEfile")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTotalStateData As String
      Get
         ' Sums every state row in the table, not only @FilerId's, skipping the total row "X". It
         ' therefore relies on DeleteTempStateData having emptied the table first. With no state
         ' rows the sums are 0.0.
         Return "SELECT ROUND(TOTAL(StateWages), 2) AS StateWages, ROUND(TOTAL(StateTax), 2) AS StateTax, " &
                "ROUND(TOTAL(LocalWages), 2) AS LocalWages, ROUND(TOTAL(LocalTax), 2) AS LocalTax FROM TempStateData WHERE StateCode <> 'X';"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateInitalTotalStateData As String
      Get
         ' NULLIF turns a blank text into NULL, and any other value is stored as bound. Only the
         ' "X" row changes.
         Return "UPDATE TempStateData SET StateWages = NULLIF(@StateWages, ''), StateTax = NULLIF(@StateTax, ''), " &
                "LocalWages = NULLIF(@LocalWages, ''), LocalTax = NULLIF(@LocalTax, '') WHERE StateCode = 'X';"
      End Get
   End Property

   ''' <summary>The state rows, the total row "X" first.</summary>
   Public Shared ReadOnly Property GetW3TaxStatesByFiler As String
      Get
         ' The CASE gives "X" 0 and every state 1, so the total row comes first and the states
         ' follow alphabetically.
         Return "SELECT StateCode, StateId, StateWages, StateTax, LocalWages, LocalTax FROM TempStateData " &
                "ORDER BY CASE WHEN StateCode = 'X' THEN 0 ELSE 1 END, StateCode;"
      End Get
   End Property

   ''' <summary>The W-3 screen's own fields of row @Id of payer @FilerId.</summary>
   Public Shared ReadOnly Property UpdateFormW3 As String
      Get
         ' IsSickPay goes through FlagValue and the other twelve fields through NULLIF. Both @Id
         ' and @FilerId must match, so a row of another payer is not changed.
         Return "UPDATE IrsFormDataW3 SET " & SetList({"EmployerContactPerson", "EmployerPhoneNum", "OfficeOnly", "EmployerFaxNum",
                "EmployerEmailAddress", "ControlNo", "IsSickPay", "KindOfPayer", "KindOfEmployer", "Establishment", "ThirdPartySickPay",
                "AmtThirdPartyIncomeTax", "OtherEIN"}) & " WHERE Id = @Id AND FilerId = @FilerId;"
      End Get
   End Property

#End Region

#Region "   W-2C / W-3C"

   ''' <summary>The payer's W-2Cs for year @YearCorrected.</summary>
   Private Const W2cForms As String = " FROM IrsFormDataW2c WHERE " & PayerForms & " AND YearCorrected = @YearCorrected"

   ''' <summary>The W-3C screens' filing method: @IsNotEfile 1 = forms not e-filed, 0 = e-filed, 2 = all.</summary>
   Private Const W2cMethod As String = " AND IFNULL(IsEFile, 0) <> @IsNotEfile"

   ''' <summary>The W-2Cs that touch the state pair (@StateCodeCorrect / @StateCodeReported) in a state slot.</summary>
   Private Const W2cStates As String =
      " AND (UPPER(TRIM(IFNULL(StateCode1Correct, ''))) = UPPER(TRIM(IFNULL(@StateCodeCorrect, ''))) OR " &
      "UPPER(TRIM(IFNULL(StateCode2Correct, ''))) = UPPER(TRIM(IFNULL(@StateCodeCorrect, ''))) OR " &
      "UPPER(TRIM(IFNULL(StateCode1Reported, ''))) = UPPER(TRIM(IFNULL(@StateCodeReported, ''))) OR " &
      "UPPER(TRIM(IFNULL(StateCode2Reported, ''))) = UPPER(TRIM(IFNULL(@StateCodeReported, ''))))"

   ''' <summary>The W-2C amount pairs (previously reported / correct) summed on the W-3C, boxes 1-8, 10, 11.</summary>
   Private Const W3cAmountColumns As String =
      "WagesReported,WagesCorrect,FederalTaxReported,FederalTaxCorrect,SSwagesReported,SSwagesCorrect,SStaxReported," &
      "SStaxCorrect,MedicareWagesReported,MedicareWagesCorrect,MedicareTaxReported,MedicareTaxCorrect,SStipsReported," &
      "SStipsCorrect,AllocatedTipsReported,AllocatedTipsCorrect,DependentCareReported,DependentCareCorrect," &
      "NonqualifiedPlansReported,NonqualifiedPlansCorrect"

   ''' <summary>The state / local boxes 16-19 of the W-3C (W-2C column stems).</summary>
   Private Shared ReadOnly W3cStateStems As String() = {"AmtStateWages", "AmtStateTax", "AmtLocalWages", "AmtLocalTax"}

   ''' <summary>
   ''' The W-3C row's own fields under the c alias. Through the LEFT JOINs they are NULL when the
   ''' payer has no IrsFormDataW3c row for the year.
   ''' </summary>
   Private Const W3cColumns As String =
      "c.Id, c.FilerId, c.YearCorrected, c.IsSickPay, c.EmployerContactPerson, c.EmployerPhoneNum, c.OfficeOnly, c.EmployerFaxNum, " &
      "c.EmployerEmailAddress, c.KindOfPayer, c.KindOfEmployer, c.EinCorrected, c.EinReported, c.ThirdPartyTaxReported, " &
      "c.ThirdPartyTaxCorrect, c.EstablishmentReported, c.EstablishmentCorrected, c.Explanation1, c.Explanation2, c.IsYes, c.IsNo, " &
      "c.ReturnDate"

   ''' <summary>
   ''' The W-3C totals of the W-2Cs the condition keeps: TotalW2C, the amount pairs and boxes 16-19 reported / correct
   ''' (both state slots, or with a state pair only the slots of that state).
   ''' </summary>
   Private Shared Function W3cTotals(ByVal condition As String, ByVal statePair As Boolean) As String
      ' The list starts with the count, then 20 amount sums (ten reported / correct pairs), then 8
      ' state sums: 29 columns in all. CreateTempW3CByFiler copies them into TempW3C in exactly
      ' this order.
      Dim sums As New List(Of String) From {"COUNT(*) AS TotalW2C"}
      For Each column As String In W3cAmountColumns.Split(","c)
         sums.Add("ROUND(TOTAL(" & column & "), 2) AS " & column)
      Next
      For Each stem As String In W3cStateStems
         ' Each of the four stems is summed for the reported side and the correct side, slots 1
         ' and 2 together.
         For Each side As String In {"Reported", "Correct"}
            Dim first As String = stem & "1" & side, second As String = stem & "2" & side
            ' With a state pair, reported slots are tested against @StateCodeReported and correct
            ' slots against @StateCodeCorrect, with NULLs read as "". A slot of another state adds
            ' nothing, because the CASE gives NULL.
            If statePair Then
               Dim state As String = "UPPER(TRIM(IFNULL(@StateCode" & side & ", '')))"
               first = "CASE WHEN UPPER(TRIM(IFNULL(StateCode1" & side & ", ''))) = " & state & " THEN " & first & " END"
               second = "CASE WHEN UPPER(TRIM(IFNULL(StateCode2" & side & ", ''))) = " & state & " THEN " & second & " END"
            End If
            ' Substring(3) drops "Amt", so stem "AmtStateWages" with side Correct gets the alias
            ' StateWagesCorrect. Without a pair the sum is "ROUND(TOTAL(AmtStateWages1Correct) +
            ' TOTAL(AmtStateWages2Correct), 2)".
            sums.Add("ROUND(TOTAL(" & first & ") + TOTAL(" & second & "), 2) AS " & stem.Substring(3) & side)
         Next
      Next
      ' No semicolon, because callers wrap the query in parentheses. condition follows W2cForms
      ' and must start with " AND".
      Return "SELECT " & String.Join(", ", sums) & W2cForms & condition
   End Function

   ''' <summary>Per W-2C, the deferred-compensation box 12 amounts as reported (AmtA0..AmtD0) and correct (AmtA1..AmtD1).</summary>
   Private Shared Function W2cBox12(ByVal condition As String) As String
      Dim columns As New List(Of String)
      ' Reported slots come first as AmtA0..AmtD0, then correct slots as AmtA1..AmtD1. For
      ' example, ReportedCodeA "E" with ReportedAmtA 300 and CorrectCodeA "C" give AmtA0 300 and
      ' AmtA1 0.0.
      For Each letter As String In {"A", "B", "C", "D"}
         columns.Add(DeferredAmount("ReportedCode" & letter, "ReportedAmt" & letter) & " AS Amt" & letter & "0")
      Next
      For Each letter As String In {"A", "B", "C", "D"}
         columns.Add(DeferredAmount("CorrectCode" & letter, "CorrectAmt" & letter) & " AS Amt" & letter & "1")
      Next
      ' One row per W-2C of the payer and year that the condition keeps. The Id ties each row to
      ' its W-2C.
      Return "SELECT Id, " & String.Join(", ", columns) & W2cForms & condition & ";"
   End Function

   ''' <summary>
   ''' After a W-2C save or delete: the payer's W-3C row of the corrected year exists (first filled from the payer) and counts
   ''' its W-2Cs; the count always changes a row, so the caller goes on to recompute box 12.
   ''' </summary>
   Public Shared ReadOnly Property CreateW3CByFilerByYear As String
      Get
         ' Adds the year's W-3C row only when the Filer exists and has none for @YearCorrected,
         ' seeding contact and kinds from the business entity. TotalW2C then counts every W-2C of
         ' the payer and year, whatever its filing method.
         Return "INSERT INTO IrsFormDataW3c (FilerId, YearCorrected, EmployerContactPerson, EmployerPhoneNum, EmployerFaxNum, " &
                "EmployerEmailAddress, KindOfPayer, KindOfEmployer) SELECT f.Id, @YearCorrected, be.CompContactName, be.Phone, be.Fax, " &
                "be.CompContactEmail, be.CompKindOfPayer, be.CompKindOfEmployer FROM Filer f LEFT JOIN BusinessEntity be ON be.Id = f.FilerEntityId " &
                "WHERE f.Id = @FilerId AND NOT EXISTS (SELECT 1 FROM IrsFormDataW3c WHERE FilerId = @FilerId AND YearCorrected = @YearCorrected); " &
                "UPDATE IrsFormDataW3c SET TotalW2C = (SELECT COUNT(*)" & W2cForms & ") " &
                "WHERE FilerId = @FilerId AND YearCorrected = @YearCorrected;"
      End Get
   End Property

   Public Shared ReadOnly Property CalculateCode12AmtW3C As String
      Get
         ' Box 12 per W-2C over the whole corrected year, with no method or state filter. The
         ' totals go into the year's row through UpdateFormW3CBox12.
         Return W2cBox12(String.Empty)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateFormW3CBox12 As String
      Get
         ' Both totals are stored as bound on the payer's W-3C row of @YearCorrected.
         Return "UPDATE IrsFormDataW3c SET Box12AmtReported = @Box12AmtReported, Box12AmtCorrected = @Box12AmtCorrected " &
                "WHERE FilerId = @FilerId AND YearCorrected = @YearCorrected;"
      End Get
   End Property

   ''' <summary>The corrected years of the payer's W-2Cs.</summary>
   Public Shared ReadOnly Property GetW3CYearCorrectedByFiler As String
      Get
         ' Returns the payer's distinct non-blank years in ascending order. W2cMethod makes
         ' @IsNotEfile required here too. With 2 it lists the years of all forms whose IsEFile is
         ' 0, 1 or NULL.
         Return "SELECT DISTINCT YearCorrected FROM IrsFormDataW2c WHERE " & PayerForms & W2cMethod &
                " AND IFNULL(YearCorrected, '') <> '' ORDER BY YearCorrected;"
      End Get
   End Property

   ''' <summary>The W-3C of the payer and year over all its W-2Cs: the IrsFormDataW3c row with the totals and its box 12.</summary>
   Public Shared ReadOnly Property Getw3COtherDataByYear As String
      Get
         ' Totals over every W-2C of the payer and year, both state slots included. The aggregate
         ' row always exists, so the result comes back even before the W-3C row is created.
         Return "SELECT " & W3cColumns & ", totals.*, c.Box12AmtReported, c.Box12AmtCorrected FROM (" & W3cTotals(String.Empty, False) &
                ") totals LEFT JOIN IrsFormDataW3c c ON c.FilerId = @FilerId AND c.YearCorrected = @YearCorrected;"
      End Get
   End Property

   ''' <summary>The W-3C totals of one state pair and filing method into TempW3C (one row).</summary>
   Public Shared ReadOnly Property CreateTempW3CByFiler As String
      Get
         ' The DELETE leaves this one row as TempW3C's only row. The INSERT names no columns, so
         ' its select list must follow TempW3C's column order: six echoed ids, the 29 W3cTotals
         ' columns, then two box 12 zeros. Changing the amount list or the stems shifts that
         ' order. The condition keeps the W-2Cs of the filing method that touch the state pair.
         Return "DELETE FROM TempW3C; INSERT INTO TempW3C SELECT @FilerId AS FilerId, @YearCorrected AS YearCorrected, " &
                "@StateCodeCorrect AS StateCodeCorrect, @StateIdCorrect AS StateIdCorrect, @StateCodeReported AS StateCodeReported, " &
                "@StateIdReported AS StateIdReported, totals.*, 0 AS Box12AmtReported, 0 AS Box12AmtCorrected FROM (" &
                W3cTotals(W2cMethod & W2cStates, True) & ") totals;"
      End Get
   End Property

   Public Shared ReadOnly Property CalculateBox12TempW3C As String
      Get
         ' Box 12 per W-2C of the year that touches the state pair. StateCode2Correct "ny "
         ' matches @StateCodeCorrect "NY". With both pair codes NULL, any W-2C with a blank state
         ' slot matches, since NULLs read as ''.
         Return W2cBox12(W2cStates)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateTempW3CBox12 As String
      Get
         ' There is no WHERE; it relies on CreateTempW3CByFiler having left a single row in
         ' TempW3C.
         Return "UPDATE TempW3C SET Box12AmtReported = @Box12AmtReported, Box12AmtCorrected = @Box12AmtCorrected;"
      End Get
   End Property

   ''' <summary>The W-3C of the state pair: the IrsFormDataW3c row of the payer and year with the TempW3C totals.</summary>
   Public Shared ReadOnly Property GetW3CTaxDataByFiler As String
      Get
         ' FilerId and YearCorrected for the join come from the TempW3C row. With TempW3C empty
         ' the query returns no row at all.
         Return "SELECT " & W3cColumns & ", t.* FROM TempW3C t LEFT JOIN IrsFormDataW3c c ON c.FilerId = t.FilerId AND c.YearCorrected = t.YearCorrected;"
      End Get
   End Property

   ''' <summary>The total row (StateCode "X") of the W-3C state list.</summary>
   Public Shared ReadOnly Property CreateInitStateCorrected As String
      Get
         ' The total row of the W-3C list, with all eight reported and corrected amounts at 0.
         Return "INSERT INTO TempStateData (FilerId, StateCode, StateId, StateWages, StateTax, LocalWages, LocalTax, StateWagesCorrected, " &
                "StateTaxCorrected, LocalWagesCorrected, LocalTaxCorrected) VALUES (@FilerId, 'X', '', 0, 0, 0, 0, 0, 0, 0, 0);"
      End Get
   End Property

   ''' <summary>One row per state of the payer's W-2Cs of the year: reported amounts from the reported state slots, correct ones from the correct slots.</summary>
   Public Shared ReadOnly Property CollectStateCorrectedByFiler As String
      Get
         ' Reported slots put their amounts in SW..LT and zeros in the corrected columns SWC..LTC.
         ' This first SELECT's aliases name the columns of the whole UNION.
         Dim reported As String = "SELECT UPPER(TRIM(StateCode{0}Reported)) AS Code, StateId{0}Reported AS Sid, AmtStateWages{0}Reported AS SW, " &
                                  "AmtStateTax{0}Reported AS ST, AmtLocalWages{0}Reported AS LW, AmtLocalTax{0}Reported AS LT, 0 AS SWC, 0 AS STC, " &
                                  "0 AS LWC, 0 AS LTC" & W2cForms & W2cMethod
         ' Correct slots do the reverse: zeros on the reported side and amounts on the corrected
         ' side, in the same column positions, so the aliases are not repeated.
         Dim correct As String = "SELECT UPPER(TRIM(StateCode{0}Correct)), StateId{0}Correct, 0, 0, 0, 0, AmtStateWages{0}Correct, " &
                                 "AmtStateTax{0}Correct, AmtLocalWages{0}Correct, AmtLocalTax{0}Correct" & W2cForms & W2cMethod
         ' All four parts (slots 1 and 2 of each side) are grouped by trimmed, upper-cased code,
         ' so one state can carry both sides. For example, a W-2C reported NY 1000 and correct NJ
         ' 1000 yields NY (1000 reported, 0 corrected) and NJ (0 reported, 1000 corrected). Blank
         ' codes and "X" are dropped, and each part applies W2cMethod.
         Return "INSERT INTO TempStateData (FilerId, StateCode, StateId, StateWages, StateTax, LocalWages, LocalTax, StateWagesCorrected, " &
                "StateTaxCorrected, LocalWagesCorrected, LocalTaxCorrected) SELECT @FilerId, Code, MAX(IFNULL(Sid, '')), ROUND(TOTAL(SW), 2), " &
                "ROUND(TOTAL(ST), 2), ROUND(TOTAL(LW), 2), ROUND(TOTAL(LT), 2), ROUND(TOTAL(SWC), 2), ROUND(TOTAL(STC), 2), ROUND(TOTAL(LWC), 2), " &
                "ROUND(TOTAL(LTC), 2) FROM (" & String.Format(reported, "1") & " UNION ALL " & String.Format(reported, "2") & " UNION ALL " &
                String.Format(correct, "1") & " UNION ALL " & String.Format(correct, "2") & ") WHERE IFNULL(Code, '') NOT IN ('', 'X') GROUP BY Code;"
      End Get
   End Property

   Public Shared ReadOnly Property SelectTotalStateCorrected As String
      Get
         ' Sums the eight amounts over the state rows of every payer except "X", so
         ' DeleteTempStateData must run before the state rows are collected.
         Return "SELECT ROUND(TOTAL(StateWages), 2) AS StateWages, ROUND(TOTAL(StateTax), 2) AS StateTax, ROUND(TOTAL(LocalWages), 2) AS LocalWages, " &
                "ROUND(TOTAL(LocalTax), 2) AS LocalTax, ROUND(TOTAL(StateWagesCorrected), 2) AS StateWagesCorrected, " &
                "ROUND(TOTAL(StateTaxCorrected), 2) AS StateTaxCorrected, ROUND(TOTAL(LocalWagesCorrected), 2) AS LocalWagesCorrected, " &
                "ROUND(TOTAL(LocalTaxCorrected), 2) AS LocalTaxCorrected FROM TempStateData WHERE StateCode <> 'X';"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateInitalTotalStateCorrected As String
      Get
         ' Parameter names end in Correct while the columns end in Corrected, so
         ' @StateWagesCorrect fills StateWagesCorrected. Blank texts become NULL, and only the "X"
         ' row changes.
         Return "UPDATE TempStateData SET StateWages = NULLIF(@StateWages, ''), StateTax = NULLIF(@StateTax, ''), " &
                "LocalWages = NULLIF(@LocalWages, ''), LocalTax = NULLIF(@LocalTax, ''), StateWagesCorrected = NULLIF(@StateWagesCorrect, ''), " &
                "StateTaxCorrected = NULLIF(@StateTaxCorrect, ''), LocalWagesCorrected = NULLIF(@LocalWagesCorrect, ''), " &
                "LocalTaxCorrected = NULLIF(@LocalTaxCorrect, '') WHERE StateCode = 'X';"
      End Get
   End Property

   ''' <summary>The W-3C state rows, the total row "X" first.</summary>
   Public Shared ReadOnly Property GetW3CTaxStatesByFiler As String
      Get
         ' "X" comes first, then the states alphabetically, each row with both the reported and
         ' corrected sides.
         Return "SELECT StateCode, StateId, StateWages, StateTax, LocalWages, LocalTax, StateWagesCorrected, StateTaxCorrected, " &
                "LocalWagesCorrected, LocalTaxCorrected FROM TempStateData ORDER BY CASE WHEN StateCode = 'X' THEN 0 ELSE 1 END, StateCode;"
      End Get
   End Property

   ''' <summary>The W-3C screen's own fields of row @Id of payer @FilerId.</summary>
   Public Shared ReadOnly Property UpdateFormW3C As String
      Get
         ' IsSickPay, IsYes and IsNo go through FlagValue. YearCorrected is in the SET list, so
         ' this update can move the row to another year. @Id and @FilerId must both match.
         Return "UPDATE IrsFormDataW3c SET " & SetList({"IsSickPay", "YearCorrected", "EmployerContactPerson", "EmployerPhoneNum", "OfficeOnly",
                "EmployerFaxNum", "EmployerEmailAddress", "KindOfPayer", "KindOfEmployer", "EinCorrected", "EinReported", "ThirdPartyTaxReported",
                "ThirdPartyTaxCorrect", "EstablishmentReported", "EstablishmentCorrected", "Explanation1", "Explanation2", "IsYes", "IsNo",
                "ReturnDate"}) & " WHERE Id = @Id AND FilerId = @FilerId;"
      End Get
   End Property

#End Region

#Region "   ACA transmittals 1094-B / 1094-C"

   Public Shared ReadOnly Property Get1094TaxData As String
      Get
         ' Every column of the payer's 1094-B rows; no row when none exists.
         Return "SELECT * FROM IrsFormData1094b WHERE FilerId = @FilerId;"
      End Get
   End Property

   ''' <summary>The number of the payer's 1095-B forms that go with the transmittal (voided ones left out).</summary>
   Public Shared ReadOnly Property GetTotalFormCountFrom1095B As String
      Get
         ' PayerForms ties the 1095-Bs to the payer through their recipients. A NULL IsVoid counts
         ' as not voided, and the result column is CountNum.
         Return "SELECT COUNT(*) AS CountNum FROM IrsFormData1095B WHERE " & PayerForms & " AND IFNULL(IsVoid, 0) = 0;"
      End Get
   End Property

   Public Shared ReadOnly Property CreateForm1094B As String
      Get
         ' IrsFormData1094b is not in PayerColumnTables, so only these three columns are written.
         ' FilerId is bound unchanged, and the other two are mapped through NULLIF.
         Return FormInsert("IrsFormData1094b", "FilerId,TotalFormCount,ContactTitle")
      End Get
   End Property

   Public Shared ReadOnly Property Update1094B As String
      Get
         ' Both fields pass through NULLIF, and every 1094-B row of @FilerId changes.
         Return "UPDATE IrsFormData1094b SET " & SetList({"TotalFormCount", "ContactTitle"}) & " WHERE FilerId = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property Update1094BFormCount As String
      Get
         ' The count is stored as bound, with no 'Null' mapping, on each 1094-B row of the payer.
         Return "UPDATE IrsFormData1094b SET TotalFormCount = @TotalFormCount WHERE FilerId = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property Delete1094B As String
      Get
         ' Removes every 1094-B row of the payer.
         Return "DELETE FROM IrsFormData1094b WHERE FilerId = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property Get1094CTaxDataByFiler As String
      Get
         ' Every column of the payer's 1094-C rows, including the Id that UpdateForm1094C matches
         ' on.
         Return "SELECT * FROM IrsFormData1094C WHERE FilerId = @FilerId;"
      End Get
   End Property

   ''' <summary>The number of the payer's 1095-C forms that go with the transmittal (voided ones left out).</summary>
   Public Shared ReadOnly Property Get1095CTotalNumber As String
      Get
         ' Counted the same way as the 1095-B: non-voided 1095-Cs of the payer's recipients,
         ' returned as CountTotal.
         Return "SELECT COUNT(*) AS CountTotal FROM IrsFormData1095C WHERE " & PayerForms & " AND IFNULL(IsVoid, 0) = 0;"
      End Get
   End Property

   Public Shared ReadOnly Property CreateForm1094C As String
      Get
         ' Inserts all 153 columns of Columns1094C. The table is not in PayerColumnTables, so no
         ' payer column is added.
         Return FormInsert("IrsFormData1094C", Columns1094C)
      End Get
   End Property

   ''' <summary>Every field of the 1094-C row @Id.</summary>
   Public Shared ReadOnly Property UpdateForm1094C As String
      Get
         ' Id is not in the list, so @Id is bound in addition to the 153 column parameters.
         ' FilerId is rewritten as bound.
         Return "UPDATE IrsFormData1094C SET " & SetList(Columns1094C.Split(","c)) & " WHERE Id = @Id;"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1094CBoolean As String
      Get
         ' Defaults the flags of every 1094-C row: the seven Is... columns, ProviderReserved and
         ' the three P3AllMonths columns named in OtherFlagColumns. The monthly P3 columns are not
         ' flags and are left alone.
         Return FormDefaultFlags("IrsFormData1094C", Columns1094C)
      End Get
   End Property

   Public Shared ReadOnly Property Update1094CFormCount As String
      Get
         ' Stored as bound on each 1094-C row of the payer.
         Return "UPDATE IrsFormData1094C SET TotalFormCount = @TotalFormCount WHERE FilerId = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property Delete1094C As String
      Get
         ' Removes every 1094-C row of the payer.
         Return "DELETE FROM IrsFormData1094C WHERE FilerId = @FilerId;"
      End Get
   End Property

#End Region

#Region "   Column lists (column name = parameter name)"

   ''' <summary>
   ''' Each list gives both column and parameter names, comma separated with no spaces. FormInsert
   ''' writes all 25 of this list, and FormUpdate writes all but ClientId and RecipientId.
   ''' </summary>
   Private Const Columns1098 As String =
      "RecipientId,AmtMortgageInterest,AmtOutstanding,AmtOverPaid,AmtInsurance,AmtPointPaid,PropertyDesc1," &
      "PropertyDesc2,PropertyDesc3,PropertyDesc4,NumberOfMortgage,Other1,Other2,IsSameAddress,IsVoid," &
      "OriginationDate,TaxYear,IsPrinted,ClientId,IsEFile,IsFinished,IsCorrected,AccountNumber,FilerId," &
      "AcquisitionDate"

   ''' <summary>
   ''' IrsFormData1098E is outside PayerColumnTables, so FilerId is written only to FilerId.
   ''' </summary>
   Private Const Columns1098E As String =
      "AccountNumber,AmtLoanInterest,IsFeeIncluded,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId," &
      "RecipientId,IsVoid,IsPrinted,FilerId"

   ''' <summary>
   ''' The check boxes here are IsEFile, IsAcademicPeriod, IsHalfTime, IsGraduate, IsFinished,
   ''' IsVoid, IsPrinted, IsCorrected and IsSolicitedTIN.
   ''' </summary>
   Private Const Columns1098T As String =
      "IsEFile,RecipientId,AmtTuition,AmtAdjustments,AmtGrants,AmtAdjustPriorYear,AmtRefund," &
      "IsAcademicPeriod,IsHalfTime,IsGraduate,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted,IsCorrected," &
      "AccountNumber,IsSolicitedTIN,FilerId"

   Private Const Columns1099A As String =
      "RecipientId,AcquisitionDate,AmtBalance,AmtFairMarket,IsLiabilities,Desc1,Desc2,Desc3,IsVoid,TaxYear," &
      "IsPrinted,ClientId,IsEFile,IsFinished,IsCorrected,AccountNumber,FilerId"

   ''' <summary>
   ''' Used for IrsFormData1099b, which is in PayerColumnTables, so the FilerId in this list also
   ''' fills RecipientIrsFormDataId. FORM8949Code starts with "FO" and is stored as text.
   ''' </summary>
   Private Const Columns1099B As String =
      "AccountNumber,CUSIP,IsFATCA,IsSecondTaxIdNoted,PropertyDescription,DateAcquired,DateSold,AmtProceeds," &
      "AmtCost,AmtMarketDiscount,AmtWashSales,IsShortTerm,IsLongTerm,IsOrdinary,IsIrsReported,AmtFederalTax," &
      "IsNoncovered,IsGrossProceeds,IsNetProceeds,IsLossNotAllowed,AmtCurrentClosedContract," &
      "AmtPriorOpenContract,AmtCurrentOpenContract,StateTaxWithheld2,AmtAggregateProfit,IsCollectibles," &
      "State1,State2,AmtBartering,StateIdNo1,StateIdNo2,StateTaxWithheld1,IsEFile,IsCorrected,TaxYear," &
      "IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FORM8949CodeDescription,FORM8949Code,FilerId,IsQOF"

   Private Const Columns1099C As String =
      "AccountNumber,EventDate,AmtDebt,AmtInterest,Description1,Description2,IsLiable,EventCode," &
      "AmtFairMarket,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FilerId"

   Private Const Columns1099Cap As String =
      "IsEFile,RecipientId,ExchangeDate,AmtAggregate,NumberOfShares,StockClass,Desc1,Desc2,TaxYear," &
      "IsFinished,ClientId,IsVoid,IsPrinted,IsCorrected,AccountNumber,FilerId"

   Private Const Columns1099Div As String =
      "AccountNumber,IsFATCA,IsSecondTaxIdNoted,AmtTotalDividends,AmtQualifiedDividends,AmtTotalCapital," &
      "AmtSec1250Gain,AmtSec1202Gain,AmtCollectibles,AmtNonDividend,AmtFederalTax,AmtExpenses,AmtForeignTax," &
      "CountryPossession,AmtCashLiquidation,AmtNonCashLiquidation,AmtExemptInterest,AmtBondInterest,State1," &
      "State2,StateIDNo1,StateIDNo2,StateTaxWithheld1,StateTaxWithheld2,IsEFile,IsCorrected,TaxYear," &
      "IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FilerId,AmtSection199A,AmtSec897Ordinary," &
      "AmtSec897Capital"

   Private Const Columns1099G As String =
      "IsEFile,RecipientId,AmtUnemployment,AmtStateRefunds,Box2TaxYear,AmtFederalTax,AmtRTAA,AmtGrants," &
      "AmtAgriculture,IsTradeIncome,AmtMarketGain,State1,State2,StateIDNo1,StateIDNo2,StateTaxWithheld1," &
      "StateTaxWithheld2,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted,IsCorrected,AccountNumber,FilerId," &
      "AmtFamilyLeave,IsSecondTaxIdNoted,IsStateFiling1,IsStateFiling2"

   Private Const Columns1099Int As String =
      "AccountNumber,IsFATCA,IsSecondTaxIdNoted,PayerRTN,InterestIncome,EarlyWithdrawal,USSavingsAndTreas," &
      "FederalIncome,Investment,ForeignTax,ForeignOrUSpossession,TaxExempt,SpecifiedPrivate,MarketDiscount," &
      "BondPremium,BondPremiumOnTreasury,BondPremiumOnTaxExempt,TaxExemptAndCUSIPNo,State1,State2," &
      "StateIDNo1,StateIDNo2,StateTaxWithheld1,StateTaxWithheld2,IsEFile,IsCorrected,TaxYear,IsFinished," &
      "ClientId,RecipientId,IsVoid,IsPrinted,IsStateFiling1,IsStateFiling2,FilerId"

   Private Const Columns1099Ltc As String =
      "AccountNumber,AmtGrossBenefits,AmtDeathBenefits,IsPerDiem,IsReimbursed,IsQualifiedContract," &
      "InsuredTaxId,InsuredName1,InsuredAddress1,InsuredCity,IsChronically,IsTerminally,DateCertified," &
      "IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FilerId,InsuredProvince," &
      "InsuredPostal"

   ''' <summary>
   ''' Differs from Columns1099Ltc in order and by InsuredName2. Both lists carry the same check
   ''' boxes, so defaulting from either touches the same columns.
   ''' </summary>
   Private Const ColumnsUpdate1099Ltc As String =
      "AccountNumber,IsQualifiedContract,AmtGrossBenefits,AmtDeathBenefits,IsPerDiem,IsReimbursed," &
      "InsuredTaxId,InsuredName1,InsuredName2,InsuredAddress1,InsuredCity,IsChronically,IsTerminally," &
      "DateCertified,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FilerId," &
      "InsuredProvince,InsuredPostal"

   ''' <summary>
   ''' StateCode01/02 and PayerStateCode01/02 are texts through NULLIF.
   ''' IsSoldResaleProducts5000Plus, IsStateFiling1/2 and the status columns are check boxes.
   ''' </summary>
   Private Const Columns1099Misc As String =
      "AccountNumber,IsFATCA,IsSecondTaxIdNoted,AmtRent,AmtRoyalties,AmtOtherIncome," &
      "AmtFederalIncomeTaxWithheld,AmtFishingBoatProceeds,AmtMedicalPayments,IsSoldResaleProducts5000Plus," &
      "AmtSubstitutePayInLieuDivOrInt,AmtCropInsuranceProceeds,AmtGrossProceedsPaidAttorney," &
      "AmtSection409ADeferrals,AmtCashTips,TTOC1,TTOC2,AmtOverTime,AmtSection409AIncome," &
      "AmtTaxWithheldState01,StateCode01,PayerStateCode01,IsStateFiling1,AmtIncomeState01," &
      "AmtTaxWithheldState02,StateCode02,PayerStateCode02,IsStateFiling2,AmtIncomeState02,IsCorrected," &
      "TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,IsEFile,FilerId,AmtFishPurchased"

   Private Const Columns1099Nec As String =
      "AccountNumber,IsSoldResaleProducts5000Plus,IsSecondTaxIdNoted,AmtNonECompensation," &
      "AmtExcessGoldParachutePmt,AmtFederalIncomeTaxWithheld,AmtTaxWithheldState01,StateCode01," &
      "PayerStateCode01,IsStateFiling1,AmtIncomeState01,AmtTaxWithheldState02,StateCode02,PayerStateCode02," &
      "IsStateFiling2,AmtIncomeState02,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted," &
      "IsEFile,FilerId,IsFATCA,AmtCashTips,TTOC1,TTOC2,AmtOverTime"

   Private Const Columns1099Oid As String =
      "AccountNumber,IsFATCA,IsSecondTaxIdNoticed,AmtOriginalIssue,AmtPeriodicInterest,AmtPenalty," &
      "AmtFederalTax,AmtMaketDiscount,AmtAcquisition,Description1,Description2,AmtUsTreasury,AmtExpenses," &
      "AmtBondPremium,AmtExemptOID,State1,State2,StateIDNo1,StateIDNo2,StateTaxWithheld1,StateTaxWithheld2," &
      "IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FilerId"

   Private Const Columns1099Patr As String =
      "IsEFile,RecipientId,IsSecondTaxIdNoticed,AmtPatronage,AmtNonPatronage,AmtPerUnit,AmtFederalTax," &
      "AmtRedemption,AmtDomestic,AmtQualifiedPayment,AmtAdjustment,AmtInvestment,AmtWorkCredit," &
      "AmtOtherCredits,OtherCredits,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted,IsCorrected,AccountNumber," &
      "FilerId,IsCoop,AmtNonqualified"

   Private Const Columns1099Q As String =
      "AccountNumber,AmtGrossDistribution,AmtEarnings,AmtBasis,IsTrustee,IsPrivate,IsState,IsCoverdell," &
      "AmtFair,DistributionCode,IsBeneficiary,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId," &
      "IsVoid,IsPrinted,FilerId"

   Private Const Columns1099R As String =
      "AccountNumber,IsFATCA,AmtGrossDistribution,AmtTaxable,IsNotDetermined,IsTotalDistribution," &
      "AmtCapitalGain,AmtFederalTax,AmtInsurance,AmtSecurities,DistributionCode,IsIRASEPSIMPLE,AmtOther," &
      "PercentOther,YourPercentage,AmtTotalContribution,AmtToIRR,FirstYearOfRoth,StateTaxWithheld1," &
      "StateTaxWithheld2,StateIdNo1,StateIdNo2,StateDistribution1,StateDistribution2,LocalTaxWithheld1," &
      "LocalTaxWithheld2,LocalDistribution1,LocalDistribution2,Local1,Local2,State1,State2,IsStateFiling1," &
      "IsStateFiling2,PaymentDate,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid," &
      "IsPrinted,FilerId,IsTrumpAccount,AmtEarningsExcess"

   Private Const Columns1099S As String =
      "AccountNumber,ClosingDate,AmtGrossProceeds,Description1,Description2,Description3,IsServices," &
      "IsForeigner,AmtRealEstateTax,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid," &
      "IsPrinted,FilerId,AmtCashProceeds,AmtDigitalProceeds,DigitalAssetCode,DigitalAssetName," &
      "DigitalAssetNumber,DigitalAssetDate"

   Private Const Columns1099Sa As String =
      "AccountNumber,AmtGrossDistribution,AmtEarnings,DistributionCode,AmtFairMaket,IsHSA,IsArcherHSA," &
      "IsMaHSA,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsVoid,IsPrinted,FilerId"

   Private Const Columns3921 As String =
      "IsEFile,RecipientId,Dategranted,DateExercised,AmtExercisePrice,AmtFairMarket,NumberOfShares," &
      "PropertyDesc1,PropertyDesc2,PropertyDesc3,PropertyDesc4,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted," &
      "IsCorrected,AccountNumber,FilerId"

   Private Const Columns3922 As String =
      "IsEFile,RecipientId,Dategranted,DateExercised,AmtExercisePrice,AmtFMVGrant,AmtFMVExercise," &
      "NumberOfShares,DateTransferred,AmtDeterminedOption,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted," &
      "IsCorrected,AccountNumber,FilerId"

   Private Const Columns5498 As String =
      "IsEFile,RecipientId,AmtIraContributions,AmtRollover,AmtRothIraConversion,AmtRecharacterized," &
      "AmtFairMarket,AmtLifeInsurance,IsIRA,IsSEP,IsSIMPLE,IsRothIRA,AmtSEP,AmtSIMPLE,AmtRothIRA,IsRMD," &
      "DateRMD,AmtRMD,AmtPostponed,YearPostponed,CodePostponed,AmtRepayments,CodeRepayments," &
      "AmtAssetFairMarket,CodeAsset,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted,IsCorrected,AccountNumber," &
      "FilerId"

   Private Const Columns5498Esa As String =
      "IsEFile,RecipientId,AmtESA,AmtRollover,TaxYear,IsFinished,ClientId,IsVoid,IsPrinted,IsCorrected," &
      "AccountNumber,FilerId"

   Private Const Columns5498Sa As String =
      "AccountNumber,AmtTotalContributions,AmtContributionCurrentYear,AmtContributionNextYear,AmtRollover," &
      "AmtFairMarket,IsHSA,IsArcherMSA,IsMaMSA,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId," &
      "IsVoid,IsPrinted,FilerId"

   ''' <summary>
   ''' Used for the insert. It holds TaxYear, IsFinished, IsEFile and CodeAyear..CodeDYear, which
   ''' ColumnsUpdateW2 does not list, so an update keeps their stored values.
   ''' </summary>
   Private Const ColumnsW2 As String =
      "ClientId,RecipientId,ControlNo,AmtWages,AmtFedIncomeTWH,AmtSSWages,AmtSSTWH,AmtMedicareWagesTips," &
      "AmtMedicareTWH,AmtSSTips,AmtAllocatedTips,AmtDependentCareBenefits,AmtNonqualifiedPlans,CodeA,CodeB," &
      "CodeC,CodeD,AmtA,AmtB,AmtC,AmtD,IsStatutoryEmployee,IsRetirementPlan,IsThirdPartySickPay,OtherLine1," &
      "OtherAmtLine1,OtherLine2,OtherAmtLine2,OtherLine3,OtherAmtLine3,StateCode1,StateCode2,StateId1," &
      "StateId2,AmtStateWages1,AmtStateWages2,AmtStateIncome1,AmtStateIncome2,AmtLocalWages1,AmtLocalWages2," &
      "AmtLocalIncome1,AmtLocalIncome2,LocalityName1,LocalityName2,IsVoid,TaxYear,IsFinished,IsPrinted," &
      "IsEFile,CodeAyear,CodeBYear,CodeCYear,CodeDYear,IsStateFiling1,IsStateFiling2,FilerId,TTOC1,TTOC2"

   ''' <summary>
   ''' ClientId and RecipientId only locate the row. Every other name here is rewritten, including
   ''' FilerId and its mirror column.
   ''' </summary>
   Private Const ColumnsUpdateW2 As String =
      "ClientId,RecipientId,ControlNo,AmtWages,AmtFedIncomeTWH,AmtSSWages,AmtSSTWH,AmtMedicareWagesTips," &
      "AmtMedicareTWH,AmtSSTips,AmtAllocatedTips,AmtDependentCareBenefits,AmtNonqualifiedPlans,CodeA,CodeB," &
      "CodeC,CodeD,AmtA,AmtB,AmtC,AmtD,IsStatutoryEmployee,IsRetirementPlan,IsThirdPartySickPay,OtherLine1," &
      "OtherAmtLine1,OtherLine2,OtherAmtLine2,OtherLine3,OtherAmtLine3,StateCode1,StateCode2,StateId1," &
      "StateId2,AmtStateWages1,AmtStateWages2,AmtStateIncome1,AmtStateIncome2,AmtLocalWages1,AmtLocalWages2," &
      "AmtLocalIncome1,AmtLocalIncome2,LocalityName1,LocalityName2,IsVoid,IsPrinted,IsStateFiling1," &
      "IsStateFiling2,FilerId,TTOC1,TTOC2"

   ''' <summary>
   ''' Used for both insert and update of the W-2C. YearCorrected is in it, so an update can move a
   ''' W-2C to another corrected year. IrsFormDataW2c is outside PayerColumnTables.
   ''' </summary>
   Private Const ColumnsW2C As String =
      "AmtLocalTax2Reported,ReportedCodeA,CorrectCodeA,IsCorrectedNameOrSSN,ReportedSSN,ReportedName," &
      "WagesReported,WagesCorrect,FederalTaxReported,FederalTaxCorrect,YearCorrected,SSwagesReported," &
      "SSwagesCorrect,SStaxReported,SStaxCorrect,MedicareWagesReported,MedicareWagesCorrect," &
      "MedicareTaxReported,MedicareTaxCorrect,SStipsReported,SStipsCorrect,AllocatedTipsReported," &
      "AllocatedTipsCorrect,DependentCareReported,DependentCareCorrect,NonqualifiedPlansReported," &
      "NonqualifiedPlansCorrect,ReportedCodeB,CorrectCodeB,ReportedCodeC,CorrectCodeC,ReportedCodeD," &
      "CorrectCodeD,ReportedAmtA,CorrectAmtA,ReportedAmtB,CorrectAmtB,ReportedAmtC,CorrectAmtC,ReportedAmtD," &
      "CorrectAmtD,IsStatutoryEmployeeReported,IsStatutoryEmployeeCorrect,IsRetirementPlanReported," &
      "IsRetirementPlanCorrect,IsThirdPartySickPayReported,IsThirdPartySickPayCorrect,OtherLine1Reported," &
      "OtherLine1Correct,OtherLine2Reported,OtherLine2Correct,OtherLine3Reported,OtherLine3Correct," &
      "StateCode1Reported,StateCode1Correct,StateId1Reported,StateId1Correct,AmtStateWages1Reported," &
      "AmtStateWages1Correct,AmtStateTax1Reported,AmtStateTax1Correct,AmtLocalWages1Reported," &
      "AmtLocalWages1Correct,AmtLocalTax1Reported,AmtLocalTax1Correct,LocalityName1Reported," &
      "LocalityName1Correct,StateCode2Reported,StateCode2Correct,StateId2Reported,StateId2Correct," &
      "AmtStateWages2Reported,AmtStateWages2Correct,AmtStateTax2Reported,AmtStateTax2Correct," &
      "AmtLocalWages2Reported,AmtLocalWages2Correct,AmtLocalTax2Correct,LocalityName2Reported," &
      "LocalityName2Correct,IsEFile,IsFinished,ClientId,RecipientId,IsPrinted,Corr_SSN,Corr_FirstName," &
      "Corr_MI,Corr_LastName,Corr_Suffix,Address1,Address2,AddressCity,AddressStateOrProvince," &
      "AddressCountryCode,AddressPostalCode,OtherAmt1Reported,OtherAmt1Correct,OtherAmt2Reported," &
      "OtherAmt2Correct,OtherAmt3Reported,OtherAmt3Correct,TTOC1Reported,TTOC1Correct,TTOC2Reported," &
      "TTOC2Correct,FilerId"

   ''' <summary>
   ''' IrsFormDataW2g is in PayerColumnTables, so the FilerId here also fills
   ''' RecipientIrsFormDataId.
   ''' </summary>
   Private Const ColumnsW2G As String =
      "AmtReportWinnings,DateWon,WagerType,AmtFederalTax,TransactionName,RaceName,AmtWagerWinnings," &
      "CashierNumber,WindowNumber,FirstId,SecondId,StateName,StateId,StateWinnings,StateTaxWithheld," &
      "LocalWinnings,LocalTaxWithheld,LocalName,IsEFile,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId," &
      "IsVoid,IsPrinted,FilerId"

   Private Shared ReadOnly Property Columns1095B As String
      Get
         Return "RecipientDob,OriginCoverage,EmployerName,EmployerEin,EmployerStreet,EmployerCity,EmployerState," &
            "EmployerPostal,IsVoid,IsCorrected,TaxYear,IsFinished,ClientId,RecipientId,IsCOVERAGE,IsPrinted," &
            "IsEFile,FilerId," &
            Expand("L{0}_FirstName,L{0}_MI,L{0}_LastName,L{0}_Suffix,L{0}_TIN,L{0}_Dob,Is{0}AllMonths,Is{0}Jan,Is{0}Feb,Is{0}Mar,Is{0}April,Is{0}May,Is{0}June,Is{0}July,Is{0}Aug,Is{0}Sep,Is{0}Oct,Is{0}Nov,Is{0}Dec", NumberRange(17, 34))
      End Get
   End Property

   ''' <summary>
   ''' The same as Columns1095B without TaxYear, IsFinished and IsEFile, so UpdateForm1095B leaves
   ''' those three as stored. The covered lines are the same, 17 to 34.
   ''' </summary>
   Private Shared ReadOnly Property ColumnsUpdate1095B As String
      Get
         Return "RecipientDob,OriginCoverage,EmployerName,EmployerEin,EmployerStreet,EmployerCity,EmployerState," &
            "EmployerPostal,IsVoid,IsCorrected,ClientId,RecipientId,IsCOVERAGE,IsPrinted,FilerId," &
            Expand("L{0}_FirstName,L{0}_MI,L{0}_LastName,L{0}_Suffix,L{0}_TIN,L{0}_Dob,Is{0}AllMonths,Is{0}Jan,Is{0}Feb,Is{0}Mar,Is{0}April,Is{0}May,Is{0}June,Is{0}July,Is{0}Aug,Is{0}Sep,Is{0}Oct,Is{0}Nov,Is{0}Dec", NumberRange(17, 34))
      End Get
   End Property

   Private Shared ReadOnly Property Columns1095C As String
      Get
         Return "StartMonth,CoverageAllMonths,CoverageJan,CoverageFeb,CoverageMar,CoverageApril,CoverageMay," &
            "CoverageJune,CoverageJuly,CoverageAug,CoverageSep,CoverageOct,CoverageNov,CoverageDec," &
            "ContributionAllMonths,ContributionJan,ContributionFeb,ContributionMar,ContributionApril," &
            "ContributionMay,ContributionJune,ContributionJuly,ContributionAug,ContributionSep,ContributionOct," &
            "ContributionNov,ContributionDec,Section4980hAllMonths,Section4980hJan,Section4980hFeb," &
            "Section4980hMar,Section4980hApril,Section4980hMay,Section4980hJune,Section4980hJuly,Section4980hAug," &
            "Section4980hSep,Section4980hOct,Section4980hNov,Section4980hDec,IsVoid,IsCorrected,TaxYear," &
            "IsFinished,ClientId,RecipientId,IsCOVERAGE,IsPrinted,IsEFile,FilerId,CurrentAge,ZipCodeAllMonths," &
            "ZipCodeJan,ZipCodeFeb,ZipCodeMar,ZipCodeApr,ZipCodeMay,ZipCodeJune,ZipCodeJuly,ZipCodeAug,ZipCodeSep," &
            "ZipCodeOct,ZipCodeNov,ZipCodeDec," &
            Expand("L{0}_FirstName,L{0}_MI,L{0}_LastName,L{0}_Suffix,L{0}_TIN,L{0}_Dob,Is{0}AllMonths,Is{0}Jan,Is{0}Feb,Is{0}Mar,Is{0}April,Is{0}May,Is{0}June,Is{0}July,Is{0}Aug,Is{0}Sep,Is{0}Oct,Is{0}Nov,Is{0}Dec", NumberRange(18, 30))
      End Get
   End Property

   Private Shared ReadOnly Property Columns1094C As String
      Get
         Return "ContactTitle,FILING,FilerContactFirstName,FilerContactLastName,FilerContactMI,FilerContactSuffix," &
            "FilerId,Is98percent,IsAuthoritative,IsCorrected,IsMemberALEgroup,IsQualifyingOffer,IsReserved," &
            "IsSection4980h,ProviderCity,ProviderContactFirstName,ProviderContactLastName,ProviderContactMI," &
            "ProviderContactSuffix,ProviderEin,ProviderName,ProviderPhone,ProviderPostal,ProviderReserved," &
            "ProviderState,ProviderStreet,TotalFormCount,TotalFormForALE," &
            Expand("P3{0}EssentialOffer,P3{0}Section4980hCount,P3{0}ALEmemberCount,P3{0}AggregatedGroup,P3{0}Section4980hRelief", Months) & "," &
            Expand("P4L{0}Name,P4L{0}EIN", NumberRange(36, 65))
      End Get
   End Property

#End Region

#Region "   Form 1098 (IrsFormData1098)"

   Public Shared ReadOnly Property CreateForm1098 As String
      Get
         ' IrsFormData1098 is not in PayerColumnTables, so the insert names exactly the 25 listed
         ' columns.
         Return FormInsert("IrsFormData1098", Columns1098)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1098 As String
      Get
         ' Sets 23 columns, the list minus the two keys, on the row of @ClientId / @RecipientId.
         Return FormUpdate("IrsFormData1098", Columns1098)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1098 As String
      Get
         ' IsSameAddress and the status flags IsVoid, IsPrinted, IsEFile, IsFinished and
         ' IsCorrected become 0 where NULL, in every 1098 row.
         Return FormDefaultFlags("IrsFormData1098", Columns1098)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1098 As String
      Get
         ' Yields "DELETE FROM IrsFormData1098 WHERE ClientId = @ClientId AND RecipientId =
         ' @RecipientId;".
         Return FormDelete("IrsFormData1098")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1098 As String
      Get
         ' The whole 1098 row of the same key pair.
         Return FormRetrieve("IrsFormData1098")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1098 As String
      Get
         ' Returns the IsPrinted value of one 1098, or no row when that pair has no form.
         Return FormFlag("IrsFormData1098", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1098 As String
      Get
         ' Returns the IsEFile value of the same row.
         Return FormFlag("IrsFormData1098", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961098 As String
      Get
         ' Row 0 of Forms1096: box 4 is the literal 0, and box 5 is AmtMortgageInterest +
         ' AmtPointPaid.
         Return CalculateTemp1096("IsFiled1098")
      End Get
   End Property

   Public Shared Function Get1098DataForAll(ByVal getFormType As String) As String
      ' getFormType "0", "1" or anything else selects the paper, e-filed or all 1098s.
      Return DataForAll1096("IsFiled1098", getFormType)
   End Function

#End Region

#Region "   Form 1098E (IrsFormData1098E)"

   Public Shared ReadOnly Property CreateForm1098E As String
      Get
         ' Twelve columns and nothing added, since IrsFormData1098E is outside PayerColumnTables.
         Return FormInsert("IrsFormData1098E", Columns1098E)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1098E As String
      Get
         ' The key pair locates the row, and the other ten columns are set.
         Return FormUpdate("IrsFormData1098E", Columns1098E)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1098E As String
      Get
         ' Defaults IsFeeIncluded and the status flags across the whole table.
         Return FormDefaultFlags("IrsFormData1098E", Columns1098E)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1098E As String
      Get
         ' Deletes nothing when the key pair matches no 1098-E.
         Return FormDelete("IrsFormData1098E")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1098E As String
      Get
         ' The 1098-E row of @ClientId / @RecipientId.
         Return FormRetrieve("IrsFormData1098E")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1098E As String
      Get
         ' Reads IsPrinted of that row only.
         Return FormFlag("IrsFormData1098E", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1098E As String
      Get
         ' Reads IsEFile of that row only.
         Return FormFlag("IrsFormData1098E", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1098EByFiler As String
      Get
         ' Matches the payer's 1098-Es both by FilerId and through their recipients.
         Return FormDeleteByFiler("IrsFormData1098E")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961098E As String
      Get
         ' Row 1: box 5 is AmtLoanInterest, and box 4 is always 0.
         Return CalculateTemp1096("IsFiled1098E")
      End Get
   End Property

   Public Shared Function Get1098EDataForAll(ByVal getFormType As String) As String
      ' The 1098-E figures for paper ("0"), e-filed ("1") or all forms.
      Return DataForAll1096("IsFiled1098E", getFormType)
   End Function

#End Region

#Region "   Form 1098T (IrsFormData1098t)"

   Public Shared ReadOnly Property CreateForm1098T As String
      Get
         ' The table is spelled IrsFormData1098t here, and its flag row in Forms1096 names the
         ' same table.
         Return FormInsert("IrsFormData1098t", Columns1098T)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1098T As String
      Get
         ' Sets every listed column except the key pair.
         Return FormUpdate("IrsFormData1098t", Columns1098T)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1098T As String
      Get
         ' Defaults nine flags, IsSolicitedTIN among them, in every 1098-T row.
         Return FormDefaultFlags("IrsFormData1098t", Columns1098T)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1098T As String
      Get
         ' Removes one 1098-T by its key pair.
         Return FormDelete("IrsFormData1098t")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1098T As String
      Get
         ' The whole 1098-T row.
         Return FormRetrieve("IrsFormData1098t")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1098T As String
      Get
         ' Reads IsPrinted of one 1098-T.
         Return FormFlag("IrsFormData1098t", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1098T As String
      Get
         ' Reads IsEFile of one 1098-T.
         Return FormFlag("IrsFormData1098t", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1098TByFiler As String
      Get
         ' Matches by FilerId or by recipient, the same two tests as for every table.
         Return FormDeleteByFiler("IrsFormData1098t")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961098T As String
      Get
         ' Both boxes are the literal 0 for the 1098-T, so only the count varies.
         Return CalculateTemp1096("IsFiled1098T")
      End Get
   End Property

   Public Shared Function Get1098TDataForAll(ByVal getFormType As String) As String
      ' getFormType chooses the method; the totals stay 0 in every case.
      Return DataForAll1096("IsFiled1098T", getFormType)
   End Function

#End Region

#Region "   Form 1099A (IrsFormData1099A)"

   Public Shared ReadOnly Property CreateForm1099A As String
      Get
         ' Writes the listed columns only; IrsFormData1099A is outside PayerColumnTables.
         Return FormInsert("IrsFormData1099A", Columns1099A)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099A As String
      Get
         ' IsLiabilities is set through FlagValue, so "X" stores 1.
         Return FormUpdate("IrsFormData1099A", Columns1099A)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099A As String
      Get
         ' Removes one 1099-A by its key pair.
         Return FormDelete("IrsFormData1099A")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099A As String
      Get
         ' The whole 1099-A row.
         Return FormRetrieve("IrsFormData1099A")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099A As String
      Get
         ' Reads IsPrinted of one 1099-A.
         Return FormFlag("IrsFormData1099A", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099A As String
      Get
         ' Row 3: box 5 is AmtBalance + AmtFairMarket, and box 4 is 0.
         Return CalculateTemp1096("IsFiled1099A")
      End Get
   End Property

   Public Shared Function Get1099ADataForAll(ByVal getFormType As String) As String
      ' The 1099-A figures by filing method.
      Return DataForAll1096("IsFiled1099A", getFormType)
   End Function

#End Region

#Region "   Form 1099B (IrsFormData1099b)"

   Public Shared ReadOnly Property CreateForm1099B As String
      Get
         ' IrsFormData1099b, with a lower-case b, is in PayerColumnTables, so
         ' RecipientIrsFormDataId = @FilerId follows the listed columns.
         Return FormInsert("IrsFormData1099b", Columns1099B)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099B As String
      Get
         ' The update sets RecipientIrsFormDataId = @FilerId as well.
         Return FormUpdate("IrsFormData1099b", Columns1099B)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099B As String
      Get
         ' The flags include IsShortTerm, IsLongTerm, IsOrdinary, IsCollectibles and IsQOF, each
         ' defaulted to 0 in every row.
         Return FormDefaultFlags("IrsFormData1099b", Columns1099B)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099B As String
      Get
         ' Removes one 1099-B by its key pair.
         Return FormDelete("IrsFormData1099b")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099B As String
      Get
         ' Returns the 1099-B row together with RecipientIrsFormDataId.
         Return FormRetrieve("IrsFormData1099b")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099B As String
      Get
         ' Reads IsPrinted of one 1099-B.
         Return FormFlag("IrsFormData1099b", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099B As String
      Get
         ' Reads IsEFile of one 1099-B.
         Return FormFlag("IrsFormData1099b", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099B As String
      Get
         ' Row 4: box 4 is AmtFederalTax, and box 5 adds AmtProceeds and the four contract and
         ' profit amounts.
         Return CalculateTemp1096("IsFiled1099B")
      End Get
   End Property

   Public Shared Function Get1099BDataForAll(ByVal getFormType As String) As String
      ' The 1099-B figures by filing method.
      Return DataForAll1096("IsFiled1099B", getFormType)
   End Function

#End Region

#Region "   Form 1099C (IrsFormData1099c)"

   Public Shared ReadOnly Property CreateForm1099C As String
      Get
         ' IrsFormData1099c is outside PayerColumnTables, so FilerId is written alone.
         Return FormInsert("IrsFormData1099c", Columns1099C)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099C As String
      Get
         ' Sets the list minus the key pair.
         Return FormUpdate("IrsFormData1099c", Columns1099C)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099C As String
      Get
         ' Defaults IsLiable and the status flags.
         Return FormDefaultFlags("IrsFormData1099c", Columns1099C)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099C As String
      Get
         ' Removes one 1099-C by its key pair.
         Return FormDelete("IrsFormData1099c")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099C As String
      Get
         ' The whole 1099-C row.
         Return FormRetrieve("IrsFormData1099c")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099C As String
      Get
         ' Reads IsPrinted of one 1099-C.
         Return FormFlag("IrsFormData1099c", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099C As String
      Get
         ' Reads IsEFile of one 1099-C.
         Return FormFlag("IrsFormData1099c", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099CByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099c")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099C As String
      Get
         ' Row 5: box 5 is AmtDebt alone, and box 4 is 0.
         Return CalculateTemp1096("IsFiled1099C")
      End Get
   End Property

   Public Shared Function Get1099CDataForAll(ByVal getFormType As String) As String
      ' The 1099-C figures by filing method.
      Return DataForAll1096("IsFiled1099C", getFormType)
   End Function

#End Region

#Region "   Form 1099Cap (IrsFormData1099Cap)"

   Public Shared ReadOnly Property CreateForm1099Cap As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1099Cap", Columns1099Cap)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Cap As String
      Get
         ' NumberOfShares and StockClass are texts mapped through NULLIF.
         Return FormUpdate("IrsFormData1099Cap", Columns1099Cap)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Cap As String
      Get
         ' Removes one 1099-CAP by its key pair.
         Return FormDelete("IrsFormData1099Cap")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Cap As String
      Get
         ' The whole 1099-CAP row.
         Return FormRetrieve("IrsFormData1099Cap")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Cap As String
      Get
         ' Reads IsPrinted of one 1099-CAP.
         Return FormFlag("IrsFormData1099Cap", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099CapByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099Cap")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Cap As String
      Get
         ' Row 6: box 5 is AmtAggregate, and box 4 is 0.
         Return CalculateTemp1096("IsFiled1099Cap")
      End Get
   End Property

   Public Shared Function Get1099CapDataForAll(ByVal getFormType As String) As String
      ' The 1099-CAP figures by filing method.
      Return DataForAll1096("IsFiled1099Cap", getFormType)
   End Function

#End Region

#Region "   Form 1099Div (IrsFormData1099Div)"

   Public Shared ReadOnly Property CreateForm1099Div As String
      Get
         ' The table is in PayerColumnTables, so RecipientIrsFormDataId follows FilerId.
         Return FormInsert("IrsFormData1099Div", Columns1099Div)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Div As String
      Get
         ' Rewrites RecipientIrsFormDataId with FilerId.
         Return FormUpdate("IrsFormData1099Div", Columns1099Div)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Div As String
      Get
         ' Defaults IsFATCA, IsSecondTaxIdNoted and the status flags.
         Return FormDefaultFlags("IrsFormData1099Div", Columns1099Div)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Div As String
      Get
         ' Removes one 1099-DIV by its key pair.
         Return FormDelete("IrsFormData1099Div")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Div As String
      Get
         ' The whole 1099-DIV row.
         Return FormRetrieve("IrsFormData1099Div")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Div As String
      Get
         ' Reads IsPrinted of one 1099-DIV.
         Return FormFlag("IrsFormData1099Div", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099Div As String
      Get
         ' Reads IsEFile of one 1099-DIV.
         Return FormFlag("IrsFormData1099Div", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Div As String
      Get
         ' Row 7: box 4 is AmtFederalTax, and box 5 is six dividend, liquidation and
         ' exempt-interest amounts.
         Return CalculateTemp1096("IsFiled1099Div")
      End Get
   End Property

   Public Shared Function Get1099DivDataForAll(ByVal getFormType As String) As String
      ' The 1099-DIV figures by filing method.
      Return DataForAll1096("IsFiled1099Div", getFormType)
   End Function

#End Region

#Region "   Form 1099G (IrsFormData1099G)"

   Public Shared ReadOnly Property CreateForm1099G As String
      Get
         ' The table is in PayerColumnTables, so the FilerId here fills both payer columns.
         Return FormInsert("IrsFormData1099G", Columns1099G)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099G As String
      Get
         ' Keeps both payer columns equal on update.
         Return FormUpdate("IrsFormData1099G", Columns1099G)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099G As String
      Get
         ' Defaults IsTradeIncome, IsSecondTaxIdNoted, IsStateFiling1/2 and the status flags.
         Return FormDefaultFlags("IrsFormData1099G", Columns1099G)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099G As String
      Get
         ' Removes one 1099-G by its key pair.
         Return FormDelete("IrsFormData1099G")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099G As String
      Get
         ' The whole 1099-G row.
         Return FormRetrieve("IrsFormData1099G")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099G As String
      Get
         ' Reads IsPrinted of one 1099-G.
         Return FormFlag("IrsFormData1099G", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099G As String
      Get
         ' Reads IsEFile of one 1099-G.
         Return FormFlag("IrsFormData1099G", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099GByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099G")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099G As String
      Get
         ' Row 8: box 4 is AmtFederalTax, and box 5 totals six amounts from unemployment to market
         ' gain.
         Return CalculateTemp1096("IsFiled1099G")
      End Get
   End Property

   Public Shared Function Get1099GDataForAll(ByVal getFormType As String) As String
      ' The 1099-G figures by filing method.
      Return DataForAll1096("IsFiled1099G", getFormType)
   End Function

#End Region

#Region "   Form 1099Int (IrsFormData1099Int)"

   Public Shared ReadOnly Property CreateForm1099Int As String
      Get
         ' The table is in PayerColumnTables, so RecipientIrsFormDataId is added.
         Return FormInsert("IrsFormData1099Int", Columns1099Int)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Int As String
      Get
         ' Sets the list minus the keys, plus the payer mirror.
         Return FormUpdate("IrsFormData1099Int", Columns1099Int)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Int As String
      Get
         ' Defaults IsFATCA, IsSecondTaxIdNoted, IsStateFiling1/2 and the status flags.
         Return FormDefaultFlags("IrsFormData1099Int", Columns1099Int)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Int As String
      Get
         ' Removes one 1099-INT by its key pair.
         Return FormDelete("IrsFormData1099Int")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Int As String
      Get
         ' The whole 1099-INT row.
         Return FormRetrieve("IrsFormData1099Int")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Int As String
      Get
         ' Reads IsPrinted of one 1099-INT.
         Return FormFlag("IrsFormData1099Int", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099Int As String
      Get
         ' Reads IsEFile of one 1099-INT.
         Return FormFlag("IrsFormData1099Int", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Int As String
      Get
         ' Row 9: box 4 comes from FederalIncome, the only withholding column in Forms1096 without
         ' the Amt prefix.
         Return CalculateTemp1096("IsFiled1099Int")
      End Get
   End Property

   Public Shared Function Get1099IntDataForAll(ByVal getFormType As String) As String
      ' The 1099-INT figures by filing method.
      Return DataForAll1096("IsFiled1099Int", getFormType)
   End Function

#End Region

#Region "   Form 1099Ltc (IrsFormData1099Ltc)"

   Public Shared ReadOnly Property CreateForm1099Ltc As String
      Get
         ' The insert uses Columns1099Ltc; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1099Ltc", Columns1099Ltc)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Ltc As String
      Get
         ' The update uses ColumnsUpdate1099Ltc, which also sets InsuredName2.
         Return FormUpdate("IrsFormData1099Ltc", ColumnsUpdate1099Ltc)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Ltc As String
      Get
         ' Defaults the check boxes of Columns1099Ltc, the same set as in the update list.
         Return FormDefaultFlags("IrsFormData1099Ltc", Columns1099Ltc)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Ltc As String
      Get
         ' Removes one 1099-LTC by its key pair.
         Return FormDelete("IrsFormData1099Ltc")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Ltc As String
      Get
         ' The whole 1099-LTC row.
         Return FormRetrieve("IrsFormData1099Ltc")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Ltc As String
      Get
         ' Reads IsPrinted of one 1099-LTC.
         Return FormFlag("IrsFormData1099Ltc", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099LtcByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099Ltc")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Ltc As String
      Get
         ' Row 10: box 5 is AmtGrossBenefits + AmtDeathBenefits.
         Return CalculateTemp1096("IsFiled1099Ltc")
      End Get
   End Property

   Public Shared Function Get1099LtcDataForAll(ByVal getFormType As String) As String
      ' The 1099-LTC figures by filing method.
      Return DataForAll1096("IsFiled1099Ltc", getFormType)
   End Function

#End Region

#Region "   Form 1099Misc (IrsFormData1099Misc)"

   Public Shared ReadOnly Property CreateForm1099Misc As String
      Get
         ' The table is in PayerColumnTables, so FilerId fills RecipientIrsFormDataId too.
         Return FormInsert("IrsFormData1099Misc", Columns1099Misc)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Misc As String
      Get
         ' Keeps both payer columns equal on update.
         Return FormUpdate("IrsFormData1099Misc", Columns1099Misc)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Misc As String
      Get
         ' Defaults IsFATCA, IsSoldResaleProducts5000Plus, IsStateFiling1/2 and the status flags.
         Return FormDefaultFlags("IrsFormData1099Misc", Columns1099Misc)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Misc As String
      Get
         ' Removes one 1099-MISC by its key pair.
         Return FormDelete("IrsFormData1099Misc")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Misc As String
      Get
         ' The whole 1099-MISC row.
         Return FormRetrieve("IrsFormData1099Misc")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099MiscByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099Misc")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Misc As String
      Get
         ' Row 11: box 4 is AmtFederalIncomeTaxWithheld, and box 5 is the ten amounts from AmtRent
         ' to AmtSection409ADeferrals.
         Return CalculateTemp1096("IsFiled1099Misc")
      End Get
   End Property

   Public Shared Function Get1099MiscDataForAll(ByVal getFormType As String) As String
      ' The 1099-MISC figures by filing method.
      Return DataForAll1096("IsFiled1099Misc", getFormType)
   End Function

   Public Shared ReadOnly Property IsPrintedMISC As String
      Get
         ' Reads IsPrinted of one 1099-MISC row.
         Return FormFlag("IrsFormData1099Misc", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiledMISC As String
      Get
         ' Reads IsEFile of the same row.
         Return FormFlag("IrsFormData1099Misc", "IsEFile")
      End Get
   End Property

#End Region

#Region "   Form 1099Nec (IrsFormData1099Nec)"

   Public Shared ReadOnly Property CreateForm1099Nec As String
      Get
         ' The table is in PayerColumnTables, so RecipientIrsFormDataId = @FilerId is added.
         Return FormInsert("IrsFormData1099Nec", Columns1099Nec)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Nec As String
      Get
         ' Keeps both payer columns equal on update.
         Return FormUpdate("IrsFormData1099Nec", Columns1099Nec)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Nec As String
      Get
         ' Defaults IsFATCA, IsSoldResaleProducts5000Plus, IsStateFiling1/2 and the status flags.
         Return FormDefaultFlags("IrsFormData1099Nec", Columns1099Nec)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Nec As String
      Get
         ' Removes one 1099-NEC by its key pair.
         Return FormDelete("IrsFormData1099Nec")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Nec As String
      Get
         ' The whole 1099-NEC row.
         Return FormRetrieve("IrsFormData1099Nec")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099NecByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099Nec")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Nec As String
      Get
         ' Row 12: box 5 is AmtNonECompensation + AmtExcessGoldParachutePmt, and box 4 is
         ' AmtFederalIncomeTaxWithheld.
         Return CalculateTemp1096("IsFiled1099Nec")
      End Get
   End Property

   Public Shared Function Get1099NecDataForAll(ByVal getFormType As String) As String
      ' The 1099-NEC figures by filing method.
      Return DataForAll1096("IsFiled1099Nec", getFormType)
   End Function

   Public Shared ReadOnly Property IsPrintedNEC As String
      Get
         ' Reads IsPrinted of one 1099-NEC.
         Return FormFlag("IrsFormData1099Nec", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiledNEC As String
      Get
         ' Reads IsEFile of one 1099-NEC.
         Return FormFlag("IrsFormData1099Nec", "IsEFile")
      End Get
   End Property

#End Region

#Region "   Form 1099Oid (IrsFormData1099Oid)"

   Public Shared ReadOnly Property CreateForm1099Oid As String
      Get
         ' The table is in PayerColumnTables. IsSecondTaxIdNoticed is a flag by its "Is" prefix.
         Return FormInsert("IrsFormData1099Oid", Columns1099Oid)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Oid As String
      Get
         ' Defaults IsFATCA, IsSecondTaxIdNoticed and the status flags in every row.
         Return FormDefaultFlags("IrsFormData1099Oid", Columns1099Oid)
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099OidByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099Oid")
      End Get
   End Property

   Public Shared Function Get1099OidDataForAll(ByVal getFormType As String) As String
      ' Row 13: box 4 is AmtFederalTax, and box 5 is seven OID, interest and premium amounts.
      Return DataForAll1096("IsFiled1099Oid", getFormType)
   End Function

#End Region

#Region "   Form 1099Patr (IrsFormData1099Patr)"

   Public Shared ReadOnly Property CreateForm1099Patr As String
      Get
         ' The table is outside PayerColumnTables, so the listed FilerId is written alone.
         Return FormInsert("IrsFormData1099Patr", Columns1099Patr)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Patr As String
      Get
         ' Sets the list minus the key pair.
         Return FormUpdate("IrsFormData1099Patr", Columns1099Patr)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099Patr As String
      Get
         ' Defaults IsCoop, IsSecondTaxIdNoticed and the status flags. OtherCredits is a text.
         Return FormDefaultFlags("IrsFormData1099Patr", Columns1099Patr)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Patr As String
      Get
         ' Removes one 1099-PATR by its key pair.
         Return FormDelete("IrsFormData1099Patr")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Patr As String
      Get
         ' The whole 1099-PATR row.
         Return FormRetrieve("IrsFormData1099Patr")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Patr As String
      Get
         ' Reads IsPrinted of one 1099-PATR.
         Return FormFlag("IrsFormData1099Patr", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099PatrByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099Patr")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Patr As String
      Get
         ' Row 14: box 4 is AmtFederalTax, and box 5 is the patronage, non-patronage, per-unit and
         ' redemption amounts.
         Return CalculateTemp1096("IsFiled1099Patr")
      End Get
   End Property

   Public Shared Function Get1099PatrDataForAll(ByVal getFormType As String) As String
      ' The 1099-PATR figures by filing method.
      Return DataForAll1096("IsFiled1099Patr", getFormType)
   End Function

#End Region

#Region "   Form 1099Q (IrsFormData1099Q)"

   Public Shared ReadOnly Property CreateForm1099Q As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1099Q", Columns1099Q)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Q As String
      Get
         ' IsTrustee, IsPrivate, IsState, IsCoverdell and IsBeneficiary are stored as 1 / 0 by
         ' FlagValue.
         Return FormUpdate("IrsFormData1099Q", Columns1099Q)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Q As String
      Get
         ' Removes one 1099-Q by its key pair.
         Return FormDelete("IrsFormData1099Q")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Q As String
      Get
         ' The whole 1099-Q row.
         Return FormRetrieve("IrsFormData1099Q")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Q As String
      Get
         ' Reads IsPrinted of one 1099-Q.
         Return FormFlag("IrsFormData1099Q", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Q As String
      Get
         ' Row 15: box 5 is AmtGrossDistribution, and box 4 is 0.
         Return CalculateTemp1096("IsFiled1099Q")
      End Get
   End Property

   Public Shared Function Get1099QDataForAll(ByVal getFormType As String) As String
      ' The 1099-Q figures by filing method.
      Return DataForAll1096("IsFiled1099Q", getFormType)
   End Function

#End Region

#Region "   Form 1099R (IrsFormData1099R)"

   Public Shared ReadOnly Property CreateForm1099R As String
      Get
         ' The table is in PayerColumnTables, so FilerId also fills RecipientIrsFormDataId.
         Return FormInsert("IrsFormData1099R", Columns1099R)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099R As String
      Get
         ' Keeps both payer columns equal on update.
         Return FormUpdate("IrsFormData1099R", Columns1099R)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099R As String
      Get
         ' Defaults IsIRASEPSIMPLE, IsTotalDistribution, IsNotDetermined, IsTrumpAccount and the
         ' status flags.
         Return FormDefaultFlags("IrsFormData1099R", Columns1099R)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099R As String
      Get
         ' Removes one 1099-R by its key pair.
         Return FormDelete("IrsFormData1099R")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099R As String
      Get
         ' The whole 1099-R row.
         Return FormRetrieve("IrsFormData1099R")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099R As String
      Get
         ' Reads IsPrinted of one 1099-R.
         Return FormFlag("IrsFormData1099R", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099R As String
      Get
         ' Reads IsEFile of one 1099-R.
         Return FormFlag("IrsFormData1099R", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099RByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099R")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099R As String
      Get
         ' Row 16: box 4 is AmtFederalTax and box 5 is AmtGrossDistribution. For example, two
         ' forms of 1000 and 2500.50 give TotalAmout 3500.5 and totalForms 2.
         Return CalculateTemp1096("IsFiled1099R")
      End Get
   End Property

   Public Shared Function Get1099RDataForAll(ByVal getFormType As String) As String
      ' The 1099-R figures by filing method.
      Return DataForAll1096("IsFiled1099R", getFormType)
   End Function

#End Region

#Region "   Form 1099S (IrsFormData1099S)"

   Public Shared ReadOnly Property CreateForm1099S As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1099S", Columns1099S)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099S As String
      Get
         ' Sets the list minus the key pair.
         Return FormUpdate("IrsFormData1099S", Columns1099S)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean1099S As String
      Get
         ' Defaults IsServices, IsForeigner and the status flags. The DigitalAsset columns are
         ' texts.
         Return FormDefaultFlags("IrsFormData1099S", Columns1099S)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099S As String
      Get
         ' Removes one 1099-S by its key pair.
         Return FormDelete("IrsFormData1099S")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099S As String
      Get
         ' The whole 1099-S row.
         Return FormRetrieve("IrsFormData1099S")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099S As String
      Get
         ' Reads IsPrinted of one 1099-S.
         Return FormFlag("IrsFormData1099S", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled1099S As String
      Get
         ' Reads IsEFile of one 1099-S.
         Return FormFlag("IrsFormData1099S", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1099SByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1099S")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099S As String
      Get
         ' Row 17: box 5 is AmtGrossProceeds only.
         Return CalculateTemp1096("IsFiled1099S")
      End Get
   End Property

   Public Shared Function Get1099SDataForAll(ByVal getFormType As String) As String
      ' The 1099-S figures by filing method.
      Return DataForAll1096("IsFiled1099S", getFormType)
   End Function

#End Region

#Region "   Form 1099Sa (IrsFormData1099Sa)"

   Public Shared ReadOnly Property CreateForm1099Sa As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1099Sa", Columns1099Sa)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1099Sa As String
      Get
         ' IsHSA, IsArcherHSA and IsMaHSA go through FlagValue.
         Return FormUpdate("IrsFormData1099Sa", Columns1099Sa)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1099Sa As String
      Get
         ' Removes one 1099-SA by its key pair.
         Return FormDelete("IrsFormData1099Sa")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1099Sa As String
      Get
         ' The whole 1099-SA row.
         Return FormRetrieve("IrsFormData1099Sa")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted1099Sa As String
      Get
         ' Reads IsPrinted of one 1099-SA.
         Return FormFlag("IrsFormData1099Sa", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10961099Sa As String
      Get
         ' Row 18: box 5 is AmtGrossDistribution.
         Return CalculateTemp1096("IsFiled1099Sa")
      End Get
   End Property

   Public Shared Function Get1099SaDataForAll(ByVal getFormType As String) As String
      ' The 1099-SA figures by filing method.
      Return DataForAll1096("IsFiled1099Sa", getFormType)
   End Function

#End Region

#Region "   Form 3921 (IrsFormData3921)"

   Public Shared ReadOnly Property CreateForm3921 As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData3921", Columns3921)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm3921 As String
      Get
         ' Sets the list minus the key pair. Dategranted is a text through NULLIF.
         Return FormUpdate("IrsFormData3921", Columns3921)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm3921 As String
      Get
         ' Removes one 3921 by its key pair.
         Return FormDelete("IrsFormData3921")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve3921 As String
      Get
         ' The whole 3921 row.
         Return FormRetrieve("IrsFormData3921")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted3921 As String
      Get
         ' Reads IsPrinted of one 3921.
         Return FormFlag("IrsFormData3921", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property Delete3921ByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData3921")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10963921 As String
      Get
         ' Row 19: box 5 is AmtExercisePrice + AmtFairMarket.
         Return CalculateTemp1096("IsFiled3921")
      End Get
   End Property

   Public Shared Function Get3921DataForAll(ByVal getFormType As String) As String
      ' The 3921 figures by filing method.
      Return DataForAll1096("IsFiled3921", getFormType)
   End Function

#End Region

#Region "   Form 3922 (IrsFormData3922)"

   Public Shared ReadOnly Property CreateForm3922 As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData3922", Columns3922)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm3922 As String
      Get
         ' Sets the list minus the key pair.
         Return FormUpdate("IrsFormData3922", Columns3922)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm3922 As String
      Get
         ' Removes one 3922 by its key pair.
         Return FormDelete("IrsFormData3922")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve3922 As String
      Get
         ' The whole 3922 row.
         Return FormRetrieve("IrsFormData3922")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted3922 As String
      Get
         ' Reads IsPrinted of one 3922.
         Return FormFlag("IrsFormData3922", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property Delete3922ByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData3922")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10963922 As String
      Get
         ' Row 20: box 5 adds AmtFMVGrant, AmtFMVExercise and AmtExercisePrice.
         Return CalculateTemp1096("IsFiled3922")
      End Get
   End Property

   Public Shared Function Get3922DataForAll(ByVal getFormType As String) As String
      ' The 3922 figures by filing method.
      Return DataForAll1096("IsFiled3922", getFormType)
   End Function

#End Region

#Region "   Form 5498 (IrsFormData5498)"

   Public Shared ReadOnly Property CreateForm5498 As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData5498", Columns5498)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm5498 As String
      Get
         ' Sets the list minus the key pair.
         Return FormUpdate("IrsFormData5498", Columns5498)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateBoolean5498 As String
      Get
         ' Defaults IsIRA, IsSEP, IsSIMPLE, IsRothIRA, IsRMD and the status flags.
         Return FormDefaultFlags("IrsFormData5498", Columns5498)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm5498 As String
      Get
         ' Removes one 5498 by its key pair.
         Return FormDelete("IrsFormData5498")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve5498 As String
      Get
         ' The whole 5498 row.
         Return FormRetrieve("IrsFormData5498")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted5498 As String
      Get
         ' Reads IsPrinted of one 5498.
         Return FormFlag("IrsFormData5498", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled5498 As String
      Get
         ' Reads IsEFile of one 5498.
         Return FormFlag("IrsFormData5498", "IsEFile")
      End Get
   End Property

   Public Shared ReadOnly Property Delete5498ByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData5498")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10965498 As String
      Get
         ' Row 21: box 5 is eleven contribution and value amounts, and box 4 is 0.
         Return CalculateTemp1096("IsFiled5498")
      End Get
   End Property

   Public Shared Function Get5498DataForAll(ByVal getFormType As String) As String
      ' The 5498 figures by filing method.
      Return DataForAll1096("IsFiled5498", getFormType)
   End Function

#End Region

#Region "   Form 5498Esa (IrsFormData5498Esa)"

   Public Shared ReadOnly Property CreateForm5498Esa As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData5498Esa", Columns5498Esa)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm5498Esa As String
      Get
         ' Sets the list minus the key pair.
         Return FormUpdate("IrsFormData5498Esa", Columns5498Esa)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm5498Esa As String
      Get
         ' Removes one 5498-ESA by its key pair.
         Return FormDelete("IrsFormData5498Esa")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve5498Esa As String
      Get
         ' The whole 5498-ESA row.
         Return FormRetrieve("IrsFormData5498Esa")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted5498Esa As String
      Get
         ' Reads IsPrinted of one 5498-ESA.
         Return FormFlag("IrsFormData5498Esa", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property Delete5498EsaByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData5498Esa")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp1096Esa As String
      Get
         ' Row 22: box 5 is AmtESA + AmtRollover.
         Return CalculateTemp1096("IsFiled5498Esa")
      End Get
   End Property

   Public Shared Function Get5498EsaDataForAll(ByVal getFormType As String) As String
      ' The 5498-ESA figures by filing method.
      Return DataForAll1096("IsFiled5498Esa", getFormType)
   End Function

#End Region

#Region "   Form 5498Sa (IrsFormData5498Sa)"

   Public Shared ReadOnly Property CreateForm5498Sa As String
      Get
         ' Writes the listed columns; the table is outside PayerColumnTables.
         Return FormInsert("IrsFormData5498Sa", Columns5498Sa)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm5498Sa As String
      Get
         ' IsHSA, IsArcherMSA and IsMaMSA go through FlagValue.
         Return FormUpdate("IrsFormData5498Sa", Columns5498Sa)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm5498Sa As String
      Get
         ' Removes one 5498-SA by its key pair.
         Return FormDelete("IrsFormData5498Sa")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve5498Sa As String
      Get
         ' The whole 5498-SA row.
         Return FormRetrieve("IrsFormData5498Sa")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted5498Sa As String
      Get
         ' Reads IsPrinted of one 5498-SA.
         Return FormFlag("IrsFormData5498Sa", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp10965498Sa As String
      Get
         ' Row 23: box 5 is AmtTotalContributions.
         Return CalculateTemp1096("IsFiled5498Sa")
      End Get
   End Property

   Public Shared Function Get5498SaDataForAll(ByVal getFormType As String) As String
      ' The 5498-SA figures by filing method.
      Return DataForAll1096("IsFiled5498Sa", getFormType)
   End Function

#End Region

#Region "   Form W2 (IrsFormDataW2)"

   Public Shared ReadOnly Property CreateFormW2 As String
      Get
         ' The table is in PayerColumnTables and FilerId is listed, so RecipientIrsFormDataId =
         ' @FilerId is written too.
         Return FormInsert("IrsFormDataW2", ColumnsW2)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateFormW2 As String
      Get
         ' Uses ColumnsUpdateW2, so TaxYear, IsFinished, IsEFile and the CodeXyear columns keep
         ' their stored values.
         Return FormUpdate("IrsFormDataW2", ColumnsUpdateW2)
      End Get
   End Property

   Public Shared ReadOnly Property DelelteTaxFormW2 As String
      Get
         ' Removes one W-2. TotalW2 on the W-3 is a stored count that CreateFormW3ForAll recounts.
         Return FormDelete("IrsFormDataW2")
      End Get
   End Property

   Public Shared ReadOnly Property RetrieveW2 As String
      Get
         ' Returns the W-2 row, including RecipientIrsFormDataId.
         Return FormRetrieve("IrsFormDataW2")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrintedW2 As String
      Get
         ' Reads IsPrinted of one W-2.
         Return FormFlag("IrsFormDataW2", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiledW2 As String
      Get
         ' Reads IsEFile of one W-2.
         Return FormFlag("IrsFormDataW2", "IsEFile")
      End Get
   End Property

#End Region

#Region "   Form W2C (IrsFormDataW2c)"

   Public Shared ReadOnly Property CreateFormW2C As String
      Get
         ' IrsFormDataW2c is outside PayerColumnTables, so FilerId is written alone. The year's
         ' TotalW2C is recounted by CreateW3CByFilerByYear.
         Return FormInsert("IrsFormDataW2c", ColumnsW2C)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateFormW2C As String
      Get
         ' The same list as the insert, so YearCorrected and FilerId are rewritten as well.
         Return FormUpdate("IrsFormDataW2c", ColumnsW2C)
      End Get
   End Property

   Public Shared ReadOnly Property DeleleteTaxFormW2C As String
      Get
         ' Removes one W-2C by its key pair.
         Return FormDelete("IrsFormDataW2c")
      End Get
   End Property

   Public Shared ReadOnly Property RetrieveW2C As String
      Get
         ' The whole W-2C row.
         Return FormRetrieve("IrsFormDataW2c")
      End Get
   End Property

#End Region

#Region "   Form W2G (IrsFormDataW2g)"

   Public Shared ReadOnly Property CreateFormW2G As String
      Get
         ' IrsFormDataW2g is in PayerColumnTables, so FilerId also fills RecipientIrsFormDataId.
         Return FormInsert("IrsFormDataW2g", ColumnsW2G)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateFormW2G As String
      Get
         ' Keeps both payer columns equal on update.
         Return FormUpdate("IrsFormDataW2g", ColumnsW2G)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxFormW2G As String
      Get
         ' Removes one W-2G by its key pair.
         Return FormDelete("IrsFormDataW2g")
      End Get
   End Property

   Public Shared ReadOnly Property RetrieveW2G As String
      Get
         ' The whole W-2G row.
         Return FormRetrieve("IrsFormDataW2g")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrintedW2G As String
      Get
         ' Reads IsPrinted of one W-2G.
         Return FormFlag("IrsFormDataW2g", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property CalculateTemp1096W2G As String
      Get
         ' Row 24: box 4 is AmtFederalTax, and box 5 is AmtReportWinnings.
         Return CalculateTemp1096("IsFiledW2G")
      End Get
   End Property

   Public Shared Function GetW2GDataForAll(ByVal getFormType As String) As String
      ' The W-2G figures by filing method.
      Return DataForAll1096("IsFiledW2G", getFormType)
   End Function

#End Region

#Region "   Form 1095B (IrsFormData1095B)"

   Public Shared ReadOnly Property CreateForm1095B As String
      Get
         ' 360 columns, each bound as its own parameter. The table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1095B", Columns1095B)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1095B As String
      Get
         ' Uses ColumnsUpdate1095B, so TaxYear, IsFinished and IsEFile keep their stored values,
         ' and 355 columns are set.
         Return FormUpdate("IrsFormData1095B", ColumnsUpdate1095B)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1095BBoolean As String
      Get
         ' Built from the full list, so it also defaults IsEFile, IsFinished and Is17AllMonths
         ' through Is34Dec.
         Return FormDefaultFlags("IrsFormData1095B", Columns1095B)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1095B As String
      Get
         ' Removes one 1095-B by its key pair.
         Return FormDelete("IrsFormData1095B")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1095B As String
      Get
         ' The whole 1095-B row.
         Return FormRetrieve("IrsFormData1095B")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted95B As String
      Get
         ' Reads IsPrinted of one 1095-B.
         Return FormFlag("IrsFormData1095B", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled95B As String
      Get
         ' Reads IsEFile of one 1095-B.
         Return FormFlag("IrsFormData1095B", "IsEFile")
      End Get
   End Property

#End Region

#Region "   Form 1095C (IrsFormData1095C)"

   Public Shared ReadOnly Property CreateForm1095C As String
      Get
         ' 311 columns, each bound as its own parameter. The table is outside PayerColumnTables.
         Return FormInsert("IrsFormData1095C", Columns1095C)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1095C As String
      Get
         ' The same list as the insert, so 309 columns are set on the key pair's row.
         Return FormUpdate("IrsFormData1095C", Columns1095C)
      End Get
   End Property

   Public Shared ReadOnly Property UpdateForm1095CBoolean As String
      Get
         ' Defaults IsCOVERAGE, the status flags and Is18AllMonths through Is30Dec. The Coverage
         ' and Contribution month columns stay as they are.
         Return FormDefaultFlags("IrsFormData1095C", Columns1095C)
      End Get
   End Property

   Public Shared ReadOnly Property DeleteTaxForm1095C As String
      Get
         ' Removes one 1095-C by its key pair.
         Return FormDelete("IrsFormData1095C")
      End Get
   End Property

   Public Shared ReadOnly Property Retrieve1095C As String
      Get
         ' The whole 1095-C row.
         Return FormRetrieve("IrsFormData1095C")
      End Get
   End Property

   Public Shared ReadOnly Property Delete1095CByFiler As String
      Get
         ' Matches by FilerId or by recipient.
         Return FormDeleteByFiler("IrsFormData1095C")
      End Get
   End Property

   Public Shared ReadOnly Property IsPrinted95C As String
      Get
         ' Reads IsPrinted of one 1095-C.
         Return FormFlag("IrsFormData1095C", "IsPrinted")
      End Get
   End Property

   Public Shared ReadOnly Property IseFiled95C As String
      Get
         ' Reads IsEFile of one 1095-C.
         Return FormFlag("IrsFormData1095C", "IsEFile")
      End Get
   End Property

#End Region
End Class
