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
      Using reader As New IO.StreamReader(GetType(QueryBuilder).Assembly.GetManifestResourceStream("06-deadlines.sql"))
         Return reader.ReadToEnd()
      End Using
   End Function

   ' The view rewrites run at every version update: SQLite has no ALTER VIEW, so each view is dropped and
   ' created again with its current definition (views that select from it pick the new one up).
   Private Shared Function RecreateView(ByVal name As String, ByVal definition As String) As String
      Return "DROP VIEW IF EXISTS " & name & ";" & vbCrLf & definition
   End Function

   Public Shared Function ModifyViewDetails1098() As String
      Return RecreateView("viewForm1098PerRecipientPerFiler", View1098)
   End Function

   Public Shared Function ModifyViewDetails1098E() As String
      Return RecreateView("viewForm1098ePerRecipientPerFiler", View1098E)
   End Function

   Public Shared Function ModifyViewDetails1098T() As String
      Return RecreateView("viewForm1098tPerRecipientPerFiler", View1098T)
   End Function

   Public Shared Function ModifyViewDetails1099A() As String
      Return RecreateView("viewForm1099aPerRecipientPerFiler", View1099A)
   End Function

   Public Shared Function ModifyViewTotals1099A() As String
      Return RecreateView("IrsForm1099aTotals", Totals1099A)
   End Function

   Public Shared Function ModifyViewDetails1099B() As String
      Return RecreateView("viewForm1099bPerRecipientPerFiler", View1099B)
   End Function

   Public Shared Function ModifyViewDetails1099C() As String
      Return RecreateView("viewForm1099cPerRecipientPerFiler", View1099C)
   End Function

   Public Shared Function ModifyViewDetails1099Div() As String
      Return RecreateView("viewForm1099divPerRecipientPerFiler", ViewDetails1099Div)
   End Function

   Public Shared Function ModifyViewDetails1099G() As String
      Return RecreateView("viewForm1099gPerRecipientPerFiler", View1099G)
   End Function

   Public Shared Function ModifyViewTotals1099G() As String
      Return RecreateView("IrsForm1099gTotals", Totals1099G)
   End Function

   Public Shared Function ModifyViewDetails1099Int() As String
      Return RecreateView("viewForm1099intPerRecipientPerFiler", View1099Int)
   End Function

   Public Shared Function ModifyViewDetails1099Misc() As String
      Return RecreateView("viewForm1099miscPerRecipientPerFiler", View1099Misc)
   End Function

   Public Shared Function ModifyViewDetails1099Nec() As String
      Return RecreateView("viewForm1099NecPerRecipientPerFiler", View1099Nec)
   End Function

   Public Shared Function ModifyViewDetails1099Patr() As String
      Return RecreateView("viewForm1099PatrPerRecipientPerFiler", View1099Patr)
   End Function

   Public Shared Function ModifyViewDetails1099R() As String
      Return RecreateView("viewForm1099rPerRecipientPerFiler", View1099R)
   End Function

   Public Shared Function ModifyViewDetails1099S() As String
      Return RecreateView("viewForm1099sPerRecipientPerFiler", View1099S)
   End Function

   Public Shared Function ModifyViewDetails5498() As String
      Return RecreateView("viewForm5498PerRecipientPerFiler", View5498)
   End Function

   Public Shared Function ModifyViewDetailsW2G() As String
      Return RecreateView("viewFormW2gPerRecipientPerFiler", ViewW2G)
   End Function

   Public Shared Function ModifyViewDetailsW2() As String
      Return RecreateView("viewFormW2PerRecipientPerFiler", ViewW2)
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
      Return TempExportPayerTable & vbCrLf & "ALTER TABLE BusinessEntity ADD COLUMN IsExport BOOLEAN DEFAULT 0;"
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
      Return Form1095CTable
   End Function

   Public Shared Function CreateView1095C() As String
      Return RecreateView("viewForm1095CPerRecipientPerFiler", View1095C)
   End Function

   Public Shared Function Check1094Ctable() As String
      Return "SELECT * FROM IrsFormData1094C LIMIT 1;"
   End Function

   Public Shared Function CreateTable1094C() As String
      Return Form1094CTable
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
      Return "DROP TABLE IF EXISTS StateCode;" & vbCrLf & StateCodeTable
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
         Return RecreateView("viewTempFilers", ViewTempFilers)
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

