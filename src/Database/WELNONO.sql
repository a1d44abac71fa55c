-- WELNONO schema (MariaDB). Every table and column that the code reads or writes, named as the
-- code spells them. Dates are kept as text in the form the requests carry them.

-- Framework: the approval queue, its per-menu setting, drafts and sequence numbers.
CREATE TABLE TT_tMnuApprv (MnuID VARCHAR(50) PRIMARY KEY, ApprvReq CHAR(1));
CREATE TABLE TT_tUnAuth (PKID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(50), KeyVal VARCHAR(200), BrID VARCHAR(20), DispFields VARCHAR(500), ScrXML LONGTEXT, CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), ModBy VARCHAR(50), ModDt VARCHAR(30), Status CHAR(1));
CREATE TABLE TT_tDraft (PKID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(50), KeyVal VARCHAR(200), BrID VARCHAR(20), DispFields VARCHAR(500), ScrXML LONGTEXT, CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), ModBy VARCHAR(50), ModDt VARCHAR(30));
CREATE TABLE TT_tSequence (Purpose VARCHAR(50), BrID VARCHAR(20), NextVal BIGINT, PRIMARY KEY (Purpose, BrID));

-- Instrument types
CREATE TABLE SAM_tInstrType (Code VARCHAR(20) PRIMARY KEY, Descr VARCHAR(200), Detail VARCHAR(500), SeqOrder VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1));
CREATE TABLE SAM_tInstrType_H (PKID INT AUTO_INCREMENT PRIMARY KEY, Code VARCHAR(20), Descr VARCHAR(200), Detail VARCHAR(500), SeqOrder VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1));

-- Lists for the screens' list items, and the business rules of the rule engine.
CREATE TABLE TT_tListItem (Purpose VARCHAR(50), ItemID VARCHAR(50), ItemDesc VARCHAR(200), SeqOrder INT, PRIMARY KEY (Purpose, ItemID));
CREATE TABLE BR_tRule (RuleID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(50), Mode VARCHAR(10), TblName VARCHAR(100), FldName VARCHAR(100), Oprtr VARCHAR(5), Val VARCHAR(200), MsgID VARCHAR(10));

-- issue 7: bills receivable entry (and _BRS), bills payable entry, bills for collection
-- Bills receivable, their history, and the customer accounts linked to a bill (BRS_tInstrAcctLink,
-- keyed by the bill's branch and BRDID; the bills payable items use it alike).
CREATE TABLE BRS_tBillsReceivDet (BrID VARCHAR(20), BRDID VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), InstrDepDt VARCHAR(10), DrawnBnk VARCHAR(20), DrawnBr VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(40), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), PRIMARY KEY (BrID, BRDID));
CREATE TABLE BRS_tBillsReceivDet_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BRDID VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), InstrDepDt VARCHAR(10), DrawnBnk VARCHAR(20), DrawnBr VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(40), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1));
CREATE TABLE BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink VARCHAR(20), BRDID_BRS_tInstrAcctLink VARCHAR(20), OprtnID VARCHAR(20), AcctID VARCHAR(40));
-- Bills payable items, filled by other modules.
CREATE TABLE BRS_tBillsPayableDet (BrID VARCHAR(20), BRDID VARCHAR(20), BRSPrdID VARCHAR(20), BRSAcctId VARCHAR(40), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), PRIMARY KEY (BrID, BRDID));
-- Bills for collection. AuthStat: "U" waiting for approval, "A" approved, "R" rejected.
CREATE TABLE BRS_tBCBookEnt (BrID VARCHAR(20), BCID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), DraweeName VARCHAR(200), DraweeBnk VARCHAR(20), DraweeBr VARCHAR(20), BnkAddr1 VARCHAR(200), BnkAddr2 VARCHAR(200), BnkPinCode VARCHAR(10), Tenure VARCHAR(20), InstrNo VARCHAR(40), InstrDt VARCHAR(10), InstrAmt DECIMAL(18,2), LRNo VARCHAR(40), LRDt VARCHAR(10), TransOprName VARCHAR(200), RealizedAmt DECIMAL(18,2), CommissionAmt DECIMAL(18,2), DueDt VARCHAR(10), `Condition` VARCHAR(200), Narration VARCHAR(500), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1), PRIMARY KEY (BrID, BCID));
-- Setting: the group of each screen (DAL_BillsEnty.FnFetchGroupID); the bills payable entry
-- takes only products of its screen's group.
CREATE TABLE BRS_tScrGrp (ScrID VARCHAR(50) PRIMARY KEY, GroupID VARCHAR(20));
-- Masters that other modules fill: branches, operations, customer accounts, products (with
-- their group), other banks (as issue 4 has it), BRS accounts (as issue 3 has it).
CREATE TABLE SAM_tBrMst (BrID VARCHAR(20) PRIMARY KEY, BrName VARCHAR(200));
CREATE TABLE SAM_tOprtn (OprtnID VARCHAR(20) PRIMARY KEY, OprtnName VARCHAR(200));
CREATE TABLE SAM_tAcctMst (BrID VARCHAR(20), OprtnID VARCHAR(20), AcctID VARCHAR(40), CusName VARCHAR(200), PRIMARY KEY (BrID, OprtnID, AcctID));
CREATE TABLE SAM_tPrdMst (PrdID VARCHAR(20) PRIMARY KEY, PrdDesc VARCHAR(200), GroupID VARCHAR(20));
CREATE TABLE IF NOT EXISTS BRS_tOBanks (BnkID VARCHAR(20) PRIMARY KEY, BnkName VARCHAR(200), BnkType VARCHAR(20), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE IF NOT EXISTS BRS_tInstEnt (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), OBnkID VARCHAR(20), OBrID VARCHAR(20), AcctName VARCHAR(200), SigAuthority VARCHAR(200), BnkAcctID VARCHAR(40), AcctOpeningDate VARCHAR(30), Status VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1), PRIMARY KEY (BrID, PrdID, AcctID));
