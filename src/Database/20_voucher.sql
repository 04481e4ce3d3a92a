-- Vouchers (INT_tMiscTxnHdr / INT_tMiscTxnDet, one voucher per FASTxnID, a line per TxnInsGrpSlNo;
-- Approve 'Y' approved, 'N' waiting), their office-note attachments, ledger entries (one per line, TxnID numbered per product type: Ldgr) and GL postings.
-- A column for each field the screens' rows carry: the cheque of a bank payment (TXT*, TTDCHQDt) and
-- the service tax and TDS figures of a service tax voucher among them.
CREATE TABLE INT_tMiscTxnHdr (FASTxnID TEXT PRIMARY KEY, BrID TEXT, IBTNo TEXT, InsGrpID TEXT, BusnDt TEXT, IsRvrsl TEXT, JVNo TEXT, Attach TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT,
    TxnID TEXT, ApprvdDt TEXT, ApprvdBy TEXT, TXTtrBrID TEXT, TXTTrnACNo TEXT, TXTCHQSlNo TEXT, TXTCHQNo TEXT, TTDCHQDt TEXT, TXTInFavour TEXT,
    cashamt TEXT, BrID1 TEXT, PrdID1 TEXT, AcctID1 TEXT, GLHeadID1 TEXT, DBrID1 TEXT, DPrdID1 TEXT, DAcctID1 TEXT, DGLHeadID1 TEXT, Narration1 TEXT,
    GST TEXT, STApp TEXT, STRegNo TEXT, STPercent TEXT, STEligiblePercentage TEXT, STAmt TEXT, STGrossAmt TEXT,
    TDSApp TEXT, TDSPanNo TEXT, TDSPercent TEXT, TDSAmt TEXT, TLimit TEXT, TCumAmt TEXT);
CREATE TABLE INT_tMiscTxnDet (FASTxnID TEXT, TxnID TEXT, TxnInsGrpSlNo INTEGER, BrId TEXT, PrdId TEXT, AcctId TEXT, GlHeadId TEXT,
    OprType TEXT, OprID TEXT, OptnType TEXT, OptnTypeID TEXT, OptnID TEXT, TxnType TEXT, TxnAmt REAL, TxnCyID TEXT, ValueDt TEXT, Narration TEXT,
    AvailDt TEXT, ProcessingDt TEXT, Realised TEXT, RealisedDt TEXT, EMICHG TEXT, PRIMARY KEY (FASTxnID, TxnInsGrpSlNo));
CREATE TABLE INT_tOffiNoteAttch (FASTxnID TEXT PRIMARY KEY, MnuId TEXT, Attach TEXT, Approve TEXT, LstBy TEXT, LstDt TEXT);
CREATE TABLE INT_tInstLdgr (FASTxnID TEXT, TxnID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, OprBrID TEXT, BusnsDt TEXT, OprType TEXT, OprID TEXT,
    Ldgr TEXT, GLHeadID TEXT, TxnType TEXT, Amount REAL, CyId TEXT, ValueDt TEXT, Narration TEXT, InsGrpSlNo TEXT, Approve TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    InsGrpID TEXT, JVNo TEXT, CyFK TEXT, LstModBy TEXT, LstModDt TEXT, Reject TEXT, SendToEdit TEXT, IsRvrsl TEXT, TxnSrc TEXT, FrmIDH TEXT, RVersion TEXT,
    MnLdgrInsGrpID TEXT, MnLdgrInsGrpSlNo TEXT, SunRevBrId TEXT, SunRevBusnsDt TEXT, SunRevTxnId TEXT, SunReversed TEXT, TTNDAcctlsas TEXT,
    TxnIDSubSlNo TEXT, OptnType TEXT, OptnTypeID TEXT, OptnName TEXT, OptnID TEXT, SetlmntID TEXT, SetlmntOptnName TEXT, ContraOprtnID TEXT, TokenNo TEXT,
    BRDID TEXT, TxnBrID TEXT, TxnPrdID TEXT, TxnACNo TEXT, TxnJVNo TEXT, TxnChqNo TEXT, TxnChqDt TEXT, TxnDraweeBnk TEXT, TxnDraweeBrn TEXT, TxnInFavourof TEXT,
    AvailDt TEXT, Realised TEXT, RealisedDt TEXT, InstrTyp TEXT, TXTMICRNO TEXT,
    TXTtrBrID TEXT, TXTTrnACNo TEXT, TXTCHQSlNo TEXT, TXTCHQNo TEXT, TTDCHQDt TEXT, TXTInFavour TEXT, PRIMARY KEY (FASTxnID, Ldgr, TxnID));
