-- Rows for the tries of the bills deposit details screens (branch 001, business date 2026-12-15).
DELETE FROM SAM_tProduct WHERE PrdID IN ('SB10', 'BRS10', 'GLCOM10');
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy) VALUES ('SB10', 'Savings', 'SB', 'DEP'), ('BRS10', 'Bills collection', 'BRS', 'BRS'), ('GLCOM10', 'Income', 'GL', 'GL');
DELETE FROM SAM_tOperation WHERE OprID = 'OPR10';
INSERT INTO SAM_tOperation (OprID, OprName, OprType) VALUES ('OPR10', 'Credit on realisation', 'Credit');
DELETE FROM SAM_tOprsOptions WHERE OprID = 'OPR10';
INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES
 ('OPR10', 'SB10', 'BCHK', 'Collection', '1', 'Principal', 'SBDEP', 'Savings deposits', 'C', 'Y', 1),
 ('OPR10', 'SB10', 'BCHK', 'Collection', '3', 'Charges', 'SBCHG', 'Collection charges', 'C', 'N', 2),
 ('OPR10', 'BRS10', 'BCHK', 'Collection', '1', 'Principal', 'BRSCLR', 'Bills clearing', 'D', 'Y', 1);
-- A collection charge of 50 on the savings product, and the two sides of the commission.
DELETE FROM SAM_tPrdChrg WHERE PrdChrgID = 'CHG10';
INSERT INTO SAM_tPrdChrg VALUES ('CHG10', 'SB10', 'OPR10', 'BCHK', '2026-01-01', 50, 0, 0, 0, 0, '3');
DELETE FROM BRS_tCommSetup WHERE Purpose = 'BRSComm';
INSERT INTO BRS_tCommSetup VALUES ('BRSComm', 1, '', 'BRSD1', 'OPR10', 'Debit', 'BRS', '3', 'Commission', 'BRSCLR', 'Bills clearing', 'BCHK', 'Collection', 'D', 'JV', 'Commission'),
 ('BRSComm', 2, 'GLCOM10', 'COMMINC', 'OPR10', 'Credit', 'GL', '3', 'Commission', 'COMMINC', 'Commission income', 'BCHK', 'Collection', 'C', 'JV', 'Commission');
DELETE FROM BRS_tInstEnt WHERE AcctID = 'BRSD1';
INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, AcctName, Status, SendToEdit) VALUES ('001', 'BRS10', 'BRSD1', 'Collections at Other Bank', 'A', 'N');
DELETE FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = '001' AND BRDID_BRS_tInstrAcctLink IN ('9101', '9102');
DELETE FROM BRS_tBillsReceivDet WHERE BrID = '001' AND BRDID IN ('9101', '9102');
INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, InstrStat, InstrStatDt, CommAmt, OthBnkChrg, WaiveOthBnkChrg) VALUES
 ('001', '9101', 'BRS10', 'BRSD1', '200001', '2026-12-10', 10000, 'Other Bank', 'Main Road', 'R', '2026-12-15', 0, 0, 'N'),
 ('001', '9102', 'BRS10', 'BRSD1', '200002', '2026-12-11', 5000, 'Other Bank', 'Main Road', 'R', '2026-12-15', 0, 0, 'N');
INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, PrdID, AcctID, OprtnID, AcctRealzAmt) VALUES ('001', '9101', 'SB10', 'SBA10', 'OPR10', 10000), ('001', '9102', 'SB10', 'SBA11', 'OPR10', 5000);
INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('IGRP', '001', 1);
DELETE FROM TT_tMnuApprv WHERE MnuID = 'BDEPA';
INSERT INTO TT_tMnuApprv VALUES ('BDEPA', 'Y');
DELETE FROM TT_tListItem WHERE Purpose = 'DEPSTAT';
INSERT INTO TT_tListItem VALUES ('DEPSTAT', 'Yes', 'Deposited', 1), ('DEPSTAT', 'No', 'Not deposited', 2);
