-- Stored procedures of the older view models (the SqlParameter / CommandType.StoredProcedure calls), as SQLite SQL
-- kept in the data file. DBUtils.ExecuteDataset / ExecuteNonQuery load Body by Name and run it as one command text:
-- the statements run in order, each @Name is bound to the caller's parameter of the same name (case-insensitive)
-- and a parameter the caller does not pass is NULL. Callers read the first result table.
-- Flags arrive as 1/0 or as the texts 'True'/'False' and are stored as 0/1; amounts left empty arrive as the text
-- 'Null' and are stored as NULL. TaxId holds the encrypted TIN, and callers pass encrypted values to compare.
-- @FormTable is a form table's name (any case); @FormType names a form as '1099-MISC', '1099Misc' or
-- 'IrsFormData1099Misc'. Where a procedure has one statement per form table, only the statement of the form named
-- touches or returns rows.
-- Print and e-file filters: @IsNotEfile / @GetFormType (and @IsEfile of GetW2CTaxYearByFiler) 1 = forms not
-- e-filed, 0 = e-filed forms, 2 = all; @IsEfile elsewhere 1 = e-filed, 0 = not e-filed, other = all.
-- @FilterId '' or '0' = every payer.

CREATE TABLE IF NOT EXISTS StoredProcedure(Name TEXT PRIMARY KEY COLLATE NOCASE, Body TEXT NOT NULL);

INSERT INTO StoredProcedure(Name, Body) VALUES ('DeleteFormByRecipient', '
DELETE FROM IrsFormData1098 WHERE @FormTable = ''IrsFormData1098'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1098E WHERE @FormTable = ''IrsFormData1098E'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1098t WHERE @FormTable = ''IrsFormData1098t'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099A WHERE @FormTable = ''IrsFormData1099A'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099b WHERE @FormTable = ''IrsFormData1099b'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099c WHERE @FormTable = ''IrsFormData1099c'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Cap WHERE @FormTable = ''IrsFormData1099Cap'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Div WHERE @FormTable = ''IrsFormData1099Div'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099G WHERE @FormTable = ''IrsFormData1099G'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Int WHERE @FormTable = ''IrsFormData1099Int'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Ltc WHERE @FormTable = ''IrsFormData1099Ltc'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Misc WHERE @FormTable = ''IrsFormData1099Misc'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Nec WHERE @FormTable = ''IrsFormData1099Nec'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM Temp1096 WHERE EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId);
INSERT INTO Temp1096 (FilerId, FormType, TotalForms, Federal, TotalAmout)
SELECT r.FilerId, ''IsFiled1099Oid'', COUNT(f.Id), ROUND(TOTAL(f.AmtFederalTax), 2), ROUND(TOTAL(f.AmtOriginalIssue) + TOTAL(f.AmtPeriodicInterest) + TOTAL(f.AmtMaketDiscount) + TOTAL(f.AmtAcquisition) + TOTAL(f.AmtUsTreasury) + TOTAL(f.AmtBondPremium) + TOTAL(f.AmtExemptOID), 2)
FROM Recipient r LEFT JOIN IrsFormData1099Oid f ON f.RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = r.FilerId) AND IFNULL(f.IsVoid, 0) = 0 AND NOT (f.RecipientId = @RecipientId AND f.ClientId = @ClientId)
WHERE r.Id = @RecipientId AND EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId) GROUP BY r.Id;
DELETE FROM IrsFormData1096 WHERE IsFiled1099Oid = 1 AND FilerId IN (SELECT FilerId FROM Temp1096) AND EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId)
  AND NOT EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = IrsFormData1096.FilerId) AND NOT (RecipientId = @RecipientId AND ClientId = @ClientId));
UPDATE IrsFormData1096 SET NumberOfForms = (SELECT TotalForms FROM Temp1096), Federal = (SELECT Federal FROM Temp1096), TotalAmout = (SELECT TotalAmout FROM Temp1096)
WHERE IsFiled1099Oid = 1 AND FilerId IN (SELECT FilerId FROM Temp1096) AND EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId);
DELETE FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Patr WHERE @FormTable = ''IrsFormData1099Patr'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Q WHERE @FormTable = ''IrsFormData1099Q'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099R WHERE @FormTable = ''IrsFormData1099R'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099S WHERE @FormTable = ''IrsFormData1099S'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1099Sa WHERE @FormTable = ''IrsFormData1099Sa'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData3921 WHERE @FormTable = ''IrsFormData3921'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData3922 WHERE @FormTable = ''IrsFormData3922'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData5498 WHERE @FormTable = ''IrsFormData5498'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData5498Esa WHERE @FormTable = ''IrsFormData5498Esa'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData5498Sa WHERE @FormTable = ''IrsFormData5498Sa'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormDataW2 WHERE @FormTable = ''IrsFormDataW2'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormDataW2c WHERE @FormTable = ''IrsFormDataW2c'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormDataW2g WHERE @FormTable = ''IrsFormDataW2g'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1095B WHERE @FormTable = ''IrsFormData1095B'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
DELETE FROM IrsFormData1095C WHERE @FormTable = ''IrsFormData1095C'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('DeleteFormsByFiler', '
DELETE FROM IrsFormData1098 WHERE @FormTable = ''IrsFormData1098'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1098E WHERE @FormTable = ''IrsFormData1098E'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1098t WHERE @FormTable = ''IrsFormData1098t'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099A WHERE @FormTable = ''IrsFormData1099A'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099b WHERE @FormTable = ''IrsFormData1099b'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099c WHERE @FormTable = ''IrsFormData1099c'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Cap WHERE @FormTable = ''IrsFormData1099Cap'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Div WHERE @FormTable = ''IrsFormData1099Div'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099G WHERE @FormTable = ''IrsFormData1099G'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Int WHERE @FormTable = ''IrsFormData1099Int'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Ltc WHERE @FormTable = ''IrsFormData1099Ltc'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Misc WHERE @FormTable = ''IrsFormData1099Misc'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Nec WHERE @FormTable = ''IrsFormData1099Nec'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Patr WHERE @FormTable = ''IrsFormData1099Patr'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Q WHERE @FormTable = ''IrsFormData1099Q'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099R WHERE @FormTable = ''IrsFormData1099R'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099S WHERE @FormTable = ''IrsFormData1099S'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Sa WHERE @FormTable = ''IrsFormData1099Sa'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData3921 WHERE @FormTable = ''IrsFormData3921'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData3922 WHERE @FormTable = ''IrsFormData3922'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498 WHERE @FormTable = ''IrsFormData5498'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498Esa WHERE @FormTable = ''IrsFormData5498Esa'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498Sa WHERE @FormTable = ''IrsFormData5498Sa'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2 WHERE @FormTable = ''IrsFormDataW2'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2c WHERE @FormTable = ''IrsFormDataW2c'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2g WHERE @FormTable = ''IrsFormDataW2g'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1095B WHERE @FormTable = ''IrsFormData1095B'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1095C WHERE @FormTable = ''IrsFormData1095C'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1094C WHERE @FormTable = ''IrsFormData1094C'' COLLATE NOCASE AND FilerId = @FilerId;
DELETE FROM IrsFormData1094b WHERE @FormTable = ''IrsFormData1094b'' COLLATE NOCASE AND FilerId = @FilerId;
DELETE FROM IrsFormData1096 WHERE @FormTable = ''IrsFormData1096'' COLLATE NOCASE AND FilerId = @FilerId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('DeleteFormByFiler', '
DELETE FROM IrsFormData1098 WHERE @FormTable = ''IrsFormData1098'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1098E WHERE @FormTable = ''IrsFormData1098E'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1098t WHERE @FormTable = ''IrsFormData1098t'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099A WHERE @FormTable = ''IrsFormData1099A'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099b WHERE @FormTable = ''IrsFormData1099b'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099c WHERE @FormTable = ''IrsFormData1099c'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Cap WHERE @FormTable = ''IrsFormData1099Cap'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Div WHERE @FormTable = ''IrsFormData1099Div'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099G WHERE @FormTable = ''IrsFormData1099G'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Int WHERE @FormTable = ''IrsFormData1099Int'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Ltc WHERE @FormTable = ''IrsFormData1099Ltc'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Misc WHERE @FormTable = ''IrsFormData1099Misc'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Nec WHERE @FormTable = ''IrsFormData1099Nec'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Patr WHERE @FormTable = ''IrsFormData1099Patr'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Q WHERE @FormTable = ''IrsFormData1099Q'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099R WHERE @FormTable = ''IrsFormData1099R'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099S WHERE @FormTable = ''IrsFormData1099S'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Sa WHERE @FormTable = ''IrsFormData1099Sa'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData3921 WHERE @FormTable = ''IrsFormData3921'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData3922 WHERE @FormTable = ''IrsFormData3922'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498 WHERE @FormTable = ''IrsFormData5498'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498Esa WHERE @FormTable = ''IrsFormData5498Esa'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498Sa WHERE @FormTable = ''IrsFormData5498Sa'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2 WHERE @FormTable = ''IrsFormDataW2'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2c WHERE @FormTable = ''IrsFormDataW2c'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2g WHERE @FormTable = ''IrsFormDataW2g'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1095B WHERE @FormTable = ''IrsFormData1095B'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1095C WHERE @FormTable = ''IrsFormData1095C'' COLLATE NOCASE AND RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1094C WHERE @FormTable = ''IrsFormData1094C'' COLLATE NOCASE AND FilerId = @FilerId;
DELETE FROM IrsFormData1094b WHERE @FormTable = ''IrsFormData1094b'' COLLATE NOCASE AND FilerId = @FilerId;
DELETE FROM IrsFormData1096 WHERE @FormTable = ''IrsFormData1096'' COLLATE NOCASE AND FilerId = @FilerId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('RetrieveTaxData', '
SELECT * FROM IrsFormData1098 WHERE @FormTable = ''IrsFormData1098'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1098E WHERE @FormTable = ''IrsFormData1098E'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1098t WHERE @FormTable = ''IrsFormData1098t'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099A WHERE @FormTable = ''IrsFormData1099A'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099b WHERE @FormTable = ''IrsFormData1099b'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099c WHERE @FormTable = ''IrsFormData1099c'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Cap WHERE @FormTable = ''IrsFormData1099Cap'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Div WHERE @FormTable = ''IrsFormData1099Div'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099G WHERE @FormTable = ''IrsFormData1099G'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Int WHERE @FormTable = ''IrsFormData1099Int'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Ltc WHERE @FormTable = ''IrsFormData1099Ltc'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Misc WHERE @FormTable = ''IrsFormData1099Misc'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Nec WHERE @FormTable = ''IrsFormData1099Nec'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Oid WHERE @FormTable = ''IrsFormData1099Oid'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Patr WHERE @FormTable = ''IrsFormData1099Patr'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Q WHERE @FormTable = ''IrsFormData1099Q'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099R WHERE @FormTable = ''IrsFormData1099R'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099S WHERE @FormTable = ''IrsFormData1099S'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1099Sa WHERE @FormTable = ''IrsFormData1099Sa'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData3921 WHERE @FormTable = ''IrsFormData3921'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData3922 WHERE @FormTable = ''IrsFormData3922'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData5498 WHERE @FormTable = ''IrsFormData5498'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData5498Esa WHERE @FormTable = ''IrsFormData5498Esa'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData5498Sa WHERE @FormTable = ''IrsFormData5498Sa'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormDataW2 WHERE @FormTable = ''IrsFormDataW2'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormDataW2c WHERE @FormTable = ''IrsFormDataW2c'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormDataW2g WHERE @FormTable = ''IrsFormDataW2g'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1095B WHERE @FormTable = ''IrsFormData1095B'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;
SELECT * FROM IrsFormData1095C WHERE @FormTable = ''IrsFormData1095C'' COLLATE NOCASE AND RecipientId = @RecipientId AND ClientId = @ClientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1098', '
UPDATE IrsFormData1098 SET
    AmtMortgageInterest = NULLIF(NULLIF(@AmtMortgageInterest, ''Null''), ''''),
    AmtOutstanding = NULLIF(NULLIF(@AmtOutstanding, ''Null''), ''''),
    AmtOverPaid = NULLIF(NULLIF(@AmtOverPaid, ''Null''), ''''),
    AmtInsurance = NULLIF(NULLIF(@AmtInsurance, ''Null''), ''''),
    AmtPointPaid = NULLIF(NULLIF(@AmtPointPaid, ''Null''), ''''),
    PropertyDesc1 = NULLIF(@PropertyDesc1, ''Null''),
    PropertyDesc2 = NULLIF(@PropertyDesc2, ''Null''),
    PropertyDesc3 = NULLIF(@PropertyDesc3, ''Null''),
    PropertyDesc4 = NULLIF(@PropertyDesc4, ''Null''),
    NumberOfMortgage = NULLIF(NULLIF(@NumberOfMortgage, ''Null''), ''''),
    Other1 = NULLIF(@Other1, ''Null''),
    Other2 = NULLIF(@Other2, ''Null''),
    IsSameAddress = (lower(coalesce(@IsSameAddress, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    OriginationDate = NULLIF(@OriginationDate, ''Null''),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1098 (RecipientId, ClientId, FilerId, AmtMortgageInterest, AmtOutstanding, AmtOverPaid, AmtInsurance, AmtPointPaid, PropertyDesc1, PropertyDesc2, PropertyDesc3, PropertyDesc4, NumberOfMortgage, Other1, Other2, IsSameAddress, IsVoid, OriginationDate, TaxYear, IsPrinted, IsEFile, IsFinished, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(NULLIF(@AmtMortgageInterest, ''Null''), ''''),
    NULLIF(NULLIF(@AmtOutstanding, ''Null''), ''''),
    NULLIF(NULLIF(@AmtOverPaid, ''Null''), ''''),
    NULLIF(NULLIF(@AmtInsurance, ''Null''), ''''),
    NULLIF(NULLIF(@AmtPointPaid, ''Null''), ''''),
    NULLIF(@PropertyDesc1, ''Null''),
    NULLIF(@PropertyDesc2, ''Null''),
    NULLIF(@PropertyDesc3, ''Null''),
    NULLIF(@PropertyDesc4, ''Null''),
    NULLIF(NULLIF(@NumberOfMortgage, ''Null''), ''''),
    NULLIF(@Other1, ''Null''),
    NULLIF(@Other2, ''Null''),
    (lower(coalesce(@IsSameAddress, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    NULLIF(@OriginationDate, ''Null''),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1098E', '
UPDATE IrsFormData1098E SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    AmtLoanInterest = NULLIF(NULLIF(@AmtLoanInterest, ''Null''), ''''),
    IsFeeIncluded = (lower(coalesce(@IsFeeIncluded, 0)) IN (''1'', ''true'')),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1098E (RecipientId, ClientId, FilerId, AccountNumber, AmtLoanInterest, IsFeeIncluded, IsEFile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(NULLIF(@AmtLoanInterest, ''Null''), ''''),
    (lower(coalesce(@IsFeeIncluded, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1098T', '
UPDATE IrsFormData1098t SET
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    AmtTuition = NULLIF(NULLIF(@AmtTuition, ''Null''), ''''),
    AmtAdjustments = NULLIF(NULLIF(@AmtAdjustments, ''Null''), ''''),
    AmtGrants = NULLIF(NULLIF(@AmtGrants, ''Null''), ''''),
    AmtRefund = NULLIF(NULLIF(@AmtRefund, ''Null''), ''''),
    AmtAdjustPriorYear = NULLIF(NULLIF(@AmtAdjustpriorYear, ''Null''), ''''),
    IsGraduate = (lower(coalesce(@IsGraduate, 0)) IN (''1'', ''true'')),
    IsAcademicPeriod = (lower(coalesce(@IsAcademicPeriod, 0)) IN (''1'', ''true'')),
    IsHalfTime = (lower(coalesce(@IsHalfTime, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsSolicitedTIN = (lower(coalesce(@isSolicitedTIN, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1098t (RecipientId, ClientId, FilerId, IsEFile, AmtTuition, AmtAdjustments, AmtGrants, AmtRefund, AmtAdjustPriorYear, IsGraduate, IsAcademicPeriod, IsHalfTime, TaxYear, IsFinished, IsVoid, IsPrinted, IsCorrected, AccountNumber, IsSolicitedTIN)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtTuition, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAdjustments, ''Null''), ''''),
    NULLIF(NULLIF(@AmtGrants, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRefund, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAdjustpriorYear, ''Null''), ''''),
    (lower(coalesce(@IsGraduate, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsAcademicPeriod, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsHalfTime, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@isSolicitedTIN, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099a', '
UPDATE IrsFormData1099A SET
    AcquisitionDate = NULLIF(@AcquisitionDate, ''Null''),
    AmtBalance = NULLIF(NULLIF(@AmtBalance, ''Null''), ''''),
    AmtFairMarket = NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    IsLiabilities = (lower(coalesce(@IsLiabilities, 0)) IN (''1'', ''true'')),
    Desc1 = NULLIF(@Desc1, ''Null''),
    Desc2 = NULLIF(@Desc2, ''Null''),
    Desc3 = NULLIF(@Desc3, ''Null''),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099A (RecipientId, ClientId, FilerId, AcquisitionDate, AmtBalance, AmtFairMarket, IsLiabilities, Desc1, Desc2, Desc3, IsVoid, TaxYear, IsPrinted, IsEfile, IsFinished, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AcquisitionDate, ''Null''),
    NULLIF(NULLIF(@AmtBalance, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    (lower(coalesce(@IsLiabilities, 0)) IN (''1'', ''true'')),
    NULLIF(@Desc1, ''Null''),
    NULLIF(@Desc2, ''Null''),
    NULLIF(@Desc3, ''Null''),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099B', '
UPDATE IrsFormData1099b SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    CUSIP = NULLIF(@CUSIP, ''Null''),
    IsFATCA = (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    IsSecondTaxIdNoted = (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    PropertyDescription = NULLIF(@PropertyDescription, ''Null''),
    DateAcquired = NULLIF(@DateAcquired, ''Null''),
    DateSold = NULLIF(@DateSold, ''Null''),
    AmtProceeds = NULLIF(NULLIF(@AmtProceeds, ''Null''), ''''),
    AmtCost = NULLIF(NULLIF(@AmtCost, ''Null''), ''''),
    AmtMarketDiscount = NULLIF(NULLIF(@AmtMarketDiscount, ''Null''), ''''),
    AmtWashSales = NULLIF(NULLIF(@AmtWashSales, ''Null''), ''''),
    IsShortTerm = (lower(coalesce(@IsShortTerm, 0)) IN (''1'', ''true'')),
    IsLongTerm = (lower(coalesce(@IsLongTerm, 0)) IN (''1'', ''true'')),
    IsOrdinary = (lower(coalesce(@IsOrdinary, 0)) IN (''1'', ''true'')),
    IsIrsReported = (lower(coalesce(@IsIrsReported, 0)) IN (''1'', ''true'')),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    IsNoncovered = (lower(coalesce(@IsNoncovered, 0)) IN (''1'', ''true'')),
    IsGrossProceeds = (lower(coalesce(@IsGrossProceeds, 0)) IN (''1'', ''true'')),
    IsNetProceeds = (lower(coalesce(@IsNetProceeds, 0)) IN (''1'', ''true'')),
    IsLossNotAllowed = (lower(coalesce(@IsLossNotAllowed, 0)) IN (''1'', ''true'')),
    AmtCurrentClosedContract = NULLIF(NULLIF(@AmtCurrentClosedContract, ''Null''), ''''),
    AmtPriorOpenContract = NULLIF(NULLIF(@AmtPriorOpenContract, ''Null''), ''''),
    AmtCurrentOpenContract = NULLIF(NULLIF(@AmtCurrentOpenContract, ''Null''), ''''),
    StateTaxWithheld2 = NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    AmtAggregateProfit = NULLIF(NULLIF(@AmtAggregateProfit, ''Null''), ''''),
    IsCollectibles = (lower(coalesce(@IsCollectibles, 0)) IN (''1'', ''true'')),
    State1 = NULLIF(@State1, ''Null''),
    State2 = NULLIF(@State2, ''Null''),
    AmtBartering = NULLIF(NULLIF(@AmtBartering, ''Null''), ''''),
    StateIdNo1 = NULLIF(@StateIdNo1, ''Null''),
    StateIdNo2 = NULLIF(@StateIdNo2, ''Null''),
    StateTaxWithheld1 = NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    FORM8949CodeDescription = NULLIF(@FORM8949CodeDescription, ''Null''),
    FORM8949Code = NULLIF(@FORM8949Code, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099b (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, CUSIP, IsFATCA, IsSecondTaxIdNoted, PropertyDescription, DateAcquired, DateSold, AmtProceeds, AmtCost, AmtMarketDiscount, AmtWashSales, IsShortTerm, IsLongTerm, IsOrdinary, IsIrsReported, AmtFederalTax, IsNoncovered, IsGrossProceeds, IsNetProceeds, IsLossNotAllowed, AmtCurrentClosedContract, AmtPriorOpenContract, AmtCurrentOpenContract, StateTaxWithheld2, AmtAggregateProfit, IsCollectibles, State1, State2, AmtBartering, StateIdNo1, StateIdNo2, StateTaxWithheld1, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted, FORM8949CodeDescription, FORM8949Code)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(@CUSIP, ''Null''),
    (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    NULLIF(@PropertyDescription, ''Null''),
    NULLIF(@DateAcquired, ''Null''),
    NULLIF(@DateSold, ''Null''),
    NULLIF(NULLIF(@AmtProceeds, ''Null''), ''''),
    NULLIF(NULLIF(@AmtCost, ''Null''), ''''),
    NULLIF(NULLIF(@AmtMarketDiscount, ''Null''), ''''),
    NULLIF(NULLIF(@AmtWashSales, ''Null''), ''''),
    (lower(coalesce(@IsShortTerm, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsLongTerm, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsOrdinary, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsIrsReported, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    (lower(coalesce(@IsNoncovered, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsGrossProceeds, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsNetProceeds, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsLossNotAllowed, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtCurrentClosedContract, ''Null''), ''''),
    NULLIF(NULLIF(@AmtPriorOpenContract, ''Null''), ''''),
    NULLIF(NULLIF(@AmtCurrentOpenContract, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAggregateProfit, ''Null''), ''''),
    (lower(coalesce(@IsCollectibles, 0)) IN (''1'', ''true'')),
    NULLIF(@State1, ''Null''),
    NULLIF(@State2, ''Null''),
    NULLIF(NULLIF(@AmtBartering, ''Null''), ''''),
    NULLIF(@StateIdNo1, ''Null''),
    NULLIF(@StateIdNo2, ''Null''),
    NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    NULLIF(@FORM8949CodeDescription, ''Null''),
    NULLIF(@FORM8949Code, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099C', '
UPDATE IrsFormData1099c SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    EventDate = NULLIF(@EventDate, ''Null''),
    AmtDebt = NULLIF(NULLIF(@AmtDebt, ''Null''), ''''),
    AmtInterest = NULLIF(NULLIF(@AmtInterest, ''Null''), ''''),
    Description1 = NULLIF(@Description1, ''Null''),
    Description2 = NULLIF(@Description2, ''Null''),
    IsLiable = (lower(coalesce(@IsLiable, 0)) IN (''1'', ''true'')),
    EventCode = NULLIF(@EventCode, ''Null''),
    AmtFairMarket = NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099c (RecipientId, ClientId, FilerId, AccountNumber, EventDate, AmtDebt, AmtInterest, Description1, Description2, IsLiable, EventCode, AmtFairMarket, IsEFile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(@EventDate, ''Null''),
    NULLIF(NULLIF(@AmtDebt, ''Null''), ''''),
    NULLIF(NULLIF(@AmtInterest, ''Null''), ''''),
    NULLIF(@Description1, ''Null''),
    NULLIF(@Description2, ''Null''),
    (lower(coalesce(@IsLiable, 0)) IN (''1'', ''true'')),
    NULLIF(@EventCode, ''Null''),
    NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099CAP', '
UPDATE IrsFormData1099Cap SET
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    ExchangeDate = NULLIF(@ExchangeDate, ''Null''),
    AmtAggregate = NULLIF(NULLIF(@AmtAggregate, ''Null''), ''''),
    NumberOfShares = NULLIF(NULLIF(@NumberOfShares, ''Null''), ''''),
    StockClass = NULLIF(@StockClass, ''Null''),
    Desc1 = NULLIF(@Desc1, ''Null''),
    Desc2 = NULLIF(@Desc2, ''Null''),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Cap (RecipientId, ClientId, FilerId, IsEfile, ExchangeDate, AmtAggregate, NumberOfShares, StockClass, Desc1, Desc2, TaxYear, IsFinished, IsVoid, IsPrinted, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@ExchangeDate, ''Null''),
    NULLIF(NULLIF(@AmtAggregate, ''Null''), ''''),
    NULLIF(NULLIF(@NumberOfShares, ''Null''), ''''),
    NULLIF(@StockClass, ''Null''),
    NULLIF(@Desc1, ''Null''),
    NULLIF(@Desc2, ''Null''),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099DIV', '
UPDATE IrsFormData1099Div SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsFATCA = (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    IsSecondTaxIdNoted = (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    AmtTotalDividends = NULLIF(NULLIF(@AmtTotalDividends, ''Null''), ''''),
    AmtQualifiedDividends = NULLIF(NULLIF(@AmtQualifiedDividends, ''Null''), ''''),
    AmtTotalCapital = NULLIF(NULLIF(@AmtTotalCapital, ''Null''), ''''),
    AmtSec1250Gain = NULLIF(NULLIF(@AmtSec1250Gain, ''Null''), ''''),
    AmtSec1202Gain = NULLIF(NULLIF(@AmtSec1202Gain, ''Null''), ''''),
    AmtCollectibles = NULLIF(NULLIF(@AmtCollectibles, ''Null''), ''''),
    AmtNonDividend = NULLIF(NULLIF(@AmtNonDividend, ''Null''), ''''),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    AmtExpenses = NULLIF(NULLIF(@AmtExpenses, ''Null''), ''''),
    AmtForeignTax = NULLIF(NULLIF(@AmtForeignTax, ''Null''), ''''),
    CountryPossession = NULLIF(@CountryPossession, ''Null''),
    AmtCashLiquidation = NULLIF(NULLIF(@AmtCashLiquidation, ''Null''), ''''),
    AmtNonCashLiquidation = NULLIF(NULLIF(@AmtNonCashLiquidation, ''Null''), ''''),
    AmtExemptInterest = NULLIF(NULLIF(@AmtExemptInterest, ''Null''), ''''),
    AmtBondInterest = NULLIF(NULLIF(@AmtBondInterest, ''Null''), ''''),
    State1 = NULLIF(@State1, ''Null''),
    State2 = NULLIF(@State2, ''Null''),
    StateIdNo1 = NULLIF(@StateIDNo1, ''Null''),
    StateIdNo2 = NULLIF(@StateIDNo2, ''Null''),
    StateTaxWithheld1 = NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    StateTaxWithheld2 = NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Div (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, IsFATCA, IsSecondTaxIdNoted, AmtTotalDividends, AmtQualifiedDividends, AmtTotalCapital, AmtSec1250Gain, AmtSec1202Gain, AmtCollectibles, AmtNonDividend, AmtFederalTax, AmtExpenses, AmtForeignTax, CountryPossession, AmtCashLiquidation, AmtNonCashLiquidation, AmtExemptInterest, AmtBondInterest, State1, State2, StateIdNo1, StateIdNo2, StateTaxWithheld1, StateTaxWithheld2, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtTotalDividends, ''Null''), ''''),
    NULLIF(NULLIF(@AmtQualifiedDividends, ''Null''), ''''),
    NULLIF(NULLIF(@AmtTotalCapital, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSec1250Gain, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSec1202Gain, ''Null''), ''''),
    NULLIF(NULLIF(@AmtCollectibles, ''Null''), ''''),
    NULLIF(NULLIF(@AmtNonDividend, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    NULLIF(NULLIF(@AmtExpenses, ''Null''), ''''),
    NULLIF(NULLIF(@AmtForeignTax, ''Null''), ''''),
    NULLIF(@CountryPossession, ''Null''),
    NULLIF(NULLIF(@AmtCashLiquidation, ''Null''), ''''),
    NULLIF(NULLIF(@AmtNonCashLiquidation, ''Null''), ''''),
    NULLIF(NULLIF(@AmtExemptInterest, ''Null''), ''''),
    NULLIF(NULLIF(@AmtBondInterest, ''Null''), ''''),
    NULLIF(@State1, ''Null''),
    NULLIF(@State2, ''Null''),
    NULLIF(@StateIDNo1, ''Null''),
    NULLIF(@StateIDNo2, ''Null''),
    NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099G', '
UPDATE IrsFormData1099G SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    AmtUnemployment = NULLIF(NULLIF(@AmtUnemployment, ''Null''), ''''),
    AmtStateRefunds = NULLIF(NULLIF(@AmtStateRefunds, ''Null''), ''''),
    Box2TaxYear = NULLIF(@Box2TaxYear, ''Null''),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    AmtRTAA = NULLIF(NULLIF(@AmtRTAA, ''Null''), ''''),
    AmtGrants = NULLIF(NULLIF(@AmtGrants, ''Null''), ''''),
    AmtAgriculture = NULLIF(NULLIF(@AmtAgriculture, ''Null''), ''''),
    IsTradeIncome = (lower(coalesce(@IsTradeIncome, 0)) IN (''1'', ''true'')),
    AmtMarketGain = NULLIF(NULLIF(@AmtMarketGain, ''Null''), ''''),
    State1 = NULLIF(@State1, ''Null''),
    State2 = NULLIF(@State2, ''Null''),
    StateIdNo1 = NULLIF(@StateIDNo1, ''Null''),
    StateIdNo2 = NULLIF(@StateIDNo2, ''Null''),
    StateTaxWithheld1 = NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    StateTaxWithheld2 = NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099G (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, AmtUnemployment, AmtStateRefunds, Box2TaxYear, AmtFederalTax, AmtRTAA, AmtGrants, AmtAgriculture, IsTradeIncome, AmtMarketGain, State1, State2, StateIdNo1, StateIdNo2, StateTaxWithheld1, StateTaxWithheld2, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(NULLIF(@AmtUnemployment, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateRefunds, ''Null''), ''''),
    NULLIF(@Box2TaxYear, ''Null''),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRTAA, ''Null''), ''''),
    NULLIF(NULLIF(@AmtGrants, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAgriculture, ''Null''), ''''),
    (lower(coalesce(@IsTradeIncome, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtMarketGain, ''Null''), ''''),
    NULLIF(@State1, ''Null''),
    NULLIF(@State2, ''Null''),
    NULLIF(@StateIDNo1, ''Null''),
    NULLIF(@StateIDNo2, ''Null''),
    NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099INT', '
UPDATE IrsFormData1099Int SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsFATCA = (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    IsSecondTaxIdNoted = (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    PayerRTN = NULLIF(@PayerRTN, ''Null''),
    InterestIncome = NULLIF(NULLIF(@InterestIncome, ''Null''), ''''),
    EarlyWithdrawal = NULLIF(NULLIF(@EarlyWithdrawal, ''Null''), ''''),
    USSavingsAndTreas = NULLIF(NULLIF(@USSavingsAndTreas, ''Null''), ''''),
    FederalIncome = NULLIF(NULLIF(@FederalIncome, ''Null''), ''''),
    Investment = NULLIF(NULLIF(@Investment, ''Null''), ''''),
    ForeignTax = NULLIF(NULLIF(@ForeignTax, ''Null''), ''''),
    ForeignOrUSpossession = NULLIF(@ForeignOrUSpossession, ''Null''),
    TaxExempt = NULLIF(NULLIF(@TaxExempt, ''Null''), ''''),
    SpecifiedPrivate = NULLIF(NULLIF(@SpecifiedPrivate, ''Null''), ''''),
    MarketDiscount = NULLIF(NULLIF(@MarketDiscount, ''Null''), ''''),
    BondPremium = NULLIF(NULLIF(@BondPremium, ''Null''), ''''),
    BondPremiumOnTreasury = NULLIF(NULLIF(@BondPremiumOnTreasury, ''Null''), ''''),
    BondPremiumOnTaxExempt = NULLIF(NULLIF(@BondPremiumOnTaxExempt, ''Null''), ''''),
    TaxExemptAndCUSIPNo = NULLIF(@TaxExemptAndCUSIPNo, ''Null''),
    State1 = NULLIF(@State1, ''Null''),
    State2 = NULLIF(@State2, ''Null''),
    StateIdNo1 = NULLIF(@StateIDNo1, ''Null''),
    StateIdNo2 = NULLIF(@StateIDNo2, ''Null''),
    StateTaxWithheld1 = NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    StateTaxWithheld2 = NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Int (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, IsFATCA, IsSecondTaxIdNoted, PayerRTN, InterestIncome, EarlyWithdrawal, USSavingsAndTreas, FederalIncome, Investment, ForeignTax, ForeignOrUSpossession, TaxExempt, SpecifiedPrivate, MarketDiscount, BondPremium, BondPremiumOnTreasury, BondPremiumOnTaxExempt, TaxExemptAndCUSIPNo, State1, State2, StateIdNo1, StateIdNo2, StateTaxWithheld1, StateTaxWithheld2, IsEFile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    NULLIF(@PayerRTN, ''Null''),
    NULLIF(NULLIF(@InterestIncome, ''Null''), ''''),
    NULLIF(NULLIF(@EarlyWithdrawal, ''Null''), ''''),
    NULLIF(NULLIF(@USSavingsAndTreas, ''Null''), ''''),
    NULLIF(NULLIF(@FederalIncome, ''Null''), ''''),
    NULLIF(NULLIF(@Investment, ''Null''), ''''),
    NULLIF(NULLIF(@ForeignTax, ''Null''), ''''),
    NULLIF(@ForeignOrUSpossession, ''Null''),
    NULLIF(NULLIF(@TaxExempt, ''Null''), ''''),
    NULLIF(NULLIF(@SpecifiedPrivate, ''Null''), ''''),
    NULLIF(NULLIF(@MarketDiscount, ''Null''), ''''),
    NULLIF(NULLIF(@BondPremium, ''Null''), ''''),
    NULLIF(NULLIF(@BondPremiumOnTreasury, ''Null''), ''''),
    NULLIF(NULLIF(@BondPremiumOnTaxExempt, ''Null''), ''''),
    NULLIF(@TaxExemptAndCUSIPNo, ''Null''),
    NULLIF(@State1, ''Null''),
    NULLIF(@State2, ''Null''),
    NULLIF(@StateIDNo1, ''Null''),
    NULLIF(@StateIDNo2, ''Null''),
    NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099LTC', '
UPDATE IrsFormData1099Ltc SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsQualifiedContract = (lower(coalesce(@IsQualifiedContract, 0)) IN (''1'', ''true'')),
    AmtGrossBenefits = NULLIF(NULLIF(@AmtGrossBenefits, ''Null''), ''''),
    AmtDeathBenefits = NULLIF(NULLIF(@AmtDeathBenefits, ''Null''), ''''),
    IsPerDiem = (lower(coalesce(@IsPerDiem, 0)) IN (''1'', ''true'')),
    IsReimbursed = (lower(coalesce(@IsReimbursed, 0)) IN (''1'', ''true'')),
    InsuredTaxId = NULLIF(@InsuredTaxId, ''Null''),
    InsuredName1 = NULLIF(@InsuredName1, ''Null''),
    InsuredName2 = NULLIF(@InsuredName2, ''Null''),
    InsuredAddress1 = NULLIF(@InsuredAddress1, ''Null''),
    IsChronically = (lower(coalesce(@IsChronically, 0)) IN (''1'', ''true'')),
    IsTerminally = (lower(coalesce(@IsTerminally, 0)) IN (''1'', ''true'')),
    DateCertified = NULLIF(@DateCertified, ''Null''),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Ltc (RecipientId, ClientId, FilerId, AccountNumber, IsQualifiedContract, AmtGrossBenefits, AmtDeathBenefits, IsPerDiem, IsReimbursed, InsuredTaxId, InsuredName1, InsuredName2, InsuredAddress1, IsChronically, IsTerminally, DateCertified, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@IsQualifiedContract, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtGrossBenefits, ''Null''), ''''),
    NULLIF(NULLIF(@AmtDeathBenefits, ''Null''), ''''),
    (lower(coalesce(@IsPerDiem, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsReimbursed, 0)) IN (''1'', ''true'')),
    NULLIF(@InsuredTaxId, ''Null''),
    NULLIF(@InsuredName1, ''Null''),
    NULLIF(@InsuredName2, ''Null''),
    NULLIF(@InsuredAddress1, ''Null''),
    (lower(coalesce(@IsChronically, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsTerminally, 0)) IN (''1'', ''true'')),
    NULLIF(@DateCertified, ''Null''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099MISC', '
UPDATE IrsFormData1099Misc SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsFATCA = (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    IsSecondTaxIdNoted = (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    AmtRent = NULLIF(NULLIF(@AmtRent, ''Null''), ''''),
    AmtRoyalties = NULLIF(NULLIF(@AmtRoyalties, ''Null''), ''''),
    AmtOtherIncome = NULLIF(NULLIF(@AmtOtherIncome, ''Null''), ''''),
    AmtFederalIncomeTaxWithheld = NULLIF(NULLIF(@AmtFederalIncomeTaxWithheld, ''Null''), ''''),
    AmtFishingBoatProceeds = NULLIF(NULLIF(@AmtFishingBoatProceeds, ''Null''), ''''),
    AmtMedicalPayments = NULLIF(NULLIF(@AmtMedicalPayments, ''Null''), ''''),
    AmtSubstitutePayInLieuDivOrInt = NULLIF(NULLIF(@AmtSubstitutePayInLieuDivOrInt, ''Null''), ''''),
    IsSoldResaleProducts5000Plus = (lower(coalesce(@IsSoldResaleProducts5000Plus, 0)) IN (''1'', ''true'')),
    AmtCropInsuranceProceeds = NULLIF(NULLIF(@AmtCropInsuranceProceeds, ''Null''), ''''),
    AmtGrossProceedsPaidAttorney = NULLIF(NULLIF(@AmtGrossProceedsPaidAttorney, ''Null''), ''''),
    AmtSection409ADeferrals = NULLIF(NULLIF(@AmtSection409ADeferrals, ''Null''), ''''),
    AmtSection409AIncome = NULLIF(NULLIF(@AmtSection409AIncome, ''Null''), ''''),
    AmtTaxWithheldState01 = NULLIF(NULLIF(@AmtTaxWithheldState01, ''Null''), ''''),
    AmtTaxWithheldState02 = NULLIF(NULLIF(@AmtTaxWithheldState02, ''Null''), ''''),
    StateCode01 = NULLIF(@StateCode01, ''Null''),
    StateCode02 = NULLIF(@StateCode02, ''Null''),
    PayerStateCode01 = NULLIF(@PayerStateCode01, ''Null''),
    PayerStateCode02 = NULLIF(@PayerStateCode02, ''Null''),
    AmtIncomeState01 = NULLIF(NULLIF(@AmtIncomeState01, ''Null''), ''''),
    AmtIncomeState02 = NULLIF(NULLIF(@AmtIncomeState02, ''Null''), ''''),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Misc (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, IsFATCA, IsSecondTaxIdNoted, AmtRent, AmtRoyalties, AmtOtherIncome, AmtFederalIncomeTaxWithheld, AmtFishingBoatProceeds, AmtMedicalPayments, AmtSubstitutePayInLieuDivOrInt, IsSoldResaleProducts5000Plus, AmtCropInsuranceProceeds, AmtGrossProceedsPaidAttorney, AmtSection409ADeferrals, AmtSection409AIncome, AmtTaxWithheldState01, AmtTaxWithheldState02, StateCode01, StateCode02, PayerStateCode01, PayerStateCode02, AmtIncomeState01, AmtIncomeState02, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted, IsEFile)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSecondTaxIdNoted, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtRent, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRoyalties, ''Null''), ''''),
    NULLIF(NULLIF(@AmtOtherIncome, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFederalIncomeTaxWithheld, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFishingBoatProceeds, ''Null''), ''''),
    NULLIF(NULLIF(@AmtMedicalPayments, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSubstitutePayInLieuDivOrInt, ''Null''), ''''),
    (lower(coalesce(@IsSoldResaleProducts5000Plus, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtCropInsuranceProceeds, ''Null''), ''''),
    NULLIF(NULLIF(@AmtGrossProceedsPaidAttorney, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSection409ADeferrals, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSection409AIncome, ''Null''), ''''),
    NULLIF(NULLIF(@AmtTaxWithheldState01, ''Null''), ''''),
    NULLIF(NULLIF(@AmtTaxWithheldState02, ''Null''), ''''),
    NULLIF(@StateCode01, ''Null''),
    NULLIF(@StateCode02, ''Null''),
    NULLIF(@PayerStateCode01, ''Null''),
    NULLIF(@PayerStateCode02, ''Null''),
    NULLIF(NULLIF(@AmtIncomeState01, ''Null''), ''''),
    NULLIF(NULLIF(@AmtIncomeState02, ''Null''), ''''),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099OID', '
UPDATE IrsFormData1099Oid SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsFATCA = (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    IsSecondTaxIdNoticed = (lower(coalesce(@IsSecondTaxIdNoticed, 0)) IN (''1'', ''true'')),
    AmtOriginalIssue = NULLIF(NULLIF(@AmtOriginalIssue, ''Null''), ''''),
    AmtPeriodicInterest = NULLIF(NULLIF(@AmtPeriodicInterest, ''Null''), ''''),
    AmtPenalty = NULLIF(NULLIF(@AmtPenalty, ''Null''), ''''),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    AmtMaketDiscount = NULLIF(NULLIF(@AmtMaketDiscount, ''Null''), ''''),
    AmtAcquisition = NULLIF(NULLIF(@AmtAcquisition, ''Null''), ''''),
    Description1 = NULLIF(@Description1, ''Null''),
    Description2 = NULLIF(@Description2, ''Null''),
    AmtUsTreasury = NULLIF(NULLIF(@AmtUsTreasury, ''Null''), ''''),
    AmtExpenses = NULLIF(NULLIF(@AmtExpenses, ''Null''), ''''),
    AmtBondPremium = NULLIF(NULLIF(@AmtBondPremium, ''Null''), ''''),
    AmtExemptOID = NULLIF(NULLIF(@AmtExemptOID, ''Null''), ''''),
    State1 = NULLIF(@State1, ''Null''),
    State2 = NULLIF(@State2, ''Null''),
    StateIdNo1 = NULLIF(@StateIDNo1, ''Null''),
    StateIdNo2 = NULLIF(@StateIDNo2, ''Null''),
    StateTaxWithheld1 = NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    StateTaxWithheld2 = NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    IsEFIle = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Oid (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, IsFATCA, IsSecondTaxIdNoticed, AmtOriginalIssue, AmtPeriodicInterest, AmtPenalty, AmtFederalTax, AmtMaketDiscount, AmtAcquisition, Description1, Description2, AmtUsTreasury, AmtExpenses, AmtBondPremium, AmtExemptOID, State1, State2, StateIdNo1, StateIdNo2, StateTaxWithheld1, StateTaxWithheld2, IsEFIle, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSecondTaxIdNoticed, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtOriginalIssue, ''Null''), ''''),
    NULLIF(NULLIF(@AmtPeriodicInterest, ''Null''), ''''),
    NULLIF(NULLIF(@AmtPenalty, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    NULLIF(NULLIF(@AmtMaketDiscount, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAcquisition, ''Null''), ''''),
    NULLIF(@Description1, ''Null''),
    NULLIF(@Description2, ''Null''),
    NULLIF(NULLIF(@AmtUsTreasury, ''Null''), ''''),
    NULLIF(NULLIF(@AmtExpenses, ''Null''), ''''),
    NULLIF(NULLIF(@AmtBondPremium, ''Null''), ''''),
    NULLIF(NULLIF(@AmtExemptOID, ''Null''), ''''),
    NULLIF(@State1, ''Null''),
    NULLIF(@State2, ''Null''),
    NULLIF(@StateIDNo1, ''Null''),
    NULLIF(@StateIDNo2, ''Null''),
    NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
DELETE FROM Temp1096 WHERE EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE RecipientId = @RecipientId AND ClientId = @ClientId);
INSERT INTO Temp1096 (FilerId, FormType, TotalForms, Federal, TotalAmout)
SELECT r.FilerId, ''IsFiled1099Oid'', COUNT(f.Id), ROUND(TOTAL(f.AmtFederalTax), 2), ROUND(TOTAL(f.AmtOriginalIssue) + TOTAL(f.AmtPeriodicInterest) + TOTAL(f.AmtMaketDiscount) + TOTAL(f.AmtAcquisition) + TOTAL(f.AmtUsTreasury) + TOTAL(f.AmtBondPremium) + TOTAL(f.AmtExemptOID), 2)
FROM Recipient r LEFT JOIN IrsFormData1099Oid f ON f.RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = r.FilerId) AND IFNULL(f.IsVoid, 0) = 0
WHERE r.Id = @RecipientId AND NOT (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')) AND EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE RecipientId = @RecipientId AND ClientId = @ClientId) GROUP BY r.Id;
UPDATE IrsFormData1096 SET NumberOfForms = (SELECT TotalForms FROM Temp1096), Federal = (SELECT Federal FROM Temp1096), TotalAmout = (SELECT TotalAmout FROM Temp1096)
WHERE IsFiled1099Oid = 1 AND FilerId IN (SELECT FilerId FROM Temp1096) AND EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE RecipientId = @RecipientId AND ClientId = @ClientId);
INSERT INTO IrsFormData1096 (FilerId, IsFiled1099Oid, NumberOfForms, Federal, TotalAmout, EntityName1, Phone, Email, FaxNum)
SELECT t.FilerId, 1, t.TotalForms, t.Federal, t.TotalAmout, be.CompContactName, be.Phone, be.CompContactEmail, be.Fax
FROM Temp1096 t LEFT JOIN Filer f ON f.Id = t.FilerId LEFT JOIN BusinessEntity be ON be.Id = f.FilerEntityId
WHERE NOT EXISTS (SELECT 1 FROM IrsFormData1096 x WHERE x.FilerId = t.FilerId AND x.IsFiled1099Oid = 1) AND EXISTS (SELECT 1 FROM IrsFormData1099Oid WHERE RecipientId = @RecipientId AND ClientId = @ClientId);');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099PATR', '
UPDATE IrsFormData1099Patr SET
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsSecondTaxIdNoticed = (lower(coalesce(@IsSecondTaxIdNoticed, 0)) IN (''1'', ''true'')),
    AmtPatronage = NULLIF(NULLIF(@AmtPatronage, ''Null''), ''''),
    AmtNonPatronage = NULLIF(NULLIF(@AmtNonPatronage, ''Null''), ''''),
    AmtPerUnit = NULLIF(NULLIF(@AmtPerUnit, ''Null''), ''''),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    AmtRedemption = NULLIF(NULLIF(@AmtRedemption, ''Null''), ''''),
    AmtDomestic = NULLIF(NULLIF(@AmtDomestic, ''Null''), ''''),
    AmtInvestment = NULLIF(NULLIF(@AmtInvestment, ''Null''), ''''),
    AmtWorkCredit = NULLIF(NULLIF(@AmtWorkCredit, ''Null''), ''''),
    AmtAdjustment = NULLIF(NULLIF(@AmtAdjustment, ''Null''), ''''),
    AmtOtherCredits = NULLIF(NULLIF(@AmtOtherCredits, ''Null''), ''''),
    OtherCredits = NULLIF(NULLIF(@OtherCredits, ''Null''), ''''),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Patr (RecipientId, ClientId, FilerId, IsEfile, IsSecondTaxIdNoticed, AmtPatronage, AmtNonPatronage, AmtPerUnit, AmtFederalTax, AmtRedemption, AmtDomestic, AmtInvestment, AmtWorkCredit, AmtAdjustment, AmtOtherCredits, OtherCredits, TaxYear, IsFinished, IsVoid, IsPrinted, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSecondTaxIdNoticed, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtPatronage, ''Null''), ''''),
    NULLIF(NULLIF(@AmtNonPatronage, ''Null''), ''''),
    NULLIF(NULLIF(@AmtPerUnit, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRedemption, ''Null''), ''''),
    NULLIF(NULLIF(@AmtDomestic, ''Null''), ''''),
    NULLIF(NULLIF(@AmtInvestment, ''Null''), ''''),
    NULLIF(NULLIF(@AmtWorkCredit, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAdjustment, ''Null''), ''''),
    NULLIF(NULLIF(@AmtOtherCredits, ''Null''), ''''),
    NULLIF(NULLIF(@OtherCredits, ''Null''), ''''),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099Q', '
UPDATE IrsFormData1099Q SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    AmtGrossDistribution = NULLIF(NULLIF(@AmtGrossDistribution, ''Null''), ''''),
    AmtEarnings = NULLIF(NULLIF(@AmtEarnings, ''Null''), ''''),
    AmtBasis = NULLIF(NULLIF(@AmtBasis, ''Null''), ''''),
    IsTrustee = (lower(coalesce(@IsTrustee, 0)) IN (''1'', ''true'')),
    IsPrivate = (lower(coalesce(@IsPrivate, 0)) IN (''1'', ''true'')),
    IsState = (lower(coalesce(@IsState, 0)) IN (''1'', ''true'')),
    IsCoverdell = (lower(coalesce(@IsCoverdell, 0)) IN (''1'', ''true'')),
    AmtFair = NULLIF(NULLIF(@AmtFair, ''Null''), ''''),
    DistributionCode = NULLIF(@DistributionCode, ''Null''),
    IsBeneficiary = (lower(coalesce(@IsBeneficiary, 0)) IN (''1'', ''true'')),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Q (RecipientId, ClientId, FilerId, AccountNumber, AmtGrossDistribution, AmtEarnings, AmtBasis, IsTrustee, IsPrivate, IsState, IsCoverdell, AmtFair, DistributionCode, IsBeneficiary, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(NULLIF(@AmtGrossDistribution, ''Null''), ''''),
    NULLIF(NULLIF(@AmtEarnings, ''Null''), ''''),
    NULLIF(NULLIF(@AmtBasis, ''Null''), ''''),
    (lower(coalesce(@IsTrustee, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrivate, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsState, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCoverdell, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtFair, ''Null''), ''''),
    NULLIF(@DistributionCode, ''Null''),
    (lower(coalesce(@IsBeneficiary, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099R', '
UPDATE IrsFormData1099R SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    IsFATCA = (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    AmtGrossDistribution = NULLIF(NULLIF(@AmtGrossDistribution, ''Null''), ''''),
    AmtTaxable = NULLIF(NULLIF(@AmtTaxable, ''Null''), ''''),
    IsNotDetermined = (lower(coalesce(@IsNotDetermined, 0)) IN (''1'', ''true'')),
    IsTotalDistribution = (lower(coalesce(@IsTotalDistribution, 0)) IN (''1'', ''true'')),
    AmtCapitalGain = NULLIF(NULLIF(@AmtCapitalGain, ''Null''), ''''),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    AmtInsurance = NULLIF(NULLIF(@AmtInsurance, ''Null''), ''''),
    AmtSecurities = NULLIF(NULLIF(@AmtSecurities, ''Null''), ''''),
    DistributionCode = NULLIF(@DistributionCode, ''Null''),
    IsIRASEPSIMPLE = (lower(coalesce(@IsIRASEPSIMPLE, 0)) IN (''1'', ''true'')),
    AmtOther = NULLIF(NULLIF(@AmtOther, ''Null''), ''''),
    PercentOther = NULLIF(@PercentOther, ''Null''),
    YourPercentage = NULLIF(@YourPercentage, ''Null''),
    AmtTotalContribution = NULLIF(NULLIF(@AmtTotalContribution, ''Null''), ''''),
    AmtToIRR = NULLIF(NULLIF(@AmtToIRR, ''Null''), ''''),
    FirstYearOfRoth = NULLIF(@FirstYearOfRoth, ''Null''),
    StateTaxWithheld1 = NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    StateTaxWithheld2 = NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    StateIdNo1 = NULLIF(@StateIdNo1, ''Null''),
    StateIdNo2 = NULLIF(@StateIdNo2, ''Null''),
    StateDistribution1 = NULLIF(NULLIF(@StateDistribution1, ''Null''), ''''),
    StateDistribution2 = NULLIF(NULLIF(@StateDistribution2, ''Null''), ''''),
    LocalTaxWithheld1 = NULLIF(NULLIF(@LocalTaxWithheld1, ''Null''), ''''),
    LocalTaxWithheld2 = NULLIF(NULLIF(@LocalTaxWithheld2, ''Null''), ''''),
    LocalDistribution1 = NULLIF(NULLIF(@LocalDistribution1, ''Null''), ''''),
    LocalDistribution2 = NULLIF(NULLIF(@LocalDistribution2, ''Null''), ''''),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    Local1 = NULLIF(@Local1, ''Null''),
    Local2 = NULLIF(@Local2, ''Null''),
    State1 = NULLIF(@State1, ''Null''),
    State2 = NULLIF(@State2, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099R (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AccountNumber, IsFATCA, AmtGrossDistribution, AmtTaxable, IsNotDetermined, IsTotalDistribution, AmtCapitalGain, AmtFederalTax, AmtInsurance, AmtSecurities, DistributionCode, IsIRASEPSIMPLE, AmtOther, PercentOther, YourPercentage, AmtTotalContribution, AmtToIRR, FirstYearOfRoth, StateTaxWithheld1, StateTaxWithheld2, StateIdNo1, StateIdNo2, StateDistribution1, StateDistribution2, LocalTaxWithheld1, LocalTaxWithheld2, LocalDistribution1, LocalDistribution2, IsEFile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted, Local1, Local2, State1, State2)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    (lower(coalesce(@IsFATCA, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtGrossDistribution, ''Null''), ''''),
    NULLIF(NULLIF(@AmtTaxable, ''Null''), ''''),
    (lower(coalesce(@IsNotDetermined, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsTotalDistribution, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtCapitalGain, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    NULLIF(NULLIF(@AmtInsurance, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSecurities, ''Null''), ''''),
    NULLIF(@DistributionCode, ''Null''),
    (lower(coalesce(@IsIRASEPSIMPLE, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtOther, ''Null''), ''''),
    NULLIF(@PercentOther, ''Null''),
    NULLIF(@YourPercentage, ''Null''),
    NULLIF(NULLIF(@AmtTotalContribution, ''Null''), ''''),
    NULLIF(NULLIF(@AmtToIRR, ''Null''), ''''),
    NULLIF(@FirstYearOfRoth, ''Null''),
    NULLIF(NULLIF(@StateTaxWithheld1, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld2, ''Null''), ''''),
    NULLIF(@StateIdNo1, ''Null''),
    NULLIF(@StateIdNo2, ''Null''),
    NULLIF(NULLIF(@StateDistribution1, ''Null''), ''''),
    NULLIF(NULLIF(@StateDistribution2, ''Null''), ''''),
    NULLIF(NULLIF(@LocalTaxWithheld1, ''Null''), ''''),
    NULLIF(NULLIF(@LocalTaxWithheld2, ''Null''), ''''),
    NULLIF(NULLIF(@LocalDistribution1, ''Null''), ''''),
    NULLIF(NULLIF(@LocalDistribution2, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    NULLIF(@Local1, ''Null''),
    NULLIF(@Local2, ''Null''),
    NULLIF(@State1, ''Null''),
    NULLIF(@State2, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099S', '
UPDATE IrsFormData1099S SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    ClosingDate = NULLIF(@ClosingDate, ''Null''),
    AmtGrossProceeds = NULLIF(NULLIF(@AmtGrossProceeds, ''Null''), ''''),
    Description1 = NULLIF(@Description1, ''Null''),
    Description2 = NULLIF(@Description2, ''Null''),
    Description3 = NULLIF(@Description3, ''Null''),
    IsServices = (lower(coalesce(@IsServices, 0)) IN (''1'', ''true'')),
    IsForeigner = (lower(coalesce(@IsForeigner, 0)) IN (''1'', ''true'')),
    AmtRealEstateTax = NULLIF(NULLIF(@AmtRealEstateTax, ''Null''), ''''),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099S (RecipientId, ClientId, FilerId, AccountNumber, ClosingDate, AmtGrossProceeds, Description1, Description2, Description3, IsServices, IsForeigner, AmtRealEstateTax, IsEFile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(@ClosingDate, ''Null''),
    NULLIF(NULLIF(@AmtGrossProceeds, ''Null''), ''''),
    NULLIF(@Description1, ''Null''),
    NULLIF(@Description2, ''Null''),
    NULLIF(@Description3, ''Null''),
    (lower(coalesce(@IsServices, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsForeigner, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtRealEstateTax, ''Null''), ''''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1099SA', '
UPDATE IrsFormData1099Sa SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    AmtGrossDistribution = NULLIF(NULLIF(@AmtGrossDistribution, ''Null''), ''''),
    AmtEarnings = NULLIF(NULLIF(@AmtEarnings, ''Null''), ''''),
    DistributionCode = NULLIF(@DistributionCode, ''Null''),
    AmtFairMaket = NULLIF(NULLIF(@AmtFairMaket, ''Null''), ''''),
    IsHSA = (lower(coalesce(@IsHSA, 0)) IN (''1'', ''true'')),
    IsArcherHSA = (lower(coalesce(@IsArcherHSA, 0)) IN (''1'', ''true'')),
    IsMaHSA = (lower(coalesce(@IsMaHSA, 0)) IN (''1'', ''true'')),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1099Sa (RecipientId, ClientId, FilerId, AccountNumber, AmtGrossDistribution, AmtEarnings, DistributionCode, AmtFairMaket, IsHSA, IsArcherHSA, IsMaHSA, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(NULLIF(@AmtGrossDistribution, ''Null''), ''''),
    NULLIF(NULLIF(@AmtEarnings, ''Null''), ''''),
    NULLIF(@DistributionCode, ''Null''),
    NULLIF(NULLIF(@AmtFairMaket, ''Null''), ''''),
    (lower(coalesce(@IsHSA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsArcherHSA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsMaHSA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm3921', '
UPDATE IrsFormData3921 SET
    IsEFIle = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    Dategranted = NULLIF(@Dategranted, ''Null''),
    DateExercised = NULLIF(@DateExercised, ''Null''),
    AmtExercisePrice = NULLIF(NULLIF(@AmtExercisePrice, ''Null''), ''''),
    AmtFairMarket = NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    NumberOfShares = NULLIF(NULLIF(@NumberOfShares, ''Null''), ''''),
    PropertyDesc1 = NULLIF(@PropertyDesc1, ''Null''),
    PropertyDesc2 = NULLIF(@PropertyDesc2, ''Null''),
    PropertyDesc3 = NULLIF(@PropertyDesc3, ''Null''),
    PropertyDesc4 = NULLIF(@PropertyDesc4, ''Null''),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData3921 (RecipientId, ClientId, FilerId, IsEFIle, Dategranted, DateExercised, AmtExercisePrice, AmtFairMarket, NumberOfShares, PropertyDesc1, PropertyDesc2, PropertyDesc3, PropertyDesc4, TaxYear, IsFinished, IsVoid, IsPrinted, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@Dategranted, ''Null''),
    NULLIF(@DateExercised, ''Null''),
    NULLIF(NULLIF(@AmtExercisePrice, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    NULLIF(NULLIF(@NumberOfShares, ''Null''), ''''),
    NULLIF(@PropertyDesc1, ''Null''),
    NULLIF(@PropertyDesc2, ''Null''),
    NULLIF(@PropertyDesc3, ''Null''),
    NULLIF(@PropertyDesc4, ''Null''),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm3922', '
UPDATE IrsFormData3922 SET
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    Dategranted = NULLIF(@Dategranted, ''Null''),
    DateExercised = NULLIF(@DateExercised, ''Null''),
    AmtExercisePrice = NULLIF(NULLIF(@AmtExercisePrice, ''Null''), ''''),
    AmtFMVGrant = NULLIF(NULLIF(@AmtFMVGrant, ''Null''), ''''),
    AmtFMVExercise = NULLIF(NULLIF(@AmtFMVExercise, ''Null''), ''''),
    NumberOfShares = NULLIF(NULLIF(@NumberOfShares, ''Null''), ''''),
    DateTransferred = NULLIF(@DateTransferred, ''Null''),
    AmtDeterminedOption = NULLIF(NULLIF(@AmtDeterminedOption, ''Null''), ''''),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData3922 (RecipientId, ClientId, FilerId, IsEfile, Dategranted, DateExercised, AmtExercisePrice, AmtFMVGrant, AmtFMVExercise, NumberOfShares, DateTransferred, AmtDeterminedOption, TaxYear, IsFinished, IsVoid, IsPrinted, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@Dategranted, ''Null''),
    NULLIF(@DateExercised, ''Null''),
    NULLIF(NULLIF(@AmtExercisePrice, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFMVGrant, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFMVExercise, ''Null''), ''''),
    NULLIF(NULLIF(@NumberOfShares, ''Null''), ''''),
    NULLIF(@DateTransferred, ''Null''),
    NULLIF(NULLIF(@AmtDeterminedOption, ''Null''), ''''),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm5498', '
UPDATE IrsFormData5498 SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    AmtIraContributions = NULLIF(NULLIF(@AmtIraContributions, ''Null''), ''''),
    AmtRollover = NULLIF(NULLIF(@AmtRollover, ''Null''), ''''),
    AmtRothIraConversion = NULLIF(NULLIF(@AmtRothIraConversion, ''Null''), ''''),
    AmtRecharacterized = NULLIF(NULLIF(@AmtRecharacterized, ''Null''), ''''),
    AmtFairMarket = NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    AmtLifeInsurance = NULLIF(NULLIF(@AmtLifeInsurance, ''Null''), ''''),
    IsIRA = (lower(coalesce(@IsIRA, 0)) IN (''1'', ''true'')),
    IsSEP = (lower(coalesce(@IsSEP, 0)) IN (''1'', ''true'')),
    IsSIMPLE = (lower(coalesce(@IsSIMPLE, 0)) IN (''1'', ''true'')),
    IsRothIRA = (lower(coalesce(@IsRothIRA, 0)) IN (''1'', ''true'')),
    AmtSEP = NULLIF(NULLIF(@AmtSEP, ''Null''), ''''),
    AmtSIMPLE = NULLIF(NULLIF(@AmtSIMPLE, ''Null''), ''''),
    AmtRothIRA = NULLIF(NULLIF(@AmtRothIRA, ''Null''), ''''),
    IsRMD = (lower(coalesce(@IsRMD, 0)) IN (''1'', ''true'')),
    DateRMD = NULLIF(@DateRMD, ''Null''),
    AmtRMD = NULLIF(NULLIF(@AmtRMD, ''Null''), ''''),
    AmtPostponed = NULLIF(NULLIF(@AmtPostponed, ''Null''), ''''),
    YearPostponed = NULLIF(@YearPostponed, ''Null''),
    CodePostponed = NULLIF(@CodePostponed, ''Null''),
    AmtRepayments = NULLIF(NULLIF(@AmtRepayments, ''Null''), ''''),
    CodeRepayments = NULLIF(@CodeRepayments, ''Null''),
    AmtAssetFairMarket = NULLIF(NULLIF(@AmtAssetFairMarket, ''Null''), ''''),
    CodeAsset = NULLIF(@CodeAsset, ''Null''),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData5498 (RecipientId, ClientId, FilerId, AccountNumber, AmtIraContributions, AmtRollover, AmtRothIraConversion, AmtRecharacterized, AmtFairMarket, AmtLifeInsurance, IsIRA, IsSEP, IsSIMPLE, IsRothIRA, AmtSEP, AmtSIMPLE, AmtRothIRA, IsRMD, DateRMD, AmtRMD, AmtPostponed, YearPostponed, CodePostponed, AmtRepayments, CodeRepayments, AmtAssetFairMarket, CodeAsset, IsEFile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(NULLIF(@AmtIraContributions, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRollover, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRothIraConversion, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRecharacterized, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLifeInsurance, ''Null''), ''''),
    (lower(coalesce(@IsIRA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSEP, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSIMPLE, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsRothIRA, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtSEP, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSIMPLE, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRothIRA, ''Null''), ''''),
    (lower(coalesce(@IsRMD, 0)) IN (''1'', ''true'')),
    NULLIF(@DateRMD, ''Null''),
    NULLIF(NULLIF(@AmtRMD, ''Null''), ''''),
    NULLIF(NULLIF(@AmtPostponed, ''Null''), ''''),
    NULLIF(@YearPostponed, ''Null''),
    NULLIF(@CodePostponed, ''Null''),
    NULLIF(NULLIF(@AmtRepayments, ''Null''), ''''),
    NULLIF(@CodeRepayments, ''Null''),
    NULLIF(NULLIF(@AmtAssetFairMarket, ''Null''), ''''),
    NULLIF(@CodeAsset, ''Null''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm5498ESA', '
UPDATE IrsFormData5498Esa SET
    IsEFIle = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    AmtESA = NULLIF(NULLIF(@AmtESA, ''Null''), ''''),
    AmtRollover = NULLIF(NULLIF(@AmtRollover, ''Null''), ''''),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    AccountNumber = NULLIF(@AccountNumber, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData5498Esa (RecipientId, ClientId, FilerId, IsEFIle, AmtESA, AmtRollover, TaxYear, IsFinished, IsVoid, IsPrinted, IsCorrected, AccountNumber)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(NULLIF(@AmtESA, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRollover, ''Null''), ''''),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@AccountNumber, ''Null'')
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm5498SA', '
UPDATE IrsFormData5498Sa SET
    AccountNumber = NULLIF(@AccountNumber, ''Null''),
    AmtTotalContributions = NULLIF(NULLIF(@AmtTotalContributions, ''Null''), ''''),
    AmtContributionCurrentYear = NULLIF(NULLIF(@AmtContributionCurrentYear, ''Null''), ''''),
    AmtContributionNextYear = NULLIF(NULLIF(@AmtContributionNextYear, ''Null''), ''''),
    AmtRollover = NULLIF(NULLIF(@AmtRollover, ''Null''), ''''),
    AmtFairMarket = NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    IsHSA = (lower(coalesce(@IsHSA, 0)) IN (''1'', ''true'')),
    IsArcherMSA = (lower(coalesce(@IsArcherMSA, 0)) IN (''1'', ''true'')),
    IsMaMSA = (lower(coalesce(@IsMaMSA, 0)) IN (''1'', ''true'')),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData5498Sa (RecipientId, ClientId, FilerId, AccountNumber, AmtTotalContributions, AmtContributionCurrentYear, AmtContributionNextYear, AmtRollover, AmtFairMarket, IsHSA, IsArcherMSA, IsMaMSA, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@AccountNumber, ''Null''),
    NULLIF(NULLIF(@AmtTotalContributions, ''Null''), ''''),
    NULLIF(NULLIF(@AmtContributionCurrentYear, ''Null''), ''''),
    NULLIF(NULLIF(@AmtContributionNextYear, ''Null''), ''''),
    NULLIF(NULLIF(@AmtRollover, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFairMarket, ''Null''), ''''),
    (lower(coalesce(@IsHSA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsArcherMSA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsMaMSA, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveFormW2G', '
UPDATE IrsFormDataW2g SET
    AmtReportWinnings = NULLIF(NULLIF(@AmtReportWinnings, ''Null''), ''''),
    DateWon = NULLIF(@DateWon, ''Null''),
    WagerType = NULLIF(@WagerType, ''Null''),
    AmtFederalTax = NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    TransactionName = NULLIF(@TransactionName, ''Null''),
    RaceName = NULLIF(@RaceName, ''Null''),
    AmtWagerWinnings = NULLIF(NULLIF(@AmtWagerWinnings, ''Null''), ''''),
    CashierNumber = NULLIF(@CashierNumber, ''Null''),
    WindowNumber = NULLIF(@WindowNumber, ''Null''),
    FirstId = NULLIF(@FirstId, ''Null''),
    SecondId = NULLIF(@SecondId, ''Null''),
    StateName = NULLIF(@StateName, ''Null''),
    StateId = NULLIF(@StateId, ''Null''),
    StateWinnings = NULLIF(NULLIF(@StateWinnings, ''Null''), ''''),
    StateTaxWithheld = NULLIF(NULLIF(@StateTaxWithheld, ''Null''), ''''),
    LocalWinnings = NULLIF(NULLIF(@LocalWinnings, ''Null''), ''''),
    LocalTaxWithheld = NULLIF(NULLIF(@LocalTaxWithheld, ''Null''), ''''),
    LocalName = NULLIF(@LocalName, ''Null''),
    IsEfile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormDataW2g (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, AmtReportWinnings, DateWon, WagerType, AmtFederalTax, TransactionName, RaceName, AmtWagerWinnings, CashierNumber, WindowNumber, FirstId, SecondId, StateName, StateId, StateWinnings, StateTaxWithheld, LocalWinnings, LocalTaxWithheld, LocalName, IsEfile, IsCorrected, TaxYear, IsFinished, IsVoid, IsPrinted)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(NULLIF(@AmtReportWinnings, ''Null''), ''''),
    NULLIF(@DateWon, ''Null''),
    NULLIF(@WagerType, ''Null''),
    NULLIF(NULLIF(@AmtFederalTax, ''Null''), ''''),
    NULLIF(@TransactionName, ''Null''),
    NULLIF(@RaceName, ''Null''),
    NULLIF(NULLIF(@AmtWagerWinnings, ''Null''), ''''),
    NULLIF(@CashierNumber, ''Null''),
    NULLIF(@WindowNumber, ''Null''),
    NULLIF(@FirstId, ''Null''),
    NULLIF(@SecondId, ''Null''),
    NULLIF(@StateName, ''Null''),
    NULLIF(@StateId, ''Null''),
    NULLIF(NULLIF(@StateWinnings, ''Null''), ''''),
    NULLIF(NULLIF(@StateTaxWithheld, ''Null''), ''''),
    NULLIF(NULLIF(@LocalWinnings, ''Null''), ''''),
    NULLIF(NULLIF(@LocalTaxWithheld, ''Null''), ''''),
    NULLIF(@LocalName, ''Null''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveForm1095C', '
UPDATE IrsFormData1095C SET
    StartMonth = NULLIF(@StartMonth, ''Null''),
    CoverageAllMonths = NULLIF(@CoverageAllMonths, ''Null''),
    CoverageJan = NULLIF(@CoverageJan, ''Null''),
    CoverageFeb = NULLIF(@CoverageFeb, ''Null''),
    CoverageMar = NULLIF(@CoverageMar, ''Null''),
    CoverageApril = NULLIF(@CoverageApril, ''Null''),
    CoverageMay = NULLIF(@CoverageMay, ''Null''),
    CoverageJune = NULLIF(@CoverageJune, ''Null''),
    CoverageJuly = NULLIF(@CoverageJuly, ''Null''),
    CoverageAug = NULLIF(@CoverageAug, ''Null''),
    CoverageSep = NULLIF(@CoverageSep, ''Null''),
    CoverageOct = NULLIF(@CoverageOct, ''Null''),
    CoverageNov = NULLIF(@CoverageNov, ''Null''),
    CoverageDec = NULLIF(@CoverageDec, ''Null''),
    ContributionAllMonths = NULLIF(@ContributionAllMonths, ''Null''),
    ContributionJan = NULLIF(@ContributionJan, ''Null''),
    ContributionFeb = NULLIF(@ContributionFeb, ''Null''),
    ContributionMar = NULLIF(@ContributionMar, ''Null''),
    ContributionApril = NULLIF(@ContributionApril, ''Null''),
    ContributionMay = NULLIF(@ContributionMay, ''Null''),
    ContributionJune = NULLIF(@ContributionJune, ''Null''),
    ContributionJuly = NULLIF(@ContributionJuly, ''Null''),
    ContributionAug = NULLIF(@ContributionAug, ''Null''),
    ContributionSep = NULLIF(@ContributionSep, ''Null''),
    ContributionOct = NULLIF(@ContributionOct, ''Null''),
    ContributionNov = NULLIF(@ContributionNov, ''Null''),
    ContributionDec = NULLIF(@ContributionDec, ''Null''),
    Section4980hAllMonths = NULLIF(@Section4980hAllMonths, ''Null''),
    Section4980hJan = NULLIF(@Section4980hJan, ''Null''),
    Section4980hFeb = NULLIF(@Section4980hFeb, ''Null''),
    Section4980hMar = NULLIF(@Section4980hMar, ''Null''),
    Section4980hApril = NULLIF(@Section4980hApril, ''Null''),
    Section4980hMay = NULLIF(@Section4980hMay, ''Null''),
    Section4980hJune = NULLIF(@Section4980hJune, ''Null''),
    Section4980hJuly = NULLIF(@Section4980hJuly, ''Null''),
    Section4980hAug = NULLIF(@Section4980hAug, ''Null''),
    Section4980hSep = NULLIF(@Section4980hSep, ''Null''),
    Section4980hOct = NULLIF(@Section4980hOct, ''Null''),
    Section4980hNov = NULLIF(@Section4980hNov, ''Null''),
    Section4980hDec = NULLIF(@Section4980hDec, ''Null''),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    TaxYear = NULLIF(@TaxYear, ''Null''),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsCOVERAGE = (lower(coalesce(@IsCOVERAGE, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    L18_FirstName = NULLIF(@L18_FirstName, ''Null''),
    L18_MI = NULLIF(@L18_MI, ''Null''),
    L18_LastName = NULLIF(@L18_LastName, ''Null''),
    L18_Suffix = NULLIF(@L18_Suffix, ''Null''),
    L18_TIN = NULLIF(@L18_TIN, ''Null''),
    L18_Dob = NULLIF(@L18_Dob, ''Null''),
    Is18AllMonths = (lower(coalesce(@Is18AllMonths, 0)) IN (''1'', ''true'')),
    Is18Jan = (lower(coalesce(@Is18Jan, 0)) IN (''1'', ''true'')),
    Is18Feb = (lower(coalesce(@Is18Feb, 0)) IN (''1'', ''true'')),
    Is18Mar = (lower(coalesce(@Is18Mar, 0)) IN (''1'', ''true'')),
    Is18April = (lower(coalesce(@Is18April, 0)) IN (''1'', ''true'')),
    Is18May = (lower(coalesce(@Is18May, 0)) IN (''1'', ''true'')),
    Is18June = (lower(coalesce(@Is18June, 0)) IN (''1'', ''true'')),
    Is18July = (lower(coalesce(@Is18July, 0)) IN (''1'', ''true'')),
    Is18Aug = (lower(coalesce(@Is18Aug, 0)) IN (''1'', ''true'')),
    Is18Sep = (lower(coalesce(@Is18Sep, 0)) IN (''1'', ''true'')),
    Is18Oct = (lower(coalesce(@Is18Oct, 0)) IN (''1'', ''true'')),
    Is18Nov = (lower(coalesce(@Is18Nov, 0)) IN (''1'', ''true'')),
    Is18Dec = (lower(coalesce(@Is18Dec, 0)) IN (''1'', ''true'')),
    L19_FirstName = NULLIF(@L19_FirstName, ''Null''),
    L19_MI = NULLIF(@L19_MI, ''Null''),
    L19_LastName = NULLIF(@L19_LastName, ''Null''),
    L19_Suffix = NULLIF(@L19_Suffix, ''Null''),
    L19_TIN = NULLIF(@L19_TIN, ''Null''),
    L19_Dob = NULLIF(@L19_Dob, ''Null''),
    Is19AllMonths = (lower(coalesce(@Is19AllMonths, 0)) IN (''1'', ''true'')),
    Is19Jan = (lower(coalesce(@Is19Jan, 0)) IN (''1'', ''true'')),
    Is19Feb = (lower(coalesce(@Is19Feb, 0)) IN (''1'', ''true'')),
    Is19Mar = (lower(coalesce(@Is19Mar, 0)) IN (''1'', ''true'')),
    Is19April = (lower(coalesce(@Is19April, 0)) IN (''1'', ''true'')),
    Is19May = (lower(coalesce(@Is19May, 0)) IN (''1'', ''true'')),
    Is19June = (lower(coalesce(@Is19June, 0)) IN (''1'', ''true'')),
    Is19July = (lower(coalesce(@Is19July, 0)) IN (''1'', ''true'')),
    Is19Aug = (lower(coalesce(@Is19Aug, 0)) IN (''1'', ''true'')),
    Is19Sep = (lower(coalesce(@Is19Sep, 0)) IN (''1'', ''true'')),
    Is19Oct = (lower(coalesce(@Is19Oct, 0)) IN (''1'', ''true'')),
    Is19Nov = (lower(coalesce(@Is19Nov, 0)) IN (''1'', ''true'')),
    Is19Dec = (lower(coalesce(@Is19Dec, 0)) IN (''1'', ''true'')),
    L20_FirstName = NULLIF(@L20_FirstName, ''Null''),
    L20_MI = NULLIF(@L20_MI, ''Null''),
    L20_LastName = NULLIF(@L20_LastName, ''Null''),
    L20_Suffix = NULLIF(@L20_Suffix, ''Null''),
    L20_TIN = NULLIF(@L20_TIN, ''Null''),
    L20_Dob = NULLIF(@L20_Dob, ''Null''),
    Is20AllMonths = (lower(coalesce(@Is20AllMonths, 0)) IN (''1'', ''true'')),
    Is20Jan = (lower(coalesce(@Is20Jan, 0)) IN (''1'', ''true'')),
    Is20Feb = (lower(coalesce(@Is20Feb, 0)) IN (''1'', ''true'')),
    Is20Mar = (lower(coalesce(@Is20Mar, 0)) IN (''1'', ''true'')),
    Is20April = (lower(coalesce(@Is20April, 0)) IN (''1'', ''true'')),
    Is20May = (lower(coalesce(@Is20May, 0)) IN (''1'', ''true'')),
    Is20June = (lower(coalesce(@Is20June, 0)) IN (''1'', ''true'')),
    Is20July = (lower(coalesce(@Is20July, 0)) IN (''1'', ''true'')),
    Is20Aug = (lower(coalesce(@Is20Aug, 0)) IN (''1'', ''true'')),
    Is20Sep = (lower(coalesce(@Is20Sep, 0)) IN (''1'', ''true'')),
    Is20Oct = (lower(coalesce(@Is20Oct, 0)) IN (''1'', ''true'')),
    Is20Nov = (lower(coalesce(@Is20Nov, 0)) IN (''1'', ''true'')),
    Is20Dec = (lower(coalesce(@Is20Dec, 0)) IN (''1'', ''true'')),
    L21_FirstName = NULLIF(@L21_FirstName, ''Null''),
    L21_MI = NULLIF(@L21_MI, ''Null''),
    L21_LastName = NULLIF(@L21_LastName, ''Null''),
    L21_Suffix = NULLIF(@L21_Suffix, ''Null''),
    L21_TIN = NULLIF(@L21_TIN, ''Null''),
    L21_Dob = NULLIF(@L21_Dob, ''Null''),
    Is21AllMonths = (lower(coalesce(@Is21AllMonths, 0)) IN (''1'', ''true'')),
    Is21Jan = (lower(coalesce(@Is21Jan, 0)) IN (''1'', ''true'')),
    Is21Feb = (lower(coalesce(@Is21Feb, 0)) IN (''1'', ''true'')),
    Is21Mar = (lower(coalesce(@Is21Mar, 0)) IN (''1'', ''true'')),
    Is21April = (lower(coalesce(@Is21April, 0)) IN (''1'', ''true'')),
    Is21May = (lower(coalesce(@Is21May, 0)) IN (''1'', ''true'')),
    Is21June = (lower(coalesce(@Is21June, 0)) IN (''1'', ''true'')),
    Is21July = (lower(coalesce(@Is21July, 0)) IN (''1'', ''true'')),
    Is21Aug = (lower(coalesce(@Is21Aug, 0)) IN (''1'', ''true'')),
    Is21Sep = (lower(coalesce(@Is21Sep, 0)) IN (''1'', ''true'')),
    Is21Oct = (lower(coalesce(@Is21Oct, 0)) IN (''1'', ''true'')),
    Is21Nov = (lower(coalesce(@Is21Nov, 0)) IN (''1'', ''true'')),
    Is21Dec = (lower(coalesce(@Is21Dec, 0)) IN (''1'', ''true'')),
    L22_FirstName = NULLIF(@L22_FirstName, ''Null''),
    L22_MI = NULLIF(@L22_MI, ''Null''),
    L22_LastName = NULLIF(@L22_LastName, ''Null''),
    L22_Suffix = NULLIF(@L22_Suffix, ''Null''),
    L22_TIN = NULLIF(@L22_TIN, ''Null''),
    L22_Dob = NULLIF(@L22_Dob, ''Null''),
    Is22AllMonths = (lower(coalesce(@Is22AllMonths, 0)) IN (''1'', ''true'')),
    Is22Jan = (lower(coalesce(@Is22Jan, 0)) IN (''1'', ''true'')),
    Is22Feb = (lower(coalesce(@Is22Feb, 0)) IN (''1'', ''true'')),
    Is22Mar = (lower(coalesce(@Is22Mar, 0)) IN (''1'', ''true'')),
    Is22April = (lower(coalesce(@Is22April, 0)) IN (''1'', ''true'')),
    Is22May = (lower(coalesce(@Is22May, 0)) IN (''1'', ''true'')),
    Is22June = (lower(coalesce(@Is22June, 0)) IN (''1'', ''true'')),
    Is22July = (lower(coalesce(@Is22July, 0)) IN (''1'', ''true'')),
    Is22Aug = (lower(coalesce(@Is22Aug, 0)) IN (''1'', ''true'')),
    Is22Sep = (lower(coalesce(@Is22Sep, 0)) IN (''1'', ''true'')),
    Is22Oct = (lower(coalesce(@Is22Oct, 0)) IN (''1'', ''true'')),
    Is22Nov = (lower(coalesce(@Is22Nov, 0)) IN (''1'', ''true'')),
    Is22Dec = (lower(coalesce(@Is22Dec, 0)) IN (''1'', ''true'')),
    L23_FirstName = NULLIF(@L23_FirstName, ''Null''),
    L23_MI = NULLIF(@L23_MI, ''Null''),
    L23_LastName = NULLIF(@L23_LastName, ''Null''),
    L23_Suffix = NULLIF(@L23_Suffix, ''Null''),
    L23_TIN = NULLIF(@L23_TIN, ''Null''),
    L23_Dob = NULLIF(@L23_Dob, ''Null''),
    Is23AllMonths = (lower(coalesce(@Is23AllMonths, 0)) IN (''1'', ''true'')),
    Is23Jan = (lower(coalesce(@Is23Jan, 0)) IN (''1'', ''true'')),
    Is23Feb = (lower(coalesce(@Is23Feb, 0)) IN (''1'', ''true'')),
    Is23Mar = (lower(coalesce(@Is23Mar, 0)) IN (''1'', ''true'')),
    Is23April = (lower(coalesce(@Is23April, 0)) IN (''1'', ''true'')),
    Is23May = (lower(coalesce(@Is23May, 0)) IN (''1'', ''true'')),
    Is23June = (lower(coalesce(@Is23June, 0)) IN (''1'', ''true'')),
    Is23July = (lower(coalesce(@Is23July, 0)) IN (''1'', ''true'')),
    Is23Aug = (lower(coalesce(@Is23Aug, 0)) IN (''1'', ''true'')),
    Is23Sep = (lower(coalesce(@Is23Sep, 0)) IN (''1'', ''true'')),
    Is23Oct = (lower(coalesce(@Is23Oct, 0)) IN (''1'', ''true'')),
    Is23Nov = (lower(coalesce(@Is23Nov, 0)) IN (''1'', ''true'')),
    Is23Dec = (lower(coalesce(@Is23Dec, 0)) IN (''1'', ''true'')),
    L24_FirstName = NULLIF(@L24_FirstName, ''Null''),
    L24_MI = NULLIF(@L24_MI, ''Null''),
    L24_LastName = NULLIF(@L24_LastName, ''Null''),
    L24_Suffix = NULLIF(@L24_Suffix, ''Null''),
    L24_TIN = NULLIF(@L24_TIN, ''Null''),
    L24_Dob = NULLIF(@L24_Dob, ''Null''),
    Is24AllMonths = (lower(coalesce(@Is24AllMonths, 0)) IN (''1'', ''true'')),
    Is24Jan = (lower(coalesce(@Is24Jan, 0)) IN (''1'', ''true'')),
    Is24Feb = (lower(coalesce(@Is24Feb, 0)) IN (''1'', ''true'')),
    Is24Mar = (lower(coalesce(@Is24Mar, 0)) IN (''1'', ''true'')),
    Is24April = (lower(coalesce(@Is24April, 0)) IN (''1'', ''true'')),
    Is24May = (lower(coalesce(@Is24May, 0)) IN (''1'', ''true'')),
    Is24June = (lower(coalesce(@Is24June, 0)) IN (''1'', ''true'')),
    Is24July = (lower(coalesce(@Is24July, 0)) IN (''1'', ''true'')),
    Is24Aug = (lower(coalesce(@Is24Aug, 0)) IN (''1'', ''true'')),
    Is24Sep = (lower(coalesce(@Is24Sep, 0)) IN (''1'', ''true'')),
    Is24Oct = (lower(coalesce(@Is24Oct, 0)) IN (''1'', ''true'')),
    Is24Nov = (lower(coalesce(@Is24Nov, 0)) IN (''1'', ''true'')),
    Is24Dec = (lower(coalesce(@Is24Dec, 0)) IN (''1'', ''true'')),
    L25_FirstName = NULLIF(@L25_FirstName, ''Null''),
    L25_MI = NULLIF(@L25_MI, ''Null''),
    L25_LastName = NULLIF(@L25_LastName, ''Null''),
    L25_Suffix = NULLIF(@L25_Suffix, ''Null''),
    L25_TIN = NULLIF(@L25_TIN, ''Null''),
    L25_Dob = NULLIF(@L25_Dob, ''Null''),
    Is25AllMonths = (lower(coalesce(@Is25AllMonths, 0)) IN (''1'', ''true'')),
    Is25Jan = (lower(coalesce(@Is25Jan, 0)) IN (''1'', ''true'')),
    Is25Feb = (lower(coalesce(@Is25Feb, 0)) IN (''1'', ''true'')),
    Is25Mar = (lower(coalesce(@Is25Mar, 0)) IN (''1'', ''true'')),
    Is25April = (lower(coalesce(@Is25April, 0)) IN (''1'', ''true'')),
    Is25May = (lower(coalesce(@Is25May, 0)) IN (''1'', ''true'')),
    Is25June = (lower(coalesce(@Is25June, 0)) IN (''1'', ''true'')),
    Is25July = (lower(coalesce(@Is25July, 0)) IN (''1'', ''true'')),
    Is25Aug = (lower(coalesce(@Is25Aug, 0)) IN (''1'', ''true'')),
    Is25Sep = (lower(coalesce(@Is25Sep, 0)) IN (''1'', ''true'')),
    Is25Oct = (lower(coalesce(@Is25Oct, 0)) IN (''1'', ''true'')),
    Is25Nov = (lower(coalesce(@Is25Nov, 0)) IN (''1'', ''true'')),
    Is25Dec = (lower(coalesce(@Is25Dec, 0)) IN (''1'', ''true'')),
    L26_FirstName = NULLIF(@L26_FirstName, ''Null''),
    L26_MI = NULLIF(@L26_MI, ''Null''),
    L26_LastName = NULLIF(@L26_LastName, ''Null''),
    L26_Suffix = NULLIF(@L26_Suffix, ''Null''),
    L26_TIN = NULLIF(@L26_TIN, ''Null''),
    L26_Dob = NULLIF(@L26_Dob, ''Null''),
    Is26AllMonths = (lower(coalesce(@Is26AllMonths, 0)) IN (''1'', ''true'')),
    Is26Jan = (lower(coalesce(@Is26Jan, 0)) IN (''1'', ''true'')),
    Is26Feb = (lower(coalesce(@Is26Feb, 0)) IN (''1'', ''true'')),
    Is26Mar = (lower(coalesce(@Is26Mar, 0)) IN (''1'', ''true'')),
    Is26April = (lower(coalesce(@Is26April, 0)) IN (''1'', ''true'')),
    Is26May = (lower(coalesce(@Is26May, 0)) IN (''1'', ''true'')),
    Is26June = (lower(coalesce(@Is26June, 0)) IN (''1'', ''true'')),
    Is26July = (lower(coalesce(@Is26July, 0)) IN (''1'', ''true'')),
    Is26Aug = (lower(coalesce(@Is26Aug, 0)) IN (''1'', ''true'')),
    Is26Sep = (lower(coalesce(@Is26Sep, 0)) IN (''1'', ''true'')),
    Is26Oct = (lower(coalesce(@Is26Oct, 0)) IN (''1'', ''true'')),
    Is26Nov = (lower(coalesce(@Is26Nov, 0)) IN (''1'', ''true'')),
    Is26Dec = (lower(coalesce(@Is26Dec, 0)) IN (''1'', ''true'')),
    L27_FirstName = NULLIF(@L27_FirstName, ''Null''),
    L27_MI = NULLIF(@L27_MI, ''Null''),
    L27_LastName = NULLIF(@L27_LastName, ''Null''),
    L27_Suffix = NULLIF(@L27_Suffix, ''Null''),
    L27_TIN = NULLIF(@L27_TIN, ''Null''),
    L27_Dob = NULLIF(@L27_Dob, ''Null''),
    Is27AllMonths = (lower(coalesce(@Is27AllMonths, 0)) IN (''1'', ''true'')),
    Is27Jan = (lower(coalesce(@Is27Jan, 0)) IN (''1'', ''true'')),
    Is27Feb = (lower(coalesce(@Is27Feb, 0)) IN (''1'', ''true'')),
    Is27Mar = (lower(coalesce(@Is27Mar, 0)) IN (''1'', ''true'')),
    Is27April = (lower(coalesce(@Is27April, 0)) IN (''1'', ''true'')),
    Is27May = (lower(coalesce(@Is27May, 0)) IN (''1'', ''true'')),
    Is27June = (lower(coalesce(@Is27June, 0)) IN (''1'', ''true'')),
    Is27July = (lower(coalesce(@Is27July, 0)) IN (''1'', ''true'')),
    Is27Aug = (lower(coalesce(@Is27Aug, 0)) IN (''1'', ''true'')),
    Is27Sep = (lower(coalesce(@Is27Sep, 0)) IN (''1'', ''true'')),
    Is27Oct = (lower(coalesce(@Is27Oct, 0)) IN (''1'', ''true'')),
    Is27Nov = (lower(coalesce(@Is27Nov, 0)) IN (''1'', ''true'')),
    Is27Dec = (lower(coalesce(@Is27Dec, 0)) IN (''1'', ''true'')),
    L28_FirstName = NULLIF(@L28_FirstName, ''Null''),
    L28_MI = NULLIF(@L28_MI, ''Null''),
    L28_LastName = NULLIF(@L28_LastName, ''Null''),
    L28_Suffix = NULLIF(@L28_Suffix, ''Null''),
    L28_TIN = NULLIF(@L28_TIN, ''Null''),
    L28_Dob = NULLIF(@L28_Dob, ''Null''),
    Is28AllMonths = (lower(coalesce(@Is28AllMonths, 0)) IN (''1'', ''true'')),
    Is28Jan = (lower(coalesce(@Is28Jan, 0)) IN (''1'', ''true'')),
    Is28Feb = (lower(coalesce(@Is28Feb, 0)) IN (''1'', ''true'')),
    Is28Mar = (lower(coalesce(@Is28Mar, 0)) IN (''1'', ''true'')),
    Is28April = (lower(coalesce(@Is28April, 0)) IN (''1'', ''true'')),
    Is28May = (lower(coalesce(@Is28May, 0)) IN (''1'', ''true'')),
    Is28June = (lower(coalesce(@Is28June, 0)) IN (''1'', ''true'')),
    Is28July = (lower(coalesce(@Is28July, 0)) IN (''1'', ''true'')),
    Is28Aug = (lower(coalesce(@Is28Aug, 0)) IN (''1'', ''true'')),
    Is28Sep = (lower(coalesce(@Is28Sep, 0)) IN (''1'', ''true'')),
    Is28Oct = (lower(coalesce(@Is28Oct, 0)) IN (''1'', ''true'')),
    Is28Nov = (lower(coalesce(@Is28Nov, 0)) IN (''1'', ''true'')),
    Is28Dec = (lower(coalesce(@Is28Dec, 0)) IN (''1'', ''true'')),
    L29_FirstName = NULLIF(@L29_FirstName, ''Null''),
    L29_MI = NULLIF(@L29_MI, ''Null''),
    L29_LastName = NULLIF(@L29_LastName, ''Null''),
    L29_Suffix = NULLIF(@L29_Suffix, ''Null''),
    L29_TIN = NULLIF(@L29_TIN, ''Null''),
    L29_Dob = NULLIF(@L29_Dob, ''Null''),
    Is29AllMonths = (lower(coalesce(@Is29AllMonths, 0)) IN (''1'', ''true'')),
    Is29Jan = (lower(coalesce(@Is29Jan, 0)) IN (''1'', ''true'')),
    Is29Feb = (lower(coalesce(@Is29Feb, 0)) IN (''1'', ''true'')),
    Is29Mar = (lower(coalesce(@Is29Mar, 0)) IN (''1'', ''true'')),
    Is29April = (lower(coalesce(@Is29April, 0)) IN (''1'', ''true'')),
    Is29May = (lower(coalesce(@Is29May, 0)) IN (''1'', ''true'')),
    Is29June = (lower(coalesce(@Is29June, 0)) IN (''1'', ''true'')),
    Is29July = (lower(coalesce(@Is29July, 0)) IN (''1'', ''true'')),
    Is29Aug = (lower(coalesce(@Is29Aug, 0)) IN (''1'', ''true'')),
    Is29Sep = (lower(coalesce(@Is29Sep, 0)) IN (''1'', ''true'')),
    Is29Oct = (lower(coalesce(@Is29Oct, 0)) IN (''1'', ''true'')),
    Is29Nov = (lower(coalesce(@Is29Nov, 0)) IN (''1'', ''true'')),
    Is29Dec = (lower(coalesce(@Is29Dec, 0)) IN (''1'', ''true'')),
    L30_FirstName = NULLIF(@L30_FirstName, ''Null''),
    L30_MI = NULLIF(@L30_MI, ''Null''),
    L30_LastName = NULLIF(@L30_LastName, ''Null''),
    L30_Suffix = NULLIF(@L30_Suffix, ''Null''),
    L30_TIN = NULLIF(@L30_TIN, ''Null''),
    L30_Dob = NULLIF(@L30_Dob, ''Null''),
    Is30AllMonths = (lower(coalesce(@Is30AllMonths, 0)) IN (''1'', ''true'')),
    Is30Jan = (lower(coalesce(@Is30Jan, 0)) IN (''1'', ''true'')),
    Is30Feb = (lower(coalesce(@Is30Feb, 0)) IN (''1'', ''true'')),
    Is30Mar = (lower(coalesce(@Is30Mar, 0)) IN (''1'', ''true'')),
    Is30April = (lower(coalesce(@Is30April, 0)) IN (''1'', ''true'')),
    Is30May = (lower(coalesce(@Is30May, 0)) IN (''1'', ''true'')),
    Is30June = (lower(coalesce(@Is30June, 0)) IN (''1'', ''true'')),
    Is30July = (lower(coalesce(@Is30July, 0)) IN (''1'', ''true'')),
    Is30Aug = (lower(coalesce(@Is30Aug, 0)) IN (''1'', ''true'')),
    Is30Sep = (lower(coalesce(@Is30Sep, 0)) IN (''1'', ''true'')),
    Is30Oct = (lower(coalesce(@Is30Oct, 0)) IN (''1'', ''true'')),
    Is30Nov = (lower(coalesce(@Is30Nov, 0)) IN (''1'', ''true'')),
    Is30Dec = (lower(coalesce(@Is30Dec, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId AND (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));
INSERT INTO IrsFormData1095C (RecipientId, ClientId, FilerId, StartMonth, CoverageAllMonths, CoverageJan, CoverageFeb, CoverageMar, CoverageApril, CoverageMay, CoverageJune, CoverageJuly, CoverageAug, CoverageSep, CoverageOct, CoverageNov, CoverageDec, ContributionAllMonths, ContributionJan, ContributionFeb, ContributionMar, ContributionApril, ContributionMay, ContributionJune, ContributionJuly, ContributionAug, ContributionSep, ContributionOct, ContributionNov, ContributionDec, Section4980hAllMonths, Section4980hJan, Section4980hFeb, Section4980hMar, Section4980hApril, Section4980hMay, Section4980hJune, Section4980hJuly, Section4980hAug, Section4980hSep, Section4980hOct, Section4980hNov, Section4980hDec, IsVoid, IsCorrected, TaxYear, IsFinished, IsCOVERAGE, IsPrinted, IsEFile, L18_FirstName, L18_MI, L18_LastName, L18_Suffix, L18_TIN, L18_Dob, Is18AllMonths, Is18Jan, Is18Feb, Is18Mar, Is18April, Is18May, Is18June, Is18July, Is18Aug, Is18Sep, Is18Oct, Is18Nov, Is18Dec, L19_FirstName, L19_MI, L19_LastName, L19_Suffix, L19_TIN, L19_Dob, Is19AllMonths, Is19Jan, Is19Feb, Is19Mar, Is19April, Is19May, Is19June, Is19July, Is19Aug, Is19Sep, Is19Oct, Is19Nov, Is19Dec, L20_FirstName, L20_MI, L20_LastName, L20_Suffix, L20_TIN, L20_Dob, Is20AllMonths, Is20Jan, Is20Feb, Is20Mar, Is20April, Is20May, Is20June, Is20July, Is20Aug, Is20Sep, Is20Oct, Is20Nov, Is20Dec, L21_FirstName, L21_MI, L21_LastName, L21_Suffix, L21_TIN, L21_Dob, Is21AllMonths, Is21Jan, Is21Feb, Is21Mar, Is21April, Is21May, Is21June, Is21July, Is21Aug, Is21Sep, Is21Oct, Is21Nov, Is21Dec, L22_FirstName, L22_MI, L22_LastName, L22_Suffix, L22_TIN, L22_Dob, Is22AllMonths, Is22Jan, Is22Feb, Is22Mar, Is22April, Is22May, Is22June, Is22July, Is22Aug, Is22Sep, Is22Oct, Is22Nov, Is22Dec, L23_FirstName, L23_MI, L23_LastName, L23_Suffix, L23_TIN, L23_Dob, Is23AllMonths, Is23Jan, Is23Feb, Is23Mar, Is23April, Is23May, Is23June, Is23July, Is23Aug, Is23Sep, Is23Oct, Is23Nov, Is23Dec, L24_FirstName, L24_MI, L24_LastName, L24_Suffix, L24_TIN, L24_Dob, Is24AllMonths, Is24Jan, Is24Feb, Is24Mar, Is24April, Is24May, Is24June, Is24July, Is24Aug, Is24Sep, Is24Oct, Is24Nov, Is24Dec, L25_FirstName, L25_MI, L25_LastName, L25_Suffix, L25_TIN, L25_Dob, Is25AllMonths, Is25Jan, Is25Feb, Is25Mar, Is25April, Is25May, Is25June, Is25July, Is25Aug, Is25Sep, Is25Oct, Is25Nov, Is25Dec, L26_FirstName, L26_MI, L26_LastName, L26_Suffix, L26_TIN, L26_Dob, Is26AllMonths, Is26Jan, Is26Feb, Is26Mar, Is26April, Is26May, Is26June, Is26July, Is26Aug, Is26Sep, Is26Oct, Is26Nov, Is26Dec, L27_FirstName, L27_MI, L27_LastName, L27_Suffix, L27_TIN, L27_Dob, Is27AllMonths, Is27Jan, Is27Feb, Is27Mar, Is27April, Is27May, Is27June, Is27July, Is27Aug, Is27Sep, Is27Oct, Is27Nov, Is27Dec, L28_FirstName, L28_MI, L28_LastName, L28_Suffix, L28_TIN, L28_Dob, Is28AllMonths, Is28Jan, Is28Feb, Is28Mar, Is28April, Is28May, Is28June, Is28July, Is28Aug, Is28Sep, Is28Oct, Is28Nov, Is28Dec, L29_FirstName, L29_MI, L29_LastName, L29_Suffix, L29_TIN, L29_Dob, Is29AllMonths, Is29Jan, Is29Feb, Is29Mar, Is29April, Is29May, Is29June, Is29July, Is29Aug, Is29Sep, Is29Oct, Is29Nov, Is29Dec, L30_FirstName, L30_MI, L30_LastName, L30_Suffix, L30_TIN, L30_Dob, Is30AllMonths, Is30Jan, Is30Feb, Is30Mar, Is30April, Is30May, Is30June, Is30July, Is30Aug, Is30Sep, Is30Oct, Is30Nov, Is30Dec)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@StartMonth, ''Null''),
    NULLIF(@CoverageAllMonths, ''Null''),
    NULLIF(@CoverageJan, ''Null''),
    NULLIF(@CoverageFeb, ''Null''),
    NULLIF(@CoverageMar, ''Null''),
    NULLIF(@CoverageApril, ''Null''),
    NULLIF(@CoverageMay, ''Null''),
    NULLIF(@CoverageJune, ''Null''),
    NULLIF(@CoverageJuly, ''Null''),
    NULLIF(@CoverageAug, ''Null''),
    NULLIF(@CoverageSep, ''Null''),
    NULLIF(@CoverageOct, ''Null''),
    NULLIF(@CoverageNov, ''Null''),
    NULLIF(@CoverageDec, ''Null''),
    NULLIF(@ContributionAllMonths, ''Null''),
    NULLIF(@ContributionJan, ''Null''),
    NULLIF(@ContributionFeb, ''Null''),
    NULLIF(@ContributionMar, ''Null''),
    NULLIF(@ContributionApril, ''Null''),
    NULLIF(@ContributionMay, ''Null''),
    NULLIF(@ContributionJune, ''Null''),
    NULLIF(@ContributionJuly, ''Null''),
    NULLIF(@ContributionAug, ''Null''),
    NULLIF(@ContributionSep, ''Null''),
    NULLIF(@ContributionOct, ''Null''),
    NULLIF(@ContributionNov, ''Null''),
    NULLIF(@ContributionDec, ''Null''),
    NULLIF(@Section4980hAllMonths, ''Null''),
    NULLIF(@Section4980hJan, ''Null''),
    NULLIF(@Section4980hFeb, ''Null''),
    NULLIF(@Section4980hMar, ''Null''),
    NULLIF(@Section4980hApril, ''Null''),
    NULLIF(@Section4980hMay, ''Null''),
    NULLIF(@Section4980hJune, ''Null''),
    NULLIF(@Section4980hJuly, ''Null''),
    NULLIF(@Section4980hAug, ''Null''),
    NULLIF(@Section4980hSep, ''Null''),
    NULLIF(@Section4980hOct, ''Null''),
    NULLIF(@Section4980hNov, ''Null''),
    NULLIF(@Section4980hDec, ''Null''),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCOVERAGE, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@L18_FirstName, ''Null''),
    NULLIF(@L18_MI, ''Null''),
    NULLIF(@L18_LastName, ''Null''),
    NULLIF(@L18_Suffix, ''Null''),
    NULLIF(@L18_TIN, ''Null''),
    NULLIF(@L18_Dob, ''Null''),
    (lower(coalesce(@Is18AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L19_FirstName, ''Null''),
    NULLIF(@L19_MI, ''Null''),
    NULLIF(@L19_LastName, ''Null''),
    NULLIF(@L19_Suffix, ''Null''),
    NULLIF(@L19_TIN, ''Null''),
    NULLIF(@L19_Dob, ''Null''),
    (lower(coalesce(@Is19AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L20_FirstName, ''Null''),
    NULLIF(@L20_MI, ''Null''),
    NULLIF(@L20_LastName, ''Null''),
    NULLIF(@L20_Suffix, ''Null''),
    NULLIF(@L20_TIN, ''Null''),
    NULLIF(@L20_Dob, ''Null''),
    (lower(coalesce(@Is20AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L21_FirstName, ''Null''),
    NULLIF(@L21_MI, ''Null''),
    NULLIF(@L21_LastName, ''Null''),
    NULLIF(@L21_Suffix, ''Null''),
    NULLIF(@L21_TIN, ''Null''),
    NULLIF(@L21_Dob, ''Null''),
    (lower(coalesce(@Is21AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L22_FirstName, ''Null''),
    NULLIF(@L22_MI, ''Null''),
    NULLIF(@L22_LastName, ''Null''),
    NULLIF(@L22_Suffix, ''Null''),
    NULLIF(@L22_TIN, ''Null''),
    NULLIF(@L22_Dob, ''Null''),
    (lower(coalesce(@Is22AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L23_FirstName, ''Null''),
    NULLIF(@L23_MI, ''Null''),
    NULLIF(@L23_LastName, ''Null''),
    NULLIF(@L23_Suffix, ''Null''),
    NULLIF(@L23_TIN, ''Null''),
    NULLIF(@L23_Dob, ''Null''),
    (lower(coalesce(@Is23AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L24_FirstName, ''Null''),
    NULLIF(@L24_MI, ''Null''),
    NULLIF(@L24_LastName, ''Null''),
    NULLIF(@L24_Suffix, ''Null''),
    NULLIF(@L24_TIN, ''Null''),
    NULLIF(@L24_Dob, ''Null''),
    (lower(coalesce(@Is24AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L25_FirstName, ''Null''),
    NULLIF(@L25_MI, ''Null''),
    NULLIF(@L25_LastName, ''Null''),
    NULLIF(@L25_Suffix, ''Null''),
    NULLIF(@L25_TIN, ''Null''),
    NULLIF(@L25_Dob, ''Null''),
    (lower(coalesce(@Is25AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L26_FirstName, ''Null''),
    NULLIF(@L26_MI, ''Null''),
    NULLIF(@L26_LastName, ''Null''),
    NULLIF(@L26_Suffix, ''Null''),
    NULLIF(@L26_TIN, ''Null''),
    NULLIF(@L26_Dob, ''Null''),
    (lower(coalesce(@Is26AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L27_FirstName, ''Null''),
    NULLIF(@L27_MI, ''Null''),
    NULLIF(@L27_LastName, ''Null''),
    NULLIF(@L27_Suffix, ''Null''),
    NULLIF(@L27_TIN, ''Null''),
    NULLIF(@L27_Dob, ''Null''),
    (lower(coalesce(@Is27AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L28_FirstName, ''Null''),
    NULLIF(@L28_MI, ''Null''),
    NULLIF(@L28_LastName, ''Null''),
    NULLIF(@L28_Suffix, ''Null''),
    NULLIF(@L28_TIN, ''Null''),
    NULLIF(@L28_Dob, ''Null''),
    (lower(coalesce(@Is28AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L29_FirstName, ''Null''),
    NULLIF(@L29_MI, ''Null''),
    NULLIF(@L29_LastName, ''Null''),
    NULLIF(@L29_Suffix, ''Null''),
    NULLIF(@L29_TIN, ''Null''),
    NULLIF(@L29_Dob, ''Null''),
    (lower(coalesce(@Is29AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L30_FirstName, ''Null''),
    NULLIF(@L30_MI, ''Null''),
    NULLIF(@L30_LastName, ''Null''),
    NULLIF(@L30_Suffix, ''Null''),
    NULLIF(@L30_TIN, ''Null''),
    NULLIF(@L30_Dob, ''Null''),
    (lower(coalesce(@Is30AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Dec, 0)) IN (''1'', ''true''))
WHERE NOT (lower(coalesce(@IsEdit, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('CreateForm1095B', '
INSERT INTO IrsFormData1095B (RecipientId, ClientId, FilerId, RecipientDob, OriginCoverage, EmployerName, EmployerEin, EmployerStreet, EmployerCity, EmployerState, EmployerPostal, IsVoid, IsCorrected, IsCOVERAGE, IsPrinted, TaxYear, IsFinished, IsEFile, L17_FirstName, L18_FirstName, L19_FirstName, L20_FirstName, L21_FirstName, L22_FirstName, L23_FirstName, L24_FirstName, L25_FirstName, L26_FirstName, L27_FirstName, L28_FirstName, L29_FirstName, L30_FirstName, L31_FirstName, L32_FirstName, L33_FirstName, L34_FirstName, L17_MI, L18_MI, L19_MI, L20_MI, L21_MI, L22_MI, L23_MI, L24_MI, L25_MI, L26_MI, L27_MI, L28_MI, L29_MI, L30_MI, L31_MI, L32_MI, L33_MI, L34_MI, L17_LastName, L18_LastName, L19_LastName, L20_LastName, L21_LastName, L22_LastName, L23_LastName, L24_LastName, L25_LastName, L26_LastName, L27_LastName, L28_LastName, L29_LastName, L30_LastName, L31_LastName, L32_LastName, L33_LastName, L34_LastName, L17_Suffix, L18_Suffix, L19_Suffix, L20_Suffix, L21_Suffix, L22_Suffix, L23_Suffix, L24_Suffix, L25_Suffix, L26_Suffix, L27_Suffix, L28_Suffix, L29_Suffix, L30_Suffix, L31_Suffix, L32_Suffix, L33_Suffix, L34_Suffix, Is23Jan, Is23Feb, Is23Mar, Is23April, Is23May, Is23June, Is23July, Is23Aug, Is23Sep, Is23Oct, Is23Nov, Is23Dec, Is24Jan, Is24Feb, Is24Mar, Is24April, Is24May, Is24June, Is24July, Is24Aug, Is24Sep, Is24Oct, Is24Nov, Is24Dec, Is25Jan, Is25Feb, Is25Mar, Is25April, Is25May, Is25June, Is25July, Is25Aug, Is25Sep, Is25Oct, Is25Nov, Is25Dec, Is26Jan, Is26Feb, Is26Mar, Is26April, Is26May, Is26June, Is26July, Is26Aug, Is26Sep, Is26Oct, Is26Nov, Is26Dec, Is27Jan, Is27Feb, Is27Mar, Is27April, Is27May, Is27June, Is27July, Is27Aug, Is27Sep, Is27Oct, Is27Nov, Is27Dec, Is28Jan, Is28Feb, Is28Mar, Is28April, Is28May, Is28June, Is28July, Is28Aug, Is28Sep, Is28Oct, Is28Nov, Is28Dec, Is29Jan, Is29Feb, Is29Mar, Is29April, Is29May, Is29June, Is29July, Is29Aug, Is29Sep, Is29Oct, Is29Nov, Is29Dec, Is30Jan, Is30Feb, Is30Mar, Is30April, Is30May, Is30June, Is30July, Is30Aug, Is30Sep, Is30Oct, Is30Nov, Is30Dec, Is31Jan, Is31Feb, Is31Mar, Is31April, Is31May, Is31June, Is31July, Is31Aug, Is31Sep, Is31Oct, Is31Nov, Is31Dec, Is32Jan, Is32Feb, Is32Mar, Is32April, Is32May, Is32June, Is32July, Is32Aug, Is32Sep, Is32Oct, Is32Nov, Is32Dec, Is33Jan, Is33Feb, Is33Mar, Is33April, Is33May, Is33June, Is33July, Is33Aug, Is33Sep, Is33Oct, Is33Nov, Is33Dec, Is34Jan, Is34Feb, Is34Mar, Is34April, Is34May, Is34June, Is34July, Is34Aug, Is34Sep, Is34Oct, Is34Nov, Is34Dec, L17_TIN, L17_Dob, Is17AllMonths, Is17Jan, Is17Feb, Is17Mar, Is17April, Is17May, Is17June, Is17July, Is17Aug, Is17Sep, Is17Oct, Is17Nov, Is17Dec, L18_TIN, L18_Dob, Is18AllMonths, Is18Jan, Is18Feb, Is18Mar, Is18April, Is18May, Is18June, Is18July, Is18Aug, Is18Sep, Is18Oct, Is18Nov, Is18Dec, L19_TIN, L19_Dob, Is19AllMonths, Is19Jan, Is19Feb, Is19Mar, Is19April, Is19May, Is19June, Is19July, Is19Aug, Is19Sep, Is19Oct, Is19Nov, Is19Dec, L20_TIN, L20_Dob, Is20AllMonths, Is20Jan, Is20Feb, Is20Mar, Is20April, Is20May, Is20June, Is20July, Is20Aug, Is20Sep, Is20Oct, Is20Nov, Is20Dec, L21_TIN, L21_Dob, Is21AllMonths, Is21Jan, Is21Feb, Is21Mar, Is21April, Is21May, Is21June, Is21July, Is21Aug, Is21Sep, Is21Oct, Is21Nov, Is21Dec, L22_TIN, L22_Dob, Is22AllMonths, Is22Jan, Is22Feb, Is22Mar, Is22April, Is22May, Is22June, Is22July, Is22Aug, Is22Sep, Is22Oct, Is22Nov, Is22Dec, L23_TIN, L23_Dob, Is23AllMonths, L24_TIN, L24_Dob, Is24AllMonths, L25_TIN, L25_Dob, Is25AllMonths, L26_TIN, L26_Dob, Is26AllMonths, L27_TIN, L27_Dob, Is27AllMonths, L28_TIN, L28_Dob, Is28AllMonths, L29_TIN, L29_Dob, Is29AllMonths, L30_TIN, L30_Dob, Is30AllMonths, L31_TIN, L31_Dob, Is31AllMonths, L32_TIN, L32_Dob, Is32AllMonths, L33_TIN, L33_Dob, Is33AllMonths, L34_TIN, L34_Dob, Is34AllMonths)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@RecipientDob, ''Null''),
    NULLIF(@OriginCoverage, ''Null''),
    NULLIF(@EmployerName, ''Null''),
    NULLIF(@EmployerEin, ''Null''),
    NULLIF(@EmployerStreet, ''Null''),
    NULLIF(@EmployerCity, ''Null''),
    NULLIF(@EmployerState, ''Null''),
    NULLIF(@EmployerPostal, ''Null''),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCOVERAGE, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@L17_FirstName, ''Null''),
    NULLIF(@L18_FirstName, ''Null''),
    NULLIF(@L19_FirstName, ''Null''),
    NULLIF(@L20_FirstName, ''Null''),
    NULLIF(@L21_FirstName, ''Null''),
    NULLIF(@L22_FirstName, ''Null''),
    NULLIF(@L23_FirstName, ''Null''),
    NULLIF(@L24_FirstName, ''Null''),
    NULLIF(@L25_FirstName, ''Null''),
    NULLIF(@L26_FirstName, ''Null''),
    NULLIF(@L27_FirstName, ''Null''),
    NULLIF(@L28_FirstName, ''Null''),
    NULLIF(@L29_FirstName, ''Null''),
    NULLIF(@L30_FirstName, ''Null''),
    NULLIF(@L31_FirstName, ''Null''),
    NULLIF(@L32_FirstName, ''Null''),
    NULLIF(@L33_FirstName, ''Null''),
    NULLIF(@L34_FirstName, ''Null''),
    NULLIF(@L17_MI, ''Null''),
    NULLIF(@L18_MI, ''Null''),
    NULLIF(@L19_MI, ''Null''),
    NULLIF(@L20_MI, ''Null''),
    NULLIF(@L21_MI, ''Null''),
    NULLIF(@L22_MI, ''Null''),
    NULLIF(@L23_MI, ''Null''),
    NULLIF(@L24_MI, ''Null''),
    NULLIF(@L25_MI, ''Null''),
    NULLIF(@L26_MI, ''Null''),
    NULLIF(@L27_MI, ''Null''),
    NULLIF(@L28_MI, ''Null''),
    NULLIF(@L29_MI, ''Null''),
    NULLIF(@L30_MI, ''Null''),
    NULLIF(@L31_MI, ''Null''),
    NULLIF(@L32_MI, ''Null''),
    NULLIF(@L33_MI, ''Null''),
    NULLIF(@L34_MI, ''Null''),
    NULLIF(@L17_LastName, ''Null''),
    NULLIF(@L18_LastName, ''Null''),
    NULLIF(@L19_LastName, ''Null''),
    NULLIF(@L20_LastName, ''Null''),
    NULLIF(@L21_LastName, ''Null''),
    NULLIF(@L22_LastName, ''Null''),
    NULLIF(@L23_LastName, ''Null''),
    NULLIF(@L24_LastName, ''Null''),
    NULLIF(@L25_LastName, ''Null''),
    NULLIF(@L26_LastName, ''Null''),
    NULLIF(@L27_LastName, ''Null''),
    NULLIF(@L28_LastName, ''Null''),
    NULLIF(@L29_LastName, ''Null''),
    NULLIF(@L30_LastName, ''Null''),
    NULLIF(@L31_LastName, ''Null''),
    NULLIF(@L32_LastName, ''Null''),
    NULLIF(@L33_LastName, ''Null''),
    NULLIF(@L34_LastName, ''Null''),
    NULLIF(@L17_Suffix, ''Null''),
    NULLIF(@L18_Suffix, ''Null''),
    NULLIF(@L19_Suffix, ''Null''),
    NULLIF(@L20_Suffix, ''Null''),
    NULLIF(@L21_Suffix, ''Null''),
    NULLIF(@L22_Suffix, ''Null''),
    NULLIF(@L23_Suffix, ''Null''),
    NULLIF(@L24_Suffix, ''Null''),
    NULLIF(@L25_Suffix, ''Null''),
    NULLIF(@L26_Suffix, ''Null''),
    NULLIF(@L27_Suffix, ''Null''),
    NULLIF(@L28_Suffix, ''Null''),
    NULLIF(@L29_Suffix, ''Null''),
    NULLIF(@L30_Suffix, ''Null''),
    NULLIF(@L31_Suffix, ''Null''),
    NULLIF(@L32_Suffix, ''Null''),
    NULLIF(@L33_Suffix, ''Null''),
    NULLIF(@L34_Suffix, ''Null''),
    (lower(coalesce(@Is23Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is31Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is32Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is33Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is34Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L17_TIN, ''Null''),
    NULLIF(@L17_Dob, ''Null''),
    (lower(coalesce(@Is17AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is17Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L18_TIN, ''Null''),
    NULLIF(@L18_Dob, ''Null''),
    (lower(coalesce(@Is18AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L19_TIN, ''Null''),
    NULLIF(@L19_Dob, ''Null''),
    (lower(coalesce(@Is19AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L20_TIN, ''Null''),
    NULLIF(@L20_Dob, ''Null''),
    (lower(coalesce(@Is20AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L21_TIN, ''Null''),
    NULLIF(@L21_Dob, ''Null''),
    (lower(coalesce(@Is21AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L22_TIN, ''Null''),
    NULLIF(@L22_Dob, ''Null''),
    (lower(coalesce(@Is22AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L23_TIN, ''Null''),
    NULLIF(@L23_Dob, ''Null''),
    (lower(coalesce(@Is23AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L24_TIN, ''Null''),
    NULLIF(@L24_Dob, ''Null''),
    (lower(coalesce(@Is24AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L25_TIN, ''Null''),
    NULLIF(@L25_Dob, ''Null''),
    (lower(coalesce(@Is25AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L26_TIN, ''Null''),
    NULLIF(@L26_Dob, ''Null''),
    (lower(coalesce(@Is26AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L27_TIN, ''Null''),
    NULLIF(@L27_Dob, ''Null''),
    (lower(coalesce(@Is27AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L28_TIN, ''Null''),
    NULLIF(@L28_Dob, ''Null''),
    (lower(coalesce(@Is28AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L29_TIN, ''Null''),
    NULLIF(@L29_Dob, ''Null''),
    (lower(coalesce(@Is29AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L30_TIN, ''Null''),
    NULLIF(@L30_Dob, ''Null''),
    (lower(coalesce(@Is30AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L31_TIN, ''Null''),
    NULLIF(@L31_Dob, ''Null''),
    (lower(coalesce(@Is31AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L32_TIN, ''Null''),
    NULLIF(@L32_Dob, ''Null''),
    (lower(coalesce(@Is32AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L33_TIN, ''Null''),
    NULLIF(@L33_Dob, ''Null''),
    (lower(coalesce(@Is33AllMonths, 0)) IN (''1'', ''true'')),
    NULLIF(@L34_TIN, ''Null''),
    NULLIF(@L34_Dob, ''Null''),
    (lower(coalesce(@Is34AllMonths, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateForm1095B', '
UPDATE IrsFormData1095B SET
    RecipientDob = NULLIF(@RecipientDob, ''Null''),
    OriginCoverage = NULLIF(@OriginCoverage, ''Null''),
    EmployerName = NULLIF(@EmployerName, ''Null''),
    EmployerEin = NULLIF(@EmployerEin, ''Null''),
    EmployerStreet = NULLIF(@EmployerStreet, ''Null''),
    EmployerCity = NULLIF(@EmployerCity, ''Null''),
    EmployerState = NULLIF(@EmployerState, ''Null''),
    EmployerPostal = NULLIF(@EmployerPostal, ''Null''),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    IsCOVERAGE = (lower(coalesce(@IsCOVERAGE, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    L17_FirstName = NULLIF(@L17_FirstName, ''Null''),
    L17_MI = NULLIF(@L17_MI, ''Null''),
    L17_LastName = NULLIF(@L17_LastName, ''Null''),
    L17_Suffix = NULLIF(@L17_Suffix, ''Null''),
    L17_TIN = NULLIF(@L17_TIN, ''Null''),
    L17_Dob = NULLIF(@L17_Dob, ''Null''),
    Is17AllMonths = (lower(coalesce(@Is17AllMonths, 0)) IN (''1'', ''true'')),
    Is17Jan = (lower(coalesce(@Is17Jan, 0)) IN (''1'', ''true'')),
    Is17Feb = (lower(coalesce(@Is17Feb, 0)) IN (''1'', ''true'')),
    Is17Mar = (lower(coalesce(@Is17Mar, 0)) IN (''1'', ''true'')),
    Is17April = (lower(coalesce(@Is17April, 0)) IN (''1'', ''true'')),
    Is17May = (lower(coalesce(@Is17May, 0)) IN (''1'', ''true'')),
    Is17June = (lower(coalesce(@Is17June, 0)) IN (''1'', ''true'')),
    Is17July = (lower(coalesce(@Is17July, 0)) IN (''1'', ''true'')),
    Is17Aug = (lower(coalesce(@Is17Aug, 0)) IN (''1'', ''true'')),
    Is17Sep = (lower(coalesce(@Is17Sep, 0)) IN (''1'', ''true'')),
    Is17Oct = (lower(coalesce(@Is17Oct, 0)) IN (''1'', ''true'')),
    Is17Nov = (lower(coalesce(@Is17Nov, 0)) IN (''1'', ''true'')),
    Is17Dec = (lower(coalesce(@Is17Dec, 0)) IN (''1'', ''true'')),
    L18_FirstName = NULLIF(@L18_FirstName, ''Null''),
    L18_MI = NULLIF(@L18_MI, ''Null''),
    L18_LastName = NULLIF(@L18_LastName, ''Null''),
    L18_Suffix = NULLIF(@L18_Suffix, ''Null''),
    L18_TIN = NULLIF(@L18_TIN, ''Null''),
    L18_Dob = NULLIF(@L18_Dob, ''Null''),
    Is18AllMonths = (lower(coalesce(@Is18AllMonths, 0)) IN (''1'', ''true'')),
    Is18Jan = (lower(coalesce(@Is18Jan, 0)) IN (''1'', ''true'')),
    Is18Feb = (lower(coalesce(@Is18Feb, 0)) IN (''1'', ''true'')),
    Is18Mar = (lower(coalesce(@Is18Mar, 0)) IN (''1'', ''true'')),
    Is18April = (lower(coalesce(@Is18April, 0)) IN (''1'', ''true'')),
    Is18May = (lower(coalesce(@Is18May, 0)) IN (''1'', ''true'')),
    Is18June = (lower(coalesce(@Is18June, 0)) IN (''1'', ''true'')),
    Is18July = (lower(coalesce(@Is18July, 0)) IN (''1'', ''true'')),
    Is18Aug = (lower(coalesce(@Is18Aug, 0)) IN (''1'', ''true'')),
    Is18Sep = (lower(coalesce(@Is18Sep, 0)) IN (''1'', ''true'')),
    Is18Oct = (lower(coalesce(@Is18Oct, 0)) IN (''1'', ''true'')),
    Is18Nov = (lower(coalesce(@Is18Nov, 0)) IN (''1'', ''true'')),
    Is18Dec = (lower(coalesce(@Is18Dec, 0)) IN (''1'', ''true'')),
    L19_FirstName = NULLIF(@L19_FirstName, ''Null''),
    L19_MI = NULLIF(@L19_MI, ''Null''),
    L19_LastName = NULLIF(@L19_LastName, ''Null''),
    L19_Suffix = NULLIF(@L19_Suffix, ''Null''),
    L19_TIN = NULLIF(@L19_TIN, ''Null''),
    L19_Dob = NULLIF(@L19_Dob, ''Null''),
    Is19AllMonths = (lower(coalesce(@Is19AllMonths, 0)) IN (''1'', ''true'')),
    Is19Jan = (lower(coalesce(@Is19Jan, 0)) IN (''1'', ''true'')),
    Is19Feb = (lower(coalesce(@Is19Feb, 0)) IN (''1'', ''true'')),
    Is19Mar = (lower(coalesce(@Is19Mar, 0)) IN (''1'', ''true'')),
    Is19April = (lower(coalesce(@Is19April, 0)) IN (''1'', ''true'')),
    Is19May = (lower(coalesce(@Is19May, 0)) IN (''1'', ''true'')),
    Is19June = (lower(coalesce(@Is19June, 0)) IN (''1'', ''true'')),
    Is19July = (lower(coalesce(@Is19July, 0)) IN (''1'', ''true'')),
    Is19Aug = (lower(coalesce(@Is19Aug, 0)) IN (''1'', ''true'')),
    Is19Sep = (lower(coalesce(@Is19Sep, 0)) IN (''1'', ''true'')),
    Is19Oct = (lower(coalesce(@Is19Oct, 0)) IN (''1'', ''true'')),
    Is19Nov = (lower(coalesce(@Is19Nov, 0)) IN (''1'', ''true'')),
    Is19Dec = (lower(coalesce(@Is19Dec, 0)) IN (''1'', ''true'')),
    L20_FirstName = NULLIF(@L20_FirstName, ''Null''),
    L20_MI = NULLIF(@L20_MI, ''Null''),
    L20_LastName = NULLIF(@L20_LastName, ''Null''),
    L20_Suffix = NULLIF(@L20_Suffix, ''Null''),
    L20_TIN = NULLIF(@L20_TIN, ''Null''),
    L20_Dob = NULLIF(@L20_Dob, ''Null''),
    Is20AllMonths = (lower(coalesce(@Is20AllMonths, 0)) IN (''1'', ''true'')),
    Is20Jan = (lower(coalesce(@Is20Jan, 0)) IN (''1'', ''true'')),
    Is20Feb = (lower(coalesce(@Is20Feb, 0)) IN (''1'', ''true'')),
    Is20Mar = (lower(coalesce(@Is20Mar, 0)) IN (''1'', ''true'')),
    Is20April = (lower(coalesce(@Is20April, 0)) IN (''1'', ''true'')),
    Is20May = (lower(coalesce(@Is20May, 0)) IN (''1'', ''true'')),
    Is20June = (lower(coalesce(@Is20June, 0)) IN (''1'', ''true'')),
    Is20July = (lower(coalesce(@Is20July, 0)) IN (''1'', ''true'')),
    Is20Aug = (lower(coalesce(@Is20Aug, 0)) IN (''1'', ''true'')),
    Is20Sep = (lower(coalesce(@Is20Sep, 0)) IN (''1'', ''true'')),
    Is20Oct = (lower(coalesce(@Is20Oct, 0)) IN (''1'', ''true'')),
    Is20Nov = (lower(coalesce(@Is20Nov, 0)) IN (''1'', ''true'')),
    Is20Dec = (lower(coalesce(@Is20Dec, 0)) IN (''1'', ''true'')),
    L21_FirstName = NULLIF(@L21_FirstName, ''Null''),
    L21_MI = NULLIF(@L21_MI, ''Null''),
    L21_LastName = NULLIF(@L21_LastName, ''Null''),
    L21_Suffix = NULLIF(@L21_Suffix, ''Null''),
    L21_TIN = NULLIF(@L21_TIN, ''Null''),
    L21_Dob = NULLIF(@L21_Dob, ''Null''),
    Is21AllMonths = (lower(coalesce(@Is21AllMonths, 0)) IN (''1'', ''true'')),
    Is21Jan = (lower(coalesce(@Is21Jan, 0)) IN (''1'', ''true'')),
    Is21Feb = (lower(coalesce(@Is21Feb, 0)) IN (''1'', ''true'')),
    Is21Mar = (lower(coalesce(@Is21Mar, 0)) IN (''1'', ''true'')),
    Is21April = (lower(coalesce(@Is21April, 0)) IN (''1'', ''true'')),
    Is21May = (lower(coalesce(@Is21May, 0)) IN (''1'', ''true'')),
    Is21June = (lower(coalesce(@Is21June, 0)) IN (''1'', ''true'')),
    Is21July = (lower(coalesce(@Is21July, 0)) IN (''1'', ''true'')),
    Is21Aug = (lower(coalesce(@Is21Aug, 0)) IN (''1'', ''true'')),
    Is21Sep = (lower(coalesce(@Is21Sep, 0)) IN (''1'', ''true'')),
    Is21Oct = (lower(coalesce(@Is21Oct, 0)) IN (''1'', ''true'')),
    Is21Nov = (lower(coalesce(@Is21Nov, 0)) IN (''1'', ''true'')),
    Is21Dec = (lower(coalesce(@Is21Dec, 0)) IN (''1'', ''true'')),
    L22_FirstName = NULLIF(@L22_FirstName, ''Null''),
    L22_MI = NULLIF(@L22_MI, ''Null''),
    L22_LastName = NULLIF(@L22_LastName, ''Null''),
    L22_Suffix = NULLIF(@L22_Suffix, ''Null''),
    L22_TIN = NULLIF(@L22_TIN, ''Null''),
    L22_Dob = NULLIF(@L22_Dob, ''Null''),
    Is22AllMonths = (lower(coalesce(@Is22AllMonths, 0)) IN (''1'', ''true'')),
    Is22Jan = (lower(coalesce(@Is22Jan, 0)) IN (''1'', ''true'')),
    Is22Feb = (lower(coalesce(@Is22Feb, 0)) IN (''1'', ''true'')),
    Is22Mar = (lower(coalesce(@Is22Mar, 0)) IN (''1'', ''true'')),
    Is22April = (lower(coalesce(@Is22April, 0)) IN (''1'', ''true'')),
    Is22May = (lower(coalesce(@Is22May, 0)) IN (''1'', ''true'')),
    Is22June = (lower(coalesce(@Is22June, 0)) IN (''1'', ''true'')),
    Is22July = (lower(coalesce(@Is22July, 0)) IN (''1'', ''true'')),
    Is22Aug = (lower(coalesce(@Is22Aug, 0)) IN (''1'', ''true'')),
    Is22Sep = (lower(coalesce(@Is22Sep, 0)) IN (''1'', ''true'')),
    Is22Oct = (lower(coalesce(@Is22Oct, 0)) IN (''1'', ''true'')),
    Is22Nov = (lower(coalesce(@Is22Nov, 0)) IN (''1'', ''true'')),
    Is22Dec = (lower(coalesce(@Is22Dec, 0)) IN (''1'', ''true'')),
    L23_FirstName = NULLIF(@L23_FirstName, ''Null''),
    L23_MI = NULLIF(@L23_MI, ''Null''),
    L23_LastName = NULLIF(@L23_LastName, ''Null''),
    L23_Suffix = NULLIF(@L23_Suffix, ''Null''),
    L23_TIN = NULLIF(@L23_TIN, ''Null''),
    L23_Dob = NULLIF(@L23_Dob, ''Null''),
    Is23AllMonths = (lower(coalesce(@Is23AllMonths, 0)) IN (''1'', ''true'')),
    Is23Jan = (lower(coalesce(@Is23Jan, 0)) IN (''1'', ''true'')),
    Is23Feb = (lower(coalesce(@Is23Feb, 0)) IN (''1'', ''true'')),
    Is23Mar = (lower(coalesce(@Is23Mar, 0)) IN (''1'', ''true'')),
    Is23April = (lower(coalesce(@Is23April, 0)) IN (''1'', ''true'')),
    Is23May = (lower(coalesce(@Is23May, 0)) IN (''1'', ''true'')),
    Is23June = (lower(coalesce(@Is23June, 0)) IN (''1'', ''true'')),
    Is23July = (lower(coalesce(@Is23July, 0)) IN (''1'', ''true'')),
    Is23Aug = (lower(coalesce(@Is23Aug, 0)) IN (''1'', ''true'')),
    Is23Sep = (lower(coalesce(@Is23Sep, 0)) IN (''1'', ''true'')),
    Is23Oct = (lower(coalesce(@Is23Oct, 0)) IN (''1'', ''true'')),
    Is23Nov = (lower(coalesce(@Is23Nov, 0)) IN (''1'', ''true'')),
    Is23Dec = (lower(coalesce(@Is23Dec, 0)) IN (''1'', ''true'')),
    L24_FirstName = NULLIF(@L24_FirstName, ''Null''),
    L24_MI = NULLIF(@L24_MI, ''Null''),
    L24_LastName = NULLIF(@L24_LastName, ''Null''),
    L24_Suffix = NULLIF(@L24_Suffix, ''Null''),
    L24_TIN = NULLIF(@L24_TIN, ''Null''),
    L24_Dob = NULLIF(@L24_Dob, ''Null''),
    Is24AllMonths = (lower(coalesce(@Is24AllMonths, 0)) IN (''1'', ''true'')),
    Is24Jan = (lower(coalesce(@Is24Jan, 0)) IN (''1'', ''true'')),
    Is24Feb = (lower(coalesce(@Is24Feb, 0)) IN (''1'', ''true'')),
    Is24Mar = (lower(coalesce(@Is24Mar, 0)) IN (''1'', ''true'')),
    Is24April = (lower(coalesce(@Is24April, 0)) IN (''1'', ''true'')),
    Is24May = (lower(coalesce(@Is24May, 0)) IN (''1'', ''true'')),
    Is24June = (lower(coalesce(@Is24June, 0)) IN (''1'', ''true'')),
    Is24July = (lower(coalesce(@Is24July, 0)) IN (''1'', ''true'')),
    Is24Aug = (lower(coalesce(@Is24Aug, 0)) IN (''1'', ''true'')),
    Is24Sep = (lower(coalesce(@Is24Sep, 0)) IN (''1'', ''true'')),
    Is24Oct = (lower(coalesce(@Is24Oct, 0)) IN (''1'', ''true'')),
    Is24Nov = (lower(coalesce(@Is24Nov, 0)) IN (''1'', ''true'')),
    Is24Dec = (lower(coalesce(@Is24Dec, 0)) IN (''1'', ''true'')),
    L25_FirstName = NULLIF(@L25_FirstName, ''Null''),
    L25_MI = NULLIF(@L25_MI, ''Null''),
    L25_LastName = NULLIF(@L25_LastName, ''Null''),
    L25_Suffix = NULLIF(@L25_Suffix, ''Null''),
    L25_TIN = NULLIF(@L25_TIN, ''Null''),
    L25_Dob = NULLIF(@L25_Dob, ''Null''),
    Is25AllMonths = (lower(coalesce(@Is25AllMonths, 0)) IN (''1'', ''true'')),
    Is25Jan = (lower(coalesce(@Is25Jan, 0)) IN (''1'', ''true'')),
    Is25Feb = (lower(coalesce(@Is25Feb, 0)) IN (''1'', ''true'')),
    Is25Mar = (lower(coalesce(@Is25Mar, 0)) IN (''1'', ''true'')),
    Is25April = (lower(coalesce(@Is25April, 0)) IN (''1'', ''true'')),
    Is25May = (lower(coalesce(@Is25May, 0)) IN (''1'', ''true'')),
    Is25June = (lower(coalesce(@Is25June, 0)) IN (''1'', ''true'')),
    Is25July = (lower(coalesce(@Is25July, 0)) IN (''1'', ''true'')),
    Is25Aug = (lower(coalesce(@Is25Aug, 0)) IN (''1'', ''true'')),
    Is25Sep = (lower(coalesce(@Is25Sep, 0)) IN (''1'', ''true'')),
    Is25Oct = (lower(coalesce(@Is25Oct, 0)) IN (''1'', ''true'')),
    Is25Nov = (lower(coalesce(@Is25Nov, 0)) IN (''1'', ''true'')),
    Is25Dec = (lower(coalesce(@Is25Dec, 0)) IN (''1'', ''true'')),
    L26_FirstName = NULLIF(@L26_FirstName, ''Null''),
    L26_MI = NULLIF(@L26_MI, ''Null''),
    L26_LastName = NULLIF(@L26_LastName, ''Null''),
    L26_Suffix = NULLIF(@L26_Suffix, ''Null''),
    L26_TIN = NULLIF(@L26_TIN, ''Null''),
    L26_Dob = NULLIF(@L26_Dob, ''Null''),
    Is26AllMonths = (lower(coalesce(@Is26AllMonths, 0)) IN (''1'', ''true'')),
    Is26Jan = (lower(coalesce(@Is26Jan, 0)) IN (''1'', ''true'')),
    Is26Feb = (lower(coalesce(@Is26Feb, 0)) IN (''1'', ''true'')),
    Is26Mar = (lower(coalesce(@Is26Mar, 0)) IN (''1'', ''true'')),
    Is26April = (lower(coalesce(@Is26April, 0)) IN (''1'', ''true'')),
    Is26May = (lower(coalesce(@Is26May, 0)) IN (''1'', ''true'')),
    Is26June = (lower(coalesce(@Is26June, 0)) IN (''1'', ''true'')),
    Is26July = (lower(coalesce(@Is26July, 0)) IN (''1'', ''true'')),
    Is26Aug = (lower(coalesce(@Is26Aug, 0)) IN (''1'', ''true'')),
    Is26Sep = (lower(coalesce(@Is26Sep, 0)) IN (''1'', ''true'')),
    Is26Oct = (lower(coalesce(@Is26Oct, 0)) IN (''1'', ''true'')),
    Is26Nov = (lower(coalesce(@Is26Nov, 0)) IN (''1'', ''true'')),
    Is26Dec = (lower(coalesce(@Is26Dec, 0)) IN (''1'', ''true'')),
    L27_FirstName = NULLIF(@L27_FirstName, ''Null''),
    L27_MI = NULLIF(@L27_MI, ''Null''),
    L27_LastName = NULLIF(@L27_LastName, ''Null''),
    L27_Suffix = NULLIF(@L27_Suffix, ''Null''),
    L27_TIN = NULLIF(@L27_TIN, ''Null''),
    L27_Dob = NULLIF(@L27_Dob, ''Null''),
    Is27AllMonths = (lower(coalesce(@Is27AllMonths, 0)) IN (''1'', ''true'')),
    Is27Jan = (lower(coalesce(@Is27Jan, 0)) IN (''1'', ''true'')),
    Is27Feb = (lower(coalesce(@Is27Feb, 0)) IN (''1'', ''true'')),
    Is27Mar = (lower(coalesce(@Is27Mar, 0)) IN (''1'', ''true'')),
    Is27April = (lower(coalesce(@Is27April, 0)) IN (''1'', ''true'')),
    Is27May = (lower(coalesce(@Is27May, 0)) IN (''1'', ''true'')),
    Is27June = (lower(coalesce(@Is27June, 0)) IN (''1'', ''true'')),
    Is27July = (lower(coalesce(@Is27July, 0)) IN (''1'', ''true'')),
    Is27Aug = (lower(coalesce(@Is27Aug, 0)) IN (''1'', ''true'')),
    Is27Sep = (lower(coalesce(@Is27Sep, 0)) IN (''1'', ''true'')),
    Is27Oct = (lower(coalesce(@Is27Oct, 0)) IN (''1'', ''true'')),
    Is27Nov = (lower(coalesce(@Is27Nov, 0)) IN (''1'', ''true'')),
    Is27Dec = (lower(coalesce(@Is27Dec, 0)) IN (''1'', ''true'')),
    L28_FirstName = NULLIF(@L28_FirstName, ''Null''),
    L28_MI = NULLIF(@L28_MI, ''Null''),
    L28_LastName = NULLIF(@L28_LastName, ''Null''),
    L28_Suffix = NULLIF(@L28_Suffix, ''Null''),
    L28_TIN = NULLIF(@L28_TIN, ''Null''),
    L28_Dob = NULLIF(@L28_Dob, ''Null''),
    Is28AllMonths = (lower(coalesce(@Is28AllMonths, 0)) IN (''1'', ''true'')),
    Is28Jan = (lower(coalesce(@Is28Jan, 0)) IN (''1'', ''true'')),
    Is28Feb = (lower(coalesce(@Is28Feb, 0)) IN (''1'', ''true'')),
    Is28Mar = (lower(coalesce(@Is28Mar, 0)) IN (''1'', ''true'')),
    Is28April = (lower(coalesce(@Is28April, 0)) IN (''1'', ''true'')),
    Is28May = (lower(coalesce(@Is28May, 0)) IN (''1'', ''true'')),
    Is28June = (lower(coalesce(@Is28June, 0)) IN (''1'', ''true'')),
    Is28July = (lower(coalesce(@Is28July, 0)) IN (''1'', ''true'')),
    Is28Aug = (lower(coalesce(@Is28Aug, 0)) IN (''1'', ''true'')),
    Is28Sep = (lower(coalesce(@Is28Sep, 0)) IN (''1'', ''true'')),
    Is28Oct = (lower(coalesce(@Is28Oct, 0)) IN (''1'', ''true'')),
    Is28Nov = (lower(coalesce(@Is28Nov, 0)) IN (''1'', ''true'')),
    Is28Dec = (lower(coalesce(@Is28Dec, 0)) IN (''1'', ''true'')),
    L29_FirstName = NULLIF(@L29_FirstName, ''Null''),
    L29_MI = NULLIF(@L29_MI, ''Null''),
    L29_LastName = NULLIF(@L29_LastName, ''Null''),
    L29_Suffix = NULLIF(@L29_Suffix, ''Null''),
    L29_TIN = NULLIF(@L29_TIN, ''Null''),
    L29_Dob = NULLIF(@L29_Dob, ''Null''),
    Is29AllMonths = (lower(coalesce(@Is29AllMonths, 0)) IN (''1'', ''true'')),
    Is29Jan = (lower(coalesce(@Is29Jan, 0)) IN (''1'', ''true'')),
    Is29Feb = (lower(coalesce(@Is29Feb, 0)) IN (''1'', ''true'')),
    Is29Mar = (lower(coalesce(@Is29Mar, 0)) IN (''1'', ''true'')),
    Is29April = (lower(coalesce(@Is29April, 0)) IN (''1'', ''true'')),
    Is29May = (lower(coalesce(@Is29May, 0)) IN (''1'', ''true'')),
    Is29June = (lower(coalesce(@Is29June, 0)) IN (''1'', ''true'')),
    Is29July = (lower(coalesce(@Is29July, 0)) IN (''1'', ''true'')),
    Is29Aug = (lower(coalesce(@Is29Aug, 0)) IN (''1'', ''true'')),
    Is29Sep = (lower(coalesce(@Is29Sep, 0)) IN (''1'', ''true'')),
    Is29Oct = (lower(coalesce(@Is29Oct, 0)) IN (''1'', ''true'')),
    Is29Nov = (lower(coalesce(@Is29Nov, 0)) IN (''1'', ''true'')),
    Is29Dec = (lower(coalesce(@Is29Dec, 0)) IN (''1'', ''true'')),
    L30_FirstName = NULLIF(@L30_FirstName, ''Null''),
    L30_MI = NULLIF(@L30_MI, ''Null''),
    L30_LastName = NULLIF(@L30_LastName, ''Null''),
    L30_Suffix = NULLIF(@L30_Suffix, ''Null''),
    L30_TIN = NULLIF(@L30_TIN, ''Null''),
    L30_Dob = NULLIF(@L30_Dob, ''Null''),
    Is30AllMonths = (lower(coalesce(@Is30AllMonths, 0)) IN (''1'', ''true'')),
    Is30Jan = (lower(coalesce(@Is30Jan, 0)) IN (''1'', ''true'')),
    Is30Feb = (lower(coalesce(@Is30Feb, 0)) IN (''1'', ''true'')),
    Is30Mar = (lower(coalesce(@Is30Mar, 0)) IN (''1'', ''true'')),
    Is30April = (lower(coalesce(@Is30April, 0)) IN (''1'', ''true'')),
    Is30May = (lower(coalesce(@Is30May, 0)) IN (''1'', ''true'')),
    Is30June = (lower(coalesce(@Is30June, 0)) IN (''1'', ''true'')),
    Is30July = (lower(coalesce(@Is30July, 0)) IN (''1'', ''true'')),
    Is30Aug = (lower(coalesce(@Is30Aug, 0)) IN (''1'', ''true'')),
    Is30Sep = (lower(coalesce(@Is30Sep, 0)) IN (''1'', ''true'')),
    Is30Oct = (lower(coalesce(@Is30Oct, 0)) IN (''1'', ''true'')),
    Is30Nov = (lower(coalesce(@Is30Nov, 0)) IN (''1'', ''true'')),
    Is30Dec = (lower(coalesce(@Is30Dec, 0)) IN (''1'', ''true'')),
    L31_FirstName = NULLIF(@L31_FirstName, ''Null''),
    L31_MI = NULLIF(@L31_MI, ''Null''),
    L31_LastName = NULLIF(@L31_LastName, ''Null''),
    L31_Suffix = NULLIF(@L31_Suffix, ''Null''),
    L31_TIN = NULLIF(@L31_TIN, ''Null''),
    L31_Dob = NULLIF(@L31_Dob, ''Null''),
    Is31AllMonths = (lower(coalesce(@Is31AllMonths, 0)) IN (''1'', ''true'')),
    Is31Jan = (lower(coalesce(@Is31Jan, 0)) IN (''1'', ''true'')),
    Is31Feb = (lower(coalesce(@Is31Feb, 0)) IN (''1'', ''true'')),
    Is31Mar = (lower(coalesce(@Is31Mar, 0)) IN (''1'', ''true'')),
    Is31April = (lower(coalesce(@Is31April, 0)) IN (''1'', ''true'')),
    Is31May = (lower(coalesce(@Is31May, 0)) IN (''1'', ''true'')),
    Is31June = (lower(coalesce(@Is31June, 0)) IN (''1'', ''true'')),
    Is31July = (lower(coalesce(@Is31July, 0)) IN (''1'', ''true'')),
    Is31Aug = (lower(coalesce(@Is31Aug, 0)) IN (''1'', ''true'')),
    Is31Sep = (lower(coalesce(@Is31Sep, 0)) IN (''1'', ''true'')),
    Is31Oct = (lower(coalesce(@Is31Oct, 0)) IN (''1'', ''true'')),
    Is31Nov = (lower(coalesce(@Is31Nov, 0)) IN (''1'', ''true'')),
    Is31Dec = (lower(coalesce(@Is31Dec, 0)) IN (''1'', ''true'')),
    L32_FirstName = NULLIF(@L32_FirstName, ''Null''),
    L32_MI = NULLIF(@L32_MI, ''Null''),
    L32_LastName = NULLIF(@L32_LastName, ''Null''),
    L32_Suffix = NULLIF(@L32_Suffix, ''Null''),
    L32_TIN = NULLIF(@L32_TIN, ''Null''),
    L32_Dob = NULLIF(@L32_Dob, ''Null''),
    Is32AllMonths = (lower(coalesce(@Is32AllMonths, 0)) IN (''1'', ''true'')),
    Is32Jan = (lower(coalesce(@Is32Jan, 0)) IN (''1'', ''true'')),
    Is32Feb = (lower(coalesce(@Is32Feb, 0)) IN (''1'', ''true'')),
    Is32Mar = (lower(coalesce(@Is32Mar, 0)) IN (''1'', ''true'')),
    Is32April = (lower(coalesce(@Is32April, 0)) IN (''1'', ''true'')),
    Is32May = (lower(coalesce(@Is32May, 0)) IN (''1'', ''true'')),
    Is32June = (lower(coalesce(@Is32June, 0)) IN (''1'', ''true'')),
    Is32July = (lower(coalesce(@Is32July, 0)) IN (''1'', ''true'')),
    Is32Aug = (lower(coalesce(@Is32Aug, 0)) IN (''1'', ''true'')),
    Is32Sep = (lower(coalesce(@Is32Sep, 0)) IN (''1'', ''true'')),
    Is32Oct = (lower(coalesce(@Is32Oct, 0)) IN (''1'', ''true'')),
    Is32Nov = (lower(coalesce(@Is32Nov, 0)) IN (''1'', ''true'')),
    Is32Dec = (lower(coalesce(@Is32Dec, 0)) IN (''1'', ''true'')),
    L33_FirstName = NULLIF(@L33_FirstName, ''Null''),
    L33_MI = NULLIF(@L33_MI, ''Null''),
    L33_LastName = NULLIF(@L33_LastName, ''Null''),
    L33_Suffix = NULLIF(@L33_Suffix, ''Null''),
    L33_TIN = NULLIF(@L33_TIN, ''Null''),
    L33_Dob = NULLIF(@L33_Dob, ''Null''),
    Is33AllMonths = (lower(coalesce(@Is33AllMonths, 0)) IN (''1'', ''true'')),
    Is33Jan = (lower(coalesce(@Is33Jan, 0)) IN (''1'', ''true'')),
    Is33Feb = (lower(coalesce(@Is33Feb, 0)) IN (''1'', ''true'')),
    Is33Mar = (lower(coalesce(@Is33Mar, 0)) IN (''1'', ''true'')),
    Is33April = (lower(coalesce(@Is33April, 0)) IN (''1'', ''true'')),
    Is33May = (lower(coalesce(@Is33May, 0)) IN (''1'', ''true'')),
    Is33June = (lower(coalesce(@Is33June, 0)) IN (''1'', ''true'')),
    Is33July = (lower(coalesce(@Is33July, 0)) IN (''1'', ''true'')),
    Is33Aug = (lower(coalesce(@Is33Aug, 0)) IN (''1'', ''true'')),
    Is33Sep = (lower(coalesce(@Is33Sep, 0)) IN (''1'', ''true'')),
    Is33Oct = (lower(coalesce(@Is33Oct, 0)) IN (''1'', ''true'')),
    Is33Nov = (lower(coalesce(@Is33Nov, 0)) IN (''1'', ''true'')),
    Is33Dec = (lower(coalesce(@Is33Dec, 0)) IN (''1'', ''true'')),
    L34_FirstName = NULLIF(@L34_FirstName, ''Null''),
    L34_MI = NULLIF(@L34_MI, ''Null''),
    L34_LastName = NULLIF(@L34_LastName, ''Null''),
    L34_Suffix = NULLIF(@L34_Suffix, ''Null''),
    L34_TIN = NULLIF(@L34_TIN, ''Null''),
    L34_Dob = NULLIF(@L34_Dob, ''Null''),
    Is34AllMonths = (lower(coalesce(@Is34AllMonths, 0)) IN (''1'', ''true'')),
    Is34Jan = (lower(coalesce(@Is34Jan, 0)) IN (''1'', ''true'')),
    Is34Feb = (lower(coalesce(@Is34Feb, 0)) IN (''1'', ''true'')),
    Is34Mar = (lower(coalesce(@Is34Mar, 0)) IN (''1'', ''true'')),
    Is34April = (lower(coalesce(@Is34April, 0)) IN (''1'', ''true'')),
    Is34May = (lower(coalesce(@Is34May, 0)) IN (''1'', ''true'')),
    Is34June = (lower(coalesce(@Is34June, 0)) IN (''1'', ''true'')),
    Is34July = (lower(coalesce(@Is34July, 0)) IN (''1'', ''true'')),
    Is34Aug = (lower(coalesce(@Is34Aug, 0)) IN (''1'', ''true'')),
    Is34Sep = (lower(coalesce(@Is34Sep, 0)) IN (''1'', ''true'')),
    Is34Oct = (lower(coalesce(@Is34Oct, 0)) IN (''1'', ''true'')),
    Is34Nov = (lower(coalesce(@Is34Nov, 0)) IN (''1'', ''true'')),
    Is34Dec = (lower(coalesce(@Is34Dec, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('CreateForm1095C', '
INSERT INTO IrsFormData1095C (RecipientId, ClientId, FilerId, StartMonth, CoverageAllMonths, CoverageJan, CoverageFeb, CoverageMar, CoverageApril, CoverageMay, CoverageJune, CoverageJuly, CoverageAug, CoverageSep, CoverageOct, CoverageNov, CoverageDec, ContributionAllMonths, ContributionJan, ContributionFeb, ContributionMar, ContributionApril, ContributionMay, ContributionJune, ContributionJuly, ContributionAug, ContributionSep, ContributionOct, ContributionNov, ContributionDec, Section4980hAllMonths, Section4980hJan, Section4980hFeb, Section4980hMar, Section4980hApril, Section4980hMay, Section4980hJune, Section4980hJuly, Section4980hAug, Section4980hSep, Section4980hOct, Section4980hNov, Section4980hDec, L23_FirstName, L23_MI, L23_LastName, L23_Suffix, L23_TIN, L23_Dob, Is23AllMonths, Is23Jan, Is23Feb, Is23Mar, Is23April, Is23May, Is23June, Is23July, Is23Aug, Is23Sep, Is23Oct, Is23Nov, Is23Dec, L24_FirstName, L24_MI, L24_LastName, L24_Suffix, L24_TIN, L24_Dob, Is24AllMonths, Is24Jan, Is24Feb, Is24Mar, Is24April, Is24May, Is24June, Is24July, Is24Aug, Is24Sep, Is24Oct, Is24Nov, Is24Dec, L25_FirstName, L25_MI, L25_LastName, L25_Suffix, L25_TIN, L25_Dob, Is25AllMonths, Is25Jan, Is25Feb, Is25Mar, Is25April, Is25May, Is25June, Is25July, Is25Aug, Is25Sep, Is25Oct, Is25Nov, Is25Dec, L26_FirstName, L26_MI, L26_LastName, L26_Suffix, L26_TIN, L26_Dob, Is26AllMonths, Is26Jan, Is26Feb, Is26Mar, Is26April, Is26May, Is26June, Is26July, Is26Aug, Is26Sep, Is26Oct, Is26Nov, Is26Dec, L27_FirstName, L27_MI, L27_LastName, L27_Suffix, L27_TIN, L27_Dob, Is27AllMonths, Is27Jan, Is27Feb, Is27Mar, Is27April, Is27May, Is27June, Is27July, Is27Aug, Is27Sep, Is27Oct, Is27Nov, Is27Dec, L28_FirstName, L28_MI, L28_LastName, L28_Suffix, L28_TIN, L28_Dob, Is28AllMonths, Is28Jan, Is28Feb, Is28Mar, Is28April, Is28May, Is28June, Is28July, Is28Aug, Is28Sep, Is28Oct, Is28Nov, Is28Dec, L29_FirstName, L29_MI, L29_LastName, L29_Suffix, L29_TIN, L29_Dob, Is29AllMonths, Is29Jan, Is29Feb, Is29Mar, Is29April, Is29May, Is29June, Is29July, Is29Aug, Is29Sep, Is29Oct, Is29Nov, Is29Dec, L30_FirstName, L30_MI, L30_LastName, L30_Suffix, L30_TIN, L30_Dob, Is30AllMonths, Is30Jan, Is30Feb, Is30Mar, Is30April, Is30May, Is30June, Is30July, Is30Aug, Is30Sep, Is30Oct, Is30Nov, Is30Dec, IsVoid, IsCorrected, TaxYear, IsFinished, IsCOVERAGE, IsPrinted, IsEFile, L18_FirstName, L18_MI, L18_LastName, L18_Suffix, L18_TIN, L18_Dob, Is18AllMonths, Is18Jan, Is18Feb, Is18Mar, Is18April, Is18May, Is18June, Is18July, Is18Aug, Is18Sep, Is18Oct, Is18Nov, Is18Dec, L19_FirstName, L19_MI, L19_LastName, L19_Suffix, L19_TIN, L19_Dob, Is19AllMonths, Is19Jan, Is19Feb, Is19Mar, Is19April, Is19May, Is19June, Is19July, Is19Aug, Is19Sep, Is19Oct, Is19Nov, Is19Dec, L20_FirstName, L20_MI, L20_LastName, L20_Suffix, L20_TIN, L20_Dob, Is20AllMonths, Is20Jan, Is20Feb, Is20Mar, Is20April, Is20May, Is20June, Is20July, Is20Aug, Is20Sep, Is20Oct, Is20Nov, Is20Dec, L21_FirstName, L21_MI, L21_LastName, L21_Suffix, L21_TIN, L21_Dob, Is21AllMonths, Is21Jan, Is21Feb, Is21Mar, Is21April, Is21May, Is21June, Is21July, Is21Aug, Is21Sep, Is21Oct, Is21Nov, Is21Dec, L22_FirstName, L22_MI, L22_LastName, L22_Suffix, L22_TIN, L22_Dob, Is22AllMonths, Is22Jan, Is22Feb, Is22Mar, Is22April, Is22May, Is22June, Is22July, Is22Aug, Is22Sep, Is22Oct, Is22Nov, Is22Dec)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@StartMonth, ''Null''),
    NULLIF(@CoverageAllMonths, ''Null''),
    NULLIF(@CoverageJan, ''Null''),
    NULLIF(@CoverageFeb, ''Null''),
    NULLIF(@CoverageMar, ''Null''),
    NULLIF(@CoverageApril, ''Null''),
    NULLIF(@CoverageMay, ''Null''),
    NULLIF(@CoverageJune, ''Null''),
    NULLIF(@CoverageJuly, ''Null''),
    NULLIF(@CoverageAug, ''Null''),
    NULLIF(@CoverageSep, ''Null''),
    NULLIF(@CoverageOct, ''Null''),
    NULLIF(@CoverageNov, ''Null''),
    NULLIF(@CoverageDec, ''Null''),
    NULLIF(@ContributionAllMonths, ''Null''),
    NULLIF(@ContributionJan, ''Null''),
    NULLIF(@ContributionFeb, ''Null''),
    NULLIF(@ContributionMar, ''Null''),
    NULLIF(@ContributionApril, ''Null''),
    NULLIF(@ContributionMay, ''Null''),
    NULLIF(@ContributionJune, ''Null''),
    NULLIF(@ContributionJuly, ''Null''),
    NULLIF(@ContributionAug, ''Null''),
    NULLIF(@ContributionSep, ''Null''),
    NULLIF(@ContributionOct, ''Null''),
    NULLIF(@ContributionNov, ''Null''),
    NULLIF(@ContributionDec, ''Null''),
    NULLIF(@Section4980hAllMonths, ''Null''),
    NULLIF(@Section4980hJan, ''Null''),
    NULLIF(@Section4980hFeb, ''Null''),
    NULLIF(@Section4980hMar, ''Null''),
    NULLIF(@Section4980hApril, ''Null''),
    NULLIF(@Section4980hMay, ''Null''),
    NULLIF(@Section4980hJune, ''Null''),
    NULLIF(@Section4980hJuly, ''Null''),
    NULLIF(@Section4980hAug, ''Null''),
    NULLIF(@Section4980hSep, ''Null''),
    NULLIF(@Section4980hOct, ''Null''),
    NULLIF(@Section4980hNov, ''Null''),
    NULLIF(@Section4980hDec, ''Null''),
    NULLIF(@L23_FirstName, ''Null''),
    NULLIF(@L23_MI, ''Null''),
    NULLIF(@L23_LastName, ''Null''),
    NULLIF(@L23_Suffix, ''Null''),
    NULLIF(@L23_TIN, ''Null''),
    NULLIF(@L23_Dob, ''Null''),
    (lower(coalesce(@Is23AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is23Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L24_FirstName, ''Null''),
    NULLIF(@L24_MI, ''Null''),
    NULLIF(@L24_LastName, ''Null''),
    NULLIF(@L24_Suffix, ''Null''),
    NULLIF(@L24_TIN, ''Null''),
    NULLIF(@L24_Dob, ''Null''),
    (lower(coalesce(@Is24AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is24Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L25_FirstName, ''Null''),
    NULLIF(@L25_MI, ''Null''),
    NULLIF(@L25_LastName, ''Null''),
    NULLIF(@L25_Suffix, ''Null''),
    NULLIF(@L25_TIN, ''Null''),
    NULLIF(@L25_Dob, ''Null''),
    (lower(coalesce(@Is25AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is25Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L26_FirstName, ''Null''),
    NULLIF(@L26_MI, ''Null''),
    NULLIF(@L26_LastName, ''Null''),
    NULLIF(@L26_Suffix, ''Null''),
    NULLIF(@L26_TIN, ''Null''),
    NULLIF(@L26_Dob, ''Null''),
    (lower(coalesce(@Is26AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is26Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L27_FirstName, ''Null''),
    NULLIF(@L27_MI, ''Null''),
    NULLIF(@L27_LastName, ''Null''),
    NULLIF(@L27_Suffix, ''Null''),
    NULLIF(@L27_TIN, ''Null''),
    NULLIF(@L27_Dob, ''Null''),
    (lower(coalesce(@Is27AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is27Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L28_FirstName, ''Null''),
    NULLIF(@L28_MI, ''Null''),
    NULLIF(@L28_LastName, ''Null''),
    NULLIF(@L28_Suffix, ''Null''),
    NULLIF(@L28_TIN, ''Null''),
    NULLIF(@L28_Dob, ''Null''),
    (lower(coalesce(@Is28AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is28Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L29_FirstName, ''Null''),
    NULLIF(@L29_MI, ''Null''),
    NULLIF(@L29_LastName, ''Null''),
    NULLIF(@L29_Suffix, ''Null''),
    NULLIF(@L29_TIN, ''Null''),
    NULLIF(@L29_Dob, ''Null''),
    (lower(coalesce(@Is29AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is29Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L30_FirstName, ''Null''),
    NULLIF(@L30_MI, ''Null''),
    NULLIF(@L30_LastName, ''Null''),
    NULLIF(@L30_Suffix, ''Null''),
    NULLIF(@L30_TIN, ''Null''),
    NULLIF(@L30_Dob, ''Null''),
    (lower(coalesce(@Is30AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is30Dec, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsCOVERAGE, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@L18_FirstName, ''Null''),
    NULLIF(@L18_MI, ''Null''),
    NULLIF(@L18_LastName, ''Null''),
    NULLIF(@L18_Suffix, ''Null''),
    NULLIF(@L18_TIN, ''Null''),
    NULLIF(@L18_Dob, ''Null''),
    (lower(coalesce(@Is18AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is18Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L19_FirstName, ''Null''),
    NULLIF(@L19_MI, ''Null''),
    NULLIF(@L19_LastName, ''Null''),
    NULLIF(@L19_Suffix, ''Null''),
    NULLIF(@L19_TIN, ''Null''),
    NULLIF(@L19_Dob, ''Null''),
    (lower(coalesce(@Is19AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is19Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L20_FirstName, ''Null''),
    NULLIF(@L20_MI, ''Null''),
    NULLIF(@L20_LastName, ''Null''),
    NULLIF(@L20_Suffix, ''Null''),
    NULLIF(@L20_TIN, ''Null''),
    NULLIF(@L20_Dob, ''Null''),
    (lower(coalesce(@Is20AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is20Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L21_FirstName, ''Null''),
    NULLIF(@L21_MI, ''Null''),
    NULLIF(@L21_LastName, ''Null''),
    NULLIF(@L21_Suffix, ''Null''),
    NULLIF(@L21_TIN, ''Null''),
    NULLIF(@L21_Dob, ''Null''),
    (lower(coalesce(@Is21AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is21Dec, 0)) IN (''1'', ''true'')),
    NULLIF(@L22_FirstName, ''Null''),
    NULLIF(@L22_MI, ''Null''),
    NULLIF(@L22_LastName, ''Null''),
    NULLIF(@L22_Suffix, ''Null''),
    NULLIF(@L22_TIN, ''Null''),
    NULLIF(@L22_Dob, ''Null''),
    (lower(coalesce(@Is22AllMonths, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Jan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Feb, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Mar, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22April, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22May, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22June, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22July, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Aug, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Sep, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Oct, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Nov, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is22Dec, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('CreateFormW2', '
INSERT INTO IrsFormDataW2 (RecipientId, ClientId, FilerId, RecipientIrsFormDataId, ControlNo, AmtWages, AmtFedIncomeTWH, AmtSSWages, AmtSSTWH, AmtMedicareWagesTips, AmtMedicareTWH, AmtSSTips, AmtAllocatedTips, AmtDependentCareBenefits, AmtNonqualifiedPlans, CodeA, CodeB, CodeC, CodeD, AmtA, AmtB, AmtC, AmtD, IsStatutoryEmployee, IsRetirementPlan, IsThirdPartySickPay, OtherLine1, OtherLine2, OtherLine3, StateCode1, StateCode2, StateId1, StateId2, AmtStateWages1, AmtStateWages2, AmtStateIncome1, AmtStateIncome2, AmtLocalWages1, AmtLocalWages2, AmtLocalIncome1, AmtLocalIncome2, LocalityName1, LocalityName2, IsVoid, IsPrinted, TaxYear, IsFinished, IsEFile, CodeAyear, CodeBYear, CodeCYear, CodeDYear)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    NULLIF(@ControlNo, ''Null''),
    NULLIF(NULLIF(@AmtWages, ''Null''), ''''),
    NULLIF(NULLIF(@AmtFedIncomeTWH, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSSWages, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSSTWH, ''Null''), ''''),
    NULLIF(NULLIF(@AmtMedicareWagesTips, ''Null''), ''''),
    NULLIF(NULLIF(@AmtMedicareTWH, ''Null''), ''''),
    NULLIF(NULLIF(@AmtSSTips, ''Null''), ''''),
    NULLIF(NULLIF(@AmtAllocatedTips, ''Null''), ''''),
    NULLIF(NULLIF(@AmtDependentCareBenefits, ''Null''), ''''),
    NULLIF(NULLIF(@AmtNonqualifiedPlans, ''Null''), ''''),
    NULLIF(@CodeA, ''Null''),
    NULLIF(@CodeB, ''Null''),
    NULLIF(@CodeC, ''Null''),
    NULLIF(@CodeD, ''Null''),
    NULLIF(NULLIF(@AmtA, ''Null''), ''''),
    NULLIF(NULLIF(@AmtB, ''Null''), ''''),
    NULLIF(NULLIF(@AmtC, ''Null''), ''''),
    NULLIF(NULLIF(@AmtD, ''Null''), ''''),
    (lower(coalesce(@IsStatutoryEmployee, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsRetirementPlan, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsThirdPartySickPay, 0)) IN (''1'', ''true'')),
    NULLIF(@OtherLine1, ''Null''),
    NULLIF(@OtherLine2, ''Null''),
    NULLIF(@OtherLine3, ''Null''),
    NULLIF(@StateCode1, ''Null''),
    NULLIF(@StateCode2, ''Null''),
    NULLIF(@StateId1, ''Null''),
    NULLIF(@StateId2, ''Null''),
    NULLIF(NULLIF(@AmtStateWages1, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateWages2, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateIncome1, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateIncome2, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalWages1, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalWages2, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalIncome1, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalIncome2, ''Null''), ''''),
    NULLIF(@LocalityName1, ''Null''),
    NULLIF(@LocalityName2, ''Null''),
    (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    NULLIF(@TaxYear, ''Null''),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    NULLIF(@CodeAyear, ''Null''),
    NULLIF(@CodeBYear, ''Null''),
    NULLIF(@CodeCYear, ''Null''),
    NULLIF(@CodeDYear, ''Null'');');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateFormW2', '
UPDATE IrsFormDataW2 SET
    ControlNo = NULLIF(@ControlNo, ''Null''),
    AmtWages = NULLIF(NULLIF(@AmtWages, ''Null''), ''''),
    AmtFedIncomeTWH = NULLIF(NULLIF(@AmtFedIncomeTWH, ''Null''), ''''),
    AmtSSWages = NULLIF(NULLIF(@AmtSSWages, ''Null''), ''''),
    AmtSSTWH = NULLIF(NULLIF(@AmtSSTWH, ''Null''), ''''),
    AmtMedicareWagesTips = NULLIF(NULLIF(@AmtMedicareWagesTips, ''Null''), ''''),
    AmtMedicareTWH = NULLIF(NULLIF(@AmtMedicareTWH, ''Null''), ''''),
    AmtSSTips = NULLIF(NULLIF(@AmtSSTips, ''Null''), ''''),
    AmtAllocatedTips = NULLIF(NULLIF(@AmtAllocatedTips, ''Null''), ''''),
    AmtDependentCareBenefits = NULLIF(NULLIF(@AmtDependentCareBenefits, ''Null''), ''''),
    AmtNonqualifiedPlans = NULLIF(NULLIF(@AmtNonqualifiedPlans, ''Null''), ''''),
    CodeA = NULLIF(@CodeA, ''Null''),
    CodeB = NULLIF(@CodeB, ''Null''),
    CodeC = NULLIF(@CodeC, ''Null''),
    CodeD = NULLIF(@CodeD, ''Null''),
    AmtA = NULLIF(NULLIF(@AmtA, ''Null''), ''''),
    AmtB = NULLIF(NULLIF(@AmtB, ''Null''), ''''),
    AmtC = NULLIF(NULLIF(@AmtC, ''Null''), ''''),
    AmtD = NULLIF(NULLIF(@AmtD, ''Null''), ''''),
    IsStatutoryEmployee = (lower(coalesce(@IsStatutoryEmployee, 0)) IN (''1'', ''true'')),
    IsRetirementPlan = (lower(coalesce(@IsRetirementPlan, 0)) IN (''1'', ''true'')),
    IsThirdPartySickPay = (lower(coalesce(@IsThirdPartySickPay, 0)) IN (''1'', ''true'')),
    OtherLine1 = NULLIF(@OtherLine1, ''Null''),
    OtherLine2 = NULLIF(@OtherLine2, ''Null''),
    OtherLine3 = NULLIF(@OtherLine3, ''Null''),
    StateCode1 = NULLIF(@StateCode1, ''Null''),
    StateCode2 = NULLIF(@StateCode2, ''Null''),
    StateId1 = NULLIF(@StateId1, ''Null''),
    StateId2 = NULLIF(@StateId2, ''Null''),
    AmtStateWages1 = NULLIF(NULLIF(@AmtStateWages1, ''Null''), ''''),
    AmtStateWages2 = NULLIF(NULLIF(@AmtStateWages2, ''Null''), ''''),
    AmtStateIncome1 = NULLIF(NULLIF(@AmtStateIncome1, ''Null''), ''''),
    AmtStateIncome2 = NULLIF(NULLIF(@AmtStateIncome2, ''Null''), ''''),
    AmtLocalWages1 = NULLIF(NULLIF(@AmtLocalWages1, ''Null''), ''''),
    AmtLocalWages2 = NULLIF(NULLIF(@AmtLocalWages2, ''Null''), ''''),
    AmtLocalIncome1 = NULLIF(NULLIF(@AmtLocalIncome1, ''Null''), ''''),
    AmtLocalIncome2 = NULLIF(NULLIF(@AmtLocalIncome2, ''Null''), ''''),
    LocalityName1 = NULLIF(@LocalityName1, ''Null''),
    LocalityName2 = NULLIF(@LocalityName2, ''Null''),
    IsVoid = (lower(coalesce(@IsVoid, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true''))
WHERE RecipientId = @RecipientId AND ClientId = @ClientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('CreateFormW2C', '
INSERT INTO IrsFormDataW2c (RecipientId, ClientId, FilerId, IsCorrectedNameOrSSN, ReportedSSN, ReportedName, WagesReported, WagesCorrect, FederalTaxReported, FederalTaxCorrect, YearCorrected, SSwagesReported, SSwagesCorrect, SStaxReported, SStaxCorrect, MedicareWagesReported, MedicareWagesCorrect, MedicareTaxReported, MedicareTaxCorrect, SStipsReported, SStipsCorrect, AllocatedTipsReported, AllocatedTipsCorrect, DependentCareReported, DependentCareCorrect, NonqualifiedPlansReported, NonqualifiedPlansCorrect, ReportedCodeA, CorrectCodeA, ReportedCodeB, CorrectCodeB, ReportedCodeC, CorrectCodeC, ReportedCodeD, CorrectCodeD, ReportedAmtA, CorrectAmtA, ReportedAmtB, CorrectAmtB, ReportedAmtC, CorrectAmtC, ReportedAmtD, CorrectAmtD, IsStatutoryEmployeeReported, IsStatutoryEmployeeCorrect, IsRetirementPlanReported, IsRetirementPlanCorrect, IsThirdPartySickPayReported, IsThirdPartySickPayCorrect, OtherLine1Reported, OtherLine1Correct, OtherLine2Reported, OtherLine2Correct, OtherLine3Reported, OtherLine3Correct, StateCode1Reported, StateCode1Correct, StateId1Reported, StateId1Correct, AmtStateWages1Reported, AmtStateWages1Correct, AmtStateTax1Reported, AmtStateTax1Correct, AmtLocalWages1Reported, AmtLocalWages1Correct, AmtLocalTax1Reported, AmtLocalTax1Correct, LocalityName1Reported, LocalityName1Correct, StateCode2Reported, StateCode2Correct, StateId2Reported, StateId2Correct, AmtStateWages2Reported, AmtStateWages2Correct, AmtStateTax2Reported, AmtStateTax2Correct, AmtLocalWages2Reported, AmtLocalWages2Correct, AmtLocalTax2Reported, AmtLocalTax2Correct, LocalityName2Reported, LocalityName2Correct, IsEFile, IsFinished, IsPrinted, Corr_SSN, Corr_FirstName, Corr_MI, Corr_LastName, Corr_Suffix, Address1, Address2, AddressCity, AddressStateOrProvince, AddressCountryCode, AddressPostalCode)
SELECT @RecipientId,
    @ClientId,
    (SELECT FilerId FROM Recipient WHERE Id = @RecipientId),
    (lower(coalesce(@IsCorrectedNameOrSSN, 0)) IN (''1'', ''true'')),
    NULLIF(@ReportedSSN, ''Null''),
    NULLIF(@ReportedName, ''Null''),
    NULLIF(NULLIF(@WagesReported, ''Null''), ''''),
    NULLIF(NULLIF(@WagesCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@FederalTaxReported, ''Null''), ''''),
    NULLIF(NULLIF(@FederalTaxCorrect, ''Null''), ''''),
    NULLIF(@YearCorrected, ''Null''),
    NULLIF(NULLIF(@SSwagesReported, ''Null''), ''''),
    NULLIF(NULLIF(@SSwagesCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@SStaxReported, ''Null''), ''''),
    NULLIF(NULLIF(@SStaxCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@MedicareWagesReported, ''Null''), ''''),
    NULLIF(NULLIF(@MedicareWagesCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@MedicareTaxReported, ''Null''), ''''),
    NULLIF(NULLIF(@MedicareTaxCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@SStipsReported, ''Null''), ''''),
    NULLIF(NULLIF(@SStipsCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@AllocatedTipsReported, ''Null''), ''''),
    NULLIF(NULLIF(@AllocatedTipsCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@DependentCareReported, ''Null''), ''''),
    NULLIF(NULLIF(@DependentCareCorrect, ''Null''), ''''),
    NULLIF(NULLIF(@NonqualifiedPlansReported, ''Null''), ''''),
    NULLIF(NULLIF(@NonqualifiedPlansCorrect, ''Null''), ''''),
    NULLIF(@ReportedCodeA, ''Null''),
    NULLIF(@CorrectCodeA, ''Null''),
    NULLIF(@ReportedCodeB, ''Null''),
    NULLIF(@CorrectCodeB, ''Null''),
    NULLIF(@ReportedCodeC, ''Null''),
    NULLIF(@CorrectCodeC, ''Null''),
    NULLIF(@ReportedCodeD, ''Null''),
    NULLIF(@CorrectCodeD, ''Null''),
    NULLIF(@ReportedAmtA, ''Null''),
    NULLIF(@CorrectAmtA, ''Null''),
    NULLIF(@ReportedAmtB, ''Null''),
    NULLIF(@CorrectAmtB, ''Null''),
    NULLIF(@ReportedAmtC, ''Null''),
    NULLIF(@CorrectAmtC, ''Null''),
    NULLIF(@ReportedAmtD, ''Null''),
    NULLIF(@CorrectAmtD, ''Null''),
    (lower(coalesce(@IsStatutoryEmployeeReported, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsStatutoryEmployeeCorrect, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsRetirementPlanReported, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsRetirementPlanCorrect, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsThirdPartySickPayReported, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsThirdPartySickPayCorrect, 0)) IN (''1'', ''true'')),
    NULLIF(@OtherLine1Reported, ''Null''),
    NULLIF(@OtherLine1Correct, ''Null''),
    NULLIF(@OtherLine2Reported, ''Null''),
    NULLIF(@OtherLine2Correct, ''Null''),
    NULLIF(@OtherLine3Reported, ''Null''),
    NULLIF(@OtherLine3Correct, ''Null''),
    NULLIF(@StateCode1Reported, ''Null''),
    NULLIF(@StateCode1Correct, ''Null''),
    NULLIF(@StateId1Reported, ''Null''),
    NULLIF(@StateId1Correct, ''Null''),
    NULLIF(NULLIF(@AmtStateWages1Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateWages1Correct, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateTax1Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateTax1Correct, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalWages1Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalWages1Correct, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalTax1Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalTax1Correct, ''Null''), ''''),
    NULLIF(@LocalityName1Reported, ''Null''),
    NULLIF(@LocalityName1Correct, ''Null''),
    NULLIF(@StateCode2Reported, ''Null''),
    NULLIF(@StateCode2Correct, ''Null''),
    NULLIF(@StateId2Reported, ''Null''),
    NULLIF(@StateId2Correct, ''Null''),
    NULLIF(NULLIF(@AmtStateWages2Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateWages2Correct, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateTax2Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtStateTax2Correct, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalWages2Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalWages2Correct, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalTax2Reported, ''Null''), ''''),
    NULLIF(NULLIF(@AmtLocalTax2Correct, ''Null''), ''''),
    NULLIF(@LocalityName2Reported, ''Null''),
    NULLIF(@LocalityName2Correct, ''Null''),
    (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    NULLIF(@Corr_SSN, ''Null''),
    NULLIF(@Corr_FirstName, ''Null''),
    NULLIF(@Corr_MI, ''Null''),
    NULLIF(@Corr_LastName, ''Null''),
    NULLIF(@Corr_Suffix, ''Null''),
    NULLIF(@Address1, ''Null''),
    NULLIF(@Address2, ''Null''),
    NULLIF(@AddressCity, ''Null''),
    NULLIF(@AddressStateOrProvince, ''Null''),
    NULLIF(@AddressCountryCode, ''Null''),
    NULLIF(@AddressPostalCode, ''Null'');');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateFormW2C', '
UPDATE IrsFormDataW2c SET
    IsCorrectedNameOrSSN = (lower(coalesce(@IsCorrectedNameOrSSN, 0)) IN (''1'', ''true'')),
    ReportedSSN = NULLIF(@ReportedSSN, ''Null''),
    ReportedName = NULLIF(@ReportedName, ''Null''),
    WagesReported = NULLIF(NULLIF(@WagesReported, ''Null''), ''''),
    WagesCorrect = NULLIF(NULLIF(@WagesCorrect, ''Null''), ''''),
    FederalTaxReported = NULLIF(NULLIF(@FederalTaxReported, ''Null''), ''''),
    FederalTaxCorrect = NULLIF(NULLIF(@FederalTaxCorrect, ''Null''), ''''),
    YearCorrected = NULLIF(@YearCorrected, ''Null''),
    SSwagesReported = NULLIF(NULLIF(@SSwagesReported, ''Null''), ''''),
    SSwagesCorrect = NULLIF(NULLIF(@SSwagesCorrect, ''Null''), ''''),
    SStaxReported = NULLIF(NULLIF(@SStaxReported, ''Null''), ''''),
    SStaxCorrect = NULLIF(NULLIF(@SStaxCorrect, ''Null''), ''''),
    MedicareWagesReported = NULLIF(NULLIF(@MedicareWagesReported, ''Null''), ''''),
    MedicareWagesCorrect = NULLIF(NULLIF(@MedicareWagesCorrect, ''Null''), ''''),
    MedicareTaxReported = NULLIF(NULLIF(@MedicareTaxReported, ''Null''), ''''),
    MedicareTaxCorrect = NULLIF(NULLIF(@MedicareTaxCorrect, ''Null''), ''''),
    SStipsReported = NULLIF(NULLIF(@SStipsReported, ''Null''), ''''),
    SStipsCorrect = NULLIF(NULLIF(@SStipsCorrect, ''Null''), ''''),
    AllocatedTipsReported = NULLIF(NULLIF(@AllocatedTipsReported, ''Null''), ''''),
    AllocatedTipsCorrect = NULLIF(NULLIF(@AllocatedTipsCorrect, ''Null''), ''''),
    DependentCareReported = NULLIF(NULLIF(@DependentCareReported, ''Null''), ''''),
    DependentCareCorrect = NULLIF(NULLIF(@DependentCareCorrect, ''Null''), ''''),
    NonqualifiedPlansReported = NULLIF(NULLIF(@NonqualifiedPlansReported, ''Null''), ''''),
    NonqualifiedPlansCorrect = NULLIF(NULLIF(@NonqualifiedPlansCorrect, ''Null''), ''''),
    ReportedCodeA = NULLIF(@ReportedCodeA, ''Null''),
    CorrectCodeA = NULLIF(@CorrectCodeA, ''Null''),
    ReportedCodeB = NULLIF(@ReportedCodeB, ''Null''),
    CorrectCodeB = NULLIF(@CorrectCodeB, ''Null''),
    ReportedCodeC = NULLIF(@ReportedCodeC, ''Null''),
    CorrectCodeC = NULLIF(@CorrectCodeC, ''Null''),
    ReportedCodeD = NULLIF(@ReportedCodeD, ''Null''),
    CorrectCodeD = NULLIF(@CorrectCodeD, ''Null''),
    ReportedAmtA = NULLIF(@ReportedAmtA, ''Null''),
    CorrectAmtA = NULLIF(@CorrectAmtA, ''Null''),
    ReportedAmtB = NULLIF(@ReportedAmtB, ''Null''),
    CorrectAmtB = NULLIF(@CorrectAmtB, ''Null''),
    ReportedAmtC = NULLIF(@ReportedAmtC, ''Null''),
    CorrectAmtC = NULLIF(@CorrectAmtC, ''Null''),
    ReportedAmtD = NULLIF(@ReportedAmtD, ''Null''),
    CorrectAmtD = NULLIF(@CorrectAmtD, ''Null''),
    IsStatutoryEmployeeReported = (lower(coalesce(@IsStatutoryEmployeeReported, 0)) IN (''1'', ''true'')),
    IsStatutoryEmployeeCorrect = (lower(coalesce(@IsStatutoryEmployeeCorrect, 0)) IN (''1'', ''true'')),
    IsRetirementPlanReported = (lower(coalesce(@IsRetirementPlanReported, 0)) IN (''1'', ''true'')),
    IsRetirementPlanCorrect = (lower(coalesce(@IsRetirementPlanCorrect, 0)) IN (''1'', ''true'')),
    IsThirdPartySickPayReported = (lower(coalesce(@IsThirdPartySickPayReported, 0)) IN (''1'', ''true'')),
    IsThirdPartySickPayCorrect = (lower(coalesce(@IsThirdPartySickPayCorrect, 0)) IN (''1'', ''true'')),
    OtherLine1Reported = NULLIF(@OtherLine1Reported, ''Null''),
    OtherLine1Correct = NULLIF(@OtherLine1Correct, ''Null''),
    OtherLine2Reported = NULLIF(@OtherLine2Reported, ''Null''),
    OtherLine2Correct = NULLIF(@OtherLine2Correct, ''Null''),
    OtherLine3Reported = NULLIF(@OtherLine3Reported, ''Null''),
    OtherLine3Correct = NULLIF(@OtherLine3Correct, ''Null''),
    StateCode1Reported = NULLIF(@StateCode1Reported, ''Null''),
    StateCode1Correct = NULLIF(@StateCode1Correct, ''Null''),
    StateId1Reported = NULLIF(@StateId1Reported, ''Null''),
    StateId1Correct = NULLIF(@StateId1Correct, ''Null''),
    AmtStateWages1Reported = NULLIF(NULLIF(@AmtStateWages1Reported, ''Null''), ''''),
    AmtStateWages1Correct = NULLIF(NULLIF(@AmtStateWages1Correct, ''Null''), ''''),
    AmtStateTax1Reported = NULLIF(NULLIF(@AmtStateTax1Reported, ''Null''), ''''),
    AmtStateTax1Correct = NULLIF(NULLIF(@AmtStateTax1Correct, ''Null''), ''''),
    AmtLocalWages1Reported = NULLIF(NULLIF(@AmtLocalWages1Reported, ''Null''), ''''),
    AmtLocalWages1Correct = NULLIF(NULLIF(@AmtLocalWages1Correct, ''Null''), ''''),
    AmtLocalTax1Reported = NULLIF(NULLIF(@AmtLocalTax1Reported, ''Null''), ''''),
    AmtLocalTax1Correct = NULLIF(NULLIF(@AmtLocalTax1Correct, ''Null''), ''''),
    LocalityName1Reported = NULLIF(@LocalityName1Reported, ''Null''),
    LocalityName1Correct = NULLIF(@LocalityName1Correct, ''Null''),
    StateCode2Reported = NULLIF(@StateCode2Reported, ''Null''),
    StateCode2Correct = NULLIF(@StateCode2Correct, ''Null''),
    StateId2Reported = NULLIF(@StateId2Reported, ''Null''),
    StateId2Correct = NULLIF(@StateId2Correct, ''Null''),
    AmtStateWages2Reported = NULLIF(NULLIF(@AmtStateWages2Reported, ''Null''), ''''),
    AmtStateWages2Correct = NULLIF(NULLIF(@AmtStateWages2Correct, ''Null''), ''''),
    AmtStateTax2Reported = NULLIF(NULLIF(@AmtStateTax2Reported, ''Null''), ''''),
    AmtStateTax2Correct = NULLIF(NULLIF(@AmtStateTax2Correct, ''Null''), ''''),
    AmtLocalWages2Reported = NULLIF(NULLIF(@AmtLocalWages2Reported, ''Null''), ''''),
    AmtLocalWages2Correct = NULLIF(NULLIF(@AmtLocalWages2Correct, ''Null''), ''''),
    AmtLocalTax2Reported = NULLIF(NULLIF(@AmtLocalTax2Reported, ''Null''), ''''),
    AmtLocalTax2Correct = NULLIF(NULLIF(@AmtLocalTax2Correct, ''Null''), ''''),
    LocalityName2Reported = NULLIF(@LocalityName2Reported, ''Null''),
    LocalityName2Correct = NULLIF(@LocalityName2Correct, ''Null''),
    IsEFile = (lower(coalesce(@IsEFIle, 0)) IN (''1'', ''true'')),
    IsFinished = (lower(coalesce(@IsFinished, 0)) IN (''1'', ''true'')),
    IsPrinted = (lower(coalesce(@IsPrinted, 0)) IN (''1'', ''true'')),
    Corr_SSN = NULLIF(@Corr_SSN, ''Null''),
    Corr_FirstName = NULLIF(@Corr_FirstName, ''Null''),
    Corr_MI = NULLIF(@Corr_MI, ''Null''),
    Corr_LastName = NULLIF(@Corr_LastName, ''Null''),
    Corr_Suffix = NULLIF(@Corr_Suffix, ''Null''),
    Address1 = NULLIF(@Address1, ''Null''),
    Address2 = NULLIF(@Address2, ''Null''),
    AddressCity = NULLIF(@AddressCity, ''Null''),
    AddressStateOrProvince = NULLIF(@AddressStateOrProvince, ''Null''),
    AddressCountryCode = NULLIF(@AddressCountryCode, ''Null''),
    AddressPostalCode = NULLIF(@AddressPostalCode, ''Null'')
WHERE RecipientId = @RecipientId AND ClientId = @ClientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetFilerInfo', '
SELECT be.*, f.Id AS FilerId, f.FilerEntityId
FROM Filer f
INNER JOIN BusinessEntity be ON be.Id = f.FilerEntityId
WHERE f.Id = @FilerId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetRecipientByFilerAndRecipient', '
SELECT be.*, r.Id AS RecipientId, r.FilerId, r.RecipientEntityId, r.FilerRecipientNumber
FROM Recipient r
INNER JOIN BusinessEntity be ON be.Id = r.RecipientEntityId
WHERE r.Id = @RecipientId AND r.FilerId = @FilerId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetRecipientByRecipientTaxId', '
SELECT be.*, r.Id AS RecipientId, r.FilerId, r.RecipientEntityId, r.FilerRecipientNumber
FROM BusinessEntity be
INNER JOIN Recipient r ON r.RecipientEntityId = be.Id
WHERE be.TaxId = @RecipientTaxId
ORDER BY r.FilerId, r.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetRecipientEntityIdByTaxId', '
SELECT be.Id, r.Id AS RecipientId
FROM BusinessEntity be
INNER JOIN Recipient r ON r.RecipientEntityId = be.Id
WHERE r.FilerId = @FilerId
  AND be.TaxId = @TaxId
  AND coalesce(be.PersNameFirst, '''') = coalesce(@FirstName, '''')
  AND coalesce(be.PersNameLast, '''') = coalesce(@LastName, '''')
  AND coalesce(be.EntityName2, '''') = coalesce(@CompanyName, '''')
ORDER BY be.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetRecipientIdByFilerAndNo', '
SELECT r.Id AS id, r.RecipientEntityId
FROM Recipient r
WHERE r.FilerId = @FilerId AND r.FilerRecipientNumber = @Number
ORDER BY r.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateRecipient', '
UPDATE Recipient SET FilerRecipientNumber = @FullName WHERE RecipientEntityId = @RecipientEntityId;
UPDATE BusinessEntity SET Description = @FullName WHERE Id = @RecipientEntityId;
SELECT Id, RecipientEntityId, FilerId FROM Recipient WHERE RecipientEntityId = @RecipientEntityId ORDER BY Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetFormTypeByRecipient', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT Id, ClientId FROM (
SELECT Id, ClientId FROM p, IrsFormData1098 WHERE p.FormKey = ''1098'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1098E WHERE p.FormKey = ''1098E'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1098t WHERE p.FormKey = ''1098T'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099A WHERE p.FormKey = ''1099A'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099b WHERE p.FormKey = ''1099B'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099c WHERE p.FormKey = ''1099C'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Cap WHERE p.FormKey = ''1099CAP'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Div WHERE p.FormKey = ''1099DIV'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099G WHERE p.FormKey = ''1099G'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Int WHERE p.FormKey = ''1099INT'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Ltc WHERE p.FormKey = ''1099LTC'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Misc WHERE p.FormKey = ''1099MISC'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Nec WHERE p.FormKey = ''1099NEC'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Oid WHERE p.FormKey = ''1099OID'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Patr WHERE p.FormKey = ''1099PATR'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Q WHERE p.FormKey = ''1099Q'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099R WHERE p.FormKey = ''1099R'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099S WHERE p.FormKey = ''1099S'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1099Sa WHERE p.FormKey = ''1099SA'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData3921 WHERE p.FormKey = ''3921'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData3922 WHERE p.FormKey = ''3922'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData5498 WHERE p.FormKey = ''5498'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData5498Esa WHERE p.FormKey = ''5498ESA'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData5498Sa WHERE p.FormKey = ''5498SA'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormDataW2 WHERE p.FormKey = ''W2'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormDataW2c WHERE p.FormKey = ''W2C'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormDataW2g WHERE p.FormKey = ''W2G'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1095B WHERE p.FormKey = ''1095B'' AND RecipientId = @RecipientId
UNION ALL
SELECT Id, ClientId FROM p, IrsFormData1095C WHERE p.FormKey = ''1095C'' AND RecipientId = @RecipientId
);');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetACACountryName', '
SELECT * FROM ACACountry WHERE Code = @CountryCode;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetState', '
SELECT * FROM lkupStateOrProvince
WHERE StateOrProvinceCode = @StateCode AND CountryCode = ''US'';');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetPreparer', '
SELECT p.*, coalesce(NULLIF(k.PartnerSite, ''''), p.PartnerWebsite) AS PartnerSite
FROM Preparer p
LEFT JOIN SoftwareProductKey k ON k.CodeNumber = p.ProductKey
ORDER BY p.Id
LIMIT 1;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('SaveStateCode', '
INSERT INTO StateCode (FilerId, StateCode, StateId) VALUES (@FilerId, upper(@StateCode), @StateID);');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateStateCode', '
UPDATE StateCode SET StateId = @StateID WHERE FilerId = @FilerId AND StateCode = upper(@StateCode);');

INSERT INTO StoredProcedure(Name, Body) VALUES ('DeleteStateCodeBySId', '
DELETE FROM StateCode WHERE Id = @SId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetStateCode', '
SELECT * FROM StateCode WHERE FilerId = @FilerID ORDER BY Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetSateByStateCode', '
SELECT * FROM StateCode WHERE StateCode = upper(@StateCode) AND FilerId = @Filerld ORDER BY Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetStateIDByStateCode', '
SELECT * FROM StateCode WHERE StateCode = upper(@StateCode) ORDER BY FilerId, Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('DeleteAllFormByRecipient', '
DELETE FROM IrsFormData1098 WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1098E WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1098t WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099A WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099b WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099c WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Cap WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Div WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099G WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Int WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Ltc WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Misc WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Nec WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Oid WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Patr WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Q WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099R WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099S WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1099Sa WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData3921 WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData3922 WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData5498 WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData5498Esa WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData5498Sa WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormDataW2 WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormDataW2c WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormDataW2g WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1095B WHERE RecipientId = @RecipientId;
DELETE FROM IrsFormData1095C WHERE RecipientId = @RecipientId;
DELETE FROM BusinessEntity
WHERE Id = (SELECT RecipientEntityId FROM Recipient WHERE Id = @RecipientId)
  AND NOT EXISTS (SELECT 1 FROM Filer WHERE FilerEntityId = BusinessEntity.Id)
  AND NOT EXISTS (SELECT 1 FROM Recipient WHERE RecipientEntityId = BusinessEntity.Id AND Id <> @RecipientId);
DELETE FROM Recipient WHERE Id = @RecipientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('DeleteAllFormsByFiler', '
DELETE FROM IrsFormData1098 WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1098E WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1098t WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099A WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099b WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099c WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Cap WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Div WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099G WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Int WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Ltc WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Misc WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Nec WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Oid WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Patr WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Q WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099R WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099S WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1099Sa WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData3921 WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData3922 WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498 WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498Esa WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData5498Sa WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2 WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2c WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormDataW2g WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1095B WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1095C WHERE RecipientId IN (SELECT Id FROM Recipient WHERE FilerId = @FilerId);
DELETE FROM IrsFormData1094C WHERE FilerId = @FilerId;
DELETE FROM IrsFormData1094b WHERE FilerId = @FilerId;
DELETE FROM IrsFormData1096 WHERE FilerId = @FilerId;
DELETE FROM IrsFormDataW3 WHERE FilerId = @FilerId;
DELETE FROM IrsFormDataW3c WHERE FilerId = @FilerId;
DELETE FROM StateCode WHERE FilerId = @FilerId AND (lower(coalesce(@IsDelete, 0)) IN (''1'', ''true''));
DELETE FROM BusinessEntity
WHERE (lower(coalesce(@IsDelete, 0)) IN (''1'', ''true''))
  AND Id IN (SELECT RecipientEntityId FROM Recipient WHERE FilerId = @FilerId)
  AND NOT EXISTS (SELECT 1 FROM Filer WHERE FilerEntityId = BusinessEntity.Id)
  AND NOT EXISTS (SELECT 1 FROM Recipient WHERE RecipientEntityId = BusinessEntity.Id AND FilerId <> @FilerId);
DELETE FROM Recipient WHERE FilerId = @FilerId AND (lower(coalesce(@IsDelete, 0)) IN (''1'', ''true''));
DELETE FROM BusinessEntity
WHERE (lower(coalesce(@IsDelete, 0)) IN (''1'', ''true''))
  AND Id = (SELECT FilerEntityId FROM Filer WHERE Id = @FilerId)
  AND NOT EXISTS (SELECT 1 FROM Filer WHERE FilerEntityId = BusinessEntity.Id AND Id <> @FilerId)
  AND NOT EXISTS (SELECT 1 FROM Recipient WHERE RecipientEntityId = BusinessEntity.Id);
DELETE FROM Filer WHERE Id = @FilerId AND (lower(coalesce(@IsDelete, 0)) IN (''1'', ''true''));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('CreateForm1094C', '
INSERT INTO IrsFormData1094C (FilerId, ProviderName, ProviderEin, ProviderStreet, ProviderCity, ProviderState, ProviderPostal, ProviderContactFirstName, ProviderPhone, TotalFormCount, IsAuthoritative, TotalFormForALE, IsMemberALEgroup, IsQualifyingOffer, IsSection4980h, Is98percent, ContactTitle, P3AllMonthsEssentialOffer, P3AllMonthsSection4980hCount, P3AllMonthsALEmemberCount, P3AllMonthsAggregatedGroup, P3AllMonthsSection4980hRelief, P3JanEssentialOffer, P3JanSection4980hCount, P3JanALEmemberCount, P3JanAggregatedGroup, P3JanSection4980hRelief, P3FebEssentialOffer, P3FebSection4980hCount, P3FebALEmemberCount, P3FebAggregatedGroup, P3FebSection4980hRelief, P3MarEssentialOffer, P3MarSection4980hCount, P3MarALEmemberCount, P3MarAggregatedGroup, P3MarSection4980hRelief, P3AprilEssentialOffer, P3AprilSection4980hCount, P3AprilALEmemberCount, P3AprilAggregatedGroup, P3AprilSection4980hRelief, P3MayEssentialOffer, P3MaySection4980hCount, P3MayALEmemberCount, P3MayAggregatedGroup, P3MaySection4980hRelief, P3JuneEssentialOffer, P3JuneSection4980hCount, P3JuneALEmemberCount, P3JuneAggregatedGroup, P3JuneSection4980hRelief, P3JulyEssentialOffer, P3JulySection4980hCount, P3JulyALEmemberCount, P3JulyAggregatedGroup, P3JulySection4980hRelief, P3AugEssentialOffer, P3AugSection4980hCount, P3AugALEmemberCount, P3AugAggregatedGroup, P3AugSection4980hRelief, P3SepEssentialOffer, P3SepSection4980hCount, P3SepALEmemberCount, P3SepAggregatedGroup, P3SepSection4980hRelief, P3OctEssentialOffer, P3OctSection4980hCount, P3OctALEmemberCount, P3OctAggregatedGroup, P3OctSection4980hRelief, P3NovEssentialOffer, P3NovSection4980hCount, P3NovALEmemberCount, P3NovAggregatedGroup, P3NovSection4980hRelief, P3DecEssentialOffer, P3DecSection4980hCount, P3DecALEmemberCount, P3DecAggregatedGroup, P3DecSection4980hRelief, P4L36Name, P4L37Name, P4L38Name, P4L39Name, P4L40Name, P4L41Name, P4L42Name, P4L43Name, P4L44Name, P4L45Name, P4L46Name, P4L47Name, P4L48Name, P4L49Name, P4L50Name, P4L51Name, P4L52Name, P4L53Name, P4L54Name, P4L55Name, P4L56Name, P4L57Name, P4L58Name, P4L59Name, P4L60Name, P4L61Name, P4L62Name, P4L63Name, P4L64Name, P4L65Name, P4L36EIN, P4L37EIN, P4L38EIN, P4L39EIN, P4L40EIN, P4L41EIN, P4L42EIN, P4L43EIN, P4L44EIN, P4L45EIN, P4L46EIN, P4L47EIN, P4L48EIN, P4L49EIN, P4L50EIN, P4L51EIN, P4L52EIN, P4L53EIN, P4L54EIN, P4L55EIN, P4L56EIN, P4L57EIN, P4L58EIN, P4L59EIN, P4L60EIN, P4L61EIN, P4L62EIN, P4L63EIN, P4L64EIN, P4L65EIN, IsCorrected, FILING, IsReserved, ProviderReserved)
VALUES (NULLIF(@FilerId, ''Null''),
    NULLIF(@ProviderName, ''Null''),
    NULLIF(@ProviderEin, ''Null''),
    NULLIF(@ProviderStreet, ''Null''),
    NULLIF(@ProviderCity, ''Null''),
    NULLIF(@ProviderState, ''Null''),
    NULLIF(@ProviderPostal, ''Null''),
    NULLIF(@ProviderContactName, ''Null''),
    NULLIF(@ProviderPhone, ''Null''),
    NULLIF(@TotalFormCount, ''Null''),
    (lower(coalesce(@IsAuthoritative, 0)) IN (''1'', ''true'')),
    NULLIF(@TotalFormForALE, ''Null''),
    (lower(coalesce(@IsMemberALEgroup, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsQualifyingOffer, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@IsSection4980h, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@Is98percent, 0)) IN (''1'', ''true'')),
    NULLIF(@ContactTitle, ''Null''),
    (lower(coalesce(@P3AllMonthsEssentialOffer, 0)) IN (''1'', ''true'')),
    NULLIF(@P3AllMonthsSection4980hCount, ''Null''),
    NULLIF(@P3AllMonthsALEmemberCount, ''Null''),
    (lower(coalesce(@P3AllMonthsAggregatedGroup, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@P3AllMonthsSection4980hRelief, 0)) IN (''1'', ''true'')),
    NULLIF(@P3JanEssentialOffer, ''Null''),
    NULLIF(@P3JanSection4980hCount, ''Null''),
    NULLIF(@P3JanALEmemberCount, ''Null''),
    NULLIF(@P3JanAggregatedGroup, ''Null''),
    NULLIF(@P3JanSection4980hRelief, ''Null''),
    NULLIF(@P3FebEssentialOffer, ''Null''),
    NULLIF(@P3FebSection4980hCount, ''Null''),
    NULLIF(@P3FebALEmemberCount, ''Null''),
    NULLIF(@P3FebAggregatedGroup, ''Null''),
    NULLIF(@P3FebSection4980hRelief, ''Null''),
    NULLIF(@P3MarEssentialOffer, ''Null''),
    NULLIF(@P3MarSection4980hCount, ''Null''),
    NULLIF(@P3MarALEmemberCount, ''Null''),
    NULLIF(@P3MarAggregatedGroup, ''Null''),
    NULLIF(@P3MarSection4980hRelief, ''Null''),
    NULLIF(@P3AprilEssentialOffer, ''Null''),
    NULLIF(@P3AprilSection4980hCount, ''Null''),
    NULLIF(@P3AprilALEmemberCount, ''Null''),
    NULLIF(@P3AprilAggregatedGroup, ''Null''),
    NULLIF(@P3AprilSection4980hRelief, ''Null''),
    NULLIF(@P3MayEssentialOffer, ''Null''),
    NULLIF(@P3MaySection4980hCount, ''Null''),
    NULLIF(@P3MayALEmemberCount, ''Null''),
    NULLIF(@P3MayAggregatedGroup, ''Null''),
    NULLIF(@P3MaySection4980hRelief, ''Null''),
    NULLIF(@P3JuneEssentialOffer, ''Null''),
    NULLIF(@P3JuneSection4980hCount, ''Null''),
    NULLIF(@P3JuneALEmemberCount, ''Null''),
    NULLIF(@P3JuneAggregatedGroup, ''Null''),
    NULLIF(@P3JuneSection4980hRelief, ''Null''),
    NULLIF(@P3JulyEssentialOffer, ''Null''),
    NULLIF(@P3JulySection4980hCount, ''Null''),
    NULLIF(@P3JulyALEmemberCount, ''Null''),
    NULLIF(@P3JulyAggregatedGroup, ''Null''),
    NULLIF(@P3JulySection4980hRelief, ''Null''),
    NULLIF(@P3AugEssentialOffer, ''Null''),
    NULLIF(@P3AugSection4980hCount, ''Null''),
    NULLIF(@P3AugALEmemberCount, ''Null''),
    NULLIF(@P3AugAggregatedGroup, ''Null''),
    NULLIF(@P3AugSection4980hRelief, ''Null''),
    NULLIF(@P3SepEssentialOffer, ''Null''),
    NULLIF(@P3SepSection4980hCount, ''Null''),
    NULLIF(@P3SepALEmemberCount, ''Null''),
    NULLIF(@P3SepAggregatedGroup, ''Null''),
    NULLIF(@P3SepSection4980hRelief, ''Null''),
    NULLIF(@P3OctEssentialOffer, ''Null''),
    NULLIF(@P3OctSection4980hCount, ''Null''),
    NULLIF(@P3OctALEmemberCount, ''Null''),
    NULLIF(@P3OctAggregatedGroup, ''Null''),
    NULLIF(@P3OctSection4980hRelief, ''Null''),
    NULLIF(@P3NovEssentialOffer, ''Null''),
    NULLIF(@P3NovSection4980hCount, ''Null''),
    NULLIF(@P3NovALEmemberCount, ''Null''),
    NULLIF(@P3NovAggregatedGroup, ''Null''),
    NULLIF(@P3NovSection4980hRelief, ''Null''),
    NULLIF(@P3DecEssentialOffer, ''Null''),
    NULLIF(@P3DecSection4980hCount, ''Null''),
    NULLIF(@P3DecALEmemberCount, ''Null''),
    NULLIF(@P3DecAggregatedGroup, ''Null''),
    NULLIF(@P3DecSection4980hRelief, ''Null''),
    NULLIF(@P4L36Name, ''Null''),
    NULLIF(@P4L37Name, ''Null''),
    NULLIF(@P4L38Name, ''Null''),
    NULLIF(@P4L39Name, ''Null''),
    NULLIF(@P4L40Name, ''Null''),
    NULLIF(@P4L41Name, ''Null''),
    NULLIF(@P4L42Name, ''Null''),
    NULLIF(@P4L43Name, ''Null''),
    NULLIF(@P4L44Name, ''Null''),
    NULLIF(@P4L45Name, ''Null''),
    NULLIF(@P4L46Name, ''Null''),
    NULLIF(@P4L47Name, ''Null''),
    NULLIF(@P4L48Name, ''Null''),
    NULLIF(@P4L49Name, ''Null''),
    NULLIF(@P4L50Name, ''Null''),
    NULLIF(@P4L51Name, ''Null''),
    NULLIF(@P4L52Name, ''Null''),
    NULLIF(@P4L53Name, ''Null''),
    NULLIF(@P4L54Name, ''Null''),
    NULLIF(@P4L55Name, ''Null''),
    NULLIF(@P4L56Name, ''Null''),
    NULLIF(@P4L57Name, ''Null''),
    NULLIF(@P4L58Name, ''Null''),
    NULLIF(@P4L59Name, ''Null''),
    NULLIF(@P4L60Name, ''Null''),
    NULLIF(@P4L61Name, ''Null''),
    NULLIF(@P4L62Name, ''Null''),
    NULLIF(@P4L63Name, ''Null''),
    NULLIF(@P4L64Name, ''Null''),
    NULLIF(@P4L65Name, ''Null''),
    NULLIF(@P4L36EIN, ''Null''),
    NULLIF(@P4L37EIN, ''Null''),
    NULLIF(@P4L38EIN, ''Null''),
    NULLIF(@P4L39EIN, ''Null''),
    NULLIF(@P4L40EIN, ''Null''),
    NULLIF(@P4L41EIN, ''Null''),
    NULLIF(@P4L42EIN, ''Null''),
    NULLIF(@P4L43EIN, ''Null''),
    NULLIF(@P4L44EIN, ''Null''),
    NULLIF(@P4L45EIN, ''Null''),
    NULLIF(@P4L46EIN, ''Null''),
    NULLIF(@P4L47EIN, ''Null''),
    NULLIF(@P4L48EIN, ''Null''),
    NULLIF(@P4L49EIN, ''Null''),
    NULLIF(@P4L50EIN, ''Null''),
    NULLIF(@P4L51EIN, ''Null''),
    NULLIF(@P4L52EIN, ''Null''),
    NULLIF(@P4L53EIN, ''Null''),
    NULLIF(@P4L54EIN, ''Null''),
    NULLIF(@P4L55EIN, ''Null''),
    NULLIF(@P4L56EIN, ''Null''),
    NULLIF(@P4L57EIN, ''Null''),
    NULLIF(@P4L58EIN, ''Null''),
    NULLIF(@P4L59EIN, ''Null''),
    NULLIF(@P4L60EIN, ''Null''),
    NULLIF(@P4L61EIN, ''Null''),
    NULLIF(@P4L62EIN, ''Null''),
    NULLIF(@P4L63EIN, ''Null''),
    NULLIF(@P4L64EIN, ''Null''),
    NULLIF(@P4L65EIN, ''Null''),
    (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    NULLIF(@FILING, ''Null''),
    (lower(coalesce(@IsReserved, 0)) IN (''1'', ''true'')),
    (lower(coalesce(@ProviderReserved, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateForm1094C', '
UPDATE IrsFormData1094C SET
    ProviderName = NULLIF(@ProviderName, ''Null''),
    ProviderEin = NULLIF(@ProviderEin, ''Null''),
    ProviderStreet = NULLIF(@ProviderStreet, ''Null''),
    ProviderCity = NULLIF(@ProviderCity, ''Null''),
    ProviderState = NULLIF(@ProviderState, ''Null''),
    ProviderPostal = NULLIF(@ProviderPostal, ''Null''),
    ProviderContactFirstName = NULLIF(@ProviderContactName, ''Null''),
    ProviderPhone = NULLIF(@ProviderPhone, ''Null''),
    TotalFormCount = NULLIF(@TotalFormCount, ''Null''),
    IsAuthoritative = (lower(coalesce(@IsAuthoritative, 0)) IN (''1'', ''true'')),
    TotalFormForALE = NULLIF(@TotalFormForALE, ''Null''),
    IsMemberALEgroup = (lower(coalesce(@IsMemberALEgroup, 0)) IN (''1'', ''true'')),
    IsQualifyingOffer = (lower(coalesce(@IsQualifyingOffer, 0)) IN (''1'', ''true'')),
    IsSection4980h = (lower(coalesce(@IsSection4980h, 0)) IN (''1'', ''true'')),
    Is98percent = (lower(coalesce(@Is98percent, 0)) IN (''1'', ''true'')),
    ContactTitle = NULLIF(@ContactTitle, ''Null''),
    P3AllMonthsEssentialOffer = (lower(coalesce(@P3AllMonthsEssentialOffer, 0)) IN (''1'', ''true'')),
    P3AllMonthsSection4980hCount = NULLIF(@P3AllMonthsSection4980hCount, ''Null''),
    P3AllMonthsALEmemberCount = NULLIF(@P3AllMonthsALEmemberCount, ''Null''),
    P3AllMonthsAggregatedGroup = (lower(coalesce(@P3AllMonthsAggregatedGroup, 0)) IN (''1'', ''true'')),
    P3AllMonthsSection4980hRelief = (lower(coalesce(@P3AllMonthsSection4980hRelief, 0)) IN (''1'', ''true'')),
    P3JanEssentialOffer = NULLIF(@P3JanEssentialOffer, ''Null''),
    P3JanSection4980hCount = NULLIF(@P3JanSection4980hCount, ''Null''),
    P3JanALEmemberCount = NULLIF(@P3JanALEmemberCount, ''Null''),
    P3JanAggregatedGroup = NULLIF(@P3JanAggregatedGroup, ''Null''),
    P3JanSection4980hRelief = NULLIF(@P3JanSection4980hRelief, ''Null''),
    P3FebEssentialOffer = NULLIF(@P3FebEssentialOffer, ''Null''),
    P3FebSection4980hCount = NULLIF(@P3FebSection4980hCount, ''Null''),
    P3FebALEmemberCount = NULLIF(@P3FebALEmemberCount, ''Null''),
    P3FebAggregatedGroup = NULLIF(@P3FebAggregatedGroup, ''Null''),
    P3FebSection4980hRelief = NULLIF(@P3FebSection4980hRelief, ''Null''),
    P3MarEssentialOffer = NULLIF(@P3MarEssentialOffer, ''Null''),
    P3MarSection4980hCount = NULLIF(@P3MarSection4980hCount, ''Null''),
    P3MarALEmemberCount = NULLIF(@P3MarALEmemberCount, ''Null''),
    P3MarAggregatedGroup = NULLIF(@P3MarAggregatedGroup, ''Null''),
    P3MarSection4980hRelief = NULLIF(@P3MarSection4980hRelief, ''Null''),
    P3AprilEssentialOffer = NULLIF(@P3AprilEssentialOffer, ''Null''),
    P3AprilSection4980hCount = NULLIF(@P3AprilSection4980hCount, ''Null''),
    P3AprilALEmemberCount = NULLIF(@P3AprilALEmemberCount, ''Null''),
    P3AprilAggregatedGroup = NULLIF(@P3AprilAggregatedGroup, ''Null''),
    P3AprilSection4980hRelief = NULLIF(@P3AprilSection4980hRelief, ''Null''),
    P3MayEssentialOffer = NULLIF(@P3MayEssentialOffer, ''Null''),
    P3MaySection4980hCount = NULLIF(@P3MaySection4980hCount, ''Null''),
    P3MayALEmemberCount = NULLIF(@P3MayALEmemberCount, ''Null''),
    P3MayAggregatedGroup = NULLIF(@P3MayAggregatedGroup, ''Null''),
    P3MaySection4980hRelief = NULLIF(@P3MaySection4980hRelief, ''Null''),
    P3JuneEssentialOffer = NULLIF(@P3JuneEssentialOffer, ''Null''),
    P3JuneSection4980hCount = NULLIF(@P3JuneSection4980hCount, ''Null''),
    P3JuneALEmemberCount = NULLIF(@P3JuneALEmemberCount, ''Null''),
    P3JuneAggregatedGroup = NULLIF(@P3JuneAggregatedGroup, ''Null''),
    P3JuneSection4980hRelief = NULLIF(@P3JuneSection4980hRelief, ''Null''),
    P3JulyEssentialOffer = NULLIF(@P3JulyEssentialOffer, ''Null''),
    P3JulySection4980hCount = NULLIF(@P3JulySection4980hCount, ''Null''),
    P3JulyALEmemberCount = NULLIF(@P3JulyALEmemberCount, ''Null''),
    P3JulyAggregatedGroup = NULLIF(@P3JulyAggregatedGroup, ''Null''),
    P3JulySection4980hRelief = NULLIF(@P3JulySection4980hRelief, ''Null''),
    P3AugEssentialOffer = NULLIF(@P3AugEssentialOffer, ''Null''),
    P3AugSection4980hCount = NULLIF(@P3AugSection4980hCount, ''Null''),
    P3AugALEmemberCount = NULLIF(@P3AugALEmemberCount, ''Null''),
    P3AugAggregatedGroup = NULLIF(@P3AugAggregatedGroup, ''Null''),
    P3AugSection4980hRelief = NULLIF(@P3AugSection4980hRelief, ''Null''),
    P3SepEssentialOffer = NULLIF(@P3SepEssentialOffer, ''Null''),
    P3SepSection4980hCount = NULLIF(@P3SepSection4980hCount, ''Null''),
    P3SepALEmemberCount = NULLIF(@P3SepALEmemberCount, ''Null''),
    P3SepAggregatedGroup = NULLIF(@P3SepAggregatedGroup, ''Null''),
    P3SepSection4980hRelief = NULLIF(@P3SepSection4980hRelief, ''Null''),
    P3OctEssentialOffer = NULLIF(@P3OctEssentialOffer, ''Null''),
    P3OctSection4980hCount = NULLIF(@P3OctSection4980hCount, ''Null''),
    P3OctALEmemberCount = NULLIF(@P3OctALEmemberCount, ''Null''),
    P3OctAggregatedGroup = NULLIF(@P3OctAggregatedGroup, ''Null''),
    P3OctSection4980hRelief = NULLIF(@P3OctSection4980hRelief, ''Null''),
    P3NovEssentialOffer = NULLIF(@P3NovEssentialOffer, ''Null''),
    P3NovSection4980hCount = NULLIF(@P3NovSection4980hCount, ''Null''),
    P3NovALEmemberCount = NULLIF(@P3NovALEmemberCount, ''Null''),
    P3NovAggregatedGroup = NULLIF(@P3NovAggregatedGroup, ''Null''),
    P3NovSection4980hRelief = NULLIF(@P3NovSection4980hRelief, ''Null''),
    P3DecEssentialOffer = NULLIF(@P3DecEssentialOffer, ''Null''),
    P3DecSection4980hCount = NULLIF(@P3DecSection4980hCount, ''Null''),
    P3DecALEmemberCount = NULLIF(@P3DecALEmemberCount, ''Null''),
    P3DecAggregatedGroup = NULLIF(@P3DecAggregatedGroup, ''Null''),
    P3DecSection4980hRelief = NULLIF(@P3DecSection4980hRelief, ''Null''),
    P4L36Name = NULLIF(@P4L36Name, ''Null''),
    P4L37Name = NULLIF(@P4L37Name, ''Null''),
    P4L38Name = NULLIF(@P4L38Name, ''Null''),
    P4L39Name = NULLIF(@P4L39Name, ''Null''),
    P4L40Name = NULLIF(@P4L40Name, ''Null''),
    P4L41Name = NULLIF(@P4L41Name, ''Null''),
    P4L42Name = NULLIF(@P4L42Name, ''Null''),
    P4L43Name = NULLIF(@P4L43Name, ''Null''),
    P4L44Name = NULLIF(@P4L44Name, ''Null''),
    P4L45Name = NULLIF(@P4L45Name, ''Null''),
    P4L46Name = NULLIF(@P4L46Name, ''Null''),
    P4L47Name = NULLIF(@P4L47Name, ''Null''),
    P4L48Name = NULLIF(@P4L48Name, ''Null''),
    P4L49Name = NULLIF(@P4L49Name, ''Null''),
    P4L50Name = NULLIF(@P4L50Name, ''Null''),
    P4L51Name = NULLIF(@P4L51Name, ''Null''),
    P4L52Name = NULLIF(@P4L52Name, ''Null''),
    P4L53Name = NULLIF(@P4L53Name, ''Null''),
    P4L54Name = NULLIF(@P4L54Name, ''Null''),
    P4L55Name = NULLIF(@P4L55Name, ''Null''),
    P4L56Name = NULLIF(@P4L56Name, ''Null''),
    P4L57Name = NULLIF(@P4L57Name, ''Null''),
    P4L58Name = NULLIF(@P4L58Name, ''Null''),
    P4L59Name = NULLIF(@P4L59Name, ''Null''),
    P4L60Name = NULLIF(@P4L60Name, ''Null''),
    P4L61Name = NULLIF(@P4L61Name, ''Null''),
    P4L62Name = NULLIF(@P4L62Name, ''Null''),
    P4L63Name = NULLIF(@P4L63Name, ''Null''),
    P4L64Name = NULLIF(@P4L64Name, ''Null''),
    P4L65Name = NULLIF(@P4L65Name, ''Null''),
    P4L36EIN = NULLIF(@P4L36EIN, ''Null''),
    P4L37EIN = NULLIF(@P4L37EIN, ''Null''),
    P4L38EIN = NULLIF(@P4L38EIN, ''Null''),
    P4L39EIN = NULLIF(@P4L39EIN, ''Null''),
    P4L40EIN = NULLIF(@P4L40EIN, ''Null''),
    P4L41EIN = NULLIF(@P4L41EIN, ''Null''),
    P4L42EIN = NULLIF(@P4L42EIN, ''Null''),
    P4L43EIN = NULLIF(@P4L43EIN, ''Null''),
    P4L44EIN = NULLIF(@P4L44EIN, ''Null''),
    P4L45EIN = NULLIF(@P4L45EIN, ''Null''),
    P4L46EIN = NULLIF(@P4L46EIN, ''Null''),
    P4L47EIN = NULLIF(@P4L47EIN, ''Null''),
    P4L48EIN = NULLIF(@P4L48EIN, ''Null''),
    P4L49EIN = NULLIF(@P4L49EIN, ''Null''),
    P4L50EIN = NULLIF(@P4L50EIN, ''Null''),
    P4L51EIN = NULLIF(@P4L51EIN, ''Null''),
    P4L52EIN = NULLIF(@P4L52EIN, ''Null''),
    P4L53EIN = NULLIF(@P4L53EIN, ''Null''),
    P4L54EIN = NULLIF(@P4L54EIN, ''Null''),
    P4L55EIN = NULLIF(@P4L55EIN, ''Null''),
    P4L56EIN = NULLIF(@P4L56EIN, ''Null''),
    P4L57EIN = NULLIF(@P4L57EIN, ''Null''),
    P4L58EIN = NULLIF(@P4L58EIN, ''Null''),
    P4L59EIN = NULLIF(@P4L59EIN, ''Null''),
    P4L60EIN = NULLIF(@P4L60EIN, ''Null''),
    P4L61EIN = NULLIF(@P4L61EIN, ''Null''),
    P4L62EIN = NULLIF(@P4L62EIN, ''Null''),
    P4L63EIN = NULLIF(@P4L63EIN, ''Null''),
    P4L64EIN = NULLIF(@P4L64EIN, ''Null''),
    P4L65EIN = NULLIF(@P4L65EIN, ''Null''),
    IsCorrected = (lower(coalesce(@IsCorrected, 0)) IN (''1'', ''true'')),
    FILING = NULLIF(@FILING, ''Null''),
    IsReserved = (lower(coalesce(@IsReserved, 0)) IN (''1'', ''true'')),
    ProviderReserved = (lower(coalesce(@ProviderReserved, 0)) IN (''1'', ''true''))
WHERE Id = @Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1094CTaxDataByFiler', '
SELECT * FROM IrsFormData1094C WHERE FilerId = @FilerId ORDER BY Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1095CTotalNumber', '
SELECT count(frm.Id) AS CountTotal
FROM IrsFormData1095C frm
INNER JOIN Recipient r ON r.Id = frm.RecipientId
WHERE r.FilerId = @FilerID;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1096DataForAll', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT f.Id AS FilerId, t.FormType, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode,
    pbe.AddressCountryCode, pbe.CompContactName, pbe.Phone, pbe.Fax, pbe.EMail,
    d.EntityName1 AS ContactName, d.Phone AS ContactPhone, d.Email AS ContactEmail, d.FaxNum AS ContactFax, t.totalForms, t.Federal, t.TotalAmout
FROM (
    SELECT ''1098'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtMortgageInterest, 0) + coalesce(frm.AmtPointPaid, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098E'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtLoanInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098E frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098E''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098T'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, 0 AS TotalAmout
    FROM p, IrsFormData1098t frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098T''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099A'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtBalance, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099A frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099A''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099B'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtProceeds, 0) + coalesce(frm.AmtCurrentClosedContract, 0) + coalesce(frm.AmtPriorOpenContract, 0) + coalesce(frm.AmtCurrentOpenContract, 0) + coalesce(frm.AmtAggregateProfit, 0) + coalesce(frm.AmtBartering, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099b frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099B''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099C'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtDebt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099c frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099C''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099CAP'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtAggregate, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Cap frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099CAP''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099DIV'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtTotalDividends, 0) + coalesce(frm.AmtTotalCapital, 0) + coalesce(frm.AmtNonDividend, 0) + coalesce(frm.AmtCashLiquidation, 0) + coalesce(frm.AmtNonCashLiquidation, 0) + coalesce(frm.AmtExemptInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Div frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099DIV''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtUnemployment, 0) + coalesce(frm.AmtStateRefunds, 0) + coalesce(frm.AmtRTAA, 0) + coalesce(frm.AmtGrants, 0) + coalesce(frm.AmtAgriculture, 0) + coalesce(frm.AmtMarketGain, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099G frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099INT'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.FederalIncome, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.InterestIncome, 0) + coalesce(frm.USSavingsAndTreas, 0) + coalesce(frm.TaxExempt, 0) + coalesce(frm.MarketDiscount, 0) + coalesce(frm.BondPremium, 0) + coalesce(frm.BondPremiumOnTreasury, 0) + coalesce(frm.BondPremiumOnTaxExempt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Int frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099INT''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099LTC'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossBenefits, 0) + coalesce(frm.AmtDeathBenefits, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Ltc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099LTC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099MISC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtRent, 0) + coalesce(frm.AmtRoyalties, 0) + coalesce(frm.AmtOtherIncome, 0) + coalesce(frm.AmtFishingBoatProceeds, 0) + coalesce(frm.AmtMedicalPayments, 0) + coalesce(frm.AmtSubstitutePayInLieuDivOrInt, 0) + coalesce(frm.AmtCropInsuranceProceeds, 0) + coalesce(frm.AmtGrossProceedsPaidAttorney, 0) + coalesce(frm.AmtFishPurchased, 0) + coalesce(frm.AmtSection409ADeferrals, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Misc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099MISC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099NEC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtNonECompensation, 0) + coalesce(frm.AmtExcessGoldParachutePmt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Nec frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099NEC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099OID'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtOriginalIssue, 0) + coalesce(frm.AmtPeriodicInterest, 0) + coalesce(frm.AmtMaketDiscount, 0) + coalesce(frm.AmtAcquisition, 0) + coalesce(frm.AmtUsTreasury, 0) + coalesce(frm.AmtBondPremium, 0) + coalesce(frm.AmtExemptOID, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Oid frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099OID''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099PATR'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtPatronage, 0) + coalesce(frm.AmtNonPatronage, 0) + coalesce(frm.AmtPerUnit, 0) + coalesce(frm.AmtRedemption, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Patr frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099PATR''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099Q'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Q frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099Q''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099R'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099R frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099R''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099S'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossProceeds, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099S frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099S''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3921'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3921 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3921''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3922'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFMVGrant, 0) + coalesce(frm.AmtFMVExercise, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3922 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3922''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtIraContributions, 0) + coalesce(frm.AmtRollover, 0) + coalesce(frm.AmtRothIraConversion, 0) + coalesce(frm.AmtRecharacterized, 0) + coalesce(frm.AmtFairMarket, 0) + coalesce(frm.AmtSEP, 0) + coalesce(frm.AmtSIMPLE, 0) + coalesce(frm.AmtRothIRA, 0) + coalesce(frm.AmtRMD, 0) + coalesce(frm.AmtPostponed, 0) + coalesce(frm.AmtRepayments, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498ESA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtESA, 0) + coalesce(frm.AmtRollover, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Esa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498ESA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtTotalContributions, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''W2G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtReportWinnings, 0)), 0) AS TotalAmout
    FROM p, IrsFormDataW2g frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''W2G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
) t
INNER JOIN Filer f ON f.Id = @FilerId
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN IrsFormData1096 d ON d.Id = (SELECT max(x.Id) FROM IrsFormData1096 x WHERE x.FilerId = f.Id
    AND (lower(coalesce(CASE t.FormType WHEN ''1098'' THEN x.IsFiled1098 WHEN ''1098E'' THEN x.IsFiled1098E WHEN ''1098T'' THEN x.IsFiled1098T WHEN ''1099A'' THEN x.IsFiled1099A WHEN ''1099B'' THEN x.IsFiled1099B WHEN ''1099C'' THEN x.IsFiled1099C WHEN ''1099CAP'' THEN x.IsFiled1099Cap WHEN ''1099DIV'' THEN x.IsFiled1099Div WHEN ''1099G'' THEN x.IsFiled1099G WHEN ''1099INT'' THEN x.IsFiled1099Int WHEN ''1099LTC'' THEN x.IsFiled1099Ltc WHEN ''1099MISC'' THEN x.IsFiled1099Misc WHEN ''1099NEC'' THEN x.IsFiled1099Nec WHEN ''1099OID'' THEN x.IsFiled1099Oid WHEN ''1099PATR'' THEN x.IsFiled1099Patr WHEN ''1099Q'' THEN x.IsFiled1099Q WHEN ''1099R'' THEN x.IsFiled1099R WHEN ''1099S'' THEN x.IsFiled1099S WHEN ''1099SA'' THEN x.IsFiled1099Sa WHEN ''3921'' THEN x.IsFiled3921 WHEN ''3922'' THEN x.IsFiled3922 WHEN ''5498'' THEN x.IsFiled5498 WHEN ''5498ESA'' THEN x.IsFiled5498Esa WHEN ''5498SA'' THEN x.IsFiled5498Sa WHEN ''W2G'' THEN x.IsFiledW2G END, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1096DataForPrinting', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT f.Id AS FilerId, t.FormType, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode,
    pbe.AddressCountryCode, pbe.CompContactName, pbe.Phone, pbe.Fax, pbe.EMail,
    d.EntityName1 AS ContactName, d.Phone AS ContactPhone, d.Email AS ContactEmail, d.FaxNum AS ContactFax, t.totalForms, t.Federal, t.TotalAmout
FROM (
    SELECT ''1098'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtMortgageInterest, 0) + coalesce(frm.AmtPointPaid, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098E'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtLoanInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098E frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098E''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098T'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, 0 AS TotalAmout
    FROM p, IrsFormData1098t frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098T''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099A'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtBalance, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099A frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099A''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099B'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtProceeds, 0) + coalesce(frm.AmtCurrentClosedContract, 0) + coalesce(frm.AmtPriorOpenContract, 0) + coalesce(frm.AmtCurrentOpenContract, 0) + coalesce(frm.AmtAggregateProfit, 0) + coalesce(frm.AmtBartering, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099b frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099B''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099C'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtDebt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099c frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099C''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099CAP'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtAggregate, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Cap frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099CAP''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099DIV'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtTotalDividends, 0) + coalesce(frm.AmtTotalCapital, 0) + coalesce(frm.AmtNonDividend, 0) + coalesce(frm.AmtCashLiquidation, 0) + coalesce(frm.AmtNonCashLiquidation, 0) + coalesce(frm.AmtExemptInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Div frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099DIV''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtUnemployment, 0) + coalesce(frm.AmtStateRefunds, 0) + coalesce(frm.AmtRTAA, 0) + coalesce(frm.AmtGrants, 0) + coalesce(frm.AmtAgriculture, 0) + coalesce(frm.AmtMarketGain, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099G frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099INT'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.FederalIncome, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.InterestIncome, 0) + coalesce(frm.USSavingsAndTreas, 0) + coalesce(frm.TaxExempt, 0) + coalesce(frm.MarketDiscount, 0) + coalesce(frm.BondPremium, 0) + coalesce(frm.BondPremiumOnTreasury, 0) + coalesce(frm.BondPremiumOnTaxExempt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Int frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099INT''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099LTC'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossBenefits, 0) + coalesce(frm.AmtDeathBenefits, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Ltc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099LTC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099MISC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtRent, 0) + coalesce(frm.AmtRoyalties, 0) + coalesce(frm.AmtOtherIncome, 0) + coalesce(frm.AmtFishingBoatProceeds, 0) + coalesce(frm.AmtMedicalPayments, 0) + coalesce(frm.AmtSubstitutePayInLieuDivOrInt, 0) + coalesce(frm.AmtCropInsuranceProceeds, 0) + coalesce(frm.AmtGrossProceedsPaidAttorney, 0) + coalesce(frm.AmtFishPurchased, 0) + coalesce(frm.AmtSection409ADeferrals, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Misc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099MISC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099NEC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtNonECompensation, 0) + coalesce(frm.AmtExcessGoldParachutePmt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Nec frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099NEC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099OID'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtOriginalIssue, 0) + coalesce(frm.AmtPeriodicInterest, 0) + coalesce(frm.AmtMaketDiscount, 0) + coalesce(frm.AmtAcquisition, 0) + coalesce(frm.AmtUsTreasury, 0) + coalesce(frm.AmtBondPremium, 0) + coalesce(frm.AmtExemptOID, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Oid frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099OID''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099PATR'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtPatronage, 0) + coalesce(frm.AmtNonPatronage, 0) + coalesce(frm.AmtPerUnit, 0) + coalesce(frm.AmtRedemption, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Patr frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099PATR''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099Q'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Q frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099Q''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099R'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099R frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099R''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099S'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossProceeds, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099S frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099S''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3921'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3921 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3921''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3922'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFMVGrant, 0) + coalesce(frm.AmtFMVExercise, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3922 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3922''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtIraContributions, 0) + coalesce(frm.AmtRollover, 0) + coalesce(frm.AmtRothIraConversion, 0) + coalesce(frm.AmtRecharacterized, 0) + coalesce(frm.AmtFairMarket, 0) + coalesce(frm.AmtSEP, 0) + coalesce(frm.AmtSIMPLE, 0) + coalesce(frm.AmtRothIRA, 0) + coalesce(frm.AmtRMD, 0) + coalesce(frm.AmtPostponed, 0) + coalesce(frm.AmtRepayments, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498ESA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtESA, 0) + coalesce(frm.AmtRollover, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Esa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498ESA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtTotalContributions, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''W2G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtReportWinnings, 0)), 0) AS TotalAmout
    FROM p, IrsFormDataW2g frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''W2G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
    GROUP BY r.FilerId
) t
INNER JOIN Filer f ON f.Id = @FilerId
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN IrsFormData1096 d ON d.Id = (SELECT max(x.Id) FROM IrsFormData1096 x WHERE x.FilerId = f.Id
    AND (lower(coalesce(CASE t.FormType WHEN ''1098'' THEN x.IsFiled1098 WHEN ''1098E'' THEN x.IsFiled1098E WHEN ''1098T'' THEN x.IsFiled1098T WHEN ''1099A'' THEN x.IsFiled1099A WHEN ''1099B'' THEN x.IsFiled1099B WHEN ''1099C'' THEN x.IsFiled1099C WHEN ''1099CAP'' THEN x.IsFiled1099Cap WHEN ''1099DIV'' THEN x.IsFiled1099Div WHEN ''1099G'' THEN x.IsFiled1099G WHEN ''1099INT'' THEN x.IsFiled1099Int WHEN ''1099LTC'' THEN x.IsFiled1099Ltc WHEN ''1099MISC'' THEN x.IsFiled1099Misc WHEN ''1099NEC'' THEN x.IsFiled1099Nec WHEN ''1099OID'' THEN x.IsFiled1099Oid WHEN ''1099PATR'' THEN x.IsFiled1099Patr WHEN ''1099Q'' THEN x.IsFiled1099Q WHEN ''1099R'' THEN x.IsFiled1099R WHEN ''1099S'' THEN x.IsFiled1099S WHEN ''1099SA'' THEN x.IsFiled1099Sa WHEN ''3921'' THEN x.IsFiled3921 WHEN ''3922'' THEN x.IsFiled3922 WHEN ''5498'' THEN x.IsFiled5498 WHEN ''5498ESA'' THEN x.IsFiled5498Esa WHEN ''5498SA'' THEN x.IsFiled5498Sa WHEN ''W2G'' THEN x.IsFiledW2G END, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1096DataByMethod', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT f.Id AS FilerId, t.FormType, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode,
    pbe.AddressCountryCode, pbe.CompContactName, pbe.Phone, pbe.Fax, pbe.EMail,
    d.EntityName1 AS ContactName, d.Phone AS ContactPhone, d.Email AS ContactEmail, d.FaxNum AS ContactFax, t.totalForms, t.Federal, t.TotalAmout
FROM (
    SELECT ''1098'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtMortgageInterest, 0) + coalesce(frm.AmtPointPaid, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098E'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtLoanInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098E frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098E''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098T'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, 0 AS TotalAmout
    FROM p, IrsFormData1098t frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098T''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099A'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtBalance, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099A frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099A''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099B'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtProceeds, 0) + coalesce(frm.AmtCurrentClosedContract, 0) + coalesce(frm.AmtPriorOpenContract, 0) + coalesce(frm.AmtCurrentOpenContract, 0) + coalesce(frm.AmtAggregateProfit, 0) + coalesce(frm.AmtBartering, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099b frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099B''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099C'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtDebt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099c frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099C''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099CAP'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtAggregate, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Cap frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099CAP''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099DIV'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtTotalDividends, 0) + coalesce(frm.AmtTotalCapital, 0) + coalesce(frm.AmtNonDividend, 0) + coalesce(frm.AmtCashLiquidation, 0) + coalesce(frm.AmtNonCashLiquidation, 0) + coalesce(frm.AmtExemptInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Div frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099DIV''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtUnemployment, 0) + coalesce(frm.AmtStateRefunds, 0) + coalesce(frm.AmtRTAA, 0) + coalesce(frm.AmtGrants, 0) + coalesce(frm.AmtAgriculture, 0) + coalesce(frm.AmtMarketGain, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099G frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099INT'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.FederalIncome, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.InterestIncome, 0) + coalesce(frm.USSavingsAndTreas, 0) + coalesce(frm.TaxExempt, 0) + coalesce(frm.MarketDiscount, 0) + coalesce(frm.BondPremium, 0) + coalesce(frm.BondPremiumOnTreasury, 0) + coalesce(frm.BondPremiumOnTaxExempt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Int frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099INT''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099LTC'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossBenefits, 0) + coalesce(frm.AmtDeathBenefits, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Ltc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099LTC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099MISC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtRent, 0) + coalesce(frm.AmtRoyalties, 0) + coalesce(frm.AmtOtherIncome, 0) + coalesce(frm.AmtFishingBoatProceeds, 0) + coalesce(frm.AmtMedicalPayments, 0) + coalesce(frm.AmtSubstitutePayInLieuDivOrInt, 0) + coalesce(frm.AmtCropInsuranceProceeds, 0) + coalesce(frm.AmtGrossProceedsPaidAttorney, 0) + coalesce(frm.AmtFishPurchased, 0) + coalesce(frm.AmtSection409ADeferrals, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Misc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099MISC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099NEC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtNonECompensation, 0) + coalesce(frm.AmtExcessGoldParachutePmt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Nec frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099NEC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099OID'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtOriginalIssue, 0) + coalesce(frm.AmtPeriodicInterest, 0) + coalesce(frm.AmtMaketDiscount, 0) + coalesce(frm.AmtAcquisition, 0) + coalesce(frm.AmtUsTreasury, 0) + coalesce(frm.AmtBondPremium, 0) + coalesce(frm.AmtExemptOID, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Oid frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099OID''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099PATR'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtPatronage, 0) + coalesce(frm.AmtNonPatronage, 0) + coalesce(frm.AmtPerUnit, 0) + coalesce(frm.AmtRedemption, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Patr frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099PATR''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099Q'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Q frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099Q''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099R'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099R frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099R''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099S'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossProceeds, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099S frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099S''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3921'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3921 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3921''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3922'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFMVGrant, 0) + coalesce(frm.AmtFMVExercise, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3922 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3922''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtIraContributions, 0) + coalesce(frm.AmtRollover, 0) + coalesce(frm.AmtRothIraConversion, 0) + coalesce(frm.AmtRecharacterized, 0) + coalesce(frm.AmtFairMarket, 0) + coalesce(frm.AmtSEP, 0) + coalesce(frm.AmtSIMPLE, 0) + coalesce(frm.AmtRothIRA, 0) + coalesce(frm.AmtRMD, 0) + coalesce(frm.AmtPostponed, 0) + coalesce(frm.AmtRepayments, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498ESA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtESA, 0) + coalesce(frm.AmtRollover, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Esa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498ESA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtTotalContributions, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''W2G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtReportWinnings, 0)), 0) AS TotalAmout
    FROM p, IrsFormDataW2g frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''W2G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
) t
INNER JOIN Filer f ON f.Id = @FilerId
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN IrsFormData1096 d ON d.Id = (SELECT max(x.Id) FROM IrsFormData1096 x WHERE x.FilerId = f.Id
    AND (lower(coalesce(CASE t.FormType WHEN ''1098'' THEN x.IsFiled1098 WHEN ''1098E'' THEN x.IsFiled1098E WHEN ''1098T'' THEN x.IsFiled1098T WHEN ''1099A'' THEN x.IsFiled1099A WHEN ''1099B'' THEN x.IsFiled1099B WHEN ''1099C'' THEN x.IsFiled1099C WHEN ''1099CAP'' THEN x.IsFiled1099Cap WHEN ''1099DIV'' THEN x.IsFiled1099Div WHEN ''1099G'' THEN x.IsFiled1099G WHEN ''1099INT'' THEN x.IsFiled1099Int WHEN ''1099LTC'' THEN x.IsFiled1099Ltc WHEN ''1099MISC'' THEN x.IsFiled1099Misc WHEN ''1099NEC'' THEN x.IsFiled1099Nec WHEN ''1099OID'' THEN x.IsFiled1099Oid WHEN ''1099PATR'' THEN x.IsFiled1099Patr WHEN ''1099Q'' THEN x.IsFiled1099Q WHEN ''1099R'' THEN x.IsFiled1099R WHEN ''1099S'' THEN x.IsFiled1099S WHEN ''1099SA'' THEN x.IsFiled1099Sa WHEN ''3921'' THEN x.IsFiled3921 WHEN ''3922'' THEN x.IsFiled3922 WHEN ''5498'' THEN x.IsFiled5498 WHEN ''5498ESA'' THEN x.IsFiled5498Esa WHEN ''5498SA'' THEN x.IsFiled5498Sa WHEN ''W2G'' THEN x.IsFiledW2G END, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1096DataByMethodForPrinting', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT f.Id AS FilerId, t.FormType, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode,
    pbe.AddressCountryCode, pbe.CompContactName, pbe.Phone, pbe.Fax, pbe.EMail,
    d.EntityName1 AS ContactName, d.Phone AS ContactPhone, d.Email AS ContactEmail, d.FaxNum AS ContactFax, t.totalForms, t.Federal, t.TotalAmout
FROM (
    SELECT ''1098'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtMortgageInterest, 0) + coalesce(frm.AmtPointPaid, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098E'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtLoanInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098E frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098E''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098T'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, 0 AS TotalAmout
    FROM p, IrsFormData1098t frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098T''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099A'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtBalance, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099A frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099A''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099B'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtProceeds, 0) + coalesce(frm.AmtCurrentClosedContract, 0) + coalesce(frm.AmtPriorOpenContract, 0) + coalesce(frm.AmtCurrentOpenContract, 0) + coalesce(frm.AmtAggregateProfit, 0) + coalesce(frm.AmtBartering, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099b frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099B''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099C'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtDebt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099c frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099C''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099CAP'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtAggregate, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Cap frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099CAP''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099DIV'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtTotalDividends, 0) + coalesce(frm.AmtTotalCapital, 0) + coalesce(frm.AmtNonDividend, 0) + coalesce(frm.AmtCashLiquidation, 0) + coalesce(frm.AmtNonCashLiquidation, 0) + coalesce(frm.AmtExemptInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Div frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099DIV''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtUnemployment, 0) + coalesce(frm.AmtStateRefunds, 0) + coalesce(frm.AmtRTAA, 0) + coalesce(frm.AmtGrants, 0) + coalesce(frm.AmtAgriculture, 0) + coalesce(frm.AmtMarketGain, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099G frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099INT'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.FederalIncome, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.InterestIncome, 0) + coalesce(frm.USSavingsAndTreas, 0) + coalesce(frm.TaxExempt, 0) + coalesce(frm.MarketDiscount, 0) + coalesce(frm.BondPremium, 0) + coalesce(frm.BondPremiumOnTreasury, 0) + coalesce(frm.BondPremiumOnTaxExempt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Int frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099INT''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099LTC'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossBenefits, 0) + coalesce(frm.AmtDeathBenefits, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Ltc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099LTC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099MISC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtRent, 0) + coalesce(frm.AmtRoyalties, 0) + coalesce(frm.AmtOtherIncome, 0) + coalesce(frm.AmtFishingBoatProceeds, 0) + coalesce(frm.AmtMedicalPayments, 0) + coalesce(frm.AmtSubstitutePayInLieuDivOrInt, 0) + coalesce(frm.AmtCropInsuranceProceeds, 0) + coalesce(frm.AmtGrossProceedsPaidAttorney, 0) + coalesce(frm.AmtFishPurchased, 0) + coalesce(frm.AmtSection409ADeferrals, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Misc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099MISC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099NEC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtNonECompensation, 0) + coalesce(frm.AmtExcessGoldParachutePmt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Nec frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099NEC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099OID'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtOriginalIssue, 0) + coalesce(frm.AmtPeriodicInterest, 0) + coalesce(frm.AmtMaketDiscount, 0) + coalesce(frm.AmtAcquisition, 0) + coalesce(frm.AmtUsTreasury, 0) + coalesce(frm.AmtBondPremium, 0) + coalesce(frm.AmtExemptOID, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Oid frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099OID''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099PATR'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtPatronage, 0) + coalesce(frm.AmtNonPatronage, 0) + coalesce(frm.AmtPerUnit, 0) + coalesce(frm.AmtRedemption, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Patr frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099PATR''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099Q'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Q frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099Q''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099R'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099R frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099R''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099S'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossProceeds, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099S frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099S''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3921'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3921 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3921''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3922'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFMVGrant, 0) + coalesce(frm.AmtFMVExercise, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3922 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3922''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtIraContributions, 0) + coalesce(frm.AmtRollover, 0) + coalesce(frm.AmtRothIraConversion, 0) + coalesce(frm.AmtRecharacterized, 0) + coalesce(frm.AmtFairMarket, 0) + coalesce(frm.AmtSEP, 0) + coalesce(frm.AmtSIMPLE, 0) + coalesce(frm.AmtRothIRA, 0) + coalesce(frm.AmtRMD, 0) + coalesce(frm.AmtPostponed, 0) + coalesce(frm.AmtRepayments, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498ESA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtESA, 0) + coalesce(frm.AmtRollover, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Esa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498ESA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtTotalContributions, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''W2G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtReportWinnings, 0)), 0) AS TotalAmout
    FROM p, IrsFormDataW2g frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''W2G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (@Corrected IS NULL OR (lower(coalesce(frm.IsCorrected, 0)) IN (''1'', ''true'')) = (lower(coalesce(@Corrected, 0)) IN (''1'', ''true'')))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
) t
INNER JOIN Filer f ON f.Id = @FilerId
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN IrsFormData1096 d ON d.Id = (SELECT max(x.Id) FROM IrsFormData1096 x WHERE x.FilerId = f.Id
    AND (lower(coalesce(CASE t.FormType WHEN ''1098'' THEN x.IsFiled1098 WHEN ''1098E'' THEN x.IsFiled1098E WHEN ''1098T'' THEN x.IsFiled1098T WHEN ''1099A'' THEN x.IsFiled1099A WHEN ''1099B'' THEN x.IsFiled1099B WHEN ''1099C'' THEN x.IsFiled1099C WHEN ''1099CAP'' THEN x.IsFiled1099Cap WHEN ''1099DIV'' THEN x.IsFiled1099Div WHEN ''1099G'' THEN x.IsFiled1099G WHEN ''1099INT'' THEN x.IsFiled1099Int WHEN ''1099LTC'' THEN x.IsFiled1099Ltc WHEN ''1099MISC'' THEN x.IsFiled1099Misc WHEN ''1099NEC'' THEN x.IsFiled1099Nec WHEN ''1099OID'' THEN x.IsFiled1099Oid WHEN ''1099PATR'' THEN x.IsFiled1099Patr WHEN ''1099Q'' THEN x.IsFiled1099Q WHEN ''1099R'' THEN x.IsFiled1099R WHEN ''1099S'' THEN x.IsFiled1099S WHEN ''1099SA'' THEN x.IsFiled1099Sa WHEN ''3921'' THEN x.IsFiled3921 WHEN ''3922'' THEN x.IsFiled3922 WHEN ''5498'' THEN x.IsFiled5498 WHEN ''5498ESA'' THEN x.IsFiled5498Esa WHEN ''5498SA'' THEN x.IsFiled5498Sa WHEN ''W2G'' THEN x.IsFiledW2G END, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Get1096TaxData', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT f.Id AS FilerId, t.FormType, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode,
    pbe.AddressCountryCode, pbe.CompContactName, pbe.Phone, pbe.Fax, pbe.EMail,
    d.EntityName1 AS ContactName, d.Phone AS ContactPhone, d.Email AS ContactEmail, d.FaxNum AS ContactFax, t.totalForms, t.Federal, t.TotalAmout
FROM (
    SELECT ''1098'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtMortgageInterest, 0) + coalesce(frm.AmtPointPaid, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098E'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtLoanInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1098E frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098E''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1098T'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, 0 AS TotalAmout
    FROM p, IrsFormData1098t frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1098T''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099A'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtBalance, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099A frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099A''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099B'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtProceeds, 0) + coalesce(frm.AmtCurrentClosedContract, 0) + coalesce(frm.AmtPriorOpenContract, 0) + coalesce(frm.AmtCurrentOpenContract, 0) + coalesce(frm.AmtAggregateProfit, 0) + coalesce(frm.AmtBartering, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099b frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099B''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099C'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtDebt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099c frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099C''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099CAP'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtAggregate, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Cap frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099CAP''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099DIV'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtTotalDividends, 0) + coalesce(frm.AmtTotalCapital, 0) + coalesce(frm.AmtNonDividend, 0) + coalesce(frm.AmtCashLiquidation, 0) + coalesce(frm.AmtNonCashLiquidation, 0) + coalesce(frm.AmtExemptInterest, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Div frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099DIV''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtUnemployment, 0) + coalesce(frm.AmtStateRefunds, 0) + coalesce(frm.AmtRTAA, 0) + coalesce(frm.AmtGrants, 0) + coalesce(frm.AmtAgriculture, 0) + coalesce(frm.AmtMarketGain, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099G frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099INT'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.FederalIncome, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.InterestIncome, 0) + coalesce(frm.USSavingsAndTreas, 0) + coalesce(frm.TaxExempt, 0) + coalesce(frm.MarketDiscount, 0) + coalesce(frm.BondPremium, 0) + coalesce(frm.BondPremiumOnTreasury, 0) + coalesce(frm.BondPremiumOnTaxExempt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Int frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099INT''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099LTC'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossBenefits, 0) + coalesce(frm.AmtDeathBenefits, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Ltc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099LTC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099MISC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtRent, 0) + coalesce(frm.AmtRoyalties, 0) + coalesce(frm.AmtOtherIncome, 0) + coalesce(frm.AmtFishingBoatProceeds, 0) + coalesce(frm.AmtMedicalPayments, 0) + coalesce(frm.AmtSubstitutePayInLieuDivOrInt, 0) + coalesce(frm.AmtCropInsuranceProceeds, 0) + coalesce(frm.AmtGrossProceedsPaidAttorney, 0) + coalesce(frm.AmtFishPurchased, 0) + coalesce(frm.AmtSection409ADeferrals, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Misc frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099MISC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099NEC'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalIncomeTaxWithheld, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtNonECompensation, 0) + coalesce(frm.AmtExcessGoldParachutePmt, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Nec frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099NEC''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099OID'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtOriginalIssue, 0) + coalesce(frm.AmtPeriodicInterest, 0) + coalesce(frm.AmtMaketDiscount, 0) + coalesce(frm.AmtAcquisition, 0) + coalesce(frm.AmtUsTreasury, 0) + coalesce(frm.AmtBondPremium, 0) + coalesce(frm.AmtExemptOID, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Oid frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099OID''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099PATR'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtPatronage, 0) + coalesce(frm.AmtNonPatronage, 0) + coalesce(frm.AmtPerUnit, 0) + coalesce(frm.AmtRedemption, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Patr frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099PATR''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099Q'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Q frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099Q''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099R'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099R frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099R''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099S'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossProceeds, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099S frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099S''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''1099SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtGrossDistribution, 0)), 0) AS TotalAmout
    FROM p, IrsFormData1099Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''1099SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3921'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFairMarket, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3921 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3921''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''3922'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtExercisePrice, 0) + coalesce(frm.AmtFMVGrant, 0) + coalesce(frm.AmtFMVExercise, 0)), 0) AS TotalAmout
    FROM p, IrsFormData3922 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''3922''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtIraContributions, 0) + coalesce(frm.AmtRollover, 0) + coalesce(frm.AmtRothIraConversion, 0) + coalesce(frm.AmtRecharacterized, 0) + coalesce(frm.AmtFairMarket, 0) + coalesce(frm.AmtSEP, 0) + coalesce(frm.AmtSIMPLE, 0) + coalesce(frm.AmtRothIRA, 0) + coalesce(frm.AmtRMD, 0) + coalesce(frm.AmtPostponed, 0) + coalesce(frm.AmtRepayments, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498 frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498ESA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtESA, 0) + coalesce(frm.AmtRollover, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Esa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498ESA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEFIle, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''5498SA'' AS FormType, count(frm.Id) AS totalForms, 0 AS Federal, coalesce(sum(coalesce(frm.AmtTotalContributions, 0)), 0) AS TotalAmout
    FROM p, IrsFormData5498Sa frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''5498SA''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
    UNION ALL
    SELECT ''W2G'' AS FormType, count(frm.Id) AS totalForms, coalesce(sum(coalesce(frm.AmtFederalTax, 0)), 0) AS Federal, coalesce(sum(coalesce(frm.AmtReportWinnings, 0)), 0) AS TotalAmout
    FROM p, IrsFormDataW2g frm INNER JOIN Recipient r ON r.Id = frm.RecipientId
    WHERE p.FormKey = ''W2G''
      AND r.FilerId = @FilerId
      AND NOT (lower(coalesce(frm.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(CAST(@GetFormType AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(frm.IsEfile, 0)) IN (''1'', ''true'')) <> CAST(@GetFormType AS INTEGER))
    GROUP BY r.FilerId
) t
INNER JOIN Filer f ON f.Id = @FilerId
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN IrsFormData1096 d ON d.Id = (SELECT max(x.Id) FROM IrsFormData1096 x WHERE x.FilerId = f.Id
    AND (lower(coalesce(CASE t.FormType WHEN ''1098'' THEN x.IsFiled1098 WHEN ''1098E'' THEN x.IsFiled1098E WHEN ''1098T'' THEN x.IsFiled1098T WHEN ''1099A'' THEN x.IsFiled1099A WHEN ''1099B'' THEN x.IsFiled1099B WHEN ''1099C'' THEN x.IsFiled1099C WHEN ''1099CAP'' THEN x.IsFiled1099Cap WHEN ''1099DIV'' THEN x.IsFiled1099Div WHEN ''1099G'' THEN x.IsFiled1099G WHEN ''1099INT'' THEN x.IsFiled1099Int WHEN ''1099LTC'' THEN x.IsFiled1099Ltc WHEN ''1099MISC'' THEN x.IsFiled1099Misc WHEN ''1099NEC'' THEN x.IsFiled1099Nec WHEN ''1099OID'' THEN x.IsFiled1099Oid WHEN ''1099PATR'' THEN x.IsFiled1099Patr WHEN ''1099Q'' THEN x.IsFiled1099Q WHEN ''1099R'' THEN x.IsFiled1099R WHEN ''1099S'' THEN x.IsFiled1099S WHEN ''1099SA'' THEN x.IsFiled1099Sa WHEN ''3921'' THEN x.IsFiled3921 WHEN ''3922'' THEN x.IsFiled3922 WHEN ''5498'' THEN x.IsFiled5498 WHEN ''5498ESA'' THEN x.IsFiled5498Esa WHEN ''5498SA'' THEN x.IsFiled5498Sa WHEN ''W2G'' THEN x.IsFiledW2G END, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('Update1096', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey, (SELECT FilerId FROM Recipient WHERE Id = @RecipientId) AS FilerId)
UPDATE IrsFormData1096 SET EntityName1 = @EntityName1, Phone = @Phone, Email = @Email, FaxNum = @FoxNum, Federal = @Federal, TotalAmout = @TotalAmout, RecipientId = @RecipientId
WHERE FilerId = (SELECT FilerId FROM p)
  AND (lower(coalesce((SELECT CASE p.FormKey WHEN ''1098'' THEN IrsFormData1096.IsFiled1098 WHEN ''1098E'' THEN IrsFormData1096.IsFiled1098E WHEN ''1098T'' THEN IrsFormData1096.IsFiled1098T WHEN ''1099A'' THEN IrsFormData1096.IsFiled1099A WHEN ''1099B'' THEN IrsFormData1096.IsFiled1099B WHEN ''1099C'' THEN IrsFormData1096.IsFiled1099C WHEN ''1099CAP'' THEN IrsFormData1096.IsFiled1099Cap WHEN ''1099DIV'' THEN IrsFormData1096.IsFiled1099Div WHEN ''1099G'' THEN IrsFormData1096.IsFiled1099G WHEN ''1099INT'' THEN IrsFormData1096.IsFiled1099Int WHEN ''1099LTC'' THEN IrsFormData1096.IsFiled1099Ltc WHEN ''1099MISC'' THEN IrsFormData1096.IsFiled1099Misc WHEN ''1099NEC'' THEN IrsFormData1096.IsFiled1099Nec WHEN ''1099OID'' THEN IrsFormData1096.IsFiled1099Oid WHEN ''1099PATR'' THEN IrsFormData1096.IsFiled1099Patr WHEN ''1099Q'' THEN IrsFormData1096.IsFiled1099Q WHEN ''1099R'' THEN IrsFormData1096.IsFiled1099R WHEN ''1099S'' THEN IrsFormData1096.IsFiled1099S WHEN ''1099SA'' THEN IrsFormData1096.IsFiled1099Sa WHEN ''3921'' THEN IrsFormData1096.IsFiled3921 WHEN ''3922'' THEN IrsFormData1096.IsFiled3922 WHEN ''5498'' THEN IrsFormData1096.IsFiled5498 WHEN ''5498ESA'' THEN IrsFormData1096.IsFiled5498Esa WHEN ''5498SA'' THEN IrsFormData1096.IsFiled5498Sa WHEN ''W2G'' THEN IrsFormData1096.IsFiledW2G END FROM p), 0)) IN (''1'', ''true''));
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey, (SELECT FilerId FROM Recipient WHERE Id = @RecipientId) AS FilerId)
INSERT INTO IrsFormData1096 (FilerId, RecipientId, IsFiled1098, IsFiled1098E, IsFiled1098T, IsFiled1099A, IsFiled1099B, IsFiled1099C, IsFiled1099Cap, IsFiled1099Div, IsFiled1099G, IsFiled1099Int, IsFiled1099Ltc, IsFiled1099Misc, IsFiled1099Nec, IsFiled1099Oid, IsFiled1099Patr, IsFiled1099Q, IsFiled1099R, IsFiled1099S, IsFiled1099Sa, IsFiled3921, IsFiled3922, IsFiled5498, IsFiled5498Esa, IsFiled5498Sa, IsFiledW2G, EntityName1, Phone, Email, FaxNum, Federal, TotalAmout)
SELECT p.FilerId, @RecipientId, p.FormKey = ''1098'', p.FormKey = ''1098E'', p.FormKey = ''1098T'', p.FormKey = ''1099A'', p.FormKey = ''1099B'', p.FormKey = ''1099C'', p.FormKey = ''1099CAP'', p.FormKey = ''1099DIV'', p.FormKey = ''1099G'', p.FormKey = ''1099INT'', p.FormKey = ''1099LTC'', p.FormKey = ''1099MISC'', p.FormKey = ''1099NEC'', p.FormKey = ''1099OID'', p.FormKey = ''1099PATR'', p.FormKey = ''1099Q'', p.FormKey = ''1099R'', p.FormKey = ''1099S'', p.FormKey = ''1099SA'', p.FormKey = ''3921'', p.FormKey = ''3922'', p.FormKey = ''5498'', p.FormKey = ''5498ESA'', p.FormKey = ''5498SA'', p.FormKey = ''W2G'', @EntityName1, @Phone, @Email, @FoxNum, @Federal, @TotalAmout
FROM p
WHERE p.FilerId IS NOT NULL AND p.FormKey IN (''1098'', ''1098E'', ''1098T'', ''1099A'', ''1099B'', ''1099C'', ''1099CAP'', ''1099DIV'', ''1099G'', ''1099INT'', ''1099LTC'', ''1099MISC'', ''1099NEC'', ''1099OID'', ''1099PATR'', ''1099Q'', ''1099R'', ''1099S'', ''1099SA'', ''3921'', ''3922'', ''5498'', ''5498ESA'', ''5498SA'', ''W2G'')
  AND NOT EXISTS (SELECT 1 FROM IrsFormData1096 d WHERE d.FilerId = p.FilerId
                  AND (lower(coalesce(CASE p.FormKey WHEN ''1098'' THEN d.IsFiled1098 WHEN ''1098E'' THEN d.IsFiled1098E WHEN ''1098T'' THEN d.IsFiled1098T WHEN ''1099A'' THEN d.IsFiled1099A WHEN ''1099B'' THEN d.IsFiled1099B WHEN ''1099C'' THEN d.IsFiled1099C WHEN ''1099CAP'' THEN d.IsFiled1099Cap WHEN ''1099DIV'' THEN d.IsFiled1099Div WHEN ''1099G'' THEN d.IsFiled1099G WHEN ''1099INT'' THEN d.IsFiled1099Int WHEN ''1099LTC'' THEN d.IsFiled1099Ltc WHEN ''1099MISC'' THEN d.IsFiled1099Misc WHEN ''1099NEC'' THEN d.IsFiled1099Nec WHEN ''1099OID'' THEN d.IsFiled1099Oid WHEN ''1099PATR'' THEN d.IsFiled1099Patr WHEN ''1099Q'' THEN d.IsFiled1099Q WHEN ''1099R'' THEN d.IsFiled1099R WHEN ''1099S'' THEN d.IsFiled1099S WHEN ''1099SA'' THEN d.IsFiled1099Sa WHEN ''3921'' THEN d.IsFiled3921 WHEN ''3922'' THEN d.IsFiled3922 WHEN ''5498'' THEN d.IsFiled5498 WHEN ''5498ESA'' THEN d.IsFiled5498Esa WHEN ''5498SA'' THEN d.IsFiled5498Sa WHEN ''W2G'' THEN d.IsFiledW2G END, 0)) IN (''1'', ''true'')));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('UpdateFormToEfile', '
UPDATE IrsFormData1098 SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098'' AND Id = @FormId;
UPDATE IrsFormData1098E SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098E'' AND Id = @FormId;
UPDATE IrsFormData1098t SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098T'' AND Id = @FormId;
UPDATE IrsFormData1099A SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099A'' AND Id = @FormId;
UPDATE IrsFormData1099b SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099B'' AND Id = @FormId;
UPDATE IrsFormData1099c SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099C'' AND Id = @FormId;
UPDATE IrsFormData1099Cap SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099CAP'' AND Id = @FormId;
UPDATE IrsFormData1099Div SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099DIV'' AND Id = @FormId;
UPDATE IrsFormData1099G SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099G'' AND Id = @FormId;
UPDATE IrsFormData1099Int SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099INT'' AND Id = @FormId;
UPDATE IrsFormData1099Ltc SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099LTC'' AND Id = @FormId;
UPDATE IrsFormData1099Misc SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099MISC'' AND Id = @FormId;
UPDATE IrsFormData1099Nec SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099NEC'' AND Id = @FormId;
UPDATE IrsFormData1099Oid SET IsEFIle = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099OID'' AND Id = @FormId;
UPDATE IrsFormData1099Patr SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099PATR'' AND Id = @FormId;
UPDATE IrsFormData1099Q SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099Q'' AND Id = @FormId;
UPDATE IrsFormData1099R SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099R'' AND Id = @FormId;
UPDATE IrsFormData1099S SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099S'' AND Id = @FormId;
UPDATE IrsFormData1099Sa SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099SA'' AND Id = @FormId;
UPDATE IrsFormData3921 SET IsEFIle = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''3921'' AND Id = @FormId;
UPDATE IrsFormData3922 SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''3922'' AND Id = @FormId;
UPDATE IrsFormData5498 SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498'' AND Id = @FormId;
UPDATE IrsFormData5498Esa SET IsEFIle = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498ESA'' AND Id = @FormId;
UPDATE IrsFormData5498Sa SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498SA'' AND Id = @FormId;
UPDATE IrsFormDataW2 SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2'' AND Id = @FormId;
UPDATE IrsFormDataW2c SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2C'' AND Id = @FormId;
UPDATE IrsFormDataW2g SET IsEfile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2G'' AND Id = @FormId;
UPDATE IrsFormData1095B SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1095B'' AND Id = @FormId;
UPDATE IrsFormData1095C SET IsEFile = (lower(coalesce(@IsEfile, 0)) IN (''1'', ''true'')) WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1095C'' AND Id = @FormId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetPayerByFormType', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT f.Id, CASE WHEN coalesce(pbe.PersNameFirst, '''') = '''' THEN pbe.EntityName1 ELSE pbe.PersNameFirst || '' '' || coalesce(pbe.PersNameLast, '''') || '' '' || coalesce(pbe.EntityName1, '''') END AS EntityName1
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
WHERE EXISTS (SELECT 1 FROM Recipient r INNER JOIN (
    SELECT ''1098'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098 WHERE p.FormKey = ''1098''
    UNION ALL
    SELECT ''1098E'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098E.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098E.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098E WHERE p.FormKey = ''1098E''
    UNION ALL
    SELECT ''1098T'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098t.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098t.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098t WHERE p.FormKey = ''1098T''
    UNION ALL
    SELECT ''1099A'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099A.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099A.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099A WHERE p.FormKey = ''1099A''
    UNION ALL
    SELECT ''1099B'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099b.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099b.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099b WHERE p.FormKey = ''1099B''
    UNION ALL
    SELECT ''1099C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099c.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099c.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099c WHERE p.FormKey = ''1099C''
    UNION ALL
    SELECT ''1099CAP'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Cap.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Cap.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Cap WHERE p.FormKey = ''1099CAP''
    UNION ALL
    SELECT ''1099DIV'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Div.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Div.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Div WHERE p.FormKey = ''1099DIV''
    UNION ALL
    SELECT ''1099G'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099G.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099G.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099G WHERE p.FormKey = ''1099G''
    UNION ALL
    SELECT ''1099INT'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Int.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Int.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Int WHERE p.FormKey = ''1099INT''
    UNION ALL
    SELECT ''1099LTC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Ltc.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Ltc.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Ltc WHERE p.FormKey = ''1099LTC''
    UNION ALL
    SELECT ''1099MISC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Misc.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Misc.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Misc WHERE p.FormKey = ''1099MISC''
    UNION ALL
    SELECT ''1099NEC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Nec.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Nec.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Nec WHERE p.FormKey = ''1099NEC''
    UNION ALL
    SELECT ''1099OID'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Oid.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Oid.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Oid WHERE p.FormKey = ''1099OID''
    UNION ALL
    SELECT ''1099PATR'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Patr.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Patr.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Patr WHERE p.FormKey = ''1099PATR''
    UNION ALL
    SELECT ''1099Q'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Q.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Q.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Q WHERE p.FormKey = ''1099Q''
    UNION ALL
    SELECT ''1099R'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099R.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099R.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099R WHERE p.FormKey = ''1099R''
    UNION ALL
    SELECT ''1099S'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099S.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099S.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099S WHERE p.FormKey = ''1099S''
    UNION ALL
    SELECT ''1099SA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Sa.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Sa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Sa WHERE p.FormKey = ''1099SA''
    UNION ALL
    SELECT ''3921'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData3921.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData3921.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData3921 WHERE p.FormKey = ''3921''
    UNION ALL
    SELECT ''3922'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData3922.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData3922.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData3922 WHERE p.FormKey = ''3922''
    UNION ALL
    SELECT ''5498'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498 WHERE p.FormKey = ''5498''
    UNION ALL
    SELECT ''5498ESA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498Esa.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498Esa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498Esa WHERE p.FormKey = ''5498ESA''
    UNION ALL
    SELECT ''5498SA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498Sa.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498Sa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498Sa WHERE p.FormKey = ''5498SA''
    UNION ALL
    SELECT ''W2'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2 WHERE p.FormKey = ''W2''
    UNION ALL
    SELECT ''W2C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2c.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2c.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2c WHERE p.FormKey = ''W2C''
    UNION ALL
    SELECT ''W2G'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2g.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2g.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2g WHERE p.FormKey = ''W2G''
    UNION ALL
    SELECT ''1095B'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1095B.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1095B.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1095B WHERE p.FormKey = ''1095B''
    UNION ALL
    SELECT ''1095C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1095C.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1095C.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1095C WHERE p.FormKey = ''1095C''
    ) frm ON frm.RecipientId = r.Id
    WHERE r.FilerId = f.Id AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR frm.EFiled = CAST(@IsEfile AS INTEGER)))
ORDER BY EntityName1, f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetEmployeeByFormType', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT frm.FormId AS fid, r.Id AS id, f.Id AS FilerId, frm.ClientId, bus.PersNameFirst, bus.PersNameLast, bus.EntityName2,
    coalesce(bus.TaxId, '''') || ''-'' || CASE WHEN coalesce(bus.PersNameFirst, '''') = '''' AND coalesce(bus.PersNameLast, '''') = '''' THEN coalesce(bus.EntityName2, '''') ELSE coalesce(bus.PersNameFirst, '''') || '' '' || coalesce(bus.PersNameLast, '''') || '' '' || coalesce(bus.EntityName2, '''') END AS TaxIdAndEntityName
FROM (
    SELECT ''1098'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098 WHERE p.FormKey = ''1098''
    UNION ALL
    SELECT ''1098E'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098E.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098E.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098E WHERE p.FormKey = ''1098E''
    UNION ALL
    SELECT ''1098T'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098t.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098t.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098t WHERE p.FormKey = ''1098T''
    UNION ALL
    SELECT ''1099A'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099A.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099A.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099A WHERE p.FormKey = ''1099A''
    UNION ALL
    SELECT ''1099B'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099b.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099b.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099b WHERE p.FormKey = ''1099B''
    UNION ALL
    SELECT ''1099C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099c.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099c.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099c WHERE p.FormKey = ''1099C''
    UNION ALL
    SELECT ''1099CAP'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Cap.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Cap.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Cap WHERE p.FormKey = ''1099CAP''
    UNION ALL
    SELECT ''1099DIV'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Div.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Div.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Div WHERE p.FormKey = ''1099DIV''
    UNION ALL
    SELECT ''1099G'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099G.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099G.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099G WHERE p.FormKey = ''1099G''
    UNION ALL
    SELECT ''1099INT'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Int.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Int.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Int WHERE p.FormKey = ''1099INT''
    UNION ALL
    SELECT ''1099LTC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Ltc.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Ltc.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Ltc WHERE p.FormKey = ''1099LTC''
    UNION ALL
    SELECT ''1099MISC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Misc.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Misc.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Misc WHERE p.FormKey = ''1099MISC''
    UNION ALL
    SELECT ''1099NEC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Nec.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Nec.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Nec WHERE p.FormKey = ''1099NEC''
    UNION ALL
    SELECT ''1099OID'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Oid.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Oid.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Oid WHERE p.FormKey = ''1099OID''
    UNION ALL
    SELECT ''1099PATR'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Patr.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Patr.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Patr WHERE p.FormKey = ''1099PATR''
    UNION ALL
    SELECT ''1099Q'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Q.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Q.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Q WHERE p.FormKey = ''1099Q''
    UNION ALL
    SELECT ''1099R'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099R.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099R.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099R WHERE p.FormKey = ''1099R''
    UNION ALL
    SELECT ''1099S'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099S.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099S.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099S WHERE p.FormKey = ''1099S''
    UNION ALL
    SELECT ''1099SA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Sa.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Sa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Sa WHERE p.FormKey = ''1099SA''
    UNION ALL
    SELECT ''3921'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData3921.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData3921.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData3921 WHERE p.FormKey = ''3921''
    UNION ALL
    SELECT ''3922'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData3922.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData3922.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData3922 WHERE p.FormKey = ''3922''
    UNION ALL
    SELECT ''5498'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498 WHERE p.FormKey = ''5498''
    UNION ALL
    SELECT ''5498ESA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498Esa.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498Esa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498Esa WHERE p.FormKey = ''5498ESA''
    UNION ALL
    SELECT ''5498SA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498Sa.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498Sa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498Sa WHERE p.FormKey = ''5498SA''
    UNION ALL
    SELECT ''W2'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2 WHERE p.FormKey = ''W2''
    UNION ALL
    SELECT ''W2C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2c.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2c.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2c WHERE p.FormKey = ''W2C''
    UNION ALL
    SELECT ''W2G'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2g.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2g.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2g WHERE p.FormKey = ''W2G''
    UNION ALL
    SELECT ''1095B'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1095B.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1095B.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1095B WHERE p.FormKey = ''1095B''
    UNION ALL
    SELECT ''1095C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1095C.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1095C.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1095C WHERE p.FormKey = ''1095C''
) frm
INNER JOIN Recipient r ON r.Id = frm.RecipientId
INNER JOIN Filer f ON f.Id = r.FilerId
INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId
WHERE (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR f.Id = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR frm.EFiled = CAST(@IsEfile AS INTEGER))
ORDER BY CASE @Sort WHEN ''First Name'' THEN bus.PersNameFirst WHEN ''Last Name'' THEN bus.PersNameLast
    WHEN ''Company Name'' THEN bus.EntityName2 ELSE bus.TaxId END, frm.FormId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetEmployeeEfileByFilter', '
WITH p AS (SELECT replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') AS FormKey)
SELECT frm.FormType, f.Id AS FilerId, CASE WHEN coalesce(pbe.PersNameFirst, '''') = '''' THEN pbe.EntityName1 ELSE pbe.PersNameFirst || '' '' || coalesce(pbe.PersNameLast, '''') || '' '' || coalesce(pbe.EntityName1, '''') END AS PayerName, pbe.TaxId AS PayerTIN,
    r.Id AS RecipientId, frm.FormId, frm.ClientId, bus.TaxId AS TIN,
    bus.PersNameFirst AS FirstName, bus.PersNameLast AS LastName, bus.EntityName2 AS CompanyName, frm.Corrected AS IsCorrected
FROM (
    SELECT ''1098'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098 WHERE p.FormKey = ''1098''
    UNION ALL
    SELECT ''1098E'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098E.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098E.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098E WHERE p.FormKey = ''1098E''
    UNION ALL
    SELECT ''1098T'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1098t.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1098t.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1098t WHERE p.FormKey = ''1098T''
    UNION ALL
    SELECT ''1099A'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099A.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099A.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099A WHERE p.FormKey = ''1099A''
    UNION ALL
    SELECT ''1099B'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099b.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099b.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099b WHERE p.FormKey = ''1099B''
    UNION ALL
    SELECT ''1099C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099c.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099c.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099c WHERE p.FormKey = ''1099C''
    UNION ALL
    SELECT ''1099CAP'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Cap.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Cap.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Cap WHERE p.FormKey = ''1099CAP''
    UNION ALL
    SELECT ''1099DIV'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Div.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Div.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Div WHERE p.FormKey = ''1099DIV''
    UNION ALL
    SELECT ''1099G'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099G.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099G.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099G WHERE p.FormKey = ''1099G''
    UNION ALL
    SELECT ''1099INT'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Int.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Int.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Int WHERE p.FormKey = ''1099INT''
    UNION ALL
    SELECT ''1099LTC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Ltc.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Ltc.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Ltc WHERE p.FormKey = ''1099LTC''
    UNION ALL
    SELECT ''1099MISC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Misc.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Misc.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Misc WHERE p.FormKey = ''1099MISC''
    UNION ALL
    SELECT ''1099NEC'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Nec.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Nec.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Nec WHERE p.FormKey = ''1099NEC''
    UNION ALL
    SELECT ''1099OID'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Oid.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Oid.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Oid WHERE p.FormKey = ''1099OID''
    UNION ALL
    SELECT ''1099PATR'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Patr.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Patr.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Patr WHERE p.FormKey = ''1099PATR''
    UNION ALL
    SELECT ''1099Q'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Q.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Q.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Q WHERE p.FormKey = ''1099Q''
    UNION ALL
    SELECT ''1099R'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099R.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099R.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099R WHERE p.FormKey = ''1099R''
    UNION ALL
    SELECT ''1099S'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099S.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099S.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099S WHERE p.FormKey = ''1099S''
    UNION ALL
    SELECT ''1099SA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1099Sa.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1099Sa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1099Sa WHERE p.FormKey = ''1099SA''
    UNION ALL
    SELECT ''3921'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData3921.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData3921.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData3921 WHERE p.FormKey = ''3921''
    UNION ALL
    SELECT ''3922'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData3922.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData3922.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData3922 WHERE p.FormKey = ''3922''
    UNION ALL
    SELECT ''5498'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498 WHERE p.FormKey = ''5498''
    UNION ALL
    SELECT ''5498ESA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498Esa.IsEFIle, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498Esa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498Esa WHERE p.FormKey = ''5498ESA''
    UNION ALL
    SELECT ''5498SA'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData5498Sa.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData5498Sa.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData5498Sa WHERE p.FormKey = ''5498SA''
    UNION ALL
    SELECT ''W2'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2 WHERE p.FormKey = ''W2''
    UNION ALL
    SELECT ''W2C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2c.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2c.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2c WHERE p.FormKey = ''W2C''
    UNION ALL
    SELECT ''W2G'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormDataW2g.IsEfile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormDataW2g.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormDataW2g WHERE p.FormKey = ''W2G''
    UNION ALL
    SELECT ''1095B'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1095B.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1095B.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1095B WHERE p.FormKey = ''1095B''
    UNION ALL
    SELECT ''1095C'' AS FormType, Id AS FormId, RecipientId, ClientId, (lower(coalesce(IrsFormData1095C.IsEFile, 0)) IN (''1'', ''true'')) AS EFiled, (lower(coalesce(IrsFormData1095C.IsCorrected, 0)) IN (''1'', ''true'')) AS Corrected FROM p, IrsFormData1095C WHERE p.FormKey = ''1095C''
) frm
INNER JOIN Recipient r ON r.Id = frm.RecipientId
INNER JOIN Filer f ON f.Id = r.FilerId
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId
WHERE frm.EFiled = 1 AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR f.Id = @FilterId)
ORDER BY f.Id, bus.TaxId, frm.ClientId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetTaxDataByRecipient', '
SELECT v.* FROM viewForm1098PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1098ePerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098E'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1098tPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098T'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099aPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099A'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099bPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099B'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099cPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099C'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099CapPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099CAP'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099divPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099DIV'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099gPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099G'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099intPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099INT'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099LtcPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099LTC'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099miscPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099MISC'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099NecPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099NEC'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099OidPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099OID'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099PatrPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099PATR'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099qPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099Q'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099rPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099R'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099sPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099S'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1099SaPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099SA'' AND v.Id = @FormId;
SELECT v.* FROM viewForm3921PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''3921'' AND v.Id = @FormId;
SELECT v.* FROM viewForm3922PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''3922'' AND v.Id = @FormId;
SELECT v.* FROM viewForm5498PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498'' AND v.Id = @FormId;
SELECT v.* FROM viewForm5498EsaPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498ESA'' AND v.Id = @FormId;
SELECT v.* FROM viewForm5498SaPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498SA'' AND v.Id = @FormId;
SELECT v.* FROM viewFormW2PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2'' AND v.Id = @FormId;
SELECT v.* FROM viewFormW2gPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2G'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1095BPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1095B'' AND v.Id = @FormId;
SELECT v.* FROM viewForm1095CPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1095C'' AND v.Id = @FormId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetTaxDataByFilter', '
SELECT v.* FROM viewForm1098PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1098ePerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098E'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1098tPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1098T'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099aPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099A'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099bPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099B'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099cPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099C'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099CapPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099CAP'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099divPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099DIV'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099gPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099G'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099intPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099INT'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099LtcPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099LTC'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099miscPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099MISC'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099NecPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099NEC'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099OidPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099OID'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFIle, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099PatrPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099PATR'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099qPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099Q'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099rPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099R'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099sPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099S'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1099SaPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1099SA'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm3921PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''3921'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFIle, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm3922PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''3922'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm5498PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm5498EsaPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498ESA'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFIle, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm5498SaPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''5498SA'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewFormW2PerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewFormW2gPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''W2G'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEfile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1095BPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1095B'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));
SELECT v.* FROM viewForm1095CPerRecipientPerFiler v WHERE replace(replace(replace(upper(@FormType), ''-'', ''''), '' '', ''''), ''IRSFORMDATA'', '''') = ''1095C'' AND (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId) AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(v.IsEFile, 0)) IN (''1'', ''true'')) = CAST(@IsEfile AS INTEGER));');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetTaxData1094CByFilter', '
SELECT v.* FROM viewForm1094CPerRecipientPerFiler v
WHERE (CAST(coalesce(@FilterId, '''') AS TEXT) IN ('''', ''0'') OR v.CompFedId = @FilterId);');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetTemplateRelation', '
SELECT NULL AS FormType, NULL AS FormBoxName, NULL AS ExcelHeader WHERE 0;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3TaxDataForPrinting', '
SELECT f.Id AS FilerId, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2, pbe.AddressStreetLine1, pbe.AddressStreetLine2,
    pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode, pbe.AddressCountryCode, pbe.CompContactName, pbe.CompContactEmail,
    pbe.Phone, pbe.Fax, pbe.CompKindOfPayer, pbe.CompKindOfEmployer, pbe.CompOfficeCode,
    w3.TotalW2, w3.ControlNo, w3.EmployerContactPerson, w3.EmployerPhoneNum, w3.OfficeOnly, w3.EmployerFaxNum, w3.EmployerEmailAddress, w3.IsSickPay, w3.KindOfPayer, w3.KindOfEmployer, w3.Establishment, w3.ThirdPartySickPay, w3.AmtThirdPartyIncomeTax, w3.OtherEIN, w3.Box12Amt, w3.b941, w3.b943, w3.b944, w3.bMilitary, w3.bCT1, w3.bMedicare, w3.bHousehold, w3.bNoneApply, w3.b501c, w3.bStateLocal, w3.bNon501c, w3.bFederal,
    NULL AS StateCode, NULL AS StateId,
    count(w.Id) AS TotalForms,
    coalesce(sum(w.AmtWages), 0) AS SumWages,
    coalesce(sum(w.AmtFedIncomeTWH), 0) AS SumFedIncomeTWH,
    coalesce(sum(w.AmtSSWages), 0) AS SumSSWages,
    coalesce(sum(w.AmtSSTWH), 0) AS SumSSTWH,
    coalesce(sum(w.AmtMedicareWagesTips), 0) AS SumMedicareWagesTips,
    coalesce(sum(w.AmtMedicareTWH), 0) AS SumMedicareTWH,
    coalesce(sum(w.AmtSSTips), 0) AS SumSSTips,
    coalesce(sum(w.AmtAllocatedTips), 0) AS SumAllocatedTips,
    coalesce(sum(w.AmtDependentCareBenefits), 0) AS SumDependentCareBenefits,
    coalesce(sum(w.AmtNonqualifiedPlans), 0) AS SumNonqualifiedPlans,
    coalesce(sum(CASE WHEN upper(w.CodeA) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtA, 0) ELSE 0 END + CASE WHEN upper(w.CodeB) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtB, 0) ELSE 0 END + CASE WHEN upper(w.CodeC) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtC, 0) ELSE 0 END + CASE WHEN upper(w.CodeD) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtD, 0) ELSE 0 END), 0) AS SumDeferredCompensation,
    max((lower(coalesce(w.IsThirdPartySickPay, 0)) IN (''1'', ''true''))) AS IsThirdPartySickPay,
    coalesce(sum(coalesce(w.AmtStateWages1, 0) + coalesce(w.AmtStateWages2, 0)), 0) AS SumStateWages,
    coalesce(sum(coalesce(w.AmtStateIncome1, 0) + coalesce(w.AmtStateIncome2, 0)), 0) AS SumStateIncome,
    coalesce(sum(coalesce(w.AmtLocalWages1, 0) + coalesce(w.AmtLocalWages2, 0)), 0) AS SumLocalWages,
    coalesce(sum(coalesce(w.AmtLocalIncome1, 0) + coalesce(w.AmtLocalIncome2, 0)), 0) AS SumLocalIncome
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN Recipient r ON r.FilerId = f.Id
LEFT JOIN IrsFormDataW2 w ON w.RecipientId = r.Id AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true''))
LEFT JOIN IrsFormDataW3 w3 ON w3.Id = (SELECT max(Id) FROM IrsFormDataW3 WHERE FilerId = f.Id)
WHERE f.Id = @FilerId
GROUP BY f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3TaxDataByFiler', '
SELECT f.Id AS FilerId, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2, pbe.AddressStreetLine1, pbe.AddressStreetLine2,
    pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode, pbe.AddressCountryCode, pbe.CompContactName, pbe.CompContactEmail,
    pbe.Phone, pbe.Fax, pbe.CompKindOfPayer, pbe.CompKindOfEmployer, pbe.CompOfficeCode,
    w3.TotalW2, w3.ControlNo, w3.EmployerContactPerson, w3.EmployerPhoneNum, w3.OfficeOnly, w3.EmployerFaxNum, w3.EmployerEmailAddress, w3.IsSickPay, w3.KindOfPayer, w3.KindOfEmployer, w3.Establishment, w3.ThirdPartySickPay, w3.AmtThirdPartyIncomeTax, w3.OtherEIN, w3.Box12Amt, w3.b941, w3.b943, w3.b944, w3.bMilitary, w3.bCT1, w3.bMedicare, w3.bHousehold, w3.bNoneApply, w3.b501c, w3.bStateLocal, w3.bNon501c, w3.bFederal,
    NULL AS StateCode, NULL AS StateId,
    count(w.Id) AS TotalForms,
    coalesce(sum(w.AmtWages), 0) AS SumWages,
    coalesce(sum(w.AmtFedIncomeTWH), 0) AS SumFedIncomeTWH,
    coalesce(sum(w.AmtSSWages), 0) AS SumSSWages,
    coalesce(sum(w.AmtSSTWH), 0) AS SumSSTWH,
    coalesce(sum(w.AmtMedicareWagesTips), 0) AS SumMedicareWagesTips,
    coalesce(sum(w.AmtMedicareTWH), 0) AS SumMedicareTWH,
    coalesce(sum(w.AmtSSTips), 0) AS SumSSTips,
    coalesce(sum(w.AmtAllocatedTips), 0) AS SumAllocatedTips,
    coalesce(sum(w.AmtDependentCareBenefits), 0) AS SumDependentCareBenefits,
    coalesce(sum(w.AmtNonqualifiedPlans), 0) AS SumNonqualifiedPlans,
    coalesce(sum(CASE WHEN upper(w.CodeA) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtA, 0) ELSE 0 END + CASE WHEN upper(w.CodeB) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtB, 0) ELSE 0 END + CASE WHEN upper(w.CodeC) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtC, 0) ELSE 0 END + CASE WHEN upper(w.CodeD) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtD, 0) ELSE 0 END), 0) AS SumDeferredCompensation,
    max((lower(coalesce(w.IsThirdPartySickPay, 0)) IN (''1'', ''true''))) AS IsThirdPartySickPay,
    coalesce(sum(coalesce(w.AmtStateWages1, 0) + coalesce(w.AmtStateWages2, 0)), 0) AS SumStateWages,
    coalesce(sum(coalesce(w.AmtStateIncome1, 0) + coalesce(w.AmtStateIncome2, 0)), 0) AS SumStateIncome,
    coalesce(sum(coalesce(w.AmtLocalWages1, 0) + coalesce(w.AmtLocalWages2, 0)), 0) AS SumLocalWages,
    coalesce(sum(coalesce(w.AmtLocalIncome1, 0) + coalesce(w.AmtLocalIncome2, 0)), 0) AS SumLocalIncome
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN Recipient r ON r.FilerId = f.Id
LEFT JOIN IrsFormDataW2 w ON w.RecipientId = r.Id AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(w.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER))
LEFT JOIN IrsFormDataW3 w3 ON w3.Id = (SELECT max(Id) FROM IrsFormDataW3 WHERE FilerId = f.Id)
WHERE f.Id = @FilerId
GROUP BY f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3TaxDataByFilerByState', '
SELECT f.Id AS FilerId, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2, pbe.AddressStreetLine1, pbe.AddressStreetLine2,
    pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode, pbe.AddressCountryCode, pbe.CompContactName, pbe.CompContactEmail,
    pbe.Phone, pbe.Fax, pbe.CompKindOfPayer, pbe.CompKindOfEmployer, pbe.CompOfficeCode,
    w3.TotalW2, w3.ControlNo, w3.EmployerContactPerson, w3.EmployerPhoneNum, w3.OfficeOnly, w3.EmployerFaxNum, w3.EmployerEmailAddress, w3.IsSickPay, w3.KindOfPayer, w3.KindOfEmployer, w3.Establishment, w3.ThirdPartySickPay, w3.AmtThirdPartyIncomeTax, w3.OtherEIN, w3.Box12Amt, w3.b941, w3.b943, w3.b944, w3.bMilitary, w3.bCT1, w3.bMedicare, w3.bHousehold, w3.bNoneApply, w3.b501c, w3.bStateLocal, w3.bNon501c, w3.bFederal,
    upper(@StateCode) AS StateCode, @Stateid AS StateId,
    count(w.Id) AS TotalForms,
    coalesce(sum(w.AmtWages), 0) AS SumWages,
    coalesce(sum(w.AmtFedIncomeTWH), 0) AS SumFedIncomeTWH,
    coalesce(sum(w.AmtSSWages), 0) AS SumSSWages,
    coalesce(sum(w.AmtSSTWH), 0) AS SumSSTWH,
    coalesce(sum(w.AmtMedicareWagesTips), 0) AS SumMedicareWagesTips,
    coalesce(sum(w.AmtMedicareTWH), 0) AS SumMedicareTWH,
    coalesce(sum(w.AmtSSTips), 0) AS SumSSTips,
    coalesce(sum(w.AmtAllocatedTips), 0) AS SumAllocatedTips,
    coalesce(sum(w.AmtDependentCareBenefits), 0) AS SumDependentCareBenefits,
    coalesce(sum(w.AmtNonqualifiedPlans), 0) AS SumNonqualifiedPlans,
    coalesce(sum(CASE WHEN upper(w.CodeA) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtA, 0) ELSE 0 END + CASE WHEN upper(w.CodeB) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtB, 0) ELSE 0 END + CASE WHEN upper(w.CodeC) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtC, 0) ELSE 0 END + CASE WHEN upper(w.CodeD) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtD, 0) ELSE 0 END), 0) AS SumDeferredCompensation,
    max((lower(coalesce(w.IsThirdPartySickPay, 0)) IN (''1'', ''true''))) AS IsThirdPartySickPay,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId1 = @Stateid) THEN coalesce(w.AmtStateWages1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId2 = @Stateid) THEN coalesce(w.AmtStateWages2, 0) ELSE 0 END), 0) AS SumStateWages,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId1 = @Stateid) THEN coalesce(w.AmtStateIncome1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId2 = @Stateid) THEN coalesce(w.AmtStateIncome2, 0) ELSE 0 END), 0) AS SumStateIncome,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId1 = @Stateid) THEN coalesce(w.AmtLocalWages1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId2 = @Stateid) THEN coalesce(w.AmtLocalWages2, 0) ELSE 0 END), 0) AS SumLocalWages,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId1 = @Stateid) THEN coalesce(w.AmtLocalIncome1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId2 = @Stateid) THEN coalesce(w.AmtLocalIncome2, 0) ELSE 0 END), 0) AS SumLocalIncome
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN Recipient r ON r.FilerId = f.Id
LEFT JOIN IrsFormDataW2 w ON w.RecipientId = r.Id AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(w.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER)) AND (upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId1 = @Stateid) OR upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@Stateid, '''') = '''' OR w.StateId2 = @Stateid))
LEFT JOIN IrsFormDataW3 w3 ON w3.Id = (SELECT max(Id) FROM IrsFormDataW3 WHERE FilerId = f.Id)
WHERE f.Id = @FilerId
GROUP BY f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3TaxDataByFilerByStateForPrinting', '
SELECT f.Id AS FilerId, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2, pbe.AddressStreetLine1, pbe.AddressStreetLine2,
    pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode, pbe.AddressCountryCode, pbe.CompContactName, pbe.CompContactEmail,
    pbe.Phone, pbe.Fax, pbe.CompKindOfPayer, pbe.CompKindOfEmployer, pbe.CompOfficeCode,
    w3.TotalW2, w3.ControlNo, w3.EmployerContactPerson, w3.EmployerPhoneNum, w3.OfficeOnly, w3.EmployerFaxNum, w3.EmployerEmailAddress, w3.IsSickPay, w3.KindOfPayer, w3.KindOfEmployer, w3.Establishment, w3.ThirdPartySickPay, w3.AmtThirdPartyIncomeTax, w3.OtherEIN, w3.Box12Amt, w3.b941, w3.b943, w3.b944, w3.bMilitary, w3.bCT1, w3.bMedicare, w3.bHousehold, w3.bNoneApply, w3.b501c, w3.bStateLocal, w3.bNon501c, w3.bFederal,
    upper(@StateCode) AS StateCode, @StateId AS StateId,
    count(w.Id) AS TotalForms,
    coalesce(sum(w.AmtWages), 0) AS SumWages,
    coalesce(sum(w.AmtFedIncomeTWH), 0) AS SumFedIncomeTWH,
    coalesce(sum(w.AmtSSWages), 0) AS SumSSWages,
    coalesce(sum(w.AmtSSTWH), 0) AS SumSSTWH,
    coalesce(sum(w.AmtMedicareWagesTips), 0) AS SumMedicareWagesTips,
    coalesce(sum(w.AmtMedicareTWH), 0) AS SumMedicareTWH,
    coalesce(sum(w.AmtSSTips), 0) AS SumSSTips,
    coalesce(sum(w.AmtAllocatedTips), 0) AS SumAllocatedTips,
    coalesce(sum(w.AmtDependentCareBenefits), 0) AS SumDependentCareBenefits,
    coalesce(sum(w.AmtNonqualifiedPlans), 0) AS SumNonqualifiedPlans,
    coalesce(sum(CASE WHEN upper(w.CodeA) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtA, 0) ELSE 0 END + CASE WHEN upper(w.CodeB) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtB, 0) ELSE 0 END + CASE WHEN upper(w.CodeC) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtC, 0) ELSE 0 END + CASE WHEN upper(w.CodeD) IN (''D'', ''E'', ''F'', ''G'', ''H'', ''S'', ''Y'', ''AA'', ''BB'', ''EE'') THEN coalesce(w.AmtD, 0) ELSE 0 END), 0) AS SumDeferredCompensation,
    max((lower(coalesce(w.IsThirdPartySickPay, 0)) IN (''1'', ''true''))) AS IsThirdPartySickPay,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId1 = @StateId) THEN coalesce(w.AmtStateWages1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId2 = @StateId) THEN coalesce(w.AmtStateWages2, 0) ELSE 0 END), 0) AS SumStateWages,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId1 = @StateId) THEN coalesce(w.AmtStateIncome1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId2 = @StateId) THEN coalesce(w.AmtStateIncome2, 0) ELSE 0 END), 0) AS SumStateIncome,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId1 = @StateId) THEN coalesce(w.AmtLocalWages1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId2 = @StateId) THEN coalesce(w.AmtLocalWages2, 0) ELSE 0 END), 0) AS SumLocalWages,
    coalesce(sum(CASE WHEN upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId1 = @StateId) THEN coalesce(w.AmtLocalIncome1, 0) ELSE 0 END + CASE WHEN upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId2 = @StateId) THEN coalesce(w.AmtLocalIncome2, 0) ELSE 0 END), 0) AS SumLocalIncome
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN Recipient r ON r.FilerId = f.Id
LEFT JOIN IrsFormDataW2 w ON w.RecipientId = r.Id AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND (upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId1 = @StateId) OR upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId2 = @StateId))
LEFT JOIN IrsFormDataW3 w3 ON w3.Id = (SELECT max(Id) FROM IrsFormDataW3 WHERE FilerId = f.Id)
WHERE f.Id = @FilerId
GROUP BY f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3TaxStatesByFiler', '
SELECT StateCode, StateId, sum(StateWages) AS StateWages, sum(StateIncome) AS StateTax, sum(LocalWages) AS LocalWages, sum(LocalIncome) AS LocalTax
FROM (
    SELECT upper(w.StateCode1) AS StateCode, w.StateId1 AS StateId, coalesce(w.AmtStateWages1, 0) AS StateWages, coalesce(w.AmtStateIncome1, 0) AS StateIncome,
        coalesce(w.AmtLocalWages1, 0) AS LocalWages, coalesce(w.AmtLocalIncome1, 0) AS LocalIncome
    FROM IrsFormDataW2 w INNER JOIN Recipient r ON r.Id = w.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND coalesce(w.StateCode1, '''') <> '''' AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(w.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER))
    UNION ALL
    SELECT upper(w.StateCode2), w.StateId2, coalesce(w.AmtStateWages2, 0), coalesce(w.AmtStateIncome2, 0),
        coalesce(w.AmtLocalWages2, 0), coalesce(w.AmtLocalIncome2, 0)
    FROM IrsFormDataW2 w INNER JOIN Recipient r ON r.Id = w.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND coalesce(w.StateCode2, '''') <> '''' AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(w.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER))
)
GROUP BY StateCode, StateId
ORDER BY StateCode, StateId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3TaxStatesForPrinting', '
SELECT StateCode, StateId, sum(StateWages) AS StateWagesTotal, sum(StateIncome) AS StateIncomeTotal, sum(LocalWages) AS LocalWagesTotal, sum(LocalIncome) AS LocalIncomeTotal
FROM (
    SELECT upper(w.StateCode1) AS StateCode, w.StateId1 AS StateId, coalesce(w.AmtStateWages1, 0) AS StateWages, coalesce(w.AmtStateIncome1, 0) AS StateIncome,
        coalesce(w.AmtLocalWages1, 0) AS LocalWages, coalesce(w.AmtLocalIncome1, 0) AS LocalIncome
    FROM IrsFormDataW2 w INNER JOIN Recipient r ON r.Id = w.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND coalesce(w.StateCode1, '''') <> '''' AND upper(w.StateCode1) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId1 = @StateId)
    UNION ALL
    SELECT upper(w.StateCode2), w.StateId2, coalesce(w.AmtStateWages2, 0), coalesce(w.AmtStateIncome2, 0),
        coalesce(w.AmtLocalWages2, 0), coalesce(w.AmtLocalIncome2, 0)
    FROM IrsFormDataW2 w INNER JOIN Recipient r ON r.Id = w.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(w.IsVoid, 0)) IN (''1'', ''true'')) AND coalesce(w.StateCode2, '''') <> '''' AND upper(w.StateCode2) = upper(@StateCode) AND (coalesce(@StateId, '''') = '''' OR w.StateId2 = @StateId)
)
GROUP BY StateCode, StateId
ORDER BY StateCode, StateId;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3CTaxDataByYearForPrinting', '
SELECT f.Id AS FilerId, @YearCorrected AS YearCorrected, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode, pbe.AddressCountryCode,
    pbe.CompContactName, pbe.CompContactEmail, pbe.Phone, pbe.Fax, pbe.CompKindOfPayer, pbe.CompKindOfEmployer, pbe.CompOfficeCode,
    w3c.TotalW2C, w3c.IsSickPay, w3c.EmployerContactPerson, w3c.EmployerPhoneNum, w3c.OfficeOnly, w3c.EmployerFaxNum, w3c.EmployerEmailAddress, w3c.KindOfPayer, w3c.KindOfEmployer, w3c.EinCorrected, w3c.EinReported, w3c.ThirdPartyTaxReported, w3c.ThirdPartyTaxCorrect, w3c.EstablishmentReported, w3c.EstablishmentCorrected, w3c.Explanation1, w3c.Explanation2, w3c.IsYes, w3c.IsNo, w3c.ReturnDate, w3c.Box12AmtReported, w3c.Box12AmtCorrected,
    count(c.Id) AS TotalForms,
    coalesce(sum(c.WagesReported), 0) AS SumWagesReported,
    coalesce(sum(c.WagesCorrect), 0) AS SumWagesCorrect,
    coalesce(sum(c.FederalTaxReported), 0) AS SumFederalTaxReported,
    coalesce(sum(c.FederalTaxCorrect), 0) AS SumFederalTaxCorrect,
    coalesce(sum(c.SSwagesReported), 0) AS SumSSwagesReported,
    coalesce(sum(c.SSwagesCorrect), 0) AS SumSSwagesCorrect,
    coalesce(sum(c.SStaxReported), 0) AS SumSStaxReported,
    coalesce(sum(c.SStaxCorrect), 0) AS SumSStaxCorrect,
    coalesce(sum(c.MedicareWagesReported), 0) AS SumMedicareWagesReported,
    coalesce(sum(c.MedicareWagesCorrect), 0) AS SumMedicareWagesCorrect,
    coalesce(sum(c.MedicareTaxReported), 0) AS SumMedicareTaxReported,
    coalesce(sum(c.MedicareTaxCorrect), 0) AS SumMedicareTaxCorrect,
    coalesce(sum(c.SStipsReported), 0) AS SumSStipsReported,
    coalesce(sum(c.SStipsCorrect), 0) AS SumSStipsCorrect,
    coalesce(sum(c.AllocatedTipsReported), 0) AS SumAllocatedTipsReported,
    coalesce(sum(c.AllocatedTipsCorrect), 0) AS SumAllocatedTipsCorrect,
    coalesce(sum(c.DependentCareReported), 0) AS SumDependentCareReported,
    coalesce(sum(c.DependentCareCorrect), 0) AS SumDependentCareCorrect,
    coalesce(sum(c.NonqualifiedPlansReported), 0) AS SumNonqualifiedPlansReported,
    coalesce(sum(c.NonqualifiedPlansCorrect), 0) AS SumNonqualifiedPlansCorrect,
    coalesce(sum(coalesce(c.AmtStateWages1Reported, 0) + coalesce(c.AmtStateWages2Reported, 0)), 0) AS SumStateWagesReported,
    coalesce(sum(coalesce(c.AmtStateWages1Correct, 0) + coalesce(c.AmtStateWages2Correct, 0)), 0) AS SumStateWagesCorrect,
    coalesce(sum(coalesce(c.AmtStateTax1Reported, 0) + coalesce(c.AmtStateTax2Reported, 0)), 0) AS SumStateTaxReported,
    coalesce(sum(coalesce(c.AmtStateTax1Correct, 0) + coalesce(c.AmtStateTax2Correct, 0)), 0) AS SumStateTaxCorrect,
    coalesce(sum(coalesce(c.AmtLocalWages1Reported, 0) + coalesce(c.AmtLocalWages2Reported, 0)), 0) AS SumLocalWagesReported,
    coalesce(sum(coalesce(c.AmtLocalWages1Correct, 0) + coalesce(c.AmtLocalWages2Correct, 0)), 0) AS SumLocalWagesCorrect,
    coalesce(sum(coalesce(c.AmtLocalTax1Reported, 0) + coalesce(c.AmtLocalTax2Reported, 0)), 0) AS SumLocalTaxReported,
    coalesce(sum(coalesce(c.AmtLocalTax1Correct, 0) + coalesce(c.AmtLocalTax2Correct, 0)), 0) AS SumLocalTaxCorrect
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN Recipient r ON r.FilerId = f.Id
LEFT JOIN IrsFormDataW2c c ON c.RecipientId = r.Id AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true''))
    AND (coalesce(@YearCorrected, '''') = '''' OR c.YearCorrected = @YearCorrected)
LEFT JOIN IrsFormDataW3c w3c ON w3c.Id = (SELECT max(Id) FROM IrsFormDataW3c WHERE FilerId = f.Id AND YearCorrected = @YearCorrected)
WHERE f.Id = @FilerId
GROUP BY f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3CTaxDataForPrinting', '
SELECT f.Id AS FilerId, @YearCorrected AS YearCorrected, pbe.TaxId, pbe.IsTaxIdSSN, pbe.EntityName1, pbe.EntityName2,
    pbe.AddressStreetLine1, pbe.AddressStreetLine2, pbe.AddressCity, pbe.AddressStateOrProvince, pbe.AddressPostalCode, pbe.AddressCountryCode,
    pbe.CompContactName, pbe.CompContactEmail, pbe.Phone, pbe.Fax, pbe.CompKindOfPayer, pbe.CompKindOfEmployer, pbe.CompOfficeCode,
    w3c.TotalW2C, w3c.IsSickPay, w3c.EmployerContactPerson, w3c.EmployerPhoneNum, w3c.OfficeOnly, w3c.EmployerFaxNum, w3c.EmployerEmailAddress, w3c.KindOfPayer, w3c.KindOfEmployer, w3c.EinCorrected, w3c.EinReported, w3c.ThirdPartyTaxReported, w3c.ThirdPartyTaxCorrect, w3c.EstablishmentReported, w3c.EstablishmentCorrected, w3c.Explanation1, w3c.Explanation2, w3c.IsYes, w3c.IsNo, w3c.ReturnDate, w3c.Box12AmtReported, w3c.Box12AmtCorrected,
    upper(@StateCodeReported) AS StateCodeReported, @StateIdReported AS StateIdReported, upper(@StateCodeCorrect) AS StateCodeCorrect, @StateIdCorrect AS StateIdCorrect,
    count(c.Id) AS TotalForms,
    coalesce(sum(c.WagesReported), 0) AS SumWagesReported,
    coalesce(sum(c.WagesCorrect), 0) AS SumWagesCorrect,
    coalesce(sum(c.FederalTaxReported), 0) AS SumFederalTaxReported,
    coalesce(sum(c.FederalTaxCorrect), 0) AS SumFederalTaxCorrect,
    coalesce(sum(c.SSwagesReported), 0) AS SumSSwagesReported,
    coalesce(sum(c.SSwagesCorrect), 0) AS SumSSwagesCorrect,
    coalesce(sum(c.SStaxReported), 0) AS SumSStaxReported,
    coalesce(sum(c.SStaxCorrect), 0) AS SumSStaxCorrect,
    coalesce(sum(c.MedicareWagesReported), 0) AS SumMedicareWagesReported,
    coalesce(sum(c.MedicareWagesCorrect), 0) AS SumMedicareWagesCorrect,
    coalesce(sum(c.MedicareTaxReported), 0) AS SumMedicareTaxReported,
    coalesce(sum(c.MedicareTaxCorrect), 0) AS SumMedicareTaxCorrect,
    coalesce(sum(c.SStipsReported), 0) AS SumSStipsReported,
    coalesce(sum(c.SStipsCorrect), 0) AS SumSStipsCorrect,
    coalesce(sum(c.AllocatedTipsReported), 0) AS SumAllocatedTipsReported,
    coalesce(sum(c.AllocatedTipsCorrect), 0) AS SumAllocatedTipsCorrect,
    coalesce(sum(c.DependentCareReported), 0) AS SumDependentCareReported,
    coalesce(sum(c.DependentCareCorrect), 0) AS SumDependentCareCorrect,
    coalesce(sum(c.NonqualifiedPlansReported), 0) AS SumNonqualifiedPlansReported,
    coalesce(sum(c.NonqualifiedPlansCorrect), 0) AS SumNonqualifiedPlansCorrect,
    coalesce(sum(CASE WHEN upper(c.StateCode1Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId1Reported = @StateIdReported) THEN coalesce(c.AmtStateWages1Reported, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId2Reported = @StateIdReported) THEN coalesce(c.AmtStateWages2Reported, 0) ELSE 0 END), 0) AS SumStateWagesReported,
    coalesce(sum(CASE WHEN upper(c.StateCode1Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId1Correct = @StateIdCorrect) THEN coalesce(c.AmtStateWages1Correct, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId2Correct = @StateIdCorrect) THEN coalesce(c.AmtStateWages2Correct, 0) ELSE 0 END), 0) AS SumStateWagesCorrect,
    coalesce(sum(CASE WHEN upper(c.StateCode1Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId1Reported = @StateIdReported) THEN coalesce(c.AmtStateTax1Reported, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId2Reported = @StateIdReported) THEN coalesce(c.AmtStateTax2Reported, 0) ELSE 0 END), 0) AS SumStateTaxReported,
    coalesce(sum(CASE WHEN upper(c.StateCode1Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId1Correct = @StateIdCorrect) THEN coalesce(c.AmtStateTax1Correct, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId2Correct = @StateIdCorrect) THEN coalesce(c.AmtStateTax2Correct, 0) ELSE 0 END), 0) AS SumStateTaxCorrect,
    coalesce(sum(CASE WHEN upper(c.StateCode1Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId1Reported = @StateIdReported) THEN coalesce(c.AmtLocalWages1Reported, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId2Reported = @StateIdReported) THEN coalesce(c.AmtLocalWages2Reported, 0) ELSE 0 END), 0) AS SumLocalWagesReported,
    coalesce(sum(CASE WHEN upper(c.StateCode1Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId1Correct = @StateIdCorrect) THEN coalesce(c.AmtLocalWages1Correct, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId2Correct = @StateIdCorrect) THEN coalesce(c.AmtLocalWages2Correct, 0) ELSE 0 END), 0) AS SumLocalWagesCorrect,
    coalesce(sum(CASE WHEN upper(c.StateCode1Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId1Reported = @StateIdReported) THEN coalesce(c.AmtLocalTax1Reported, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId2Reported = @StateIdReported) THEN coalesce(c.AmtLocalTax2Reported, 0) ELSE 0 END), 0) AS SumLocalTaxReported,
    coalesce(sum(CASE WHEN upper(c.StateCode1Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId1Correct = @StateIdCorrect) THEN coalesce(c.AmtLocalTax1Correct, 0) ELSE 0 END + CASE WHEN upper(c.StateCode2Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId2Correct = @StateIdCorrect) THEN coalesce(c.AmtLocalTax2Correct, 0) ELSE 0 END), 0) AS SumLocalTaxCorrect
FROM Filer f
INNER JOIN BusinessEntity pbe ON pbe.Id = f.FilerEntityId
LEFT JOIN Recipient r ON r.FilerId = f.Id
LEFT JOIN IrsFormDataW2c c ON c.RecipientId = r.Id AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true''))
    AND (coalesce(@YearCorrected, '''') = '''' OR c.YearCorrected = @YearCorrected) AND (coalesce(@StateCodeCorrect, '''') = '''' OR upper(c.StateCode1Correct) = upper(@StateCodeCorrect) OR upper(c.StateCode2Correct) = upper(@StateCodeCorrect) OR upper(c.StateCode1Reported) = upper(@StateCodeReported) OR upper(c.StateCode2Reported) = upper(@StateCodeReported))
LEFT JOIN IrsFormDataW3c w3c ON w3c.Id = (SELECT max(Id) FROM IrsFormDataW3c WHERE FilerId = f.Id AND YearCorrected = @YearCorrected)
WHERE f.Id = @FilerId
GROUP BY f.Id;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3cTaxStatesByFiler', '
SELECT StateCodeReported, StateIdReported, StateCodeCorrect, StateIdCorrect,
    sum(SWR) AS StateWagesReported, sum(STR) AS StateTaxReported, sum(LWR) AS LocalWagesReported, sum(LTR) AS LocalTaxReported,
    sum(SWC) AS StateWagesCorrect, sum(STC) AS StateTaxCorrect, sum(LWC) AS LocalWagesCorrect, sum(LTC) AS LocalTaxCorrect
FROM (
    SELECT upper(c.StateCode1Reported) AS StateCodeReported, c.StateId1Reported AS StateIdReported,
        upper(c.StateCode1Correct) AS StateCodeCorrect, c.StateId1Correct AS StateIdCorrect,
        coalesce(c.AmtStateWages1Reported, 0) AS SWR, coalesce(c.AmtStateTax1Reported, 0) AS STR,
        coalesce(c.AmtLocalWages1Reported, 0) AS LWR, coalesce(c.AmtLocalTax1Reported, 0) AS LTR,
        coalesce(c.AmtStateWages1Correct, 0) AS SWC, coalesce(c.AmtStateTax1Correct, 0) AS STC,
        coalesce(c.AmtLocalWages1Correct, 0) AS LWC, coalesce(c.AmtLocalTax1Correct, 0) AS LTC
    FROM IrsFormDataW2c c INNER JOIN Recipient r ON r.Id = c.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(@YearCorrected, '''') = '''' OR c.YearCorrected = @YearCorrected)
      AND (coalesce(c.StateCode1Reported, '''') <> '''' OR coalesce(c.StateCode1Correct, '''') <> '''') AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(c.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER))
    UNION ALL
    SELECT upper(c.StateCode2Reported) AS StateCodeReported, c.StateId2Reported AS StateIdReported,
        upper(c.StateCode2Correct) AS StateCodeCorrect, c.StateId2Correct AS StateIdCorrect,
        coalesce(c.AmtStateWages2Reported, 0) AS SWR, coalesce(c.AmtStateTax2Reported, 0) AS STR,
        coalesce(c.AmtLocalWages2Reported, 0) AS LWR, coalesce(c.AmtLocalTax2Reported, 0) AS LTR,
        coalesce(c.AmtStateWages2Correct, 0) AS SWC, coalesce(c.AmtStateTax2Correct, 0) AS STC,
        coalesce(c.AmtLocalWages2Correct, 0) AS LWC, coalesce(c.AmtLocalTax2Correct, 0) AS LTC
    FROM IrsFormDataW2c c INNER JOIN Recipient r ON r.Id = c.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(@YearCorrected, '''') = '''' OR c.YearCorrected = @YearCorrected)
      AND (coalesce(c.StateCode2Reported, '''') <> '''' OR coalesce(c.StateCode2Correct, '''') <> '''') AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(c.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER))
)
GROUP BY StateCodeReported, StateIdReported, StateCodeCorrect, StateIdCorrect
ORDER BY StateCodeCorrect, StateCodeReported;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3cTaxStatesByFilerForPrint', '
SELECT StateCodeReported, StateIdReported, StateCodeCorrect, StateIdCorrect,
    sum(SWR) AS StateWagesTotalReported, sum(STR) AS StateTaxTotalReported, sum(LWR) AS LocalWagesTotalReported, sum(LTR) AS LocalTaxTotalReported,
    sum(SWC) AS StateWagesTotalCorrect, sum(STC) AS StateTaxTotalCorrect, sum(LWC) AS LocalWagesTotalCorrect, sum(LTC) AS LocalTaxTotalCorrect
FROM (
    SELECT upper(c.StateCode1Reported) AS StateCodeReported, c.StateId1Reported AS StateIdReported,
        upper(c.StateCode1Correct) AS StateCodeCorrect, c.StateId1Correct AS StateIdCorrect,
        coalesce(c.AmtStateWages1Reported, 0) AS SWR, coalesce(c.AmtStateTax1Reported, 0) AS STR,
        coalesce(c.AmtLocalWages1Reported, 0) AS LWR, coalesce(c.AmtLocalTax1Reported, 0) AS LTR,
        coalesce(c.AmtStateWages1Correct, 0) AS SWC, coalesce(c.AmtStateTax1Correct, 0) AS STC,
        coalesce(c.AmtLocalWages1Correct, 0) AS LWC, coalesce(c.AmtLocalTax1Correct, 0) AS LTC
    FROM IrsFormDataW2c c INNER JOIN Recipient r ON r.Id = c.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(@YearCorrected, '''') = '''' OR c.YearCorrected = @YearCorrected)
      AND (coalesce(c.StateCode1Reported, '''') <> '''' OR coalesce(c.StateCode1Correct, '''') <> '''')
      AND (upper(c.StateCode1Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId1Correct = @StateIdCorrect)
        OR upper(c.StateCode1Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId1Reported = @StateIdReported))
    UNION ALL
    SELECT upper(c.StateCode2Reported) AS StateCodeReported, c.StateId2Reported AS StateIdReported,
        upper(c.StateCode2Correct) AS StateCodeCorrect, c.StateId2Correct AS StateIdCorrect,
        coalesce(c.AmtStateWages2Reported, 0) AS SWR, coalesce(c.AmtStateTax2Reported, 0) AS STR,
        coalesce(c.AmtLocalWages2Reported, 0) AS LWR, coalesce(c.AmtLocalTax2Reported, 0) AS LTR,
        coalesce(c.AmtStateWages2Correct, 0) AS SWC, coalesce(c.AmtStateTax2Correct, 0) AS STC,
        coalesce(c.AmtLocalWages2Correct, 0) AS LWC, coalesce(c.AmtLocalTax2Correct, 0) AS LTC
    FROM IrsFormDataW2c c INNER JOIN Recipient r ON r.Id = c.RecipientId
    WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true''))
      AND (coalesce(@YearCorrected, '''') = '''' OR c.YearCorrected = @YearCorrected)
      AND (coalesce(c.StateCode2Reported, '''') <> '''' OR coalesce(c.StateCode2Correct, '''') <> '''')
      AND (upper(c.StateCode2Correct) = upper(@StateCodeCorrect) AND (coalesce(@StateIdCorrect, '''') = '''' OR c.StateId2Correct = @StateIdCorrect)
        OR upper(c.StateCode2Reported) = upper(@StateCodeReported) AND (coalesce(@StateIdReported, '''') = '''' OR c.StateId2Reported = @StateIdReported))
)
GROUP BY StateCodeReported, StateIdReported, StateCodeCorrect, StateIdCorrect
ORDER BY StateCodeCorrect, StateCodeReported;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW3cYearCorrectedByFiler', '
SELECT DISTINCT c.YearCorrected
FROM IrsFormDataW2c c
INNER JOIN Recipient r ON r.Id = c.RecipientId
WHERE r.FilerId = @FilerId AND NOT (lower(coalesce(c.IsVoid, 0)) IN (''1'', ''true'')) AND (coalesce(CAST(@IsNotEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(c.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsNotEfile AS INTEGER)) AND coalesce(c.YearCorrected, '''') <> ''''
ORDER BY c.YearCorrected;');

INSERT INTO StoredProcedure(Name, Body) VALUES ('GetW2CTaxYearByFiler', '
SELECT DISTINCT c.YearCorrected
FROM IrsFormDataW2c c
INNER JOIN Recipient r ON r.Id = c.RecipientId
WHERE r.FilerId = @FilerId AND (coalesce(CAST(@IsEfile AS INTEGER), 2) NOT IN (0, 1) OR (lower(coalesce(c.IsEFile, 0)) IN (''1'', ''true'')) <> CAST(@IsEfile AS INTEGER)) AND coalesce(c.YearCorrected, '''') <> ''''
ORDER BY c.YearCorrected;');