#Region "   View and table text (the same text as src/Database/01-tables.sql and 03-views.sql)"

   Private Const StateCodeTable As String = "CREATE TABLE IF NOT EXISTS StateCode (
    Id        INTEGER PRIMARY KEY AUTOINCREMENT,
    FilerId   INTEGER,
    StateCode TEXT,
    StateId   TEXT,
    Status    TEXT
);"

   Private Const TempExportPayerTable As String = "CREATE TABLE IF NOT EXISTS TempExportPayer (
    Id          INTEGER PRIMARY KEY AUTOINCREMENT,
    PId         INTEGER,
    PEntityId   INTEGER,
    PFIN        TEXT,
    PName       TEXT,
    PName2      TEXT,
    PAddress1   TEXT,
    PAddress2   TEXT,
    PCity       TEXT,
    PState      TEXT,
    PZip        TEXT,
    PCountry    TEXT,
    PPhone      TEXT,
    RId         INTEGER,
    REntityId   INTEGER,
    RFIN        TEXT,
    RFirstName  TEXT,
    RMiddleName TEXT,
    RLastName   TEXT,
    RSuffix     TEXT,
    RName2      TEXT,
    RAddress1   TEXT,
    RAddress2   TEXT,
    RCity       TEXT,
    RState      TEXT,
    RZip        TEXT,
    RCountry    TEXT,
    RPhone      TEXT,
    REmail      TEXT
);"

   Private Const Form1095CTable As String = "CREATE TABLE IF NOT EXISTS IrsFormData1095C (
    Id                    INTEGER PRIMARY KEY AUTOINCREMENT,
    RecipientId           INTEGER,
    ClientId              TEXT,
    FilerId               INTEGER,
    StartMonth            TEXT,
    CoverageAllMonths     TEXT,
    CoverageJan           TEXT,
    CoverageFeb           TEXT,
    CoverageMar           TEXT,
    CoverageApril         TEXT,
    CoverageMay           TEXT,
    CoverageJune          TEXT,
    CoverageJuly          TEXT,
    CoverageAug           TEXT,
    CoverageSep           TEXT,
    CoverageOct           TEXT,
    CoverageNov           TEXT,
    CoverageDec           TEXT,
    ContributionAllMonths TEXT,
    ContributionJan       TEXT,
    ContributionFeb       TEXT,
    ContributionMar       TEXT,
    ContributionApril     TEXT,
    ContributionMay       TEXT,
    ContributionJune      TEXT,
    ContributionJuly      TEXT,
    ContributionAug       TEXT,
    ContributionSep       TEXT,
    ContributionOct       TEXT,
    ContributionNov       TEXT,
    ContributionDec       TEXT,
    Section4980hAllMonths TEXT,
    Section4980hJan       TEXT,
    Section4980hFeb       TEXT,
    Section4980hMar       TEXT,
    Section4980hApril     TEXT,
    Section4980hMay       TEXT,
    Section4980hJune      TEXT,
    Section4980hJuly      TEXT,
    Section4980hAug       TEXT,
    Section4980hSep       TEXT,
    Section4980hOct       TEXT,
    Section4980hNov       TEXT,
    Section4980hDec       TEXT,
    L18_FirstName         TEXT,
    L19_FirstName         TEXT,
    L20_FirstName         TEXT,
    L21_FirstName         TEXT,
    L22_FirstName         TEXT,
    L23_FirstName         TEXT,
    L24_FirstName         TEXT,
    L25_FirstName         TEXT,
    L26_FirstName         TEXT,
    L27_FirstName         TEXT,
    L28_FirstName         TEXT,
    L29_FirstName         TEXT,
    L30_FirstName         TEXT,
    L18_MI                TEXT,
    L19_MI                TEXT,
    L20_MI                TEXT,
    L21_MI                TEXT,
    L22_MI                TEXT,
    L23_MI                TEXT,
    L24_MI                TEXT,
    L25_MI                TEXT,
    L26_MI                TEXT,
    L27_MI                TEXT,
    L28_MI                TEXT,
    L29_MI                TEXT,
    L30_MI                TEXT,
    L18_LastName          TEXT,
    L19_LastName          TEXT,
    L20_LastName          TEXT,
    L21_LastName          TEXT,
    L22_LastName          TEXT,
    L23_LastName          TEXT,
    L24_LastName          TEXT,
    L25_LastName          TEXT,
    L26_LastName          TEXT,
    L27_LastName          TEXT,
    L28_LastName          TEXT,
    L29_LastName          TEXT,
    L30_LastName          TEXT,
    L18_Suffix            TEXT,
    L19_Suffix            TEXT,
    L20_Suffix            TEXT,
    L21_Suffix            TEXT,
    L22_Suffix            TEXT,
    L23_Suffix            TEXT,
    L24_Suffix            TEXT,
    L25_Suffix            TEXT,
    L26_Suffix            TEXT,
    L27_Suffix            TEXT,
    L28_Suffix            TEXT,
    L29_Suffix            TEXT,
    L30_Suffix            TEXT,
    L18_TIN               TEXT,
    L19_TIN               TEXT,
    L20_TIN               TEXT,
    L21_TIN               TEXT,
    L22_TIN               TEXT,
    L23_TIN               TEXT,
    L24_TIN               TEXT,
    L25_TIN               TEXT,
    L26_TIN               TEXT,
    L27_TIN               TEXT,
    L28_TIN               TEXT,
    L29_TIN               TEXT,
    L30_TIN               TEXT,
    L18_Dob               TEXT,
    L19_Dob               TEXT,
    L20_Dob               TEXT,
    L21_Dob               TEXT,
    L22_Dob               TEXT,
    L23_Dob               TEXT,
    L24_Dob               TEXT,
    L25_Dob               TEXT,
    L26_Dob               TEXT,
    L27_Dob               TEXT,
    L28_Dob               TEXT,
    L29_Dob               TEXT,
    L30_Dob               TEXT,
    Is18AllMonths         BOOLEAN DEFAULT 0,
    Is19AllMonths         BOOLEAN DEFAULT 0,
    Is20AllMonths         BOOLEAN DEFAULT 0,
    Is21AllMonths         BOOLEAN DEFAULT 0,
    Is22AllMonths         BOOLEAN DEFAULT 0,
    Is23AllMonths         BOOLEAN DEFAULT 0,
    Is24AllMonths         BOOLEAN DEFAULT 0,
    Is25AllMonths         BOOLEAN DEFAULT 0,
    Is26AllMonths         BOOLEAN DEFAULT 0,
    Is27AllMonths         BOOLEAN DEFAULT 0,
    Is28AllMonths         BOOLEAN DEFAULT 0,
    Is29AllMonths         BOOLEAN DEFAULT 0,
    Is30AllMonths         BOOLEAN DEFAULT 0,
    Is18Jan               BOOLEAN DEFAULT 0,
    Is19Jan               BOOLEAN DEFAULT 0,
    Is20Jan               BOOLEAN DEFAULT 0,
    Is21Jan               BOOLEAN DEFAULT 0,
    Is22Jan               BOOLEAN DEFAULT 0,
    Is23Jan               BOOLEAN DEFAULT 0,
    Is24Jan               BOOLEAN DEFAULT 0,
    Is25Jan               BOOLEAN DEFAULT 0,
    Is26Jan               BOOLEAN DEFAULT 0,
    Is27Jan               BOOLEAN DEFAULT 0,
    Is28Jan               BOOLEAN DEFAULT 0,
    Is29Jan               BOOLEAN DEFAULT 0,
    Is30Jan               BOOLEAN DEFAULT 0,
    Is18Feb               BOOLEAN DEFAULT 0,
    Is19Feb               BOOLEAN DEFAULT 0,
    Is20Feb               BOOLEAN DEFAULT 0,
    Is21Feb               BOOLEAN DEFAULT 0,
    Is22Feb               BOOLEAN DEFAULT 0,
    Is23Feb               BOOLEAN DEFAULT 0,
    Is24Feb               BOOLEAN DEFAULT 0,
    Is25Feb               BOOLEAN DEFAULT 0,
    Is26Feb               BOOLEAN DEFAULT 0,
    Is27Feb               BOOLEAN DEFAULT 0,
    Is28Feb               BOOLEAN DEFAULT 0,
    Is29Feb               BOOLEAN DEFAULT 0,
    Is30Feb               BOOLEAN DEFAULT 0,
    Is18Mar               BOOLEAN DEFAULT 0,
    Is19Mar               BOOLEAN DEFAULT 0,
    Is20Mar               BOOLEAN DEFAULT 0,
    Is21Mar               BOOLEAN DEFAULT 0,
    Is22Mar               BOOLEAN DEFAULT 0,
    Is23Mar               BOOLEAN DEFAULT 0,
    Is24Mar               BOOLEAN DEFAULT 0,
    Is25Mar               BOOLEAN DEFAULT 0,
    Is26Mar               BOOLEAN DEFAULT 0,
    Is27Mar               BOOLEAN DEFAULT 0,
    Is28Mar               BOOLEAN DEFAULT 0,
    Is29Mar               BOOLEAN DEFAULT 0,
    Is30Mar               BOOLEAN DEFAULT 0,
    Is18April             BOOLEAN DEFAULT 0,
    Is19April             BOOLEAN DEFAULT 0,
    Is20April             BOOLEAN DEFAULT 0,
    Is21April             BOOLEAN DEFAULT 0,
    Is22April             BOOLEAN DEFAULT 0,
    Is23April             BOOLEAN DEFAULT 0,
    Is24April             BOOLEAN DEFAULT 0,
    Is25April             BOOLEAN DEFAULT 0,
    Is26April             BOOLEAN DEFAULT 0,
    Is27April             BOOLEAN DEFAULT 0,
    Is28April             BOOLEAN DEFAULT 0,
    Is29April             BOOLEAN DEFAULT 0,
    Is30April             BOOLEAN DEFAULT 0,
    Is18May               BOOLEAN DEFAULT 0,
    Is19May               BOOLEAN DEFAULT 0,
    Is20May               BOOLEAN DEFAULT 0,
    Is21May               BOOLEAN DEFAULT 0,
    Is22May               BOOLEAN DEFAULT 0,
    Is23May               BOOLEAN DEFAULT 0,
    Is24May               BOOLEAN DEFAULT 0,
    Is25May               BOOLEAN DEFAULT 0,
    Is26May               BOOLEAN DEFAULT 0,
    Is27May               BOOLEAN DEFAULT 0,
    Is28May               BOOLEAN DEFAULT 0,
    Is29May               BOOLEAN DEFAULT 0,
    Is30May               BOOLEAN DEFAULT 0,
    Is18June              BOOLEAN DEFAULT 0,
    Is19June              BOOLEAN DEFAULT 0,
    Is20June              BOOLEAN DEFAULT 0,
    Is21June              BOOLEAN DEFAULT 0,
    Is22June              BOOLEAN DEFAULT 0,
    Is23June              BOOLEAN DEFAULT 0,
    Is24June              BOOLEAN DEFAULT 0,
    Is25June              BOOLEAN DEFAULT 0,
    Is26June              BOOLEAN DEFAULT 0,
    Is27June              BOOLEAN DEFAULT 0,
    Is28June              BOOLEAN DEFAULT 0,
    Is29June              BOOLEAN DEFAULT 0,
    Is30June              BOOLEAN DEFAULT 0,
    Is18July              BOOLEAN DEFAULT 0,
    Is19July              BOOLEAN DEFAULT 0,
    Is20July              BOOLEAN DEFAULT 0,
    Is21July              BOOLEAN DEFAULT 0,
    Is22July              BOOLEAN DEFAULT 0,
    Is23July              BOOLEAN DEFAULT 0,
    Is24July              BOOLEAN DEFAULT 0,
    Is25July              BOOLEAN DEFAULT 0,
    Is26July              BOOLEAN DEFAULT 0,
    Is27July              BOOLEAN DEFAULT 0,
    Is28July              BOOLEAN DEFAULT 0,
    Is29July              BOOLEAN DEFAULT 0,
    Is30July              BOOLEAN DEFAULT 0,
    Is18Aug               BOOLEAN DEFAULT 0,
    Is19Aug               BOOLEAN DEFAULT 0,
    Is20Aug               BOOLEAN DEFAULT 0,
    Is21Aug               BOOLEAN DEFAULT 0,
    Is22Aug               BOOLEAN DEFAULT 0,
    Is23Aug               BOOLEAN DEFAULT 0,
    Is24Aug               BOOLEAN DEFAULT 0,
    Is25Aug               BOOLEAN DEFAULT 0,
    Is26Aug               BOOLEAN DEFAULT 0,
    Is27Aug               BOOLEAN DEFAULT 0,
    Is28Aug               BOOLEAN DEFAULT 0,
    Is29Aug               BOOLEAN DEFAULT 0,
    Is30Aug               BOOLEAN DEFAULT 0,
    Is18Sep               BOOLEAN DEFAULT 0,
    Is19Sep               BOOLEAN DEFAULT 0,
    Is20Sep               BOOLEAN DEFAULT 0,
    Is21Sep               BOOLEAN DEFAULT 0,
    Is22Sep               BOOLEAN DEFAULT 0,
    Is23Sep               BOOLEAN DEFAULT 0,
    Is24Sep               BOOLEAN DEFAULT 0,
    Is25Sep               BOOLEAN DEFAULT 0,
    Is26Sep               BOOLEAN DEFAULT 0,
    Is27Sep               BOOLEAN DEFAULT 0,
    Is28Sep               BOOLEAN DEFAULT 0,
    Is29Sep               BOOLEAN DEFAULT 0,
    Is30Sep               BOOLEAN DEFAULT 0,
    Is18Oct               BOOLEAN DEFAULT 0,
    Is19Oct               BOOLEAN DEFAULT 0,
    Is20Oct               BOOLEAN DEFAULT 0,
    Is21Oct               BOOLEAN DEFAULT 0,
    Is22Oct               BOOLEAN DEFAULT 0,
    Is23Oct               BOOLEAN DEFAULT 0,
    Is24Oct               BOOLEAN DEFAULT 0,
    Is25Oct               BOOLEAN DEFAULT 0,
    Is26Oct               BOOLEAN DEFAULT 0,
    Is27Oct               BOOLEAN DEFAULT 0,
    Is28Oct               BOOLEAN DEFAULT 0,
    Is29Oct               BOOLEAN DEFAULT 0,
    Is30Oct               BOOLEAN DEFAULT 0,
    Is18Nov               BOOLEAN DEFAULT 0,
    Is19Nov               BOOLEAN DEFAULT 0,
    Is20Nov               BOOLEAN DEFAULT 0,
    Is21Nov               BOOLEAN DEFAULT 0,
    Is22Nov               BOOLEAN DEFAULT 0,
    Is23Nov               BOOLEAN DEFAULT 0,
    Is24Nov               BOOLEAN DEFAULT 0,
    Is25Nov               BOOLEAN DEFAULT 0,
    Is26Nov               BOOLEAN DEFAULT 0,
    Is27Nov               BOOLEAN DEFAULT 0,
    Is28Nov               BOOLEAN DEFAULT 0,
    Is29Nov               BOOLEAN DEFAULT 0,
    Is30Nov               BOOLEAN DEFAULT 0,
    Is18Dec               BOOLEAN DEFAULT 0,
    Is19Dec               BOOLEAN DEFAULT 0,
    Is20Dec               BOOLEAN DEFAULT 0,
    Is21Dec               BOOLEAN DEFAULT 0,
    Is22Dec               BOOLEAN DEFAULT 0,
    Is23Dec               BOOLEAN DEFAULT 0,
    Is24Dec               BOOLEAN DEFAULT 0,
    Is25Dec               BOOLEAN DEFAULT 0,
    Is26Dec               BOOLEAN DEFAULT 0,
    Is27Dec               BOOLEAN DEFAULT 0,
    Is28Dec               BOOLEAN DEFAULT 0,
    Is29Dec               BOOLEAN DEFAULT 0,
    Is30Dec               BOOLEAN DEFAULT 0,
    IsVoid                BOOLEAN DEFAULT 0,
    IsCorrected           BOOLEAN DEFAULT 0,
    TaxYear               INTEGER,
    IsFinished            BOOLEAN DEFAULT 0,
    IsCOVERAGE            BOOLEAN DEFAULT 0,
    IsPrinted             BOOLEAN DEFAULT 0,
    IsEFile               BOOLEAN DEFAULT 0,
    CurrentAge            TEXT,
    ZipCodeAllMonths      TEXT,
    ZipCodeJan            TEXT,
    ZipCodeFeb            TEXT,
    ZipCodeMar            TEXT,
    ZipCodeApr            TEXT,
    ZipCodeMay            TEXT,
    ZipCodeJune           TEXT,
    ZipCodeJuly           TEXT,
    ZipCodeAug            TEXT,
    ZipCodeSep            TEXT,
    ZipCodeOct            TEXT,
    ZipCodeNov            TEXT,
    ZipCodeDec            TEXT
);
CREATE TRIGGER IF NOT EXISTS IrsFormData1095C_SetPayer AFTER INSERT ON IrsFormData1095C WHEN NEW.FilerId IS NULL BEGIN
    UPDATE IrsFormData1095C SET FilerId = COALESCE(FilerId, (SELECT FilerId FROM Recipient WHERE Id = NEW.RecipientId))
     WHERE Id = NEW.Id;
