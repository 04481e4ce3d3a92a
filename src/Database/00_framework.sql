-- The framework's tables: menus (and whether their records need approval), the authorisation
-- queue, drafts, sequence numbers and drop-down list items.
CREATE TABLE TTMenu (MnuId TEXT PRIMARY KEY, MnuName TEXT, ScrId TEXT, ApprvReqd TEXT NOT NULL DEFAULT 'Y');
CREATE TABLE TTUnAuth (KeyID INTEGER PRIMARY KEY AUTOINCREMENT, MnuId TEXT, ScrMVal TEXT, OprBrId TEXT, DispFld TEXT, XmlStr TEXT, Status TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE TTDraft (DraftID INTEGER PRIMARY KEY AUTOINCREMENT, MnuId TEXT, ScrMVal TEXT, OprBrId TEXT, DispFld TEXT, XmlStr TEXT, CrtdBy TEXT, CrtdDt TEXT);
CREATE TABLE TTSeqNo (Purpose TEXT, BrId TEXT, NextVal INTEGER, PRIMARY KEY (Purpose, BrId));
CREATE TABLE TTListItem (Purpose TEXT, ItemId TEXT, ItemText TEXT, SortNo INTEGER, PRIMARY KEY (Purpose, ItemId));
CREATE TABLE COM_tBranch (BrId TEXT PRIMARY KEY, BrName TEXT, BrCyId TEXT);
CREATE TABLE COM_tCurrency (CyId TEXT PRIMARY KEY, CyName TEXT);

INSERT INTO COM_tBranch VALUES ('001', 'Head Office', 'INR'), ('002', 'City Branch', 'INR');
INSERT INTO COM_tCurrency VALUES ('INR', 'Indian Rupee'), ('USD', 'US Dollar'), ('EUR', 'Euro');
INSERT INTO TTListItem VALUES ('TXNTYP', 'D', 'Debit', 1), ('TXNTYP', 'C', 'Credit', 2);
