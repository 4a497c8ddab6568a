-- Filing deadlines shown by the deadlines grid: the IRS/SSA due dates of the tax year 2026 forms (due in 2027; a
-- date falling on a weekend or legal holiday moves to the next business day). SoftwareVersion tags the edition a
-- row belongs to. QueryBuilder.FillUpDeadLines runs this same text again at every version update.

DELETE FROM FilingDeadlines;
WITH Deadline(Form, DueToRecipient, PaperFiling, ElectronicFiling) AS (VALUES
   ('W-2 / W-3', '02/01/2027', '02/01/2027 (SSA)', '02/01/2027 (SSA)'),
   ('W-2C / W-3C', 'As soon as possible after the error is found', 'As soon as possible (SSA)', 'As soon as possible (SSA)'),
   ('W-2G', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-NEC', '02/01/2027', '02/01/2027', '02/01/2027'),
   ('1099-MISC', '02/01/2027 (02/16/2027 for amounts in boxes 8 and 10)', '03/01/2027', '03/31/2027'),
   ('1099-A', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-B', '02/16/2027', '03/01/2027', '03/31/2027'),
   ('1099-C', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-CAP', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-DIV', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-G', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-INT', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-LTC', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-OID', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-PATR', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-Q', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-R', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1099-S', '02/16/2027', '03/01/2027', '03/31/2027'),
   ('1099-SA', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1098', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1098-E', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('1098-T', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('3921', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('3922', '02/01/2027', '03/01/2027', '03/31/2027'),
   ('5498', '06/01/2027 (fair market value statement 02/01/2027)', '06/01/2027', '06/01/2027'),
   ('5498-ESA', '06/01/2027', '06/01/2027', '06/01/2027'),
   ('5498-SA', '06/01/2027', '06/01/2027', '06/01/2027'),
   ('1096', '', '03/01/2027 (02/01/2027 with 1099-NEC)', '')),
AcaDeadline(Form, DueToRecipient, PaperFiling, ElectronicFiling) AS (VALUES
   ('1095-B', '03/02/2027', '03/01/2027', '03/31/2027'),
   ('1095-C', '03/02/2027', '03/01/2027', '03/31/2027'),
   ('1094-B', '', '03/01/2027', '03/31/2027'),
   ('1094-C', '', '03/01/2027', '03/31/2027'))
INSERT INTO FilingDeadlines (SoftwareVersion, Form, DueToRecipient, PaperFiling, ElectronicFiling)
   SELECT Edition.SoftwareVersion, d.Form, d.DueToRecipient, d.PaperFiling, d.ElectronicFiling
   FROM Deadline d, (SELECT 'lslink' AS SoftwareVersion UNION ALL SELECT 'taxright') Edition
   UNION ALL
   SELECT 'aca', a.Form, a.DueToRecipient, a.PaperFiling, a.ElectronicFiling FROM AcaDeadline a;
