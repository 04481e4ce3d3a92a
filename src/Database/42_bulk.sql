-- The bulk vouchers: journal (BULKJV), bank receipt (BULKBRV), cash receipt (BULKCRV); each menu
-- needs approval, its ...A twin approves and posts at once. Default lines: the journal debits
-- 4100 (Office Expenses), the bank receipt 1120 (Balance with Banks), the cash receipt 1110
-- (Cash in Hand), by transfer (TRF) and in cash (CSH).
INSERT INTO TTMenu VALUES ('BULKJV', 'Bulk Journal Voucher', 'MiscTrans_bulk', 'Y'), ('BULKJVA', 'Bulk Journal Voucher (no approval)', 'MiscTrans_bulk', 'N'),
 ('BULKBRV', 'Bulk Bank Receipt Voucher', 'MiscTrans_BRV_bulk', 'Y'), ('BULKBRVA', 'Bulk Bank Receipt Voucher (no approval)', 'MiscTrans_BRV_bulk', 'N'),
 ('BULKCRV', 'Bulk Cash Receipt Voucher', 'MiscTrans_CRV_bulk', 'Y'), ('BULKCRVA', 'Bulk Cash Receipt Voucher (no approval)', 'MiscTrans_CRV_bulk', 'N');
INSERT INTO FAS_tMnuDefLine (MnuId, TxnType, PrdID, GlHeadID, AcctID, OptiontypeId) VALUES ('BULKJV', 'Debit', '4100', '4100', '', ''), ('BULKJVA', 'Debit', '4100', '4100', '', ''),
 ('BULKBRV', 'Debit', '1120', '1120', '', 'TRF'), ('BULKBRVA', 'Debit', '1120', '1120', '', 'TRF'), ('BULKCRV', 'Debit', '1110', '1110', '', 'CSH'), ('BULKCRVA', 'Debit', '1110', '1110', '', 'CSH');
INSERT INTO TTBRRule SELECT MnuId, 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number' FROM TTMenu WHERE MnuId LIKE 'BULK%';

-- Pre-advance payments (paid ahead of the bill; Status 'O' open, 'C' closed once adjusted in
-- full) and their adjustments by approved bulk vouchers (the header's preadvpay names one).
CREATE TABLE FAS_tPreAdvPay (PreAdvId TEXT PRIMARY KEY, BrId TEXT, PayeeName TEXT, Amount REAL, AdjAmt REAL NOT NULL DEFAULT 0, Status TEXT NOT NULL DEFAULT 'O');
CREATE TABLE FAS_tPreAdvAdj (PreAdvId TEXT, FASTxnID TEXT, Amount REAL, AdjBy TEXT, AdjDt TEXT, PRIMARY KEY (PreAdvId, FASTxnID));
INSERT INTO FAS_tPreAdvPay (PreAdvId, BrId, PayeeName, Amount) VALUES ('PA001', '001', 'Stationery supplier', 2000), ('PA002', '001', 'Printing contractor', 800);