END;"

   Private Const Form1094CTable As String = "CREATE TABLE IF NOT EXISTS IrsFormData1094C (
    Id                            INTEGER PRIMARY KEY AUTOINCREMENT,
    FilerId                       INTEGER,
    ProviderName                  TEXT,
    ProviderEin                   TEXT,
    ProviderStreet                TEXT,
    ProviderCity                  TEXT,
    ProviderState                 TEXT,
    ProviderPostal                TEXT,
    ProviderContactFirstName      TEXT,
    ProviderPhone                 TEXT,
    TotalFormCount                TEXT,
    IsAuthoritative               BOOLEAN DEFAULT 0,
    TotalFormForALE               TEXT,
    IsMemberALEgroup              BOOLEAN DEFAULT 0,
    IsQualifyingOffer             BOOLEAN DEFAULT 0,
    IsSection4980h                BOOLEAN DEFAULT 0,
    Is98percent                   BOOLEAN DEFAULT 0,
    ContactTitle                  TEXT,
    P3AllMonthsEssentialOffer     BOOLEAN DEFAULT 0,
    P3AllMonthsSection4980hCount  TEXT,
    P3AllMonthsALEmemberCount     TEXT,
    P3AllMonthsAggregatedGroup    BOOLEAN DEFAULT 0,
    P3AllMonthsSection4980hRelief BOOLEAN DEFAULT 0,
    P3JanEssentialOffer           TEXT,
    P3JanSection4980hCount        TEXT,
    P3JanALEmemberCount           TEXT,
    P3JanAggregatedGroup          TEXT,
    P3JanSection4980hRelief       TEXT,
    P3FebEssentialOffer           TEXT,
    P3FebSection4980hCount        TEXT,
    P3FebALEmemberCount           TEXT,
    P3FebAggregatedGroup          TEXT,
    P3FebSection4980hRelief       TEXT,
    P3MarEssentialOffer           TEXT,
    P3MarSection4980hCount        TEXT,
    P3MarALEmemberCount           TEXT,
    P3MarAggregatedGroup          TEXT,
    P3MarSection4980hRelief       TEXT,
    P3AprilEssentialOffer         TEXT,
    P3AprilSection4980hCount      TEXT,
    P3AprilALEmemberCount         TEXT,
    P3AprilAggregatedGroup        TEXT,
    P3AprilSection4980hRelief     TEXT,
    P3MayEssentialOffer           TEXT,
    P3MaySection4980hCount        TEXT,
    P3MayALEmemberCount           TEXT,
    P3MayAggregatedGroup          TEXT,
    P3MaySection4980hRelief       TEXT,
    P3JuneEssentialOffer          TEXT,
    P3JuneSection4980hCount       TEXT,
    P3JuneALEmemberCount          TEXT,
    P3JuneAggregatedGroup         TEXT,
    P3JuneSection4980hRelief      TEXT,
    P3JulyEssentialOffer          TEXT,
    P3JulySection4980hCount       TEXT,
    P3JulyALEmemberCount          TEXT,
    P3JulyAggregatedGroup         TEXT,
    P3JulySection4980hRelief      TEXT,
    P3AugEssentialOffer           TEXT,
    P3AugSection4980hCount        TEXT,
    P3AugALEmemberCount           TEXT,
    P3AugAggregatedGroup          TEXT,
    P3AugSection4980hRelief       TEXT,
    P3SepEssentialOffer           TEXT,
    P3SepSection4980hCount        TEXT,
    P3SepALEmemberCount           TEXT,
    P3SepAggregatedGroup          TEXT,
    P3SepSection4980hRelief       TEXT,
    P3OctEssentialOffer           TEXT,
    P3OctSection4980hCount        TEXT,
    P3OctALEmemberCount           TEXT,
    P3OctAggregatedGroup          TEXT,
    P3OctSection4980hRelief       TEXT,
    P3NovEssentialOffer           TEXT,
    P3NovSection4980hCount        TEXT,
    P3NovALEmemberCount           TEXT,
    P3NovAggregatedGroup          TEXT,
    P3NovSection4980hRelief       TEXT,
    P3DecEssentialOffer           TEXT,
    P3DecSection4980hCount        TEXT,
    P3DecALEmemberCount           TEXT,
    P3DecAggregatedGroup          TEXT,
    P3DecSection4980hRelief       TEXT,
    P4L36Name                     TEXT,
    P4L37Name                     TEXT,
    P4L38Name                     TEXT,
    P4L39Name                     TEXT,
    P4L40Name                     TEXT,
    P4L41Name                     TEXT,
    P4L42Name                     TEXT,
    P4L43Name                     TEXT,
    P4L44Name                     TEXT,
    P4L45Name                     TEXT,
    P4L46Name                     TEXT,
    P4L47Name                     TEXT,
    P4L48Name                     TEXT,
    P4L49Name                     TEXT,
    P4L50Name                     TEXT,
    P4L51Name                     TEXT,
    P4L52Name                     TEXT,
    P4L53Name                     TEXT,
    P4L54Name                     TEXT,
    P4L55Name                     TEXT,
    P4L56Name                     TEXT,
    P4L57Name                     TEXT,
    P4L58Name                     TEXT,
    P4L59Name                     TEXT,
    P4L60Name                     TEXT,
    P4L61Name                     TEXT,
    P4L62Name                     TEXT,
    P4L63Name                     TEXT,
    P4L64Name                     TEXT,
    P4L65Name                     TEXT,
    P4L36EIN                      TEXT,
    P4L37EIN                      TEXT,
    P4L38EIN                      TEXT,
    P4L39EIN                      TEXT,
    P4L40EIN                      TEXT,
    P4L41EIN                      TEXT,
    P4L42EIN                      TEXT,
    P4L43EIN                      TEXT,
    P4L44EIN                      TEXT,
    P4L45EIN                      TEXT,
    P4L46EIN                      TEXT,
    P4L47EIN                      TEXT,
    P4L48EIN                      TEXT,
    P4L49EIN                      TEXT,
    P4L50EIN                      TEXT,
    P4L51EIN                      TEXT,
    P4L52EIN                      TEXT,
    P4L53EIN                      TEXT,
    P4L54EIN                      TEXT,
    P4L55EIN                      TEXT,
    P4L56EIN                      TEXT,
    P4L57EIN                      TEXT,
    P4L58EIN                      TEXT,
    P4L59EIN                      TEXT,
    P4L60EIN                      TEXT,
    P4L61EIN                      TEXT,
    P4L62EIN                      TEXT,
    P4L63EIN                      TEXT,
    P4L64EIN                      TEXT,
    P4L65EIN                      TEXT,
    IsCorrected                   BOOLEAN DEFAULT 0,
    FILING                        TEXT,
    IsReserved                    BOOLEAN DEFAULT 0,
    ProviderReserved              BOOLEAN DEFAULT 0,
    ProviderContactMI             TEXT,
    ProviderContactLastName       TEXT,
    ProviderContactSuffix         TEXT,
    FilerContactFirstName         TEXT,
    FilerContactMI                TEXT,
    FilerContactLastName          TEXT,
    FilerContactSuffix            TEXT
);"

   Private Const View1098 As String = "CREATE VIEW viewForm1098PerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.PropertyDesc1           AS DESC1,
       f.PropertyDesc2           AS DESC2,
       f.PropertyDesc3           AS DESC3,
       f.PropertyDesc4           AS DESC4,
       f.AmtInsurance            AS INSURANCE,
       f.AmtMortgageInterest     AS INTEREST,
       f.NumberOfMortgage        AS NUMBERMORTGAGE,
       f.AmtOutstanding          AS OutstandingMortgage,
       f.AmtOverPaid             AS OVERPAID,
       f.AmtPointPaid            AS POINTPAID,
       f.IsSameAddress           AS SameAddress,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.AmtMortgageInterest     AS AmtMortgageInterest,
       f.AmtOutstanding          AS AmtOutstanding,
       f.AmtOverPaid             AS AmtOverPaid,
       f.AmtInsurance            AS AmtInsurance,
       f.AmtPointPaid            AS AmtPointPaid,
       f.PropertyDesc1           AS PropertyDesc1,
       f.PropertyDesc2           AS PropertyDesc2,
       f.PropertyDesc3           AS PropertyDesc3,
       f.PropertyDesc4           AS PropertyDesc4,
       f.NumberOfMortgage        AS NumberOfMortgage,
       f.Other1                  AS Other1,
       f.Other2                  AS Other2,
       f.IsSameAddress           AS IsSameAddress,
       f.IsVoid                  AS IsVoid,
       f.OriginationDate         AS OriginationDate,
       f.TaxYear                 AS TaxYear,
       f.IsPrinted               AS IsPrinted,
       f.IsEFile                 AS IsEFile,
       f.IsFinished              AS IsFinished,
       f.IsCorrected             AS IsCorrected,
       f.AccountNumber           AS AccountNumber,
       f.AcquisitionDate         AS AcquisitionDate
  FROM IrsFormData1098 f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1098E As String = "CREATE VIEW viewForm1098ePerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.IsFeeIncluded           AS FeeIncluded,
       f.AmtLoanInterest         AS INTEREST,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.AccountNumber           AS AccountNumber,
       f.AmtLoanInterest         AS AmtLoanInterest,
       f.IsFeeIncluded           AS IsFeeIncluded,
       f.IsEFile                 AS IsEFile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted
  FROM IrsFormData1098E f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1098T As String = "CREATE VIEW viewForm1098tPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.AmtAdjustments          AS Adjusted,
       f.AmtGrants               AS Grants,
       f.AmtTuition              AS Tuition,
       f.IsSolicitedTIN          AS IsValidSsn,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.IsEFile                 AS IsEFile,
       f.AmtTuition              AS AmtTuition,
       f.AmtAdjustments          AS AmtAdjustments,
       f.AmtGrants               AS AmtGrants,
       f.AmtAdjustPriorYear      AS AmtAdjustPriorYear,
       f.AmtRefund               AS AmtRefund,
       f.IsAcademicPeriod        AS IsAcademicPeriod,
       f.IsHalfTime              AS IsHalfTime,
       f.IsGraduate              AS IsGraduate,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.IsCorrected             AS IsCorrected,
       f.AccountNumber           AS AccountNumber,
       f.IsSolicitedTIN          AS IsSolicitedTIN
  FROM IrsFormData1098t f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099A As String = "CREATE VIEW viewForm1099aPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.AmtBalance              AS Balance,
       f.AmtFairMarket           AS FairMarket,
       f.IsLiabilities           AS Liabilities,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.AcquisitionDate         AS AcquisitionDate,
       f.AmtBalance              AS AmtBalance,
       f.AmtFairMarket           AS AmtFairMarket,
       f.IsLiabilities           AS IsLiabilities,
       f.Desc1                   AS Desc1,
       f.Desc2                   AS Desc2,
       f.Desc3                   AS Desc3,
       f.IsVoid                  AS IsVoid,
       f.TaxYear                 AS TaxYear,
       f.IsPrinted               AS IsPrinted,
       f.IsEfile                 AS IsEfile,
       f.IsFinished              AS IsFinished,
       f.IsCorrected             AS IsCorrected,
       f.AccountNumber           AS AccountNumber
  FROM IrsFormData1099A f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const Totals1099A As String = "CREATE VIEW IrsForm1099aTotals AS
SELECT fil.Id                 AS Id,
       pb.TaxId               AS FEDERALID,
       pb.EntityName1         AS P_NAME,
       pb.EntityName2         AS P_NAME2,
       COUNT(f.Id)            AS TotalForms,
       TOTAL(f.AmtBalance)    AS AmtBalance,
       TOTAL(f.AmtFairMarket) AS AmtFairMarket
  FROM IrsFormData1099A f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId
 GROUP BY fil.Id, pb.TaxId, pb.EntityName1, pb.EntityName2;"

   Private Const View1099B As String = "CREATE VIEW viewForm1099bPerRecipientPerFiler AS
