''' <summary>
''' SQL text for the SQLite data file (TaxSoftware_2026.db). Members read without arguments hold SQL
''' whose @-parameters the caller binds; functions return SQL with the typed numbers and known names
''' of their arguments spliced in; TaxformSaved, TaxformDeleted and SecondSateInfoMessage are message
''' texts. The per-form members are in QueryBuilder.Forms.vb.
''' </summary>
Partial Public Class QueryBuilder

#Region "   Helpers"

   ''' <summary>An integer literal for an id passed as text; anything else becomes NULL, which matches no row.</summary>
   Private Shared Function IdLiteral(ByVal value As Object) As String
      Dim number As Long
      If value IsNot Nothing AndAlso Long.TryParse(value.ToString().Trim(), number) Then
         Return number.ToString(Globalization.CultureInfo.InvariantCulture)
      End If
      Return "NULL"
   End Function

   ''' <summary>The form table for a form type as the e-file and import screens name it ("1099-MISC", "W-2", ...).</summary>
   Private Shared Function TableOfFormType(ByVal formType As String) As String
      Select Case If(formType, String.Empty).Trim().ToUpperInvariant()
         Case "1098" : Return "IrsFormData1098"
         Case "1098-E" : Return "IrsFormData1098E"
         Case "1098-T" : Return "IrsFormData1098t"
         Case "1099-A" : Return "IrsFormData1099A"
         Case "1099-B" : Return "IrsFormData1099b"
         Case "1099-C" : Return "IrsFormData1099c"
         Case "1099-CAP" : Return "IrsFormData1099Cap"
         Case "1099-DIV" : Return "IrsFormData1099Div"
         Case "1099-G" : Return "IrsFormData1099G"
         Case "1099-INT" : Return "IrsFormData1099Int"
         Case "1099-LTC" : Return "IrsFormData1099Ltc"
         Case "1099-MISC" : Return "IrsFormData1099Misc"
         Case "1099-NEC" : Return "IrsFormData1099Nec"
         Case "1099-OID" : Return "IrsFormData1099Oid"
         Case "1099-PATR" : Return "IrsFormData1099Patr"
         Case "1099-Q" : Return "IrsFormData1099Q"
         Case "1099-R" : Return "IrsFormData1099R"
         Case "1099-S" : Return "IrsFormData1099S"
         Case "1099-SA" : Return "IrsFormData1099Sa"
         Case "3921" : Return "IrsFormData3921"
         Case "3922" : Return "IrsFormData3922"
         Case "5498" : Return "IrsFormData5498"
         Case "5498-ESA" : Return "IrsFormData5498Esa"
         Case "5498-SA" : Return "IrsFormData5498Sa"
         Case "W-2" : Return "IrsFormDataW2"
         Case "W-2C" : Return "IrsFormDataW2c"
         Case "W-2G" : Return "IrsFormDataW2g"
         Case "1095-B" : Return "IrsFormData1095B"
         Case "1095-C" : Return "IrsFormData1095C"
         Case Else : Return Nothing
      End Select
   End Function

   ''' <summary>Every form table that holds one row per recipient form.</summary>
   Private Shared ReadOnly RecipientFormTables As String() = {
      "IrsFormData1098", "IrsFormData1098E", "IrsFormData1098t", "IrsFormData1099A", "IrsFormData1099b",
      "IrsFormData1099c", "IrsFormData1099Cap", "IrsFormData1099Div", "IrsFormData1099G", "IrsFormData1099Int",
      "IrsFormData1099Ltc", "IrsFormData1099Misc", "IrsFormData1099Nec", "IrsFormData1099Oid", "IrsFormData1099Patr",
      "IrsFormData1099Q", "IrsFormData1099R", "IrsFormData1099S", "IrsFormData1099Sa", "IrsFormData3921",
      "IrsFormData3922", "IrsFormData5498", "IrsFormData5498Esa", "IrsFormData5498Sa", "IrsFormDataW2",
      "IrsFormDataW2c", "IrsFormDataW2g", "IrsFormData1095B", "IrsFormData1095C"}

   ''' <summary>
   ''' Copies the payer's state id from StateCode into one state slot of a form table: the payer is the
   ''' recipient's filer, and the state code is matched upper-case.
   ''' </summary>
   Private Shared Function CopyStateId(ByVal table As String, ByVal codeColumn As String, ByVal idColumn As String) As String
      Dim match As String = "FROM StateCode sc INNER JOIN Recipient r ON r.FilerId = sc.FilerId " &
                            "WHERE r.Id = " & table & ".RecipientId AND sc.StateCode = UPPER(TRIM(" & table & "." & codeColumn & ")) " &
                            "AND IFNULL(TRIM(sc.StateId), '') <> ''"
      Return "UPDATE " & table & " SET " & idColumn & " = (SELECT sc.StateId " & match & " ORDER BY sc.Id DESC LIMIT 1) " &
             "WHERE EXISTS (SELECT 1 " & match & ");" & vbCrLf
   End Function

   ''' <summary>The (form table, state code column, direct-filing flag column) slots that carry a direct-to-state filing flag.</summary>
   Private Shared ReadOnly DirectFilingSlots As String(,) = {
      {"IrsFormData1099G", "State1", "IsStateFiling1"}, {"IrsFormData1099G", "State2", "IsStateFiling2"},
      {"IrsFormData1099Int", "State1", "IsStateFiling1"}, {"IrsFormData1099Int", "State2", "IsStateFiling2"},
      {"IrsFormData1099Misc", "StateCode01", "IsStateFiling1"}, {"IrsFormData1099Misc", "StateCode02", "IsStateFiling2"},
      {"IrsFormData1099Nec", "StateCode01", "IsStateFiling1"}, {"IrsFormData1099Nec", "StateCode02", "IsStateFiling2"},
      {"IrsFormData1099R", "State1", "IsStateFiling1"}, {"IrsFormData1099R", "State2", "IsStateFiling2"},
      {"IrsFormDataW2", "StateCode1", "IsStateFiling1"}, {"IrsFormDataW2", "StateCode2", "IsStateFiling2"}}

   ''' <summary>Clears the direct-to-state filing flag of every form slot of one state.</summary>
   Private Shared Function ClearDirectFiling(ByVal stateCode As String) As String
      Dim sql As New Text.StringBuilder()
      For i As Integer = 0 To DirectFilingSlots.GetUpperBound(0)
         sql.Append("UPDATE " & DirectFilingSlots(i, 0) & " SET " & DirectFilingSlots(i, 2) & " = 0 WHERE UPPER(TRIM(" &
                    DirectFilingSlots(i, 1) & ")) = '" & stateCode & "' AND IFNULL(" & DirectFilingSlots(i, 2) & ", 0) <> 0;" & vbCrLf)
      Next
      Return sql.ToString()
   End Function

   ''' <summary>The (form table, state code column, state id column) slots filled from the payer's state ids.</summary>
   Private Shared ReadOnly StateIdSlots As String(,) = {
      {"IrsFormDataW2", "StateCode1", "StateId1"}, {"IrsFormDataW2", "StateCode2", "StateId2"},
      {"IrsFormData1099R", "State1", "StateIdNo1"}, {"IrsFormData1099R", "State2", "StateIdNo2"},
      {"IrsFormData1099b", "State1", "StateIdNo1"}, {"IrsFormData1099b", "State2", "StateIdNo2"},
      {"IrsFormData1099Div", "State1", "StateIdNo1"}, {"IrsFormData1099Div", "State2", "StateIdNo2"},
      {"IrsFormData1099G", "State1", "StateIdNo1"}, {"IrsFormData1099G", "State2", "StateIdNo2"},
      {"IrsFormData1099Int", "State1", "StateIdNo1"}, {"IrsFormData1099Int", "State2", "StateIdNo2"},
      {"IrsFormData1099Misc", "StateCode01", "PayerStateCode01"}, {"IrsFormData1099Misc", "StateCode02", "PayerStateCode02"},
      {"IrsFormData1099Nec", "StateCode01", "PayerStateCode01"}, {"IrsFormData1099Nec", "StateCode02", "PayerStateCode02"},
      {"IrsFormData1099Oid", "State1", "StateIdNo1"}, {"IrsFormData1099Oid", "State2", "StateIdNo2"},
      {"IrsFormDataW2g", "StateName", "StateId"}}

   Private Shared Function CopyStateIds(ByVal table As String) As String
      Dim sql As New Text.StringBuilder()
      For i As Integer = 0 To StateIdSlots.GetUpperBound(0)
         If StateIdSlots(i, 0) = table Then sql.Append(CopyStateId(table, StateIdSlots(i, 1), StateIdSlots(i, 2)))
      Next
      Return sql.ToString()
   End Function

