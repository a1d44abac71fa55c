-- Rows the tries of the bills payable entry read: the group of its screen, two products, items
-- of BRS account 9101 in December with one linked account, a list for FnRtnListItem.
INSERT INTO BRS_tScrGrp VALUES ('BILLPAY', 'BP');
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy, GroupID) VALUES ('BP1', 'Bills payable', 'BRS', 'BRS', 'BP'), ('BR1', 'Bills receivable', 'BRS', 'BRS', 'BR');
INSERT INTO BRS_tBillsPayableDet (BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt) VALUES ('001', '51', 'BP1', '9101', 'DD001', 2500, '2026-12-05'), ('001', '52', 'BP1', '9101', 'DD002', 900, '2026-12-20'), ('001', '53', 'BP1', '9101', 'DD003', 100, '2027-01-02');
INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) VALUES ('001', '51', 'SB', '5001');
INSERT INTO TT_tListItem VALUES ('PAYMODE', 'DD', 'Demand draft', 1);