SELECT f.Id                       AS Id,
       fil.Id                     AS CompFedId,
       pb.TaxId                   AS FEDERALID,
       pb.EntityName1             AS P_NAME,
       pb.EntityName2             AS P_NAME2,
       pb.PersNameFirst           AS P_firstname,
       pb.PersNameLast            AS P_lastname,
       pb.AddressStreetLine1      AS P_ADDRLN1,
       pb.AddressStreetLine2      AS P_ADDRLN2,
       pb.AddressCity             AS FilerCity,
       pb.AddressStateOrProvince  AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                   AS Phone,
       pb.CompContactName         AS CompContactName,
       pb.CompContactEmail        AS CompContactEmail,
       pb.CompKindOfPayer         AS CompKindOfPayer,
       pb.CompKindOfEmployer      AS CompKindOfEmployer,
       r.Id                       AS PERSID,
       rb.TaxId                   AS R_SSN,
       rb.PersNameFirst           AS R_FNAME,
       rb.PersNameMiddle          AS R_MNAME,
       rb.PersNameLast            AS R_LNAME,
       rb.PersNameSuffix          AS R_SUFFIX,
       rb.EntityName2             AS R_NAME2,
       rb.EntityName1             AS R_OTHER,
       rb.AddressStreetLine1      AS RecAddress1,
       rb.AddressStreetLine2      AS RecAddress2,
       rb.AddressCity             AS RecCity,
       rb.AddressStateOrProvince  AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                   AS RecPhone,
       rb.EMail                   AS RecEmail,
       rb.IsTaxIdSSN              AS IsTaxIdSSN,
       f.ClientId                 AS ID_CLIENT,
       f.AccountNumber            AS ACCT_NO,
       f.IsFinished               AS FINISHED,
       f.IsSecondTaxIdNoted       AS TIN_2,
       f.IsFATCA                  AS FATCA,
       f.AmtAggregateProfit       AS AggregateProfit,
       f.AmtBartering             AS Bartering,
       f.IsCollectibles           AS Collectibles,
       f.AmtCost                  AS Costs,
       f.AmtCurrentClosedContract AS CurrentClosedContract,
       f.AmtCurrentOpenContract   AS CurrentOpenContract,
       f.AmtFederalTax            AS FedTax,
       f.IsGrossProceeds          AS GrossProceeds,
       f.IsIrsReported            AS IrsReported,
       f.IsLongTerm               AS LongTerm,
       f.IsLossNotAllowed         AS LossNotAllowed,
       f.AmtMarketDiscount        AS Market,
       f.IsNetProceeds            AS NetProceeds,
       f.IsNoncovered             AS Noncovered,
       f.IsOrdinary               AS Ordinary,
       f.AmtPriorOpenContract     AS PriorOpenContract,
       f.AmtProceeds              AS Proceeds,
       f.IsQOF                    AS QOF,
       f.IsShortTerm              AS ShortTerm,
       f.StateTaxWithheld1        AS StateTax1,
       f.StateTaxWithheld2        AS StateTax2,
       f.AmtWashSales             AS WashSales,
       f.RecipientId              AS RecipientId,
       f.ClientId                 AS ClientId,
       f.FilerId                  AS FilerId,
       f.RecipientIrsFormDataId   AS RecipientIrsFormDataId,
       f.AccountNumber            AS AccountNumber,
       f.CUSIP                    AS CUSIP,
       f.IsFATCA                  AS IsFATCA,
       f.IsSecondTaxIdNoted       AS IsSecondTaxIdNoted,
       f.PropertyDescription      AS PropertyDescription,
       f.DateAcquired             AS DateAcquired,
       f.DateSold                 AS DateSold,
       f.AmtProceeds              AS AmtProceeds,
       f.AmtCost                  AS AmtCost,
       f.AmtMarketDiscount        AS AmtMarketDiscount,
       f.AmtWashSales             AS AmtWashSales,
       f.IsShortTerm              AS IsShortTerm,
       f.IsLongTerm               AS IsLongTerm,
       f.IsOrdinary               AS IsOrdinary,
       f.IsIrsReported            AS IsIrsReported,
       f.AmtFederalTax            AS AmtFederalTax,
       f.IsNoncovered             AS IsNoncovered,
       f.IsGrossProceeds          AS IsGrossProceeds,
       f.IsNetProceeds            AS IsNetProceeds,
       f.IsLossNotAllowed         AS IsLossNotAllowed,
       f.AmtCurrentClosedContract AS AmtCurrentClosedContract,
       f.AmtPriorOpenContract     AS AmtPriorOpenContract,
       f.AmtCurrentOpenContract   AS AmtCurrentOpenContract,
       f.StateTaxWithheld2        AS StateTaxWithheld2,
       f.AmtAggregateProfit       AS AmtAggregateProfit,
       f.IsCollectibles           AS IsCollectibles,
       f.State1                   AS State1,
       f.State2                   AS State2,
       f.AmtBartering             AS AmtBartering,
       f.StateIdNo1               AS StateIdNo1,
       f.StateIdNo2               AS StateIdNo2,
       f.StateTaxWithheld1        AS StateTaxWithheld1,
       f.IsEfile                  AS IsEfile,
       f.IsCorrected              AS IsCorrected,
       f.TaxYear                  AS TaxYear,
       f.IsFinished               AS IsFinished,
       f.IsVoid                   AS IsVoid,
       f.IsPrinted                AS IsPrinted,
       f.FORM8949CodeDescription  AS FORM8949CodeDescription,
       f.FORM8949Code             AS FORM8949Code,
       f.IsQOF                    AS IsQOF
  FROM IrsFormData1099b f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099C As String = "CREATE VIEW viewForm1099cPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.AmtInterest             AS Interest,
       f.AmtFairMarket           AS Market,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.AccountNumber           AS AccountNumber,
       f.EventDate               AS EventDate,
       f.AmtDebt                 AS AmtDebt,
       f.AmtInterest             AS AmtInterest,
       f.Description1            AS Description1,
       f.Description2            AS Description2,
       f.IsLiable                AS IsLiable,
       f.EventCode               AS EventCode,
       f.AmtFairMarket           AS AmtFairMarket,
       f.IsEFile                 AS IsEFile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted
  FROM IrsFormData1099c f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const ViewDetails1099Div As String = "CREATE VIEW viewForm1099divPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.IsSecondTaxIdNoted      AS TIN_2,
       f.IsFATCA                 AS FATCA,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.RecipientIrsFormDataId  AS RecipientIrsFormDataId,
       f.AccountNumber           AS AccountNumber,
       f.IsFATCA                 AS IsFATCA,
       f.IsSecondTaxIdNoted      AS IsSecondTaxIdNoted,
       f.AmtTotalDividends       AS AmtTotalDividends,
       f.AmtQualifiedDividends   AS AmtQualifiedDividends,
       f.AmtTotalCapital         AS AmtTotalCapital,
       f.AmtSec1250Gain          AS AmtSec1250Gain,
       f.AmtSec1202Gain          AS AmtSec1202Gain,
       f.AmtCollectibles         AS AmtCollectibles,
       f.AmtNonDividend          AS AmtNonDividend,
       f.AmtFederalTax           AS AmtFederalTax,
       f.AmtExpenses             AS AmtExpenses,
       f.AmtForeignTax           AS AmtForeignTax,
       f.CountryPossession       AS CountryPossession,
       f.AmtCashLiquidation      AS AmtCashLiquidation,
       f.AmtNonCashLiquidation   AS AmtNonCashLiquidation,
       f.AmtExemptInterest       AS AmtExemptInterest,
       f.AmtBondInterest         AS AmtBondInterest,
       f.State1                  AS State1,
       f.State2                  AS State2,
       f.StateIdNo1              AS StateIdNo1,
       f.StateIdNo2              AS StateIdNo2,
       f.StateTaxWithheld1       AS StateTaxWithheld1,
       f.StateTaxWithheld2       AS StateTaxWithheld2,
       f.IsEfile                 AS IsEfile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.AmtSection199A          AS AmtSection199A,
       f.AmtSec897Ordinary       AS AmtSec897Ordinary,
       f.AmtSec897Capital        AS AmtSec897Capital
  FROM IrsFormData1099Div f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099G As String = "CREATE VIEW viewForm1099gPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.IsSecondTaxIdNoted      AS TIN_2,
       f.AmtAgriculture          AS Agriculture,
       f.AmtFamilyLeave          AS FamilyLeave,
       f.AmtFederalTax           AS FederalTax,
       f.AmtGrants               AS Grants,
       f.AmtMarketGain           AS MarketGain,
       f.AmtRTAA                 AS RTAA,
       f.AmtStateRefunds         AS StateRefunds,
       f.AmtUnemployment         AS Unemployment,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.RecipientIrsFormDataId  AS RecipientIrsFormDataId,
       f.IsEfile                 AS IsEfile,
       f.AmtUnemployment         AS AmtUnemployment,
       f.AmtStateRefunds         AS AmtStateRefunds,
       f.Box2TaxYear             AS Box2TaxYear,
       f.AmtFederalTax           AS AmtFederalTax,
       f.AmtRTAA                 AS AmtRTAA,
       f.AmtGrants               AS AmtGrants,
       f.AmtAgriculture          AS AmtAgriculture,
       f.IsTradeIncome           AS IsTradeIncome,
       f.AmtMarketGain           AS AmtMarketGain,
       f.State1                  AS State1,
       f.State2                  AS State2,
       f.StateIdNo1              AS StateIdNo1,
       f.StateIdNo2              AS StateIdNo2,
       f.StateTaxWithheld1       AS StateTaxWithheld1,
       f.StateTaxWithheld2       AS StateTaxWithheld2,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.IsCorrected             AS IsCorrected,
       f.AccountNumber           AS AccountNumber,
       f.AmtFamilyLeave          AS AmtFamilyLeave,
       f.IsSecondTaxIdNoted      AS IsSecondTaxIdNoted,
       f.IsStateFiling1          AS IsStateFiling1,
       f.IsStateFiling2          AS IsStateFiling2
  FROM IrsFormData1099G f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const Totals1099G As String = "CREATE VIEW IrsForm1099gTotals AS
SELECT fil.Id                     AS Id,
       pb.TaxId                   AS FEDERALID,
       pb.EntityName1             AS P_NAME,
       pb.EntityName2             AS P_NAME2,
       COUNT(f.Id)                AS TotalForms,
       TOTAL(f.AmtUnemployment)   AS AmtUnemployment,
       TOTAL(f.AmtStateRefunds)   AS AmtStateRefunds,
       TOTAL(f.AmtFederalTax)     AS AmtFederalTax,
       TOTAL(f.AmtRTAA)           AS AmtRTAA,
       TOTAL(f.AmtGrants)         AS AmtGrants,
       TOTAL(f.AmtAgriculture)    AS AmtAgriculture,
       TOTAL(f.AmtMarketGain)     AS AmtMarketGain,
       TOTAL(f.StateTaxWithheld1) AS StateTaxWithheld1,
       TOTAL(f.StateTaxWithheld2) AS StateTaxWithheld2,
       TOTAL(f.AmtFamilyLeave)    AS AmtFamilyLeave
  FROM IrsFormData1099G f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId
 GROUP BY fil.Id, pb.TaxId, pb.EntityName1, pb.EntityName2;"

   Private Const View1099Int As String = "CREATE VIEW viewForm1099intPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.IsSecondTaxIdNoted      AS TIN_2,
       f.IsFATCA                 AS FATCA,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.RecipientIrsFormDataId  AS RecipientIrsFormDataId,
       f.AccountNumber           AS AccountNumber,
       f.IsFATCA                 AS IsFATCA,
       f.IsSecondTaxIdNoted      AS IsSecondTaxIdNoted,
       f.PayerRTN                AS PayerRTN,
       f.InterestIncome          AS InterestIncome,
       f.EarlyWithdrawal         AS EarlyWithdrawal,
       f.USSavingsAndTreas       AS USSavingsAndTreas,
       f.FederalIncome           AS FederalIncome,
       f.Investment              AS Investment,
       f.ForeignTax              AS ForeignTax,
       f.ForeignOrUSpossession   AS ForeignOrUSpossession,
       f.TaxExempt               AS TaxExempt,
       f.SpecifiedPrivate        AS SpecifiedPrivate,
       f.MarketDiscount          AS MarketDiscount,
       f.BondPremium             AS BondPremium,
       f.BondPremiumOnTreasury   AS BondPremiumOnTreasury,
       f.BondPremiumOnTaxExempt  AS BondPremiumOnTaxExempt,
       f.TaxExemptAndCUSIPNo     AS TaxExemptAndCUSIPNo,
       f.State1                  AS State1,
       f.State2                  AS State2,
       f.StateIdNo1              AS StateIdNo1,
       f.StateIdNo2              AS StateIdNo2,
       f.StateTaxWithheld1       AS StateTaxWithheld1,
       f.StateTaxWithheld2       AS StateTaxWithheld2,
       f.IsEFile                 AS IsEFile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.IsStateFiling1          AS IsStateFiling1,
       f.IsStateFiling2          AS IsStateFiling2
  FROM IrsFormData1099Int f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099Misc As String = "CREATE VIEW viewForm1099miscPerRecipientPerFiler AS