#End Region

#Region "   Start-up, schema upkeep and data clean-up"

   ''' <summary>
   ''' Run at every version update. This release adds no product keys, so the statement only reads the
   ''' key table and leaves it as it is.
   ''' </summary>
   Public Shared Function InsertNewProductKeys() As String
      Return "SELECT COUNT(*) FROM SoftwareProductKey;"
   End Function

   ''' <summary>
   ''' Refills FilingDeadlines with the IRS/SSA due dates of the tax year 2026 forms: the text of
   ''' src/Database/06-deadlines.sql (embedded), which also fills the data file when it is built.
   ''' </summary>
   Public Shared Function FillUpDeadLines() As String
      Return SqlFile("06-deadlines.sql")
   End Function

   ''' <summary>The text of src/Database/&lt;file&gt;, embedded in this assembly.</summary>
   Private Shared Function SqlFile(ByVal file As String) As String
      Using reader As New IO.StreamReader(GetType(QueryBuilder).Assembly.GetManifestResourceStream(file))
         Return reader.ReadToEnd()
      End Using
   End Function

   ''' <summary>
   ''' The statement of src/Database/&lt;file&gt; that begins with head, through the line that ends with last. A table or
   ''' trigger comes back as CREATE ... IF NOT EXISTS, for a data file that may hold it already.
   ''' </summary>
   Private Shared Function SqlStatement(ByVal file As String, ByVal head As String, Optional ByVal last As String = ";") As String
      Dim text As String = SqlFile(file)
      Dim start As Integer = text.IndexOf(head)
      Return text.Substring(start, text.IndexOf(last & vbLf, start) + last.Length - start) _
                 .Replace("CREATE TABLE ", "CREATE TABLE IF NOT EXISTS ").Replace("CREATE TRIGGER ", "CREATE TRIGGER IF NOT EXISTS ")
   End Function

   ' The view rewrites run at every version update: SQLite has no ALTER VIEW, so each view is dropped and
   ' created again with its current definition (views that select from it pick the new one up).
   Private Shared Function RecreateView(ByVal name As String) As String
      Return "DROP VIEW IF EXISTS " & name & ";" & vbCrLf & SqlStatement("03-views.sql", "CREATE VIEW " & name & " AS")
   End Function

   Public Shared Function ModifyViewDetails1098() As String
      Return RecreateView("viewForm1098PerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1098E() As String
      Return RecreateView("viewForm1098ePerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1098T() As String
      Return RecreateView("viewForm1098tPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099A() As String
      Return RecreateView("viewForm1099aPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewTotals1099A() As String
      Return RecreateView("IrsForm1099aTotals")
   End Function

   Public Shared Function ModifyViewDetails1099B() As String
      Return RecreateView("viewForm1099bPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099C() As String
      Return RecreateView("viewForm1099cPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099Div() As String
      Return RecreateView("viewForm1099divPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099G() As String
      Return RecreateView("viewForm1099gPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewTotals1099G() As String
      Return RecreateView("IrsForm1099gTotals")
   End Function

   Public Shared Function ModifyViewDetails1099Int() As String
      Return RecreateView("viewForm1099intPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099Misc() As String
      Return RecreateView("viewForm1099miscPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099Nec() As String
      Return RecreateView("viewForm1099NecPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099Patr() As String
      Return RecreateView("viewForm1099PatrPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099R() As String
      Return RecreateView("viewForm1099rPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails1099S() As String
      Return RecreateView("viewForm1099sPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetails5498() As String
      Return RecreateView("viewForm5498PerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetailsW2G() As String
      Return RecreateView("viewFormW2gPerRecipientPerFiler")
   End Function

   Public Shared Function ModifyViewDetailsW2() As String
      Return RecreateView("viewFormW2PerRecipientPerFiler")
   End Function

   ''' <summary>
   ''' Self-compliance payers keep both business names in EntityName1: a second name still held in
   ''' EntityName2 is appended to EntityName1 and cleared, so a second run changes nothing.
   ''' </summary>
   Public Shared ReadOnly Property ArrangePayerNameIfSelfComp As String
      Get
         Return "UPDATE BusinessEntity
   SET EntityName1 = TRIM(IFNULL(EntityName1, '') || ' ' || TRIM(EntityName2)), EntityName2 = ''
 WHERE (CompIsSelfComp = 1 OR CompIsSelfComp = 'True')
   AND IFNULL(TRIM(EntityName2), '') <> ''
   AND Id IN (SELECT FilerEntityId FROM Filer);"
      End Get
   End Property

   Public Shared Function GetTitleVersion() As String
      Return "SELECT TitleVersion FROM Setting WHERE SoftwareId = 1;"
   End Function

   Public Shared Function IsExistedVersion() As String
      Return "SELECT TitleVersion FROM Setting LIMIT 1;"
   End Function

   Public Shared Function CreateTitleVersionInSetting() As String
      Return "ALTER TABLE Setting ADD COLUMN TitleVersion TEXT;"
   End Function

   Public Shared ReadOnly Property UpdateTitleVersion As String
      Get
         Return "UPDATE Setting SET TitleVersion = @TitleVersion WHERE SoftwareId = 1;"
      End Get
   End Property

   Public Shared Function CheckExportTable() As String
      Return "SELECT * FROM TempExportPayer LIMIT 1;"
   End Function

   ''' <summary>The export work table, then the BusinessEntity export flag (the ALTER fails harmlessly when the flag exists).</summary>
   Public Shared Function CreateExportPayer() As String
      Return SqlStatement("01-tables.sql", "CREATE TABLE TempExportPayer (") & vbCrLf & "ALTER TABLE BusinessEntity ADD COLUMN IsExport BOOLEAN DEFAULT 0;"
   End Function

   Public Shared Function ResetBusinessEntityExport() As String
      Return "UPDATE BusinessEntity SET IsExport = 0;"
   End Function

   Public Shared Function Check1099Btable() As String
      Return "SELECT IsQOF, FORM8949Code, FORM8949CodeDescription FROM IrsFormData1099b LIMIT 1;"
   End Function

   ' The column patches below add the newest columns first: SQLite has no ADD COLUMN IF NOT EXISTS, and
   ' the first column that already exists stops the text, when every older one exists as well.

   Public Shared Function ModifyTable1099B() As String
      Return "ALTER TABLE IrsFormData1099b ADD COLUMN IsQOF BOOLEAN DEFAULT 0;
