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

-- issue 3: BRS account creation (addresses), custodian registration, clean tally
CREATE TABLE SAM_tAddress (AddID INT AUTO_INCREMENT PRIMARY KEY, PURPOSE VARCHAR(20), ID VARCHAR(200), SUBID VARCHAR(20), AddType VARCHAR(20), Add1 VARCHAR(200), Add2 VARCHAR(200), City VARCHAR(100), LSTAPPRVDBY VARCHAR(50), LSTAPPRVDDT VARCHAR(30), APPROVE CHAR(1), REJECT CHAR(1), SENDTOEDIT CHAR(1), CRTDBY VARCHAR(50), CRTDDT VARCHAR(30), LSTMODBY VARCHAR(50), LSTMODDT VARCHAR(30));
CREATE TABLE BRS_tInstEnt (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), OBnkID VARCHAR(20), OBrID VARCHAR(20), AcctName VARCHAR(200), SigAuthority VARCHAR(200), BnkAcctID VARCHAR(40), AcctOpeningDate VARCHAR(30), Status VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1), PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE BRS_tInstEnt_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), OBnkID VARCHAR(20), OBrID VARCHAR(20), AcctName VARCHAR(200), SigAuthority VARCHAR(200), BnkAcctID VARCHAR(40), AcctOpeningDate VARCHAR(30), Status VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1));
CREATE TABLE DEP_tInstruInvStatus (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), InvID VARCHAR(20), SlNo VARCHAR(10), InstrType VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1), PRIMARY KEY (BrID, PrdID, AcctID, InvID, SlNo));
CREATE TABLE DEP_tInstruInvStatus_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), InvID VARCHAR(20), SlNo VARCHAR(10), InstrType VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1));
-- Outward clearing instruments (filled by the outward clearing screens; other issues may add columns).
CREATE TABLE IF NOT EXISTS BRS_tOWClrEntrydtl (BrID VARCHAR(20), BatchID VARCHAR(20), SubBatchID VARCHAR(20), InstrNo VARCHAR(40), IssueDate VARCHAR(30), TxnAmount DECIMAL(18,2));
-- Batch opening: country codes and other-bank accounts (the batch open/close screen keeps them too), clearing runs
CREATE TABLE IF NOT EXISTS SAM_tCountryMaster (CouCode VARCHAR(20) PRIMARY KEY, CouName VARCHAR(100), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdDt VARCHAR(30), CrtdBy VARCHAR(50), ApprvdDt VARCHAR(30), ApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstModDt VARCHAR(30), LstModBy VARCHAR(50));
CREATE TABLE IF NOT EXISTS CUS_tOthBnkAcct (BrID VARCHAR(20), CusId VARCHAR(40), DCusId VARCHAR(200), SendToEdit CHAR(1), PRIMARY KEY (BrID, CusId));
CREATE TABLE BRS_tClrProcessStatus (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), Purpose VARCHAR(30), BusnsDt VARCHAR(30), ClrOptn VARCHAR(20), ClrType VARCHAR(20), Status CHAR(1));