SELECT f.Id                             AS Id,
       fil.Id                           AS CompFedId,
       pb.TaxId                         AS FEDERALID,
       pb.EntityName1                   AS P_NAME,
       pb.EntityName2                   AS P_NAME2,
       pb.PersNameFirst                 AS P_firstname,
       pb.PersNameLast                  AS P_lastname,
       pb.AddressStreetLine1            AS P_ADDRLN1,
       pb.AddressStreetLine2            AS P_ADDRLN2,
       pb.AddressCity                   AS FilerCity,
       pb.AddressStateOrProvince        AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                         AS Phone,
       pb.CompContactName               AS CompContactName,
       pb.CompContactEmail              AS CompContactEmail,
       pb.CompKindOfPayer               AS CompKindOfPayer,
       pb.CompKindOfEmployer            AS CompKindOfEmployer,
       r.Id                             AS PERSID,
       rb.TaxId                         AS R_SSN,
       rb.PersNameFirst                 AS R_FNAME,
       rb.PersNameMiddle                AS R_MNAME,
       rb.PersNameLast                  AS R_LNAME,
       rb.PersNameSuffix                AS R_SUFFIX,
       rb.EntityName2                   AS R_NAME2,
       rb.EntityName1                   AS R_OTHER,
       rb.AddressStreetLine1            AS RecAddress1,
       rb.AddressStreetLine2            AS RecAddress2,
       rb.AddressCity                   AS RecCity,
       rb.AddressStateOrProvince        AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                         AS RecPhone,
       rb.EMail                         AS RecEmail,
       rb.IsTaxIdSSN                    AS IsTaxIdSSN,
       f.ClientId                       AS ID_CLIENT,
       f.AccountNumber                  AS ACCT_NO,
       f.IsFinished                     AS FINISHED,
       f.IsSecondTaxIdNoted             AS TIN_2,
       f.IsFATCA                        AS FATCA,
       f.AmtGrossProceedsPaidAttorney   AS ATTORNEYPAID,
       f.AmtCashTips                    AS CashTips,
       f.AmtCropInsuranceProceeds       AS CROP_INS,
       f.AmtSection409ADeferrals        AS Deferral409A,
       f.IsSoldResaleProducts5000Plus   AS DIR_SALES,
       f.AmtFederalIncomeTaxWithheld    AS FEDTX_WH,
       f.AmtFishingBoatProceeds         AS FISH_BOAT,
       f.AmtFishPurchased               AS FISHPURCHASED,
       f.AmtSection409AIncome           AS Income409A,
       f.AmtMedicalPayments             AS MED_PMTS,
       f.AmtOtherIncome                 AS OTHER_INC,
       f.AmtOverTime                    AS OverTime,
       f.StateCode01                    AS P_STATE1,
       f.StateCode02                    AS P_STATE2,
       f.PayerStateCode01               AS P_STATEID1,
       f.PayerStateCode02               AS P_STATEID2,
       f.AmtRent                        AS RENTS,
       f.AmtRoyalties                   AS ROYALTY,
       f.AmtIncomeState01               AS STATEINC1,
       f.AmtIncomeState02               AS STATEINC2,
       f.AmtTaxWithheldState01          AS STATETX1,
       f.AmtTaxWithheldState02          AS STATETX2,
       f.AmtSubstitutePayInLieuDivOrInt AS SUB_PMTS,
       f.RecipientId                    AS RecipientId,
       f.ClientId                       AS ClientId,
       f.FilerId                        AS FilerId,
       f.RecipientIrsFormDataId         AS RecipientIrsFormDataId,
       f.AccountNumber                  AS AccountNumber,
       f.IsFATCA                        AS IsFATCA,
       f.IsSecondTaxIdNoted             AS IsSecondTaxIdNoted,
       f.AmtRent                        AS AmtRent,
       f.AmtRoyalties                   AS AmtRoyalties,
       f.AmtOtherIncome                 AS AmtOtherIncome,
       f.AmtFederalIncomeTaxWithheld    AS AmtFederalIncomeTaxWithheld,
       f.AmtFishingBoatProceeds         AS AmtFishingBoatProceeds,
       f.AmtMedicalPayments             AS AmtMedicalPayments,
       f.IsSoldResaleProducts5000Plus   AS IsSoldResaleProducts5000Plus,
       f.AmtSubstitutePayInLieuDivOrInt AS AmtSubstitutePayInLieuDivOrInt,
       f.AmtCropInsuranceProceeds       AS AmtCropInsuranceProceeds,
       f.AmtGrossProceedsPaidAttorney   AS AmtGrossProceedsPaidAttorney,
       f.AmtSection409ADeferrals        AS AmtSection409ADeferrals,
       f.AmtCashTips                    AS AmtCashTips,
       f.TTOC1                          AS TTOC1,
       f.TTOC2                          AS TTOC2,
       f.AmtOverTime                    AS AmtOverTime,
       f.AmtSection409AIncome           AS AmtSection409AIncome,
       f.AmtTaxWithheldState01          AS AmtTaxWithheldState01,
       f.StateCode01                    AS StateCode01,
       f.PayerStateCode01               AS PayerStateCode01,
       f.IsStateFiling1                 AS IsStateFiling1,
       f.AmtIncomeState01               AS AmtIncomeState01,
       f.AmtTaxWithheldState02          AS AmtTaxWithheldState02,
       f.StateCode02                    AS StateCode02,
       f.PayerStateCode02               AS PayerStateCode02,
       f.IsStateFiling2                 AS IsStateFiling2,
       f.AmtIncomeState02               AS AmtIncomeState02,
       f.IsCorrected                    AS IsCorrected,
       f.TaxYear                        AS TaxYear,
       f.IsFinished                     AS IsFinished,
       f.IsVoid                         AS IsVoid,
       f.IsPrinted                      AS IsPrinted,
       f.IsEFile                        AS IsEFile,
       f.AmtFishPurchased               AS AmtFishPurchased
  FROM IrsFormData1099Misc f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099Nec As String = "CREATE VIEW viewForm1099NecPerRecipientPerFiler AS