ALTER TABLE IrsFormData1099b ADD COLUMN FORM8949Code TEXT;
ALTER TABLE IrsFormData1099b ADD COLUMN FORM8949CodeDescription TEXT;
ALTER TABLE IrsFormData1099b ADD COLUMN IsCollectibles BOOLEAN DEFAULT 0;
ALTER TABLE IrsFormData1099b ADD COLUMN AmtAggregateProfit NUMERIC;"
   End Function

   Public Shared Function AddD2StoTable1099G() As String
      Return "ALTER TABLE IrsFormData1099G ADD COLUMN IsStateFiling1 BOOLEAN DEFAULT 0;
ALTER TABLE IrsFormData1099G ADD COLUMN IsStateFiling2 BOOLEAN DEFAULT 0;"
   End Function

   Public Shared Function AddNewFieldToTable1099G() As String
      Return "ALTER TABLE IrsFormData1099G ADD COLUMN AmtFamilyLeave NUMERIC;"
   End Function

   Public Shared Function AddNewFieldsToTable1099Misc() As String
      Return "ALTER TABLE IrsFormData1099Misc ADD COLUMN AmtCashTips NUMERIC;
ALTER TABLE IrsFormData1099Misc ADD COLUMN TTOC1 TEXT;
ALTER TABLE IrsFormData1099Misc ADD COLUMN TTOC2 TEXT;
ALTER TABLE IrsFormData1099Misc ADD COLUMN AmtOverTime NUMERIC;"
   End Function

   Public Shared Function AddNewFieldsToTable1099Nec() As String
      Return "ALTER TABLE IrsFormData1099Nec ADD COLUMN AmtCashTips NUMERIC;
ALTER TABLE IrsFormData1099Nec ADD COLUMN TTOC1 TEXT;
ALTER TABLE IrsFormData1099Nec ADD COLUMN TTOC2 TEXT;
ALTER TABLE IrsFormData1099Nec ADD COLUMN AmtOverTime NUMERIC;"
   End Function

   Public Shared Function AddNewFieldToTable1099R() As String
      Return "ALTER TABLE IrsFormData1099R ADD COLUMN IsTrumpAccount BOOLEAN DEFAULT 0;
