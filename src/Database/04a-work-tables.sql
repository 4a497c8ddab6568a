-- Work tables read or written by LanraNix.Utilities/QueryBuilder.vb whose names the view-model code does
-- not give. Re-runnable.

-- 1099-S totals work table (QueryBuilder.CreateTemp1099StotalsTable creates the same table).
CREATE TABLE IF NOT EXISTS Temp1099STotals (
   Id INTEGER PRIMARY KEY AUTOINCREMENT,
   FilerId INTEGER,
   TotalForms INTEGER,
   AmtGrossProceeds NUMERIC,
   AmtRealEstateTax NUMERIC,
   AmtCashProceeds NUMERIC,
   AmtDigitalProceeds NUMERIC);
