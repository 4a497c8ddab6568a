-- Summary and work tables whose names the view models never spell: they are read and written only through the
-- QueryBuilder members of LanraNix.Utilities/QueryBuilder.Forms.vb (Temp1096 also through two procedures, below).

-- 1096: the figures of one payer and form, filled by CalculateTemp1096<form> (FormType = the IsFiled column of
-- IrsFormData1096) or by UpdateBusiness from the 1096 screen (FormType NULL), read by Create1096 / Update1096; the
-- 1099-OID procedures SaveForm1099OID and DeleteFormByRecipient fill and read it the same way.
CREATE TABLE IF NOT EXISTS Temp1096 (
   FilerId INTEGER,
   FormType TEXT,
   TotalForms INTEGER,
   Federal NUMERIC,
   TotalAmout NUMERIC);

-- W-3: one row per payer (CreateFormW3ForAll), the W-3 screen's own fields; the W-2 totals are summed when read.
CREATE TABLE IF NOT EXISTS IrsFormDataW3 (
   Id INTEGER PRIMARY KEY AUTOINCREMENT,
   FilerId INTEGER,
   TotalW2 INTEGER,
   ControlNo TEXT,
   EmployerContactPerson TEXT,
   EmployerPhoneNum TEXT,
   OfficeOnly TEXT,
   EmployerFaxNum TEXT,
   EmployerEmailAddress TEXT,
   IsSickPay BOOLEAN,
   KindOfPayer TEXT,
   KindOfEmployer TEXT,
   Establishment TEXT,
   ThirdPartySickPay NUMERIC,
   AmtThirdPartyIncomeTax NUMERIC,
   OtherEIN TEXT,
   Box12Amt NUMERIC,
   b941 BOOLEAN,
   b943 BOOLEAN,
   b944 BOOLEAN,
   bMilitary BOOLEAN,
   bCT1 BOOLEAN,
   bMedicare BOOLEAN,
   bHousehold BOOLEAN,
   bNoneApply BOOLEAN,
   b501c BOOLEAN,
   bStateLocal BOOLEAN,
   bNon501c BOOLEAN,
   bFederal BOOLEAN);

-- W-3C: one row per payer and corrected year (CreateW3CByFilerByYear).
CREATE TABLE IF NOT EXISTS IrsFormDataW3c (
   Id INTEGER PRIMARY KEY AUTOINCREMENT,
   FilerId INTEGER,
   YearCorrected TEXT,
   TotalW2C INTEGER,
   IsSickPay BOOLEAN,
   EmployerContactPerson TEXT,
   EmployerPhoneNum TEXT,
   OfficeOnly TEXT,
   EmployerFaxNum TEXT,
   EmployerEmailAddress TEXT,
   KindOfPayer TEXT,
   KindOfEmployer TEXT,
   EinCorrected TEXT,
   EinReported TEXT,
   ThirdPartyTaxReported NUMERIC,
   ThirdPartyTaxCorrect NUMERIC,
   EstablishmentReported TEXT,
   EstablishmentCorrected TEXT,
   Explanation1 TEXT,
   Explanation2 TEXT,
   IsYes BOOLEAN,
   IsNo BOOLEAN,
   ReturnDate TEXT,
   Box12AmtReported NUMERIC,
   Box12AmtCorrected NUMERIC);

-- The state list of the W-3 and W-3C screens: one row per state and the total row StateCode 'X'.
CREATE TABLE IF NOT EXISTS TempStateData (
   FilerId INTEGER,
   StateCode TEXT,
   StateId TEXT,
   StateWages NUMERIC,
   StateTax NUMERIC,
   LocalWages NUMERIC,
   LocalTax NUMERIC,
   StateWagesCorrected NUMERIC,
   StateTaxCorrected NUMERIC,
   LocalWagesCorrected NUMERIC,
   LocalTaxCorrected NUMERIC);

-- The W-3C totals of one payer, year, state pair and filing method (CreateTempW3CByFiler fills the columns in this order).
CREATE TABLE IF NOT EXISTS TempW3C (
   FilerId INTEGER,
   YearCorrected TEXT,
   StateCodeCorrect TEXT,
   StateIdCorrect TEXT,
   StateCodeReported TEXT,
   StateIdReported TEXT,
   TotalW2C INTEGER,
   WagesReported NUMERIC,
   WagesCorrect NUMERIC,
   FederalTaxReported NUMERIC,
   FederalTaxCorrect NUMERIC,
   SSwagesReported NUMERIC,
   SSwagesCorrect NUMERIC,
   SStaxReported NUMERIC,
   SStaxCorrect NUMERIC,
   MedicareWagesReported NUMERIC,
   MedicareWagesCorrect NUMERIC,
   MedicareTaxReported NUMERIC,
   MedicareTaxCorrect NUMERIC,
   SStipsReported NUMERIC,
   SStipsCorrect NUMERIC,
   AllocatedTipsReported NUMERIC,
   AllocatedTipsCorrect NUMERIC,
   DependentCareReported NUMERIC,
   DependentCareCorrect NUMERIC,
   NonqualifiedPlansReported NUMERIC,
   NonqualifiedPlansCorrect NUMERIC,
   StateWagesReported NUMERIC,
   StateWagesCorrect NUMERIC,
   StateTaxReported NUMERIC,
   StateTaxCorrect NUMERIC,
   LocalWagesReported NUMERIC,
   LocalWagesCorrect NUMERIC,
   LocalTaxReported NUMERIC,
   LocalTaxCorrect NUMERIC,
   Box12AmtReported NUMERIC,
   Box12AmtCorrected NUMERIC);