ALTER TABLE IrsFormData1099R ADD COLUMN AmtEarningsExcess NUMERIC;"
   End Function

   ''' <summary>The 1099-S totals work table (payer, number of forms and the money boxes).</summary>
   Public Shared Function CreateTemp1099StotalsTable() As String
      Return "CREATE TABLE IF NOT EXISTS Temp1099STotals (
   Id INTEGER PRIMARY KEY AUTOINCREMENT,
   FilerId INTEGER,
   TotalForms INTEGER,
   AmtGrossProceeds NUMERIC,
   AmtRealEstateTax NUMERIC,
   AmtCashProceeds NUMERIC,
   AmtDigitalProceeds NUMERIC);"
   End Function

   Public Shared Function AddNewFieldToTable1099S() As String
      Return "ALTER TABLE IrsFormData1099S ADD COLUMN AmtCashProceeds NUMERIC;
ALTER TABLE IrsFormData1099S ADD COLUMN AmtDigitalProceeds NUMERIC;
ALTER TABLE IrsFormData1099S ADD COLUMN DigitalAssetCode TEXT;
ALTER TABLE IrsFormData1099S ADD COLUMN DigitalAssetName TEXT;
ALTER TABLE IrsFormData1099S ADD COLUMN DigitalAssetNumber TEXT;
ALTER TABLE IrsFormData1099S ADD COLUMN DigitalAssetDate TEXT;"
   End Function

   Public Shared Function AddNewFieldsToTableW2() As String
      Return "ALTER TABLE IrsFormDataW2 ADD COLUMN TTOC1 TEXT;
ALTER TABLE IrsFormDataW2 ADD COLUMN TTOC2 TEXT;"
   End Function

   Public Shared Function AddNewFieldsToTableW2C() As String
      Return "ALTER TABLE IrsFormDataW2c ADD COLUMN TTOC1Reported TEXT;
ALTER TABLE IrsFormDataW2c ADD COLUMN TTOC1Correct TEXT;
ALTER TABLE IrsFormDataW2c ADD COLUMN TTOC2Reported TEXT;
ALTER TABLE IrsFormDataW2c ADD COLUMN TTOC2Correct TEXT;"
   End Function

   Public Shared Function Check1099PatrTable() As String
      Return "SELECT IsCoop, AmtNonqualified FROM IrsFormData1099Patr LIMIT 1;"
   End Function

   Public Shared Function Check1095Ctable() As String
      Return "SELECT * FROM IrsFormData1095C LIMIT 1;"
   End Function

   Public Shared Function CreateTable1095C() As String
      Return SqlStatement("01-tables.sql", "CREATE TABLE IrsFormData1095C (") & vbCrLf &
             SqlStatement("01-tables.sql", "CREATE TRIGGER IrsFormData1095C_SetPayer", "END;")
   End Function

   Public Shared Function CreateView1095C() As String
      Return RecreateView("viewForm1095CPerRecipientPerFiler")
   End Function

   Public Shared Function Check1094Ctable() As String
      Return "SELECT * FROM IrsFormData1094C LIMIT 1;"
   End Function

   Public Shared Function CreateTable1094C() As String
      Return SqlStatement("01-tables.sql", "CREATE TABLE IrsFormData1094C (")
   End Function

   ''' <summary>Copies every payer state id into the state-id columns of all form tables.</summary>
   Public Shared Function UpdateTaxTableWithStateId() As String
      Return SaveW2StateId & Save1099RStateId & Save1099BStateId & Save1099DivStateId & Save1099GStateId &
             Save1099IntStateId & Save1099MiscStateId & Save1099NecStateId & Save1099OidStateId & SaveW2GStateId
   End Function

   ''' <summary>
   ''' Removes business entities without any name or TIN, together with the payer and recipient links
   ''' that point to them.
   ''' </summary>
   Public Shared ReadOnly Property DeleteBlankPayerBusinessEntity As String
      Get
         Dim blank As String = "SELECT Id FROM BusinessEntity WHERE IFNULL(TRIM(TaxId), '') = '' AND IFNULL(TRIM(EntityName1), '') = '' " &
                               "AND IFNULL(TRIM(EntityName2), '') = '' AND IFNULL(TRIM(PersNameFirst), '') = '' AND IFNULL(TRIM(PersNameLast), '') = ''"
         Return "DELETE FROM Recipient WHERE RecipientEntityId IN (" & blank & ");" & vbCrLf &
                "DELETE FROM Filer WHERE FilerEntityId IN (" & blank & ");" & vbCrLf &
                "DELETE FROM BusinessEntity WHERE Id IN (" & blank & ");"
      End Get
   End Property

   ''' <summary>Removes recipient links whose payer or business entity no longer exists.</summary>
   Public Shared ReadOnly Property DeleteUnMatchedRecipients As String
      Get
         Return "DELETE FROM Recipient
 WHERE FilerId IS NULL OR FilerId NOT IN (SELECT Id FROM Filer)
    OR RecipientEntityId IS NULL OR RecipientEntityId NOT IN (SELECT Id FROM BusinessEntity);"
      End Get
   End Property

   ' The states below no longer take direct-to-state filing: their filing flags are cleared.
   Public Shared ReadOnly Property RemoveArizonaFiling As String
      Get
         Return ClearDirectFiling("AZ")
      End Get
   End Property

   Public Shared ReadOnly Property RemoveConnecticutFiling As String
      Get
         Return ClearDirectFiling("CT")
      End Get
   End Property

   Public Shared ReadOnly Property RemoveMarylandFiling As String
      Get
         Return ClearDirectFiling("MD")
      End Get
   End Property

   Public Shared ReadOnly Property RemoveIdahoFiling As String
      Get
         Return ClearDirectFiling("ID")
      End Get
   End Property

   Public Shared ReadOnly Property RemoveMassachusettsFiling As String
      Get
         Return ClearDirectFiling("MA")
      End Get
   End Property

   ''' <summary>NULL state codes and state ids of the form tables become empty strings.</summary>
   Public Shared ReadOnly Property ResetStateNullValues As String
      Get
         Dim sql As New Text.StringBuilder()
         For i As Integer = 0 To StateIdSlots.GetUpperBound(0)
            For Each column As String In {StateIdSlots(i, 1), StateIdSlots(i, 2)}
               sql.Append("UPDATE " & StateIdSlots(i, 0) & " SET " & column & " = '' WHERE " & column & " IS NULL;" & vbCrLf)
            Next
         Next
         For Each column As String In {"StateCode1Reported", "StateCode1Correct", "StateId1Reported", "StateId1Correct",
                                       "StateCode2Reported", "StateCode2Correct", "StateId2Reported", "StateId2Correct"}
            sql.Append("UPDATE IrsFormDataW2c SET " & column & " = '' WHERE " & column & " IS NULL;" & vbCrLf)
         Next
         Return sql.ToString()
      End Get
   End Property

   ''' <summary>
   ''' Kentucky payer state ids have nine digits: a six-digit id gets three leading zeros, in StateCode
   ''' and in the Kentucky slots of the form tables.
   ''' </summary>
   Public Shared ReadOnly Property UpdateKentuckyID As String
      Get
         Dim sixDigits As String = " LENGTH(TRIM({0})) = 6 AND TRIM({0}) NOT GLOB '*[^0-9]*'"
         Dim sql As New Text.StringBuilder()
         sql.Append("UPDATE StateCode SET StateId = '000' || TRIM(StateId) WHERE UPPER(TRIM(StateCode)) = 'KY' AND" &
                    String.Format(sixDigits, "StateId") & ";" & vbCrLf)
         For i As Integer = 0 To StateIdSlots.GetUpperBound(0)
            sql.Append("UPDATE " & StateIdSlots(i, 0) & " SET " & StateIdSlots(i, 2) & " = '000' || TRIM(" & StateIdSlots(i, 2) &
                       ") WHERE UPPER(TRIM(" & StateIdSlots(i, 1) & ")) = 'KY' AND" & String.Format(sixDigits, StateIdSlots(i, 2)) & ";" & vbCrLf)
         Next
         Return sql.ToString()
      End Get
   End Property

   Public Shared ReadOnly Property RemoveBlankStateId As String
      Get
         Return "DELETE FROM StateCode WHERE IFNULL(TRIM(StateId), '') = '' OR IFNULL(TRIM(StateCode), '') = '';"
      End Get
   End Property

   Public Shared ReadOnly Property SaveW2StateId As String
      Get
         Return CopyStateIds("IrsFormDataW2")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099RStateId As String
      Get
         Return CopyStateIds("IrsFormData1099R")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099BStateId As String
      Get
         Return CopyStateIds("IrsFormData1099b")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099DivStateId As String
      Get
         Return CopyStateIds("IrsFormData1099Div")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099GStateId As String
      Get
         Return CopyStateIds("IrsFormData1099G")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099IntStateId As String
      Get
         Return CopyStateIds("IrsFormData1099Int")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099MiscStateId As String
      Get
         Return CopyStateIds("IrsFormData1099Misc")
      End Get
   End Property

   Public Shared ReadOnly Property SaveW2GStateId As String
      Get
         Return CopyStateIds("IrsFormDataW2g")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099NecStateId As String
      Get
         Return CopyStateIds("IrsFormData1099Nec")
      End Get
   End Property

   Public Shared ReadOnly Property Save1099OidStateId As String
      Get
         Return CopyStateIds("IrsFormData1099Oid")
      End Get
   End Property

   ''' <summary>Adds the 1099-NEC print alignment row (same default offsets as the other forms) once.</summary>
   Public Shared Function Create1099NecAlignment() As String
      Return "INSERT INTO FormAlignment (Id, AlignmentMeasure)
   SELECT (SELECT IFNULL(MAX(Id), 0) + 1 FROM FormAlignment), '1099-NEC;0.00 Line;0.00 Column;0.00 Line'
   WHERE NOT EXISTS (SELECT 1 FROM FormAlignment WHERE AlignmentMeasure LIKE '1099-NEC;%');"
   End Function

   Public Shared Function IsExistedOptionToEfile() As String
      Return "SELECT OptionToEfile FROM Preparer LIMIT 1;"
   End Function

   Public Shared Function CreateOptionToEfilePreparer() As String
      Return "ALTER TABLE Preparer ADD COLUMN OptionToEfile TEXT;"
   End Function

   Public Shared Function CheckStateIdStatus() As String
      Return "SELECT Id, Status FROM StateCode WHERE Status = 'Fixed' LIMIT 1;"
   End Function

   ''' <summary>Re-creates the payer state id table empty (the caller has read its rows and writes them back).</summary>
   Public Shared Function CreateNewStateIdTable() As String
      Return "DROP TABLE IF EXISTS StateCode;" & vbCrLf & SqlStatement("01-tables.sql", "CREATE TABLE StateCode (")
   End Function

   Public Shared ReadOnly Property CreateNewStateIdRecords As String
      Get
         Return "INSERT INTO StateCode (StateCode, StateId, FilerId, Status) VALUES (@statecode, @stateid, @filerid, @status);"
      End Get
   End Property

   Public Shared Function ChecktopDomainTable() As String
      Return "SELECT Domain FROM lkupTopLevelDomain;"
   End Function

   ''' <summary>
   ''' The single preparer row for the given software title: not registered, no e-file account, and the
   ''' option to e-file not chosen yet ("NotNow", so it is offered again).
   ''' </summary>
   Public Shared Function CreatePeparerRecord(ByVal SoftwareTitle As String) As String
      Return "INSERT INTO Preparer (PreparerEntityId, SoftwareTitle, IsRegistered, hasTutorials, IsEfilePopUp, IsTestPrint, " &
             "isCorrectMessage, IsAccountCreated, IsUsed, OptionToEfile) " &
             "SELECT 1, '" & Replace(If(SoftwareTitle, String.Empty), "'", "''") & "', 0, 1, 0, 1, 1, 0, 0, 'NotNow' " &
             "WHERE NOT EXISTS (SELECT 1 FROM Preparer WHERE PreparerEntityId = 1);"
   End Function

   ''' <summary>The preparer row with the partner site of its product key (the stored partner web site when the key is unknown).</summary>
   Public Shared ReadOnly Property GetPreparer As String
      Get
         Return "SELECT p.*, IFNULL((SELECT k.PartnerSite FROM SoftwareProductKey k WHERE k.CodeNumber = p.ProductKey LIMIT 1), IFNULL(p.PartnerWebsite, '')) AS PartnerSite
  FROM Preparer p WHERE p.PreparerEntityId = 1;"
      End Get
   End Property

#End Region

#Region "   Look-up lists and validation"

   Public Shared ReadOnly Property GetAcaCountryName As String
      Get
         Return "SELECT Code, Name FROM ACACountry WHERE Code = UPPER(TRIM(@CountryCode));"
      End Get
   End Property

   Public Shared ReadOnly Property GetUSstateRecordByCode As String
      Get
         Return "SELECT * FROM lkupStateOrProvince WHERE CountryCode = 'US' AND StateOrProvinceCode = UPPER(TRIM(@StateCode));"
      End Get
   End Property

   Public Shared ReadOnly Property GetState As String
      Get
         Return "SELECT StateOrProvinceCode, Name FROM lkupStateOrProvince WHERE CountryCode = 'US' AND StateOrProvinceCode = UPPER(TRIM(@StateCode));"
      End Get
   End Property

   Public Shared ReadOnly Property GetCountryList As String
      Get
         Return "SELECT Id, Code, Name FROM lkupCountry ORDER BY Name;"
      End Get
   End Property

   Public Shared ReadOnly Property GetIRSCountryList As String
      Get
         Return "SELECT Code, ShortName FROM lkupIrsCountry ORDER BY ShortName;"
      End Get
   End Property

   Public Shared ReadOnly Property GetStateProvinceList As String
      Get
         Return "SELECT CountryCode, StateOrProvinceCode, Name FROM lkupStateOrProvince ORDER BY CountryCode, StateOrProvinceCode;"
      End Get
   End Property

   Public Shared ReadOnly Property GetStateListOfUS As String
      Get
         Return "SELECT StateOrProvinceCode, Name FROM lkupStateOrProvince WHERE CountryCode = 'US' ORDER BY StateOrProvinceCode;"
      End Get
   End Property

   Public Shared ReadOnly Property GetCanadaProvinceList As String
      Get
         Return "SELECT StateOrProvinceCode AS Code, Name FROM lkupStateOrProvince WHERE CountryCode = 'CA' ORDER BY StateOrProvinceCode;"
      End Get
   End Property

#End Region

#Region "   Payer and recipient records"

   ''' <summary>Recipient columns shared by the recipient queries: the business entity row (Id = BusinessEntity.Id) and its link.</summary>
   Private Const RecipientColumns As String = "SELECT bus.*, recip.Id AS RecipientId, recip.FilerId, recip.RecipientEntityId, recip.FilerRecipientNumber
  FROM Recipient recip INNER JOIN BusinessEntity bus ON bus.Id = recip.RecipientEntityId "

   Public Shared ReadOnly Property GetFilerInfo As String
      Get
         Return "SELECT bus.*, f.Id AS FilerId, f.FilerEntityId
  FROM Filer f INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId
 WHERE f.Id = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property GetRecipientByFilerAndRecipient As String
      Get
         Return RecipientColumns & "WHERE recip.FilerId = @FilerId AND recip.Id = @RecipientId;"
      End Get
   End Property

   Public Shared ReadOnly Property GetRecipientListByFilerAndRecipient As String
      Get
         Return RecipientColumns & "WHERE recip.FilerId = @FilerId AND recip.Id = @RecipientId;"
      End Get
   End Property

   ''' <summary>Recipients whose (encrypted) TIN is @RecipientTaxId.</summary>
   Public Shared ReadOnly Property GetRecipientByRecipientTaxId As String
      Get
         Return RecipientColumns & "WHERE bus.TaxId = @RecipientTaxId;"
      End Get
   End Property

   ''' <summary>Recipients with TIN @RecipientTaxId other than business entity @Id.</summary>
   Public Shared ReadOnly Property GetRecipientByBusinessId As String
      Get
         Return RecipientColumns & "WHERE bus.TaxId = @RecipientTaxId AND bus.Id <> @Id;"
      End Get
   End Property

   ''' <summary>The business entity of a recipient of payer @FilerId with the same TIN, names and company name.</summary>
   Public Shared ReadOnly Property GetRecipientEntityIdByTaxIdWithName2 As String
      Get
         Return "SELECT bus.Id, recip.Id AS RecipientId
  FROM BusinessEntity bus INNER JOIN Recipient recip ON recip.RecipientEntityId = bus.Id
 WHERE recip.FilerId = @FilerId AND bus.TaxId = @TaxId
   AND IFNULL(bus.PersNameFirst, '') = IFNULL(@FirstName, '') AND IFNULL(bus.PersNameLast, '') = IFNULL(@LastName, '')
   AND IFNULL(bus.EntityName2, '') = IFNULL(@CompanyName, '')
 ORDER BY bus.Id;"
      End Get
   End Property

   ''' <summary>As GetRecipientEntityIdByTaxIdWithName2 for a recipient without a company name (@CompanyName is not always bound).</summary>
   Public Shared ReadOnly Property GetRecipientEntityIdByTaxIdWithoutName2 As String
      Get
         Return "SELECT bus.Id, recip.Id AS RecipientId
  FROM BusinessEntity bus INNER JOIN Recipient recip ON recip.RecipientEntityId = bus.Id
 WHERE recip.FilerId = @FilerId AND bus.TaxId = @TaxId
   AND IFNULL(bus.PersNameFirst, '') = IFNULL(@FirstName, '') AND IFNULL(bus.PersNameLast, '') = IFNULL(@LastName, '')
   AND IFNULL(TRIM(bus.EntityName2), '') = ''
 ORDER BY bus.Id;"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateRecipientBusinessEntity As String
      Get
         Return "UPDATE BusinessEntity
   SET EntityName2 = @name2, IsTaxIdSSN = @IsTaxIdSsn, TaxId = @taxId,
       AddressStreetLine1 = @AddressStreetLine1, AddressStreetLine2 = @AddressStreetLine2, AddressCity = @AddressCity,
       AddressStateOrProvince = @AddressStateOrProvince, AddressCountryCode = @AddressCountryCode, AddressPostalCode = @AddressPostalCode,
       Phone = @Phone, PersNameLast = @LastName, PersNameFirst = @FirstName, PersNameMiddle = @MiddleInitial, PersNameSuffix = @Suffix,
       ControlId = @ControlId, EMail = @EMail
 WHERE Id = @Id;"
      End Get
   End Property

   Public Shared ReadOnly Property NewRecipientBusinessEntity As String
      Get
         Return "INSERT INTO BusinessEntity (EntityType, IsTaxIdSSN, TaxId, AddressStreetLine1, AddressStreetLine2, AddressCity,
       AddressStateOrProvince, AddressCountryCode, AddressPostalCode, Phone, PersNameLast, PersNameFirst, PersNameMiddle,
       PersNameSuffix, ControlId, EMail, EntityName2)