CREATE TABLE FAS_tGLPosting (BrId TEXT, BusnDt TEXT, FASTxnID TEXT, PrdId TEXT, GLHeadId TEXT, AcctId TEXT, TxnType TEXT, Amount REAL,
    CyId TEXT, ValueDt TEXT, Narration TEXT, CrtdBy TEXT, CrtdDt TEXT, VchType TEXT, VchNo TEXT, InitFrom TEXT, AcctBrID TEXT, OprtngBrID TEXT,
    AvalDt TEXT, IsRvrsl TEXT);
-- Balances on the head's own side: debit balances for asset and expense heads (HeadType A, E),
-- credit balances for liability and income heads (L, I); accounts as their head.
CREATE TABLE FAS_tAcctMst (BrId TEXT, AcctId TEXT, PrdId TEXT, GLHeadId TEXT, AcctName TEXT, Balance REAL, PRIMARY KEY (BrId, AcctId));
CREATE TABLE FAS_tGLBal (BrId TEXT, GLHeadId TEXT, CyId TEXT, Balance REAL, PRIMARY KEY (BrId, GLHeadId, CyId));

-- Operations by type and product type, the operation groups, the business operations (their
-- option type and settlement), the menus' default voucher line and inter-branch transactions.
CREATE TABLE FAS_tOprtn (OprtnId TEXT PRIMARY KEY, OprtnType TEXT, PrdType TEXT, OprtnName TEXT);
CREATE TABLE FAS_tOprtnGrp (OprtnId TEXT PRIMARY KEY, OprtnType TEXT, OprtnName TEXT);
CREATE TABLE FAS_tBusnsOprtn (OprtnId TEXT, TxnType TEXT, OptnType TEXT, OptnName TEXT, SetlmntId TEXT, SetlmntName TEXT, PRIMARY KEY (OprtnId, TxnType, OptnType));
CREATE TABLE FAS_tMnuDefLine (MnuId TEXT PRIMARY KEY, TxnType TEXT, PrdID TEXT, GlHeadID TEXT, AcctID TEXT DEFAULT '', OptiontypeId TEXT DEFAULT '');
CREATE TABLE INT_tIBTDet (IBTNo TEXT, SlNo INTEGER, FrmBrID TEXT, BusnDt TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, GLHeadID TEXT, TxnType TEXT,
    TxnAmt REAL, TxnCyID TEXT, Narration TEXT, PRIMARY KEY (IBTNo, SlNo));

-- Reports (path on the report server, parameters in order) and the menus' business rules: a
-- field of the request a menu's operation needs (not empty, not "0").
CREATE TABLE TTReport (RptId TEXT PRIMARY KEY, RptName TEXT, RptPath TEXT);
CREATE TABLE TTRptParam (RptId TEXT, SortNo INTEGER, ParameterName TEXT, ParamTblName TEXT, ParameterField TEXT, ParamSection TEXT, ParamValue TEXT,
    PRIMARY KEY (RptId, SortNo));
CREATE TABLE TTBRRule (MnuId TEXT, OprtnTag TEXT, TblName TEXT, FldName TEXT, MsgCode TEXT, MsgParam TEXT);

