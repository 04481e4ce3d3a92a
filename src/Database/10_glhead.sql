-- Chart of accounts: GL head categories and GL heads (a top-level head is its own TopLvlHeadId),
-- and the products made for posted heads.
CREATE TABLE FAS_tGLCatgMst (CatgId TEXT PRIMARY KEY, CatgName TEXT, BalCatgId TEXT);
CREATE TABLE FAS_tGLHead (GLHeadId TEXT PRIMARY KEY, HeadName TEXT, HeadType TEXT, HeadCatg TEXT, TopLvlHeadId TEXT,
    PostedHead TEXT, DirectPosting TEXT, MultiCyId TEXT, CyId TEXT, HasLwLvl TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    Approve TEXT, Reject TEXT, SendToEdit TEXT);
CREATE TABLE COM_tProduct (PrdId TEXT PRIMARY KEY, PrdName TEXT, PrdType TEXT, GLHeadId TEXT, CrtdBy TEXT);

INSERT INTO FAS_tGLCatgMst VALUES ('AST', 'Assets', 'BS'), ('LIA', 'Liabilities', 'BS'), ('INC', 'Income', 'PL'), ('EXP', 'Expenditure', 'PL'), ('BS', 'Balance Sheet', 'BS'), ('PL', 'Profit and Loss', 'PL');
INSERT INTO FAS_tGLHead VALUES
 ('1000', 'Assets', 'A', 'AST', '1000', 'N', 'N', 'N', 'INR', 'Y', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('1100', 'Cash and Bank', 'A', 'AST', '1000', 'N', 'N', 'N', 'INR', 'Y', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('1110', 'Cash in Hand', 'A', 'AST', '1100', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('1120', 'Balance with Banks', 'A', 'AST', '1100', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('2000', 'Liabilities', 'L', 'LIA', '2000', 'N', 'N', 'N', 'INR', 'Y', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('2100', 'Sundry Creditors', 'L', 'LIA', '2000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('3000', 'Income', 'I', 'INC', '3000', 'N', 'N', 'N', 'INR', 'Y', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('3100', 'Commission Received', 'I', 'INC', '3000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('4000', 'Expenditure', 'E', 'EXP', '4000', 'N', 'N', 'N', 'INR', 'Y', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N'),
 ('4100', 'Office Expenses', 'E', 'EXP', '4000', 'Y', 'Y', 'N', 'INR', 'N', 'SYSTEM', '01-Apr-2026', NULL, NULL, 'SYSTEM', '01-Apr-2026', 'Y', 'N', 'N');
INSERT INTO COM_tProduct SELECT GLHeadId, HeadName, 'GL', GLHeadId, 'SYSTEM' FROM FAS_tGLHead WHERE PostedHead = 'Y';
-- GLHEAD needs approval; GLHEADA approves at once.
INSERT INTO TTMenu VALUES ('GLHEAD', 'GL Head Code', 'GLHeadCode', 'Y'), ('GLHEADA', 'GL Head Code (no approval)', 'GLHeadCode', 'N');