SELECT f.Id                           AS Id,
       fil.Id                         AS CompFedId,
       pb.TaxId                       AS FEDERALID,
       pb.EntityName1                 AS P_NAME,
       pb.EntityName2                 AS P_NAME2,
       pb.PersNameFirst               AS P_firstname,
       pb.PersNameLast                AS P_lastname,
       pb.AddressStreetLine1          AS P_ADDRLN1,
       pb.AddressStreetLine2          AS P_ADDRLN2,
       pb.AddressCity                 AS FilerCity,
       pb.AddressStateOrProvince      AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                       AS Phone,
       pb.CompContactName             AS CompContactName,
       pb.CompContactEmail            AS CompContactEmail,
       pb.CompKindOfPayer             AS CompKindOfPayer,
       pb.CompKindOfEmployer          AS CompKindOfEmployer,
       r.Id                           AS PERSID,
       rb.TaxId                       AS R_SSN,
       rb.PersNameFirst               AS R_FNAME,
       rb.PersNameMiddle              AS R_MNAME,
       rb.PersNameLast                AS R_LNAME,
       rb.PersNameSuffix              AS R_SUFFIX,
       rb.EntityName2                 AS R_NAME2,
       rb.EntityName1                 AS R_OTHER,
       rb.AddressStreetLine1          AS RecAddress1,
       rb.AddressStreetLine2          AS RecAddress2,
       rb.AddressCity                 AS RecCity,
       rb.AddressStateOrProvince      AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                       AS RecPhone,
       rb.EMail                       AS RecEmail,
       rb.IsTaxIdSSN                  AS IsTaxIdSSN,
       f.ClientId                     AS ID_CLIENT,
       f.AccountNumber                AS ACCT_NO,
       f.IsFinished                   AS FINISHED,
       f.IsSecondTaxIdNoted           AS TIN_2,
       f.IsFATCA                      AS FATCA,
       f.AmtCashTips                  AS CashTips,
       f.IsSoldResaleProducts5000Plus AS DIR_SALES,
       f.AmtFederalIncomeTaxWithheld  AS FEDTX_WH,
       f.AmtNonECompensation          AS Non_Emp,
       f.AmtOverTime                  AS OverTime,
       f.StateCode01                  AS P_STATE1,
       f.StateCode02                  AS P_STATE2,
       f.PayerStateCode01             AS P_STATEID1,
       f.PayerStateCode02             AS P_STATEID2,
       f.AmtExcessGoldParachutePmt    AS PARACHUTE,
       f.AmtIncomeState01             AS STATEINC1,
       f.AmtIncomeState02             AS STATEINC2,
       f.AmtTaxWithheldState01        AS STATETX1,
       f.AmtTaxWithheldState02        AS STATETX2,
       f.RecipientId                  AS RecipientId,
       f.ClientId                     AS ClientId,
       f.FilerId                      AS FilerId,
       f.RecipientIrsFormDataId       AS RecipientIrsFormDataId,
       f.AccountNumber                AS AccountNumber,
       f.IsSoldResaleProducts5000Plus AS IsSoldResaleProducts5000Plus,
       f.IsSecondTaxIdNoted           AS IsSecondTaxIdNoted,
       f.AmtNonECompensation          AS AmtNonECompensation,
       f.AmtExcessGoldParachutePmt    AS AmtExcessGoldParachutePmt,
       f.AmtFederalIncomeTaxWithheld  AS AmtFederalIncomeTaxWithheld,
       f.AmtTaxWithheldState01        AS AmtTaxWithheldState01,
       f.StateCode01                  AS StateCode01,
       f.PayerStateCode01             AS PayerStateCode01,
       f.IsStateFiling1               AS IsStateFiling1,
       f.AmtIncomeState01             AS AmtIncomeState01,
       f.AmtTaxWithheldState02        AS AmtTaxWithheldState02,
       f.StateCode02                  AS StateCode02,
       f.PayerStateCode02             AS PayerStateCode02,
       f.IsStateFiling2               AS IsStateFiling2,
       f.AmtIncomeState02             AS AmtIncomeState02,
       f.IsCorrected                  AS IsCorrected,
       f.TaxYear                      AS TaxYear,
       f.IsFinished                   AS IsFinished,
       f.IsVoid                       AS IsVoid,
       f.IsPrinted                    AS IsPrinted,
       f.IsEFile                      AS IsEFile,
       f.IsFATCA                      AS IsFATCA,
       f.AmtCashTips                  AS AmtCashTips,
       f.TTOC1                        AS TTOC1,
       f.TTOC2                        AS TTOC2,
       f.AmtOverTime                  AS AmtOverTime
  FROM IrsFormData1099Nec f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099Patr As String = "CREATE VIEW viewForm1099PatrPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.IsSecondTaxIdNoticed    AS TIN_2,
       f.IsSecondTaxIdNoticed    AS IsSecondNoticed,
       f.AmtAdjustment           AS Adjustment,
       f.AmtDomestic             AS Domestic,
       f.AmtFederalTax           AS FederalTax,
       f.AmtInvestment           AS Investment,
       f.AmtNonPatronage         AS NonPatronage,
       f.AmtPatronage            AS Patronage,
       f.AmtPerUnit              AS PerUnit,
       f.AmtQualifiedPayment     AS QualifiedPayment,
       f.AmtRedemption           AS Redemption,
       f.AmtWorkCredit           AS WorkCredit,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.IsEfile                 AS IsEfile,
       f.IsSecondTaxIdNoticed    AS IsSecondTaxIdNoticed,
       f.AmtPatronage            AS AmtPatronage,
       f.AmtNonPatronage         AS AmtNonPatronage,
       f.AmtPerUnit              AS AmtPerUnit,
       f.AmtFederalTax           AS AmtFederalTax,
       f.AmtRedemption           AS AmtRedemption,
       f.AmtDomestic             AS AmtDomestic,
       f.AmtQualifiedPayment     AS AmtQualifiedPayment,
       f.AmtAdjustment           AS AmtAdjustment,
       f.AmtInvestment           AS AmtInvestment,
       f.AmtWorkCredit           AS AmtWorkCredit,
       f.AmtOtherCredits         AS AmtOtherCredits,
       f.OtherCredits            AS OtherCredits,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.IsCorrected             AS IsCorrected,
       f.AccountNumber           AS AccountNumber,
       f.IsCoop                  AS IsCoop,
       f.AmtNonqualified         AS AmtNonqualified
  FROM IrsFormData1099Patr f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099R As String = "CREATE VIEW viewForm1099rPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.IsFATCA                 AS FATCA,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.RecipientIrsFormDataId  AS RecipientIrsFormDataId,
       f.AccountNumber           AS AccountNumber,
       f.IsFATCA                 AS IsFATCA,
       f.AmtGrossDistribution    AS AmtGrossDistribution,
       f.AmtTaxable              AS AmtTaxable,
       f.IsNotDetermined         AS IsNotDetermined,
       f.IsTotalDistribution     AS IsTotalDistribution,
       f.AmtCapitalGain          AS AmtCapitalGain,
       f.AmtFederalTax           AS AmtFederalTax,
       f.AmtInsurance            AS AmtInsurance,
       f.AmtSecurities           AS AmtSecurities,
       f.DistributionCode        AS DistributionCode,
       f.IsIRASEPSIMPLE          AS IsIRASEPSIMPLE,
       f.AmtOther                AS AmtOther,
       f.PercentOther            AS PercentOther,
       f.YourPercentage          AS YourPercentage,
       f.AmtTotalContribution    AS AmtTotalContribution,
       f.AmtToIRR                AS AmtToIRR,
       f.FirstYearOfRoth         AS FirstYearOfRoth,
       f.StateTaxWithheld1       AS StateTaxWithheld1,
       f.StateTaxWithheld2       AS StateTaxWithheld2,
       f.StateIdNo1              AS StateIdNo1,
       f.StateIdNo2              AS StateIdNo2,
       f.StateDistribution1      AS StateDistribution1,
       f.StateDistribution2      AS StateDistribution2,
       f.LocalTaxWithheld1       AS LocalTaxWithheld1,
       f.LocalTaxWithheld2       AS LocalTaxWithheld2,
       f.LocalDistribution1      AS LocalDistribution1,
       f.LocalDistribution2      AS LocalDistribution2,
       f.Local1                  AS Local1,
       f.Local2                  AS Local2,
       f.State1                  AS State1,
       f.State2                  AS State2,
       f.IsStateFiling1          AS IsStateFiling1,
       f.IsStateFiling2          AS IsStateFiling2,
       f.PaymentDate             AS PaymentDate,
       f.IsEFile                 AS IsEFile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.IsTrumpAccount          AS IsTrumpAccount,
       f.AmtEarningsExcess       AS AmtEarningsExcess
  FROM IrsFormData1099R f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1099S As String = "CREATE VIEW viewForm1099sPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.AccountNumber           AS AccountNumber,
       f.ClosingDate             AS ClosingDate,
       f.AmtGrossProceeds        AS AmtGrossProceeds,
       f.Description1            AS Description1,
       f.Description2            AS Description2,
       f.Description3            AS Description3,
       f.IsServices              AS IsServices,
       f.IsForeigner             AS IsForeigner,
       f.AmtRealEstateTax        AS AmtRealEstateTax,
       f.IsEFile                 AS IsEFile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.AmtCashProceeds         AS AmtCashProceeds,
       f.AmtDigitalProceeds      AS AmtDigitalProceeds,
       f.DigitalAssetCode        AS DigitalAssetCode,
       f.DigitalAssetName        AS DigitalAssetName,
       f.DigitalAssetNumber      AS DigitalAssetNumber,
       f.DigitalAssetDate        AS DigitalAssetDate
  FROM IrsFormData1099S f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View5498 As String = "CREATE VIEW viewForm5498PerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.AccountNumber           AS ACCT_NO,
       f.IsFinished              AS FINISHED,
       f.AmtAssetFairMarket      AS AssetFairMarket,
       f.AmtFairMarket           AS FairMarket,
       f.AmtIraContributions     AS IraContributions,
       f.AmtLifeInsurance        AS LifeInsurance,
       f.AmtPostponed            AS Postponed,
       f.AmtRecharacterized      AS Recharacterized,
       f.AmtRepayments           AS Repayments,
       f.AmtRollover             AS Rollover,
       f.AmtRothIraConversion    AS RothIraConversion,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.IsEFile                 AS IsEFile,
       f.AmtIraContributions     AS AmtIraContributions,
       f.AmtRollover             AS AmtRollover,
       f.AmtRothIraConversion    AS AmtRothIraConversion,
       f.AmtRecharacterized      AS AmtRecharacterized,
       f.AmtFairMarket           AS AmtFairMarket,
       f.AmtLifeInsurance        AS AmtLifeInsurance,
       f.IsIRA                   AS IsIRA,
       f.IsSEP                   AS IsSEP,
       f.IsSIMPLE                AS IsSIMPLE,
       f.IsRothIRA               AS IsRothIRA,
       f.AmtSEP                  AS AmtSEP,
       f.AmtSIMPLE               AS AmtSIMPLE,
       f.AmtRothIRA              AS AmtRothIRA,
       f.IsRMD                   AS IsRMD,
       f.DateRMD                 AS DateRMD,
       f.AmtRMD                  AS AmtRMD,
       f.AmtPostponed            AS AmtPostponed,
       f.YearPostponed           AS YearPostponed,
       f.CodePostponed           AS CodePostponed,
       f.AmtRepayments           AS AmtRepayments,
       f.CodeRepayments          AS CodeRepayments,
       f.AmtAssetFairMarket      AS AmtAssetFairMarket,
       f.CodeAsset               AS CodeAsset,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted,
       f.IsCorrected             AS IsCorrected,
       f.AccountNumber           AS AccountNumber
  FROM IrsFormData5498 f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const ViewW2G As String = "CREATE VIEW viewFormW2gPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.IsFinished              AS FINISHED,
       f.AmtFederalTax           AS FederalTax,
       f.AmtReportWinnings       AS ReportWinnings,
       f.AmtWagerWinnings        AS WagerWinnings,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.RecipientIrsFormDataId  AS RecipientIrsFormDataId,
       f.AmtReportWinnings       AS AmtReportWinnings,
       f.DateWon                 AS DateWon,
       f.WagerType               AS WagerType,
       f.AmtFederalTax           AS AmtFederalTax,
       f.TransactionName         AS TransactionName,
       f.RaceName                AS RaceName,
       f.AmtWagerWinnings        AS AmtWagerWinnings,
       f.CashierNumber           AS CashierNumber,
       f.WindowNumber            AS WindowNumber,
       f.FirstId                 AS FirstId,
       f.SecondId                AS SecondId,
       f.StateName               AS StateName,
       f.StateId                 AS StateId,
       f.StateWinnings           AS StateWinnings,
       f.StateTaxWithheld        AS StateTaxWithheld,
       f.LocalWinnings           AS LocalWinnings,
       f.LocalTaxWithheld        AS LocalTaxWithheld,
       f.LocalName               AS LocalName,
       f.IsEfile                 AS IsEfile,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsVoid                  AS IsVoid,
       f.IsPrinted               AS IsPrinted
  FROM IrsFormDataW2g f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const ViewW2 As String = "CREATE VIEW viewFormW2PerRecipientPerFiler AS
