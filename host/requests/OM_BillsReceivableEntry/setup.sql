-- Rows the tries of the bills receivable entry read: approval for its menu, the BRDID sequence
-- of branch 001, the names the account lookup shows, a list for FnRtnListItem.
INSERT INTO TT_tMnuApprv VALUES ('BILLREC', 'Y');
INSERT INTO TT_tSequence VALUES ('BRDID', '001', 1);
INSERT INTO SAM_tBrMst VALUES ('001', 'Main branch');
INSERT INTO SAM_tOperation (OprID, OprName) VALUES ('SB', 'Savings');
INSERT INTO SAM_tAccount (BrID, PrdID, AcctID, AccountName) VALUES ('001', 'SB', '5001', 'R Kumar');
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy, GroupID) VALUES ('BR1', 'Bills receivable', 'BRS', 'BRS', 'BR');
INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, AcctName) VALUES ('001', 'BR1', '9001', 'Bills receivable account');
INSERT INTO BRS_tOBanks (BnkID, BnkName) VALUES ('SBI', 'State Bank');
INSERT INTO TT_tListItem VALUES ('DRAWNBNK', 'SBI', 'State Bank', 1);
