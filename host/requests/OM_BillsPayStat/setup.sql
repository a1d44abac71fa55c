-- Rows the tries of the bills payable status read, on a freshly loaded schema: an item of BRS
-- account 8001 (product BP1) dated in the period, with the account it is paid to; approval for
-- the menu BILLPAYSTATA; a list for FnRtnListItem.
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType) VALUES ('BP1', 'Bills payable', 'BRS');
INSERT INTO BRS_tBillsPayableDet (BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt, IssuedBnk, IssuedBr) VALUES ('001', 'P1', 'BP1', '8001', '700001', 700, '2026-12-05', 'SBI', 'MAIN');
INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) VALUES ('001', 'P1', 'SB', '5001');
INSERT INTO TT_tMnuApprv VALUES ('BILLPAYSTATA', 'Y');
INSERT INTO TT_tListItem VALUES ('PAYSTAT', 'Paid', 'Paid', 1);
