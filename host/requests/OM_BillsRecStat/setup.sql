-- Rows the tries of the bills receivable status read, on a freshly loaded schema: the BRS account
-- and product of the bills, the BRDID sequence of the entry screen, the customer account's
-- operation (type) and product (ledger), its GL heads under settlement BCHK, the BRS product's
-- GL heads for the opposite leg, the IGRP sequence, a list for FnRtnListItem; approval for the
-- menus of the tries under approval.
INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, AcctName) VALUES ('001', 'BR1', '9001', 'Bills receivable account');
INSERT INTO TT_tSequence VALUES ('BRDID', '001', 1);
INSERT INTO TT_tSequence VALUES ('IGRP', '001', 1);
INSERT INTO SAM_tAccount (BrID, PrdID, AcctID, AccountName) VALUES ('001', 'SB', '5001', 'R Kumar');
INSERT INTO SAM_tOperation VALUES ('SB', 'Savings', 'Deposit');
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy) VALUES ('SB1', 'Savings bank', 'SB', 'DEP'), ('BR1', 'Bills receivable', 'BRS', 'BRS');
INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES ('SB', 'SB1', 'BCHK', 'By cheque', '1', 'Principal', 'GL100', 'Savings deposits', 'C', 'Y', 1);
INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES ('SB', 'BR1', 'BCHK', 'By cheque', '1', 'Principal', 'GL900', 'Bills receivable', 'D', 'Y', 1);
INSERT INTO TT_tListItem VALUES ('INSTRSTAT', 'Realised', 'Realised', 1);
INSERT INTO TT_tListItem VALUES ('INSTRSTAT', 'Returned', 'Returned', 2);
-- Approval for the menus of the tries under approval (the receivable status screens and their CCC and EMP copies).
INSERT INTO TT_tMnuApprv VALUES ('BILLSTATA', 'Y'), ('BILLSTATCCCA', 'Y'), ('BILLSTATEMPA', 'Y');
