-- Cash vouchers: payment (CPV, CPVSO) and receipt (CRV, CRVSO). Each screen has a menu that needs
-- approval and one (...A) that approves and posts at once. The default line is the cash head 1110
-- Cash in Hand (its GL product 1110, option type cash): credited on a payment, debited on a receipt.
INSERT INTO TTMenu VALUES ('CPV', 'Cash Payment Voucher', 'MiscTrans_CPV', 'Y'), ('CPVA', 'Cash Payment Voucher (no approval)', 'MiscTrans_CPV', 'N'),
 ('CPVSO', 'Cash Payment Voucher SO', 'MiscTrans_CPVSO', 'Y'), ('CPVSOA', 'Cash Payment Voucher SO (no approval)', 'MiscTrans_CPVSO', 'N'),
 ('CRV', 'Cash Receipt Voucher', 'MiscTrans_CRV', 'Y'), ('CRVA', 'Cash Receipt Voucher (no approval)', 'MiscTrans_CRV', 'N'),
 ('CRVSO', 'Cash Receipt Voucher SO', 'MiscTrans_CRVSO', 'Y'), ('CRVSOA', 'Cash Receipt Voucher SO (no approval)', 'MiscTrans_CRVSO', 'N');
INSERT INTO FAS_tMnuDefLine (MnuId, TxnType, PrdID, GlHeadID, AcctID, OptiontypeId) VALUES ('CPV', 'Credit', '1110', '1110', '', 'CSH'), ('CPVA', 'Credit', '1110', '1110', '', 'CSH'),
 ('CPVSO', 'Credit', '1110', '1110', '', 'CSH'), ('CPVSOA', 'Credit', '1110', '1110', '', 'CSH'), ('CRV', 'Debit', '1110', '1110', '', 'CSH'), ('CRVA', 'Debit', '1110', '1110', '', 'CSH'),
 ('CRVSO', 'Debit', '1110', '1110', '', 'CSH'), ('CRVSOA', 'Debit', '1110', '1110', '', 'CSH');
-- The miscellaneous and TDS operations in cash (option type CSH), as the cash lines go.
INSERT INTO FAS_tBusnsOprtn VALUES ('GLMISCCR', 'C', 'CSH', 'Cash credit', 'CSH', 'Cash'), ('GLMISCDR', 'D', 'CSH', 'Cash debit', 'CSH', 'Cash'),
 ('SDMISCCR', 'C', 'CSH', 'Cash credit', 'CSH', 'Cash'), ('SDMISCDR', 'D', 'CSH', 'Cash debit', 'CSH', 'Cash'),
 ('GLTDSCR', 'C', 'CSH', 'Cash credit', 'CSH', 'Cash'), ('SDTDSCR', 'C', 'CSH', 'Cash credit', 'CSH', 'Cash');
-- Printing a voucher needs its number.
INSERT INTO TTBRRule SELECT MnuId, 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number' FROM FAS_tMnuDefLine WHERE MnuId IN ('CPV', 'CPVA', 'CPVSO', 'CPVSOA', 'CRV', 'CRVA', 'CRVSO', 'CRVSOA');