SELECT f.Id                       AS Id,
       fil.Id                     AS CompFedId,
       pb.TaxId                   AS FEDERALID,
       pb.EntityName1             AS P_NAME,
       pb.EntityName2             AS P_NAME2,
       pb.PersNameFirst           AS P_firstname,
       pb.PersNameLast            AS P_lastname,
       pb.AddressStreetLine1      AS P_ADDRLN1,
       pb.AddressStreetLine2      AS P_ADDRLN2,
       pb.AddressCity             AS FilerCity,
       pb.AddressStateOrProvince  AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                   AS Phone,
       pb.CompContactName         AS CompContactName,
       pb.CompContactEmail        AS CompContactEmail,
       pb.CompKindOfPayer         AS CompKindOfPayer,
       pb.CompKindOfEmployer      AS CompKindOfEmployer,
       r.Id                       AS PERSID,
       rb.TaxId                   AS R_SSN,
       rb.PersNameFirst           AS R_FNAME,
       rb.PersNameMiddle          AS R_MNAME,
       rb.PersNameLast            AS R_LNAME,
       rb.PersNameSuffix          AS R_SUFFIX,
       rb.EntityName2             AS R_NAME2,
       rb.EntityName1             AS R_OTHER,
       rb.AddressStreetLine1      AS RecAddress1,
       rb.AddressStreetLine2      AS RecAddress2,
       rb.AddressCity             AS RecCity,
       rb.AddressStateOrProvince  AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                   AS RecPhone,
       rb.EMail                   AS RecEmail,
       rb.IsTaxIdSSN              AS IsTaxIdSSN,
       f.ClientId                 AS ID_CLIENT,
       f.IsFinished               AS FINISHED,
       f.AmtAllocatedTips         AS ALLOC_TIPS,
       f.AmtDependentCareBenefits AS DEP_BENF,
       f.AmtFedIncomeTWH          AS FEDTX_WH,
       f.AmtMedicareWagesTips     AS MED_WAGES,
       f.AmtMedicareTWH           AS MEDTX_WH,
       f.AmtNonqualifiedPlans     AS NON_PLAN,
       f.AmtSSTips                AS SS_TIPS,
       f.AmtSSWages               AS SS_WAGES,
       f.AmtSSTWH                 AS SSTX_WH,
       f.AmtWages                 AS Wages,
       f.ControlNo                AS ACCT_NO,
       f.RecipientId              AS RecipientId,
       f.ClientId                 AS ClientId,
       f.FilerId                  AS FilerId,
       f.RecipientIrsFormDataId   AS RecipientIrsFormDataId,
       f.ControlNo                AS ControlNo,
       f.AmtWages                 AS AmtWages,
       f.AmtFedIncomeTWH          AS AmtFedIncomeTWH,
       f.AmtSSWages               AS AmtSSWages,
       f.AmtSSTWH                 AS AmtSSTWH,
       f.AmtMedicareWagesTips     AS AmtMedicareWagesTips,
       f.AmtMedicareTWH           AS AmtMedicareTWH,
       f.AmtSSTips                AS AmtSSTips,
       f.AmtAllocatedTips         AS AmtAllocatedTips,
       f.AmtDependentCareBenefits AS AmtDependentCareBenefits,
       f.AmtNonqualifiedPlans     AS AmtNonqualifiedPlans,
       f.CodeA                    AS CodeA,
       f.CodeB                    AS CodeB,
       f.CodeC                    AS CodeC,
       f.CodeD                    AS CodeD,
       f.AmtA                     AS AmtA,
       f.AmtB                     AS AmtB,
       f.AmtC                     AS AmtC,
       f.AmtD                     AS AmtD,
       f.IsStatutoryEmployee      AS IsStatutoryEmployee,
       f.IsRetirementPlan         AS IsRetirementPlan,
       f.IsThirdPartySickPay      AS IsThirdPartySickPay,
       f.OtherLine1               AS OtherLine1,
       f.OtherAmtLine1            AS OtherAmtLine1,
       f.OtherLine2               AS OtherLine2,
       f.OtherAmtLine2            AS OtherAmtLine2,
       f.OtherLine3               AS OtherLine3,
       f.OtherAmtLine3            AS OtherAmtLine3,
       f.StateCode1               AS StateCode1,
       f.StateCode2               AS StateCode2,
       f.StateId1                 AS StateId1,
       f.StateId2                 AS StateId2,
       f.AmtStateWages1           AS AmtStateWages1,
       f.AmtStateWages2           AS AmtStateWages2,
       f.AmtStateIncome1          AS AmtStateIncome1,
       f.AmtStateIncome2          AS AmtStateIncome2,
       f.AmtLocalWages1           AS AmtLocalWages1,
       f.AmtLocalWages2           AS AmtLocalWages2,
       f.AmtLocalIncome1          AS AmtLocalIncome1,
       f.AmtLocalIncome2          AS AmtLocalIncome2,
       f.LocalityName1            AS LocalityName1,
       f.LocalityName2            AS LocalityName2,
       f.IsVoid                   AS IsVoid,
       f.TaxYear                  AS TaxYear,
       f.IsFinished               AS IsFinished,
       f.IsPrinted                AS IsPrinted,
       f.IsEFile                  AS IsEFile,
       f.CodeAyear                AS CodeAyear,
       f.CodeBYear                AS CodeBYear,
       f.CodeCYear                AS CodeCYear,
       f.CodeDYear                AS CodeDYear,
       f.IsStateFiling1           AS IsStateFiling1,
       f.IsStateFiling2           AS IsStateFiling2,
       f.TTOC1                    AS TTOC1,
       f.TTOC2                    AS TTOC2,
       f.IsCorrected              AS IsCorrected
  FROM IrsFormDataW2 f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const View1095C As String = "CREATE VIEW viewForm1095CPerRecipientPerFiler AS
