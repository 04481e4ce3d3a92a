-- End of day: the tables of the modules the ready-for-EOD checks read (one row per item of a
-- branch and business date, with the flag the check looks at), the pay order and FD heads, and
-- the branch's ready status per business date and frequency.
CREATE TABLE CSH_tCashier (BrId TEXT, BusnsDt TEXT, CashierId TEXT, Closed TEXT);
CREATE TABLE CSH_tVault (BrId TEXT, BusnsDt TEXT, VaultId TEXT, Closed TEXT);
CREATE TABLE SAM_tInwardDoc (BrId TEXT, BusnsDt TEXT, DocId TEXT, Pending TEXT, ChlnPrinted TEXT);
CREATE TABLE DEP_tEODValidn (BrId TEXT, BusnsDt TEXT, AcctId TEXT, PrdType TEXT, Valid TEXT);
CREATE TABLE DEP_tDDCPosting (BrId TEXT, BusnsDt TEXT, AcctId TEXT, Posted TEXT);
CREATE TABLE SAM_tSundry (BrId TEXT, BusnsDt TEXT, SundryId TEXT, OsAmt REAL);
CREATE TABLE IIF_tIBTTxn (BrId TEXT, BusnsDt TEXT, IBTTxnId TEXT, Pending TEXT);
CREATE TABLE IIF_tClearing (BrId TEXT, BusnsDt TEXT, BatchId TEXT, ClrType TEXT, Closed TEXT);
CREATE TABLE FAM_tDepreciation (BrId TEXT, BusnsDt TEXT, AssetId TEXT, Posted TEXT);
CREATE TABLE REM_tPayOrderFDHead (GLHeadId TEXT PRIMARY KEY, HeadKind TEXT);
CREATE TABLE FAS_tBrEODStatus (BrId TEXT, BusnsDt TEXT, Freq TEXT, Ready TEXT, UpdBy TEXT, UpdDt TEXT, PRIMARY KEY (BrId, BusnsDt, Freq));

INSERT INTO FAS_tGLHead VALUES
 ('2200', 'Pay Orders Payable', 'L', 'LIA', '2000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('2300', 'Fixed Deposits', 'L', 'LIA', '2000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N');
INSERT INTO COM_tProduct VALUES ('2200', 'Pay Orders Payable', 'GL', '2200', 'SYSTEM'), ('2300', 'Fixed Deposits', 'GL', '2300', 'SYSTEM');
INSERT INTO REM_tPayOrderFDHead VALUES ('2200', 'PO'), ('2300', 'FD');
INSERT INTO TTListItem VALUES ('FREQ', 'D', 'Daily', 1), ('FREQ', 'M', 'Month end', 2), ('FREQ', 'Q', 'Quarter end', 3), ('FREQ', 'H', 'Half-year end', 4), ('FREQ', 'Y', 'Year end', 5);
INSERT INTO TTMenu VALUES ('READYEOD', 'Ready for End of Day', 'ReadyForEOD', 'N');
