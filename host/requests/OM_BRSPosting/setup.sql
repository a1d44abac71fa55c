-- Rows for the tries of the BRS posting screens (branch 001, business date 2026-12-15).
DELETE FROM SAM_tProduct WHERE PrdID IN ('SB01', 'BRS01', 'GLCOMM');
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy) VALUES ('SB01', 'Savings', 'SB', 'DEP'), ('BRS01', 'Bills collection', 'BRS', 'BRS'), ('GLCOMM', 'Income', 'GL', 'GL');
DELETE FROM SAM_tOperation WHERE OprID = 'OPR1';
INSERT INTO SAM_tOperation VALUES ('OPR1', 'Credit on realisation', 'Credit');
DELETE FROM SAM_tOprsOptions WHERE OprID = 'OPR1';
INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES
 ('OPR1', 'SB01', 'BCHK', 'Collection', '1', 'Principal', 'SBDEP', 'Savings deposits', 'C', 'Y', 1),
 ('OPR1', 'SB01', 'BCHK', 'Collection', '2', 'Interest', 'SBINT', 'Interest due', 'C', 'N', 2),
 ('OPR1', 'BRS01', 'BCHK', 'Collection', '1', 'Principal', 'BRSCLR', 'Bills clearing', 'D', 'Y', 1);
DELETE FROM BRS_tCommSetup WHERE Purpose = 'BRSComm';
INSERT INTO BRS_tCommSetup VALUES ('BRSComm', 1, '', 'BRSCOMM', 'OPR1', 'Debit', 'BRS', '3', 'Commission', 'BRSCLR', 'Bills clearing', 'BCHK', 'Collection', 'D', 'JV', 'Commission'),
 ('BRSComm', 2, 'GLCOMM', 'COMMINC', 'OPR1', 'Credit', 'GL', '3', 'Commission', 'COMMINC', 'Commission income', 'BCHK', 'Collection', 'C', 'JV', 'Commission');
-- Two bills of branch 001 as the bills receivable entry stores them (DAL_BillsReceivableEntry:
-- keyed by BrID and the branch's BRDID, approved, each linked to a savings account) ...
DELETE FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = '001' AND BRDID_BRS_tInstrAcctLink IN ('9001', '9002');
DELETE FROM BRS_tBillsReceivDet WHERE BrID = '001' AND BRDID IN ('9001', '9002');
INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, InstrNo, InstrAmt, InstrDt, InstrDepDt, DrawnBnk, DrawnBr, BRSPrdId, BRSAcctID, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt, Approve, Reject, SendToEdit) VALUES
 ('001', '9001', '100001', 10000, '2026-12-10', '2026-12-14', 'Other Bank', 'Main Road', 'BRS01', 'BRSA1', 'MAKER', '2026-12-14', 'Auto', '2026-12-14', 'Y', 'N', 'N'),
 ('001', '9002', '100002', 5000, '2026-12-10', '2026-12-14', 'Other Bank', 'Main Road', 'BRS01', 'BRSA1', 'MAKER', '2026-12-14', 'Auto', '2026-12-14', 'Y', 'N', 'N');
INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) VALUES ('001', '9001', 'OPR1', 'SBA1'), ('001', '9002', 'OPR9', 'SBA2');
-- ... and realised, as the realisation screen (OM_BillsRecStat, not yet in the build) marks them:
-- the bill's status and charges, the account's product and realised amount.
UPDATE BRS_tBillsReceivDet SET JVNo = 'JV1', InstrStat = 'R', InstrStatDt = '2026-12-15', CommAmt = 150, OthBnkChrg = 0, WaiveOthBnkChrg = 'N' WHERE BrID = '001' AND BRDID = '9001';
UPDATE BRS_tBillsReceivDet SET JVNo = 'JV2', InstrStat = 'R', InstrStatDt = '2026-12-15', CommAmt = 0, OthBnkChrg = 0, WaiveOthBnkChrg = 'N' WHERE BrID = '001' AND BRDID = '9002';
UPDATE BRS_tInstrAcctLink SET PrdID = 'SB01', AcctRealzAmt = 10000 WHERE BRID_BRS_tInstrAcctLink = '001' AND BRDID_BRS_tInstrAcctLink = '9001';
UPDATE BRS_tInstrAcctLink SET PrdID = 'SB01', AcctRealzAmt = 5000 WHERE BRID_BRS_tInstrAcctLink = '001' AND BRDID_BRS_tInstrAcctLink = '9002';
INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('IGRP', '001', 1);
