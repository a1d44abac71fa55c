-- Rows the tries of OM_IBTRegister need (a fresh schema): branches, products, operations and their
-- GL heads, an account with dues, the auto BO of IBT_TTFR, two registered IBTs, the menu's approval,
-- lists, the excess interest reversal BO and the report parameters.
INSERT INTO SAM_tBrMst VALUES ('001', 'Main Branch'), ('101', 'Town Branch');
INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, IsDDCReq) VALUES ('20', 'Savings', 'DEP', 'N');
INSERT INTO SAM_tOperation VALUES ('IBTRSP', 'IBT response', 'RECEIPTS'), ('PRECL', 'Preclosure', 'PRECLOSURE');
INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES
 ('IBTRSP', '20', 'TTFR', 'Transfer', '1', 'Principal', 'GL1', 'Principal', 'C', 'Y', 1), ('IBTRSP', '20', 'TTFR', 'Transfer', '2', 'Interest', 'GL2', 'Interest', 'C', 'N', 2),
 ('PRECL', '20', 'TTFR', 'Transfer', '1', 'Principal', 'GL1', 'Principal', 'D', 'Y', 1), ('PRECL', '20', 'TTFR', 'Transfer', '2', 'Interest', 'GL2', 'Interest', 'D', 'N', 2);
INSERT INTO SAM_tAccount VALUES ('001', '20', '7', 'R Kumar', 'C1', 'O', 5000), ('001', '20', '8', 'S Rao', 'C2', 'C', 0);
INSERT INTO SAM_tAcctDue VALUES ('001', '20', '7', '1', 0), ('001', '20', '7', '2', -150.46);
INSERT INTO IBT_tAutoBO VALUES ('001', 'IBT_TTFR', 'IBTRSP', '20', '7');
INSERT INTO IBT_tRegister (IBTNo, OprtnName, OptionType, MainBrId, MainPrdId, MainAcctId, TxnAmt, ValueDt, Remarks) VALUES
 ('IBT1', 'Transfer', 'TTFR', '101', '20', '9', 1000, '2026-12-14', 'Rent'), ('IBT2', 'Transfer', 'TTFR', '101', '20', '9', 250, '2026-12-14', 'Fees');
INSERT INTO TT_tMnuApprv VALUES ('IBTREG', 'Y');
INSERT INTO TT_tListItem VALUES ('BSOPR', 'IBTRSP', 'IBT response', 1), ('CY', 'INR', 'Indian rupee', 1);
INSERT INTO SAM_tXsIntRevBO VALUES ('IBTREG', 'PRECL', '2', '20', 'XSREV', 'TTFR', 'Transfer', 'INT', 'JV', 'D', 'GL2', 'N', '');
INSERT INTO RPT_tReportParam VALUES ('VCH_IBT', 1, 'pBrID', 'INT_tInstLdgrHdr', 'BrID', 'D', ''), ('VCH_IBT', 2, 'pUser', '', 'evUsrId', 'H', ''),
 ('VCH_IBT', 3, 'pBO', '', '', 'X', ''), ('VCH_IBT', 4, 'pTitle', '', '', 'V', 'IBT voucher');
