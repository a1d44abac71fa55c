-- Rows for the tries of the BRS variant (service branch 001; bills of branches 002 to 004); run
-- ../OM_BillsDepDetls/setup.sql first for the products, operation, GL heads and settings.
DELETE FROM BRS_tInstEnt WHERE AcctID = 'BRSD2';
INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, AcctName, Status, SendToEdit) VALUES ('001', 'BRS10', 'BRSD2', 'Collections of the branches', 'A', 'N');
DELETE FROM BRS_tInstrAcctLink WHERE (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink) IN (('002', '9201'), ('003', '9202'), ('001', '9203'));
DELETE FROM BRS_tBillsReceivDet WHERE (BrID, BRDID) IN (('002', '9201'), ('003', '9202'), ('001', '9203'));
INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, InstrStat, InstrStatDt, CommAmt, OthBnkChrg, WaiveOthBnkChrg) VALUES
 ('002', '9201', 'BRS10', 'BRSD2', '300001', '2026-12-10', 10000, 'Other Bank', 'Main Road', 'R', '2026-12-15', 0, 0, 'N'),
 ('003', '9202', 'BRS10', 'BRSD2', '300002', '2026-12-11', 5000, 'Other Bank', 'Main Road', 'R', '2026-12-15', 0, 0, 'N'),
 ('001', '9203', 'BRS10', 'BRSD2', '300003', '2026-12-11', 700, 'Other Bank', 'Main Road', 'R', '2026-12-15', 0, 0, 'N');
INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, PrdID, AcctID, OprtnID, AcctRealzAmt) VALUES ('002', '9201', 'SB10', 'SBA20', 'OPR10', 10000), ('003', '9202', 'SB10', 'SBA21', 'OPR10', 5000), ('001', '9203', 'SB10', 'SBA22', 'OPR10', 700);
DELETE FROM TT_tMnuApprv WHERE MnuID = 'BDEPBA';
INSERT INTO TT_tMnuApprv VALUES ('BDEPBA', 'Y');
