-- Rows for the tries of the BRS posting screens (branch 001, business date 2026-12-15).
DELETE FROM SAM_tProduct WHERE PrdID IN ('SB01', 'BRS01', 'GLCOMM');
INSERT INTO SAM_tProduct VALUES ('SB01', 'Savings', 'SB', 'DEP'), ('BRS01', 'Bills collection', 'BRS', 'BRS'), ('GLCOMM', 'Income', 'GL', 'GL');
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
DELETE FROM BRS_tInstrAcctLink WHERE BRDID IN (SELECT BRDID FROM BRS_tBillsReceivDet WHERE BRSAcctID = 'BRSA1');
DELETE FROM BRS_tBillsReceivDet WHERE BRSAcctID = 'BRSA1';
INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, BRSPrdId, BRSAcctID, InstrDepDt, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, JVNo, InstrStat, InstrStatDt, CommAmt, OthBnkChrg, WaiveOthBnkChrg) VALUES
 (9001, '001', 'BRS01', 'BRSA1', '2026-12-14', '100001', '2026-12-10', 10000, 'Other Bank', 'Main Road', 'JV1', 'R', '2026-12-15', 150, 0, 'N'),
 (9002, '001', 'BRS01', 'BRSA1', '2026-12-14', '100002', '2026-12-10', 5000, 'Other Bank', 'Main Road', 'JV2', 'R', '2026-12-15', 0, 0, 'N');
INSERT INTO BRS_tInstrAcctLink (BRDID, BrID, PrdID, AcctID, OprtnId, AcctRealzAmt) VALUES (9001, '001', 'SB01', 'SBA1', 'OPR1', 10000), (9002, '001', 'SB01', 'SBA2', 'OPR9', 5000);
INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('IGRP', '001', 1);
