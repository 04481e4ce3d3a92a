-- Bank payment (BPV, BPVRO, BPVSO) and bank receipt (BRV, BRVRO, BRVSO) vouchers: each menu needs
-- approval by another user; its ...A twin approves and posts at once. The default line is the
-- bank (1120 Balance with Banks): credited by a payment, debited by a receipt.
INSERT INTO TTMenu VALUES ('BPV', 'Bank Payment Voucher', 'MiscTrans_BPV', 'Y'), ('BPVA', 'Bank Payment Voucher (no approval)', 'MiscTrans_BPV', 'N'),
 ('BPVRO', 'Bank Payment Voucher (RO)', 'MiscTrans_BPVRO', 'Y'), ('BPVROA', 'Bank Payment Voucher (RO, no approval)', 'MiscTrans_BPVRO', 'N'),
 ('BPVSO', 'Bank Payment Voucher (SO)', 'MiscTrans_BPVSO', 'Y'), ('BPVSOA', 'Bank Payment Voucher (SO, no approval)', 'MiscTrans_BPVSO', 'N'),
 ('BRV', 'Bank Receipt Voucher', 'MiscTrans_BRV', 'Y'), ('BRVA', 'Bank Receipt Voucher (no approval)', 'MiscTrans_BRV', 'N'),
 ('BRVRO', 'Bank Receipt Voucher (RO)', 'MiscTrans_BRVRO', 'Y'), ('BRVROA', 'Bank Receipt Voucher (RO, no approval)', 'MiscTrans_BRVRO', 'N'),
 ('BRVSO', 'Bank Receipt Voucher (SO)', 'MiscTrans_BRVSO', 'Y'), ('BRVSOA', 'Bank Receipt Voucher (SO, no approval)', 'MiscTrans_BRVSO', 'N');
INSERT INTO FAS_tMnuDefLine SELECT MnuId, CASE WHEN MnuId LIKE 'BPV%' THEN 'Credit' ELSE 'Debit' END, '1120', '1120', '', 'TRF' FROM TTMenu WHERE MnuId LIKE 'B_V%';
INSERT INTO TTBRRule SELECT MnuId, 'P', 'INT_tMiscTxnHdr', 'FASTxnID', 'V002', 'Voucher number' FROM TTMenu WHERE MnuId LIKE 'B_V%';
