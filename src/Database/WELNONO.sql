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

-- issue 4: clearing batches, strike blocking, other banks and branches
CREATE TABLE BRS_tClearing (BrID VARCHAR(20), ClrDate VARCHAR(10), ClrType VARCHAR(50), ClrOptn VARCHAR(20), ClrStatus CHAR(1), PRIMARY KEY (BrID, ClrDate, ClrType, ClrOptn));
CREATE TABLE SAM_tCountryMaster (CouCode VARCHAR(20) PRIMARY KEY, CouName VARCHAR(200), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));
CREATE TABLE CUS_tOthBnkAcct (BrID VARCHAR(20), CusId VARCHAR(20), Approve CHAR(1), SendToEdit CHAR(1), PRIMARY KEY (BrID, CusId));
CREATE TABLE BRS_tOBanks (BnkID VARCHAR(20) PRIMARY KEY, BnkName VARCHAR(200), BnkType VARCHAR(20), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE BRS_tOBanks_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BnkID VARCHAR(20), BnkName VARCHAR(200), BnkType VARCHAR(20), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE BRS_tOBBranches (OBnkID VARCHAR(20), OBBrID VARCHAR(20), OBBrName VARCHAR(200), MICRNo VARCHAR(20), SeqNo INT, LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1), PRIMARY KEY (OBnkID, OBBrID));
CREATE TABLE BRS_tOBBranches_H (PKID INT AUTO_INCREMENT PRIMARY KEY, OBnkID VARCHAR(20), OBBrID VARCHAR(20), OBBrName VARCHAR(200), MICRNo VARCHAR(20), SeqNo INT, LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE BRS_tOWClrEntryHdr (BrID VARCHAR(20), BatchID VARCHAR(20), Lodgementdate VARCHAR(10), Type VARCHAR(50), PRIMARY KEY (BrID, BatchID));
CREATE TABLE BRS_tOWClrEntrydtl (BrID VARCHAR(20), BatchID VARCHAR(20), InstrNo VARCHAR(20), InstrType VARCHAR(20), TxnAmount DECIMAL(18,2), Drawername VARCHAR(200), DrawBankCode VARCHAR(20), IssueDate VARCHAR(10), BlckType CHAR(1) DEFAULT 'U', PRIMARY KEY (BrID, BatchID, InstrNo));