VALUES (@EntityType, @IsTaxIdSsn, @taxId, @AddressStreetLine1, @AddressStreetLine2, @AddressCity,
       @AddressStateOrProvince, @AddressCountryCode, @AddressPostalCode, @Phone, @LastName, @FirstName, @MiddleInitial,
       @Suffix, @ControlId, @EMail, @name2);"
      End Get
   End Property

   ''' <summary>NULL text columns of BusinessEntity become '' so that the exact-match look-ups find the rows.</summary>
   Public Shared ReadOnly Property UpdateNullValueBusinessEntity As String
      Get
         Dim columns As String() = {"EntityName1", "EntityName2", "PersNameFirst", "PersNameMiddle", "PersNameLast", "PersNameSuffix",
                                    "TaxId", "AddressStreetLine1", "AddressStreetLine2", "AddressCity", "AddressStateOrProvince",
                                    "AddressPostalCode", "AddressCountryCode", "Phone", "Fax", "EMail", "ControlId", "Description",
                                    "CompOfficeCode", "CompContactName", "CompContactEmail", "CompKindOfPayer", "CompKindOfEmployer"}
         Return "UPDATE BusinessEntity SET " & String.Join(", ", columns.Select(Function(c) c & " = IFNULL(" & c & ", '')")) &
                " WHERE " & String.Join(" OR ", columns.Select(Function(c) c & " IS NULL")) & ";"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateDescriptionOfRecipient As String
      Get
         Return "UPDATE Recipient SET FilerRecipientNumber = @FullName WHERE RecipientEntityId = @RecipientEntityId;"
      End Get
   End Property

   Public Shared ReadOnly Property NewRecipient As String
      Get
         Return "INSERT INTO Recipient (RecipientEntityId, FilerId, FilerRecipientNumber) VALUES (@RecipientId, @FilerId, @Description);"
      End Get
   End Property

   ''' <summary>Copies the recipient's new data into the payer's W-2C rows of that recipient (@RecipientId is the business entity).</summary>
   Public Shared ReadOnly Property UpdateRecipientInfoW2C As String
      Get
         Return "UPDATE IrsFormDataW2c
   SET Corr_SSN = @Corr_SSN, Corr_FirstName = @Corr_FirstName, Corr_MI = @Corr_MI, Corr_LastName = @Corr_LastName,
       Corr_Suffix = @Corr_Suffix, Address1 = @Address1, Address2 = @Address2, AddressCity = @AddressCity,
       AddressStateOrProvince = @AddressStateOrProvince, AddressCountryCode = @AddressCountryCode, AddressPostalCode = @AddressPostalCode
 WHERE RecipientId IN (SELECT Id FROM Recipient WHERE RecipientEntityId = @RecipientId AND FilerId = @FilerId);"
      End Get
   End Property

   ''' <summary>Deletes every form of recipient @RecipientEntityId (a Recipient.Id, the RecipientId of the form rows).</summary>
   Public Shared ReadOnly Property DeleteAllFormsOfRecipient As String
      Get
         Return String.Join(vbCrLf, RecipientFormTables.Select(Function(t) "DELETE FROM " & t & " WHERE RecipientId = @RecipientEntityId;"))
      End Get
   End Property

   Public Shared ReadOnly Property DeleteRecipientRecord As String
      Get
         Return "DELETE FROM Recipient WHERE RecipientEntityId = @RecipientEntityId AND FilerId = @FilerId;"
      End Get
   End Property

   Public Shared ReadOnly Property DeleteRecipientBusinessEntity As String
      Get
         Return "DELETE FROM BusinessEntity WHERE Id = @BusinessEntityId;"
      End Get
   End Property

#End Region

#Region "   Excel import"

   ''' <summary>The recipient of payer @FilerId whose number ("TIN first last company") is @Number: Id, then its business entity.</summary>
   Public Shared ReadOnly Property GetRecipientIdByFilerAndNo As String
      Get
         Return "SELECT Id, RecipientEntityId FROM Recipient WHERE FilerId = @FilerId AND FilerRecipientNumber = @Number ORDER BY Id;"
      End Get
   End Property

   Public Shared ReadOnly Property GetRecipientIdByFilerAndDescription As String
      Get
         Return "SELECT Id AS id, RecipientEntityId FROM Recipient WHERE FilerId = @FilerId AND FilerRecipientNumber = @Number ORDER BY Id;"
      End Get
   End Property

   ''' <summary>The forms of a type ("1095-C", ...) stored for a recipient.</summary>
   Public Shared Function GetFormTypeByRecipient(ByVal recipientId As String, ByVal formType As String) As String
      Dim table As String = TableOfFormType(formType)
      If table Is Nothing Then Return "SELECT NULL AS Id WHERE 0;"
      Return "SELECT Id FROM " & table & " WHERE RecipientId = " & IdLiteral(recipientId) & ";"
   End Function

   Public Shared ReadOnly Property NewImportBusinessRecipient As String
      Get
         Return "INSERT INTO BusinessEntity (EntityName2, EntityType, TaxId, PersNameLast, PersNameFirst, PersNameMiddle, PersNameSuffix,
       AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, AddressPostalCode, AddressCountryCode,
       Phone, IsTaxIdSSN, ControlId)
VALUES (@EntityName2, @EntityType, @TaxId, @PersonNameLast, @PersonNameFirst, @PersonNameMiddle, @PersonNameSuffix,
       @AddressStreetLine1, @AddressStreetLine2, @AddressCity, @AddressStateOrProvince, @AddressPostalCode, @AddressCountryCode,
       @Phone, @IsSSN, @ControlId);"
      End Get
   End Property

   ''' <summary>The newest business entity with these names and TIN and no company name.</summary>
   Public Shared ReadOnly Property SelectRecipBusEntityNoName2 As String
      Get
         Return "SELECT Id FROM BusinessEntity
 WHERE PersNameFirst = @FirstName AND PersNameLast = @LastName AND TaxId = @taxId AND IFNULL(EntityName2, '') = ''
 ORDER BY Id DESC;"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateRecipBusinessEntityImport As String
      Get
         Return "UPDATE BusinessEntity
   SET AddressStreetLine1 = @AddressStreetLine1, AddressStreetLine2 = @AddressStreetLine2, AddressCity = @AddressCity,
       AddressStateOrProvince = @AddressStateOrProvince, AddressCountryCode = @AddressCountryCode,
       AddressPostalCode = @AddressPostalCode, Phone = @Phone, ControlId = @ControlId
 WHERE Id = @Id;"
      End Get
   End Property

   ''' <summary>Sets the recipient number of business entity @RecipientEntityId and returns its recipient Id.</summary>
   Public Shared ReadOnly Property UpdateRecipient As String
      Get
         Return "UPDATE Recipient SET FilerRecipientNumber = @FullName WHERE RecipientEntityId = @RecipientEntityId;
SELECT Id, RecipientEntityId FROM Recipient WHERE RecipientEntityId = @RecipientEntityId ORDER BY Id;"
      End Get
   End Property

   ''' <summary>Deletes the business entity a failed import row created (one not yet linked to a payer or recipient).</summary>
   Public Shared ReadOnly Property RollBackRecipientBusinessEntity As String
      Get
         Return "DELETE FROM BusinessEntity
 WHERE TaxId = @TaxId AND IFNULL(PersNameFirst, '') = IFNULL(@FirstName, '') AND IFNULL(PersNameLast, '') = IFNULL(@LastName, '')
   AND IFNULL(EntityName2, '') = IFNULL(@name2, '')
   AND Id NOT IN (SELECT RecipientEntityId FROM Recipient WHERE RecipientEntityId IS NOT NULL)
   AND Id NOT IN (SELECT FilerEntityId FROM Filer WHERE FilerEntityId IS NOT NULL);"
      End Get
   End Property

