-- Rows the tries of the bills for collection entry read: approval for its menu (its change,
-- MC, is written only where the menu needs approval), the OBCID sequence of branch 001, a list.
INSERT INTO TT_tMnuApprv VALUES ('BILLCOLN', 'Y');
INSERT INTO TT_tSequence VALUES ('OBCID', '001', 1);
INSERT INTO TT_tListItem VALUES ('BCCOND', 'DA', 'Documents against acceptance', 1);
