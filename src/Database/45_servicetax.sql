-- Service tax vouchers (OM_ServiceTaxTxn bank payment, _ServiceTaxTxnCPV cash payment,
-- _ServiceTaxTxn_SO): the expense heads' service tax and TDS rules, the tax heads, the menus
-- (the first of each pair needs approval, the "A" one approves and posts at once) with their
-- own line (bank or cash, credited with the net payment), and their rules for print.
-- FAS_tSTRule: per expense head the provider's registration and PAN, the service tax rate (the
-- GST rate where the voucher says GST), the eligible (taxable) part of the amount, the TDS rate
-- and the yearly limit past which TDS is kept back, and the heads the tax and TDS go to.
CREATE TABLE FAS_tSTRule (GLHeadId TEXT PRIMARY KEY, STRegNo TEXT, PANNo TEXT, STPercent REAL, GSTPercent REAL, STEligiblePercentage REAL,
    TDSPercent REAL, TLimit REAL, STGLHeadId TEXT, TDSGLHeadId TEXT);

INSERT INTO FAS_tGLHead VALUES
 ('1130', 'Service Tax Input Credit', 'A', 'AST', '1000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('2410', 'TDS on Services Payable', 'L', 'LIA', '2000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('4500', 'Professional Fees', 'E', 'EXP', '4000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('4600', 'Rent', 'E', 'EXP', '4000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N');
INSERT INTO COM_tProduct VALUES ('1130', 'Service Tax Input Credit', 'GL', '1130', 'SYSTEM'), ('2410', 'TDS on Services Payable', 'GL', '2410', 'SYSTEM'),
 ('4500', 'Professional Fees', 'GL', '4500', 'SYSTEM'), ('4600', 'Rent', 'GL', '4600', 'SYSTEM');
INSERT INTO FAS_tGLBal SELECT b.BrId, h.GLHeadId, 'INR', 0 FROM COM_tBranch b, FAS_tGLHead h WHERE h.GLHeadId IN ('1130', '2410', '4500', '4600');
INSERT INTO FAS_tSTRule VALUES ('4500', 'AAACL1234FST001', 'AAACL1234F', 14, 18, 100, 10, 30000, '1130', '2410'),
 ('4600', '', 'AABCR5678K', 0, 0, 0, 10, 180000, '1130', '2410');

INSERT INTO TTMenu (MnuId, MnuName, ScrId, ApprvReqd) VALUES ('STTXN', 'Service Tax Bank Payment', 'ServiceTaxTxn', 'Y'), ('STTXNA', 'Service Tax Bank Payment (no approval)', 'ServiceTaxTxn', 'N'),
 ('STTXNCPV', 'Service Tax Cash Payment', 'ServiceTaxTxnCPV', 'Y'), ('STTXNCPVA', 'Service Tax Cash Payment (no approval)', 'ServiceTaxTxnCPV', 'N'),
 ('STTXNSO', 'Service Tax Payment (SO)', 'ServiceTaxTxn_SO', 'Y'), ('STTXNSOA', 'Service Tax Payment (SO, no approval)', 'ServiceTaxTxn_SO', 'N');
INSERT INTO FAS_tMnuDefLine (MnuId, TxnType, PrdID, GlHeadID, OptiontypeId) VALUES ('STTXN', 'Credit', '1120', '1120', 'TRF'), ('STTXNA', 'Credit', '1120', '1120', 'TRF'),
 ('STTXNCPV', 'Credit', '1110', '1110', 'CSH'), ('STTXNCPVA', 'Credit', '1110', '1110', 'CSH'),
 ('STTXNSO', 'Credit', '1120', '1120', 'TRF'), ('STTXNSOA', 'Credit', '1120', '1120', 'TRF');
INSERT INTO TTBRRule SELECT MnuId, 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number' FROM TTMenu WHERE MnuId LIKE 'STTXN%';