#End Region

#Region "   Payer state IDs"

   Public Shared ReadOnly Property SaveStateCode As String
      Get
         Return "INSERT INTO StateCode (FilerId, StateCode, StateId) VALUES (@FilerId, UPPER(TRIM(@StateCode)), @StateId);"
      End Get
   End Property

   Public Shared ReadOnly Property UpdateStateCode As String
      Get
         Return "UPDATE StateCode SET StateId = @StateId WHERE FilerId = @FilerId AND StateCode = UPPER(TRIM(@StateCode));"
      End Get
   End Property

   Public Shared ReadOnly Property DeleteStateCodeBySId As String
      Get
         Return "DELETE FROM StateCode WHERE Id = @SId;"
      End Get
   End Property

   ''' <summary>The payer's state ids with the state names, for the state id grid.</summary>
   Public Shared ReadOnly Property GetStateTaxData As String
      Get
         Return "SELECT sc.Id, sc.Id AS SId, sc.FilerId, sc.StateCode,
       IFNULL((SELECT st.Name FROM lkupStateOrProvince st WHERE st.CountryCode = 'US' AND st.StateOrProvinceCode = sc.StateCode), '') AS StateName,
       sc.StateId
  FROM StateCode sc WHERE sc.FilerId = @FilerID ORDER BY sc.StateCode;"
      End Get
   End Property

   Public Shared ReadOnly Property GetStateCode As String
      Get
         Return "SELECT * FROM StateCode WHERE FilerId = @FilerID ORDER BY StateCode;"
      End Get
   End Property

   Public Shared ReadOnly Property GetSateByStateCode As String
      Get
         Return "SELECT * FROM StateCode WHERE StateCode = UPPER(TRIM(@StateCode)) AND FilerId = @Filerld;"
      End Get
   End Property

   Public Shared ReadOnly Property GetStateIdByStateCode As String
      Get
         Return "SELECT * FROM StateCode WHERE StateCode = UPPER(TRIM(@StateCode));"
      End Get
   End Property

#End Region

#Region "   E-file and export"

   ' Export tables: Id is the BusinessEntity id (the key of the export flag and of the export work
   ' table), CompFedId the payer (Filer) id and RecipientId the Recipient id. An isExport of 0 or 1
   ' filters on the export flag; any other value lists all rows.

   Private Shared Function ExportFilter(ByVal tableAlias As String, ByVal isExport As Integer) As String
      If isExport = 0 OrElse isExport = 1 Then Return " AND IFNULL(" & tableAlias & ".IsExport, 0) = " & isExport.ToString()
      Return String.Empty
   End Function

   Private Const PayerExportColumns As String = "SELECT bus.Id, f.Id AS CompFedId, bus.TaxId, bus.IsTaxIdSSN, bus.EntityName1, bus.EntityName2,
       bus.PersNameFirst, bus.PersNameLast, bus.AddressStreetLine1, bus.AddressStreetLine2, bus.AddressCity,
       bus.AddressStateOrProvince, bus.AddressPostalCode, bus.AddressCountryCode, bus.Phone, bus.Fax, bus.EMail,
       bus.CompContactName, bus.CompContactEmail, bus.CompKindOfPayer, bus.CompKindOfEmployer, IFNULL(bus.IsExport, 0) AS IsExport
  FROM Filer f INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId "

   Private Const RecipientExportColumns As String = "SELECT bus.Id, recip.Id AS RecipientId, recip.FilerId AS CompFedId, bus.TaxId, bus.IsTaxIdSSN,
       bus.PersNameFirst, bus.PersNameMiddle, bus.PersNameLast, bus.PersNameSuffix, bus.EntityName2, bus.AddressStreetLine1,
       bus.AddressStreetLine2, bus.AddressCity, bus.AddressStateOrProvince, bus.AddressPostalCode, bus.AddressCountryCode,
       bus.Phone, bus.EMail, bus.ControlId, IFNULL(bus.IsExport, 0) AS IsExport
  FROM Recipient recip INNER JOIN BusinessEntity bus ON bus.Id = recip.RecipientEntityId "

   Public Shared Function GetPayersToExport(ByVal isExport As Integer) As String
      Return PayerExportColumns & "WHERE 1 = 1" & ExportFilter("bus", isExport) & " ORDER BY bus.EntityName1, bus.PersNameLast;"
   End Function

   Public Shared Function GetRecipientsOfPayersToExport(ByVal filerId As String, ByVal isExport As Integer) As String
      Return RecipientExportColumns & "WHERE recip.FilerId = " & IdLiteral(filerId) & ExportFilter("bus", isExport) &
             " ORDER BY bus.PersNameLast, bus.PersNameFirst, bus.EntityName2;"
   End Function

   Public Shared Function GetSinglePayerToExport(ByVal filerId As String, ByVal isExport As Integer) As String
      Return PayerExportColumns & "WHERE f.Id = " & IdLiteral(filerId) & ExportFilter("bus", isExport) & ";"
   End Function

   ''' <summary>Sets (1) or clears (0) the export flag of business entity formId.</summary>
   Public Shared Function UpdateBusinessEntityExport(ByVal formId As String, ByVal isExport As Integer) As String
      Return "UPDATE BusinessEntity SET IsExport = " & If(isExport = 0, "0", "1") & " WHERE Id = " & IdLiteral(formId) & ";"
   End Function

   Public Shared Function DeleteTempExportData(ByVal formId As String) As String
      Dim id As String = IdLiteral(formId)
      Return "DELETE FROM TempExportPayer WHERE PEntityId = " & id & " OR REntityId = " & id & ";"
   End Function

   ''' <summary>
   ''' Sets the e-file flag of the form row formId of the given form type, for payer filerId when one is given, and keeps
   ''' the e-file list (TempEfileList, the Efile report) in step: one row per e-filed form, with the encrypted TINs.
   ''' </summary>
   Public Shared Function UpdateFormToEfile(ByVal formType As String, ByVal formId As String, ByVal isEfile As Integer, ByVal filerId As String) As String
      Dim table As String = TableOfFormType(formType)
      If table Is Nothing Then Return "SELECT 0 WHERE 0;"
      Dim sql As String = "UPDATE " & table & " SET IsEFile = " & If(isEfile = 0, "0", "1") & " WHERE Id = " & IdLiteral(formId)
      If IdLiteral(filerId) <> "NULL" Then
         sql &= " AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = " & IdLiteral(filerId) & ")"
      End If
      ' The list's statements take @FormType and @FormId.
      Return sql & ";" & vbCrLf &
             "DELETE FROM TempEfileList WHERE FormType = @FormType AND FormId = @FormId;
