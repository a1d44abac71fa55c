-- Rows for the tries of the reconciliation screen.
DELETE FROM SAM_tClaimMst WHERE RefiID = 'RF1';
INSERT INTO SAM_tClaimMst VALUES ('RF1', 'EL1', 'RA1', 'C1', 2500), ('RF1', 'EL2', 'RA1', 'C2', 900);
DELETE FROM SAM_tClaim WHERE KeyVal = '001|002';