INSERT INTO COM_tProduct VALUES ('SD01', 'Sundry Deposits', 'SD', '2100', 'SYSTEM');
INSERT INTO FAS_tAcctMst VALUES ('001', 'SD0100001', 'SD01', '2100', 'R. Kumar', 0), ('001', 'SD0100002', 'SD01', '2100', 'M. Iyer', 0);
INSERT INTO FAS_tGLBal SELECT b.BrId, h.GLHeadId, 'INR', 0 FROM COM_tBranch b, FAS_tGLHead h WHERE h.PostedHead = 'Y';
INSERT INTO FAS_tOprtn VALUES ('GLMISCCR', 'MISCTRANCR', 'GL', 'Miscellaneous credit to a GL head'), ('GLMISCDR', 'MISCTRANDR', 'GL', 'Miscellaneous debit to a GL head'),
 ('SDMISCCR', 'MISCTRANCR', 'SD', 'Miscellaneous credit to a sundry deposit'), ('SDMISCDR', 'MISCTRANDR', 'SD', 'Miscellaneous debit to a sundry deposit');
INSERT INTO FAS_tOprtnGrp VALUES ('MISCCR', 'MISCTRANCR', 'Miscellaneous credits'), ('MISCDR', 'MISCTRANDR', 'Miscellaneous debits');
INSERT INTO FAS_tBusnsOprtn VALUES ('GLMISCCR', 'C', 'TRF', 'Transfer credit', 'TRF', 'Transfer'), ('GLMISCDR', 'D', 'TRF', 'Transfer debit', 'TRF', 'Transfer'),
 ('SDMISCCR', 'C', 'TRF', 'Transfer credit', 'TRF', 'Transfer'), ('SDMISCDR', 'D', 'TRF', 'Transfer debit', 'TRF', 'Transfer');
-- MISCTRAN needs approval by another user; MISCTRANA approves and posts at once.
INSERT INTO TTMenu VALUES ('MISCTRAN', 'Miscellaneous Transaction', 'MiscTrans', 'Y'), ('MISCTRANA', 'Miscellaneous Transaction (no approval)', 'MiscTrans', 'N');
INSERT INTO FAS_tMnuDefLine (MnuId, TxnType, PrdID, GlHeadID) VALUES ('MISCTRAN', 'Debit', '4100', '4100'), ('MISCTRANA', 'Debit', '4100', '4100');
INSERT INTO TTSeqNo VALUES ('IGRP', '', 1), ('GLTXN', '', 1), ('SDTXN', '', 1);
INSERT INTO TTListItem VALUES ('TSKTY', 'TRF', 'Transfer', 1), ('TSKTY', 'CSH', 'Cash', 2);
INSERT INTO INT_tIBTDet VALUES ('IBT7001', 1, '002', '14-Dec-2026', '001', '1120', '', '1120', 'D', 2500, 'INR', 'Funds received from City Branch'),
 ('IBT7001', 2, '002', '14-Dec-2026', '001', '2100', '', '2100', 'C', 2500, 'INR', 'Funds received from City Branch');
INSERT INTO TTReport VALUES ('VchrLst', 'Voucher list', 'FAS/VoucherList');
INSERT INTO TTRptParam VALUES ('VchrLst', 1, 'BrID', '', 'evBrId', 'H', ''), ('VchrLst', 2, 'VchrDt', 'TBLCONTROL', 'VchrDt', 'D', ''),
 ('VchrLst', 3, 'VchrType', 'TBLCONTROL', 'VchrType', 'D', ''), ('VchrLst', 4, 'OptionType', 'TBLCONTROL', 'OptionType', 'D', ''),
 ('VchrLst', 5, 'FromNo', 'TBLCONTROL', 'FromNo', 'D', ''), ('VchrLst', 6, 'ToNo', 'TBLCONTROL', 'ToNo', 'D', ''), ('VchrLst', 7, 'Format', '', '', 'V', 'PDF');
INSERT INTO TTBRRule VALUES ('MISCTRAN', 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number'), ('MISCTRANA', 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number');