INSERT INTO TempEfileList (PId, PFIN, RFIN, FormType, FormId, Status)
SELECT f.Id, p.TaxId, r.TaxId, @FormType, frm.Id, 'Completed'
  FROM " & table & " frm INNER JOIN Recipient recip ON recip.Id = frm.RecipientId
       INNER JOIN Filer f ON f.Id = recip.FilerId
       INNER JOIN BusinessEntity p ON p.Id = f.FilerEntityId
       INNER JOIN BusinessEntity r ON r.Id = recip.RecipientEntityId
 WHERE frm.Id = @FormId AND frm.IsEFile = 1;"
   End Function

   ''' <summary>Copies the payer rows of the export into the export work table (once per payer and recipient).</summary>
   Private Shared Function CollectExportRows(ByVal condition As String) As String
      Return "INSERT INTO TempExportPayer (PId, PEntityId, PFIN, PName, PName2, PAddress1, PAddress2, PCity, PState, PZip, PCountry, PPhone,
       RId, REntityId, RFIN, RFirstName, RMiddleName, RLastName, RSuffix, RName2, RAddress1, RAddress2, RCity, RState, RZip,
       RCountry, RPhone, REmail)
SELECT f.Id, p.Id, p.TaxId, p.EntityName1, p.EntityName2, p.AddressStreetLine1, p.AddressStreetLine2, p.AddressCity,
       p.AddressStateOrProvince, p.AddressPostalCode, p.AddressCountryCode, p.Phone,
       recip.Id, r.Id, r.TaxId, r.PersNameFirst, r.PersNameMiddle, r.PersNameLast, r.PersNameSuffix, r.EntityName2,
       r.AddressStreetLine1, r.AddressStreetLine2, r.AddressCity, r.AddressStateOrProvince, r.AddressPostalCode,
       r.AddressCountryCode, r.Phone, r.EMail
  FROM Filer f INNER JOIN BusinessEntity p ON p.Id = f.FilerEntityId
       INNER JOIN Recipient recip ON recip.FilerId = f.Id
       INNER JOIN BusinessEntity r ON r.Id = recip.RecipientEntityId
 WHERE " & condition & "
   AND NOT EXISTS (SELECT 1 FROM TempExportPayer t WHERE t.PId = f.Id AND t.RId = recip.Id);"
   End Function

   ''' <summary>The recipients of the payer whose business entity is formId, collected into the export work table.</summary>
   Public Shared Function CollectRecipientsToExport(ByVal formId As String) As String
      Dim id As String = IdLiteral(formId)
      Return CollectExportRows("f.FilerEntityId = " & id) & vbCrLf &
             RecipientExportColumns & "WHERE recip.FilerId IN (SELECT Id FROM Filer WHERE FilerEntityId = " & id & ")" &
             " ORDER BY bus.PersNameLast, bus.PersNameFirst, bus.EntityName2;"
   End Function

   ''' <summary>The payer whose business entity is formId, its recipients collected into the export work table.</summary>
   Public Shared Function CollectRecipientsOfPayerToExport(ByVal formId As String) As String
      Dim id As String = IdLiteral(formId)
      Return CollectExportRows("f.FilerEntityId = " & id) & vbCrLf &
             PayerExportColumns & "WHERE f.FilerEntityId = " & id & ";"
   End Function

   ''' <summary>The recipients of payer filerId as "&lt;encrypted TIN&gt;-&lt;names&gt;" in TaxIdAndEntityName.</summary>
   Public Shared Function GetEmployeeToExport(ByVal filerId As String, ByVal isExport As Integer, ByVal sort As String) As String
      Dim order As String
      Select Case sort
         Case "First Name" : order = "bus.PersNameFirst"
         Case "Last Name" : order = "bus.PersNameLast"
         Case "Company Name" : order = "bus.EntityName2"
         Case Else : order = "bus.TaxId"
      End Select
      Return "SELECT bus.Id, recip.Id AS RecipientId, recip.FilerId AS CompFedId, bus.PersNameFirst, bus.PersNameLast, bus.EntityName2,
       CASE WHEN IFNULL(bus.PersNameFirst, '') = '' AND IFNULL(bus.PersNameLast, '') = ''
            THEN IFNULL(bus.TaxId, '') || '-' || IFNULL(bus.EntityName2, '')
            ELSE IFNULL(bus.TaxId, '') || '-' || TRIM(IFNULL(bus.PersNameFirst, '') || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName2, ''))
       END AS TaxIdAndEntityName
  FROM Recipient recip INNER JOIN BusinessEntity bus ON bus.Id = recip.RecipientEntityId
 WHERE recip.FilerId = " & IdLiteral(filerId) & ExportFilter("bus", isExport) & " ORDER BY " & order & ";"
   End Function

   Public Shared ReadOnly Property UpdateOptionToEfilePreparer As String
      Get
         Return "UPDATE Preparer SET OptionToEfile = @OptionToEfile WHERE PreparerEntityId = 1;"
      End Get
   End Property