SELECT f.Id                      AS Id,
       fil.Id                    AS CompFedId,
       pb.TaxId                  AS FEDERALID,
       pb.EntityName1            AS P_NAME,
       pb.EntityName2            AS P_NAME2,
       pb.PersNameFirst          AS P_firstname,
       pb.PersNameLast           AS P_lastname,
       pb.AddressStreetLine1     AS P_ADDRLN1,
       pb.AddressStreetLine2     AS P_ADDRLN2,
       pb.AddressCity            AS FilerCity,
       pb.AddressStateOrProvince AS FilerState,
       CASE WHEN IFNULL(pb.AddressPostalCode, '') = '' AND IFNULL(pb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(pb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(pb.AddressPostalCode, '') END
           AS FilerZip,
       pb.Phone                  AS Phone,
       pb.CompContactName        AS CompContactName,
       pb.CompContactEmail       AS CompContactEmail,
       pb.CompKindOfPayer        AS CompKindOfPayer,
       pb.CompKindOfEmployer     AS CompKindOfEmployer,
       r.Id                      AS PERSID,
       rb.TaxId                  AS R_SSN,
       rb.PersNameFirst          AS R_FNAME,
       rb.PersNameMiddle         AS R_MNAME,
       rb.PersNameLast           AS R_LNAME,
       rb.PersNameSuffix         AS R_SUFFIX,
       rb.EntityName2            AS R_NAME2,
       rb.EntityName1            AS R_OTHER,
       rb.AddressStreetLine1     AS RecAddress1,
       rb.AddressStreetLine2     AS RecAddress2,
       rb.AddressCity            AS RecCity,
       rb.AddressStateOrProvince AS RecState,
       CASE WHEN IFNULL(rb.AddressPostalCode, '') = '' AND IFNULL(rb.AddressCountryCode, '') = '' THEN '' ELSE IFNULL(NULLIF(rb.AddressCountryCode, ''), 'US') || ', ' || IFNULL(rb.AddressPostalCode, '') END
           AS RecZip,
       rb.Phone                  AS RecPhone,
       rb.EMail                  AS RecEmail,
       rb.IsTaxIdSSN             AS IsTaxIdSSN,
       f.ClientId                AS ID_CLIENT,
       f.IsFinished              AS FINISHED,
       f.Id                      AS IdTax,
       f.RecipientId             AS RecipientId,
       f.ClientId                AS ClientId,
       f.FilerId                 AS FilerId,
       f.StartMonth              AS StartMonth,
       f.CoverageAllMonths       AS CoverageAllMonths,
       f.CoverageJan             AS CoverageJan,
       f.CoverageFeb             AS CoverageFeb,
       f.CoverageMar             AS CoverageMar,
       f.CoverageApril           AS CoverageApril,
       f.CoverageMay             AS CoverageMay,
       f.CoverageJune            AS CoverageJune,
       f.CoverageJuly            AS CoverageJuly,
       f.CoverageAug             AS CoverageAug,
       f.CoverageSep             AS CoverageSep,
       f.CoverageOct             AS CoverageOct,
       f.CoverageNov             AS CoverageNov,
       f.CoverageDec             AS CoverageDec,
       f.ContributionAllMonths   AS ContributionAllMonths,
       f.ContributionJan         AS ContributionJan,
       f.ContributionFeb         AS ContributionFeb,
       f.ContributionMar         AS ContributionMar,
       f.ContributionApril       AS ContributionApril,
       f.ContributionMay         AS ContributionMay,
       f.ContributionJune        AS ContributionJune,
       f.ContributionJuly        AS ContributionJuly,
       f.ContributionAug         AS ContributionAug,
       f.ContributionSep         AS ContributionSep,
       f.ContributionOct         AS ContributionOct,
       f.ContributionNov         AS ContributionNov,
       f.ContributionDec         AS ContributionDec,
       f.Section4980hAllMonths   AS Section4980hAllMonths,
       f.Section4980hJan         AS Section4980hJan,
       f.Section4980hFeb         AS Section4980hFeb,
       f.Section4980hMar         AS Section4980hMar,
       f.Section4980hApril       AS Section4980hApril,
       f.Section4980hMay         AS Section4980hMay,
       f.Section4980hJune        AS Section4980hJune,
       f.Section4980hJuly        AS Section4980hJuly,
       f.Section4980hAug         AS Section4980hAug,
       f.Section4980hSep         AS Section4980hSep,
       f.Section4980hOct         AS Section4980hOct,
       f.Section4980hNov         AS Section4980hNov,
       f.Section4980hDec         AS Section4980hDec,
       f.L18_FirstName           AS L18_FirstName,
       f.L19_FirstName           AS L19_FirstName,
       f.L20_FirstName           AS L20_FirstName,
       f.L21_FirstName           AS L21_FirstName,
       f.L22_FirstName           AS L22_FirstName,
       f.L23_FirstName           AS L23_FirstName,
       f.L24_FirstName           AS L24_FirstName,
       f.L25_FirstName           AS L25_FirstName,
       f.L26_FirstName           AS L26_FirstName,
       f.L27_FirstName           AS L27_FirstName,
       f.L28_FirstName           AS L28_FirstName,
       f.L29_FirstName           AS L29_FirstName,
       f.L30_FirstName           AS L30_FirstName,
       f.L18_MI                  AS L18_MI,
       f.L19_MI                  AS L19_MI,
       f.L20_MI                  AS L20_MI,
       f.L21_MI                  AS L21_MI,
       f.L22_MI                  AS L22_MI,
       f.L23_MI                  AS L23_MI,
       f.L24_MI                  AS L24_MI,
       f.L25_MI                  AS L25_MI,
       f.L26_MI                  AS L26_MI,
       f.L27_MI                  AS L27_MI,
       f.L28_MI                  AS L28_MI,
       f.L29_MI                  AS L29_MI,
       f.L30_MI                  AS L30_MI,
       f.L18_LastName            AS L18_LastName,
       f.L19_LastName            AS L19_LastName,
       f.L20_LastName            AS L20_LastName,
       f.L21_LastName            AS L21_LastName,
       f.L22_LastName            AS L22_LastName,
       f.L23_LastName            AS L23_LastName,
       f.L24_LastName            AS L24_LastName,
       f.L25_LastName            AS L25_LastName,
       f.L26_LastName            AS L26_LastName,
       f.L27_LastName            AS L27_LastName,
       f.L28_LastName            AS L28_LastName,
       f.L29_LastName            AS L29_LastName,
       f.L30_LastName            AS L30_LastName,
       f.L18_Suffix              AS L18_Suffix,
       f.L19_Suffix              AS L19_Suffix,
       f.L20_Suffix              AS L20_Suffix,
       f.L21_Suffix              AS L21_Suffix,
       f.L22_Suffix              AS L22_Suffix,
       f.L23_Suffix              AS L23_Suffix,
       f.L24_Suffix              AS L24_Suffix,
       f.L25_Suffix              AS L25_Suffix,
       f.L26_Suffix              AS L26_Suffix,
       f.L27_Suffix              AS L27_Suffix,
       f.L28_Suffix              AS L28_Suffix,
       f.L29_Suffix              AS L29_Suffix,
       f.L30_Suffix              AS L30_Suffix,
       f.L18_TIN                 AS L18_TIN,
       f.L19_TIN                 AS L19_TIN,
       f.L20_TIN                 AS L20_TIN,
       f.L21_TIN                 AS L21_TIN,
       f.L22_TIN                 AS L22_TIN,
       f.L23_TIN                 AS L23_TIN,
       f.L24_TIN                 AS L24_TIN,
       f.L25_TIN                 AS L25_TIN,
       f.L26_TIN                 AS L26_TIN,
       f.L27_TIN                 AS L27_TIN,
       f.L28_TIN                 AS L28_TIN,
       f.L29_TIN                 AS L29_TIN,
       f.L30_TIN                 AS L30_TIN,
       f.L18_Dob                 AS L18_Dob,
       f.L19_Dob                 AS L19_Dob,
       f.L20_Dob                 AS L20_Dob,
       f.L21_Dob                 AS L21_Dob,
       f.L22_Dob                 AS L22_Dob,
       f.L23_Dob                 AS L23_Dob,
       f.L24_Dob                 AS L24_Dob,
       f.L25_Dob                 AS L25_Dob,
       f.L26_Dob                 AS L26_Dob,
       f.L27_Dob                 AS L27_Dob,
       f.L28_Dob                 AS L28_Dob,
       f.L29_Dob                 AS L29_Dob,
       f.L30_Dob                 AS L30_Dob,
       f.Is18AllMonths           AS Is18AllMonths,
       f.Is19AllMonths           AS Is19AllMonths,
       f.Is20AllMonths           AS Is20AllMonths,
       f.Is21AllMonths           AS Is21AllMonths,
       f.Is22AllMonths           AS Is22AllMonths,
       f.Is23AllMonths           AS Is23AllMonths,
       f.Is24AllMonths           AS Is24AllMonths,
       f.Is25AllMonths           AS Is25AllMonths,
       f.Is26AllMonths           AS Is26AllMonths,
       f.Is27AllMonths           AS Is27AllMonths,
       f.Is28AllMonths           AS Is28AllMonths,
       f.Is29AllMonths           AS Is29AllMonths,
       f.Is30AllMonths           AS Is30AllMonths,
       f.Is18Jan                 AS Is18Jan,
       f.Is19Jan                 AS Is19Jan,
       f.Is20Jan                 AS Is20Jan,
       f.Is21Jan                 AS Is21Jan,
       f.Is22Jan                 AS Is22Jan,
       f.Is23Jan                 AS Is23Jan,
       f.Is24Jan                 AS Is24Jan,
       f.Is25Jan                 AS Is25Jan,
       f.Is26Jan                 AS Is26Jan,
       f.Is27Jan                 AS Is27Jan,
       f.Is28Jan                 AS Is28Jan,
       f.Is29Jan                 AS Is29Jan,
       f.Is30Jan                 AS Is30Jan,
       f.Is18Feb                 AS Is18Feb,
       f.Is19Feb                 AS Is19Feb,
       f.Is20Feb                 AS Is20Feb,
       f.Is21Feb                 AS Is21Feb,
       f.Is22Feb                 AS Is22Feb,
       f.Is23Feb                 AS Is23Feb,
       f.Is24Feb                 AS Is24Feb,
       f.Is25Feb                 AS Is25Feb,
       f.Is26Feb                 AS Is26Feb,
       f.Is27Feb                 AS Is27Feb,
       f.Is28Feb                 AS Is28Feb,
       f.Is29Feb                 AS Is29Feb,
       f.Is30Feb                 AS Is30Feb,
       f.Is18Mar                 AS Is18Mar,
       f.Is19Mar                 AS Is19Mar,
       f.Is20Mar                 AS Is20Mar,
       f.Is21Mar                 AS Is21Mar,
       f.Is22Mar                 AS Is22Mar,
       f.Is23Mar                 AS Is23Mar,
       f.Is24Mar                 AS Is24Mar,
       f.Is25Mar                 AS Is25Mar,
       f.Is26Mar                 AS Is26Mar,
       f.Is27Mar                 AS Is27Mar,
       f.Is28Mar                 AS Is28Mar,
       f.Is29Mar                 AS Is29Mar,
       f.Is30Mar                 AS Is30Mar,
       f.Is18April               AS Is18April,
       f.Is19April               AS Is19April,
       f.Is20April               AS Is20April,
       f.Is21April               AS Is21April,
       f.Is22April               AS Is22April,
       f.Is23April               AS Is23April,
       f.Is24April               AS Is24April,
       f.Is25April               AS Is25April,
       f.Is26April               AS Is26April,
       f.Is27April               AS Is27April,
       f.Is28April               AS Is28April,
       f.Is29April               AS Is29April,
       f.Is30April               AS Is30April,
       f.Is18May                 AS Is18May,
       f.Is19May                 AS Is19May,
       f.Is20May                 AS Is20May,
       f.Is21May                 AS Is21May,
       f.Is22May                 AS Is22May,
       f.Is23May                 AS Is23May,
       f.Is24May                 AS Is24May,
       f.Is25May                 AS Is25May,
       f.Is26May                 AS Is26May,
       f.Is27May                 AS Is27May,
       f.Is28May                 AS Is28May,
       f.Is29May                 AS Is29May,
       f.Is30May                 AS Is30May,
       f.Is18June                AS Is18June,
       f.Is19June                AS Is19June,
       f.Is20June                AS Is20June,
       f.Is21June                AS Is21June,
       f.Is22June                AS Is22June,
       f.Is23June                AS Is23June,
       f.Is24June                AS Is24June,
       f.Is25June                AS Is25June,
       f.Is26June                AS Is26June,
       f.Is27June                AS Is27June,
       f.Is28June                AS Is28June,
       f.Is29June                AS Is29June,
       f.Is30June                AS Is30June,
       f.Is18July                AS Is18July,
       f.Is19July                AS Is19July,
       f.Is20July                AS Is20July,
       f.Is21July                AS Is21July,
       f.Is22July                AS Is22July,
       f.Is23July                AS Is23July,
       f.Is24July                AS Is24July,
       f.Is25July                AS Is25July,
       f.Is26July                AS Is26July,
       f.Is27July                AS Is27July,
       f.Is28July                AS Is28July,
       f.Is29July                AS Is29July,
       f.Is30July                AS Is30July,
       f.Is18Aug                 AS Is18Aug,
       f.Is19Aug                 AS Is19Aug,
       f.Is20Aug                 AS Is20Aug,
       f.Is21Aug                 AS Is21Aug,
       f.Is22Aug                 AS Is22Aug,
       f.Is23Aug                 AS Is23Aug,
       f.Is24Aug                 AS Is24Aug,
       f.Is25Aug                 AS Is25Aug,
       f.Is26Aug                 AS Is26Aug,
       f.Is27Aug                 AS Is27Aug,
       f.Is28Aug                 AS Is28Aug,
       f.Is29Aug                 AS Is29Aug,
       f.Is30Aug                 AS Is30Aug,
       f.Is18Sep                 AS Is18Sep,
       f.Is19Sep                 AS Is19Sep,
       f.Is20Sep                 AS Is20Sep,
       f.Is21Sep                 AS Is21Sep,
       f.Is22Sep                 AS Is22Sep,
       f.Is23Sep                 AS Is23Sep,
       f.Is24Sep                 AS Is24Sep,
       f.Is25Sep                 AS Is25Sep,
       f.Is26Sep                 AS Is26Sep,
       f.Is27Sep                 AS Is27Sep,
       f.Is28Sep                 AS Is28Sep,
       f.Is29Sep                 AS Is29Sep,
       f.Is30Sep                 AS Is30Sep,
       f.Is18Oct                 AS Is18Oct,
       f.Is19Oct                 AS Is19Oct,
       f.Is20Oct                 AS Is20Oct,
       f.Is21Oct                 AS Is21Oct,
       f.Is22Oct                 AS Is22Oct,
       f.Is23Oct                 AS Is23Oct,
       f.Is24Oct                 AS Is24Oct,
       f.Is25Oct                 AS Is25Oct,
       f.Is26Oct                 AS Is26Oct,
       f.Is27Oct                 AS Is27Oct,
       f.Is28Oct                 AS Is28Oct,
       f.Is29Oct                 AS Is29Oct,
       f.Is30Oct                 AS Is30Oct,
       f.Is18Nov                 AS Is18Nov,
       f.Is19Nov                 AS Is19Nov,
       f.Is20Nov                 AS Is20Nov,
       f.Is21Nov                 AS Is21Nov,
       f.Is22Nov                 AS Is22Nov,
       f.Is23Nov                 AS Is23Nov,
       f.Is24Nov                 AS Is24Nov,
       f.Is25Nov                 AS Is25Nov,
       f.Is26Nov                 AS Is26Nov,
       f.Is27Nov                 AS Is27Nov,
       f.Is28Nov                 AS Is28Nov,
       f.Is29Nov                 AS Is29Nov,
       f.Is30Nov                 AS Is30Nov,
       f.Is18Dec                 AS Is18Dec,
       f.Is19Dec                 AS Is19Dec,
       f.Is20Dec                 AS Is20Dec,
       f.Is21Dec                 AS Is21Dec,
       f.Is22Dec                 AS Is22Dec,
       f.Is23Dec                 AS Is23Dec,
       f.Is24Dec                 AS Is24Dec,
       f.Is25Dec                 AS Is25Dec,
       f.Is26Dec                 AS Is26Dec,
       f.Is27Dec                 AS Is27Dec,
       f.Is28Dec                 AS Is28Dec,
       f.Is29Dec                 AS Is29Dec,
       f.Is30Dec                 AS Is30Dec,
       f.IsVoid                  AS IsVoid,
       f.IsCorrected             AS IsCorrected,
       f.TaxYear                 AS TaxYear,
       f.IsFinished              AS IsFinished,
       f.IsCOVERAGE              AS IsCOVERAGE,
       f.IsPrinted               AS IsPrinted,
       f.IsEFile                 AS IsEFile,
       f.CurrentAge              AS CurrentAge,
       f.ZipCodeAllMonths        AS ZipCodeAllMonths,
       f.ZipCodeJan              AS ZipCodeJan,
       f.ZipCodeFeb              AS ZipCodeFeb,
       f.ZipCodeMar              AS ZipCodeMar,
       f.ZipCodeApr              AS ZipCodeApr,
       f.ZipCodeMay              AS ZipCodeMay,
       f.ZipCodeJune             AS ZipCodeJune,
       f.ZipCodeJuly             AS ZipCodeJuly,
       f.ZipCodeAug              AS ZipCodeAug,
       f.ZipCodeSep              AS ZipCodeSep,
       f.ZipCodeOct              AS ZipCodeOct,
       f.ZipCodeNov              AS ZipCodeNov,
       f.ZipCodeDec              AS ZipCodeDec
  FROM IrsFormData1095C f
       INNER JOIN Recipient r       ON r.Id = f.RecipientId
       INNER JOIN BusinessEntity rb ON rb.Id = r.RecipientEntityId
       INNER JOIN Filer fil         ON fil.Id = r.FilerId
       INNER JOIN BusinessEntity pb ON pb.Id = fil.FilerEntityId;"

   Private Const ViewTempFilers As String = "CREATE VIEW viewTempFilers AS
SELECT f.Id                     AS CompanyId,
       IFNULL(b.TaxId, '') || ' ' || TRIM(IFNULL(b.EntityName1, '') || ' ' || IFNULL(b.EntityName2, ''))
           AS TaxIdAndName,
       b.CompOfficeCode         AS OfficeCode,
       b.TaxId                  AS TaxId,
       b.EntityName1            AS entityname1,
       b.EntityName2            AS entityname2,
       b.AddressStreetLine1     AS addressStreetLine1,
       b.AddressStreetLine2     AS addressStreetLine2,
       b.AddressCity            AS addressCity,
       b.AddressCountryCode     AS addressCountryCode,
       b.AddressStateOrProvince AS addressStateOrProvince,
       b.AddressPostalCode      AS addressPostalCode,
       b.Phone                  AS phone,
       b.IsTaxIdSSN             AS IsTaxIdSSN,
       b.PersNameLast           AS persNameLast,
       b.PersNameFirst          AS persNameFirst,
       b.Fax                    AS FAX,
       b.CompContactName        AS compContactName,
       b.CompContactEmail       AS compContactEmail,
       b.CompKindOfPayer        AS compKindOfPayer,
       b.CompKindOfEmployer     AS compKindOfEmployer
  FROM TempFiler f
       INNER JOIN TempBusinessEntity b ON b.Id = f.FilerEntityId;"

#End Region

End Class
