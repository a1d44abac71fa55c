-- The tries of the BRS screen's bills receivable entry: on a fresh database, after
-- ../OM_BillsReceivableEntry/setup.sql, approval for this screen's menu.
INSERT INTO TT_tMnuApprv VALUES ('BILLRECB', 'Y');