#End Region

#Region "   Registration / e-file account"

   Public Shared ReadOnly Property GetPartnerSite As String
      Get
         Return "SELECT PartnerSite FROM SoftwareProductKey WHERE CodeNumber = @CodeNumber;"
      End Get
   End Property

   Public Shared ReadOnly Property UpdatePreparer As String
      Get
         Return "UPDATE Preparer
   SET PreparerEmail = @UserEmail, PartnerWebsite = @PartnerWebsite, IsAccountCreated = @IsAccountCreated,
       ErrorLink = @ErrorLink, IsUsed = @IsUsed
 WHERE PreparerEntityId = 1;"
      End Get
   End Property

#End Region

#Region "   Prior-year rollover"

   ''' <summary>Re-creates the view of the prior-year payers copied into TempFiler / TempBusinessEntity.</summary>
   Public Shared ReadOnly Property UpdateViewTempFilers As String
      Get
         Return RecreateView("viewTempFilers")
      End Get
   End Property

#End Region

#Region "   Reports and message texts"

   ''' <summary>The 1099-DIV summary report; the caller appends its WHERE/ORDER BY text.</summary>
   Public Shared ReadOnly Property view1099DIV As String
      Get
         Return "select * from viewForm1099divPerRecipientPerFiler "
      End Get
   End Property

   Public Shared ReadOnly Property TaxformSaved As String
      Get
         Return "Tax form saved."
      End Get
   End Property

   Public Shared ReadOnly Property TaxformDeleted As String
      Get
         Return "Tax form deleted."
      End Get
   End Property

   Public Shared ReadOnly Property SecondSateInfoMessage As String
      Get
         Return "It looks like you are about to enter tax data for a second state.  If you decide to e-file this form, only the first line of state tax data will be transmitted to the IRS (for states participating in the IRS CFSFP).  You will need to file the second state separately by paper."
      End Get
   End Property

#End Region

End Class
