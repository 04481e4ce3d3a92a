-- The TDS voucher (MiscTransTDS), the bank-office entry (BOEntry) and the standing-order voucher
-- (MiscTrans_SO). Each menu needs approval; its "A" twin approves and posts at once.
INSERT INTO TTMenu VALUES ('MISCTDS', 'Miscellaneous Transaction with TDS', 'MiscTransTDS', 'Y'), ('MISCTDSA', 'Miscellaneous Transaction with TDS (no approval)', 'MiscTransTDS', 'N'),
 ('BOENTRY', 'Bank Office Entry', 'BOEntry', 'Y'), ('BOENTRYA', 'Bank Office Entry (no approval)', 'BOEntry', 'N'),
 ('MISCSO', 'Standing Order Voucher', 'MiscTrans_SO', 'Y'), ('MISCSOA', 'Standing Order Voucher (no approval)', 'MiscTrans_SO', 'N');
INSERT INTO FAS_tMnuDefLine (MnuId, TxnType, PrdID, GlHeadID) VALUES ('MISCTDS', 'Debit', '4100', '4100'), ('MISCTDSA', 'Debit', '4100', '4100'), ('MISCSO', 'Debit', '4100', '4100'), ('MISCSOA', 'Debit', '4100', '4100');
-- The bank-office entry's entity (its SAM_tBOEntity row), kept under the voucher's FASTxnID.
CREATE TABLE SAM_tBOEntity (FASTxnID TEXT PRIMARY KEY, InsGrpID TEXT, OppBrId TEXT, BusnDt TEXT, InstrDt TEXT);
-- Tax deducted at source is credited to its own head through the "TDS Credit" operations.
INSERT INTO FAS_tGLHead VALUES ('2400', 'TDS Payable', 'L', 'LIA', '2000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N');
INSERT INTO COM_tProduct VALUES ('2400', 'TDS Payable', 'GL', '2400', 'SYSTEM');
INSERT INTO FAS_tGLBal SELECT BrId, '2400', 'INR', 0 FROM COM_tBranch;
INSERT INTO FAS_tOprtn VALUES ('GLTDSCR', 'TDS Credit', 'GL', 'TDS credit to a GL head'), ('SDTDSCR', 'TDS Credit', 'SD', 'TDS credit to a sundry deposit');
INSERT INTO FAS_tOprtnGrp VALUES ('TDSCR', 'TDS Credit', 'TDS credits');
INSERT INTO FAS_tBusnsOprtn VALUES ('GLTDSCR', 'C', 'TRF', 'Transfer credit', 'TRF', 'Transfer'), ('SDTDSCR', 'C', 'TRF', 'Transfer credit', 'TRF', 'Transfer');
-- Printing needs the voucher number.
INSERT INTO TTBRRule SELECT MnuId, 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number' FROM TTMenu WHERE ScrId IN ('MiscTransTDS', 'BOEntry', 'MiscTrans_SO');
