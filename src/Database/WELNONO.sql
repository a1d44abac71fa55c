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

-- issue 6: inward clearing entry, entry screen and enquiry
-- One row per inward instrument of a batch. OM_InwardClearingEntry keys its batches by BrID, BusnsDt
-- and BatchID, OM_IW_EntryScreen by BrID, LodgementDate and BatchID. Status: A approved, P waiting
-- for approval, R rejected. The _H table keeps each row as it was before a change.
CREATE TABLE BRS_tIWClrEntry (BrID VARCHAR(20), BusnsDt VARCHAR(10), LodgementDate VARCHAR(10), BatchID VARCHAR(20), Rownum INT, AcctBrID VARCHAR(20), AcctPrID VARCHAR(20), AcctID VARCHAR(20), DAcctID VARCHAR(20), InstrNo VARCHAR(20), InstrDate VARCHAR(10), InstrType VARCHAR(20), ClrType VARCHAR(20), TxnAmount DECIMAL(18,2), Favouring VARCHAR(200), DrawBankCode VARCHAR(20), DrawBankBranchCode VARCHAR(20), FileSNo VARCHAR(20), FileBatchNo VARCHAR(20), FileSortCode VARCHAR(20), FileTC VARCHAR(20), Status CHAR(1), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));
CREATE TABLE BRS_tIWClrEntry_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BusnsDt VARCHAR(10), LodgementDate VARCHAR(10), BatchID VARCHAR(20), Rownum INT, AcctBrID VARCHAR(20), AcctPrID VARCHAR(20), AcctID VARCHAR(20), DAcctID VARCHAR(20), InstrNo VARCHAR(20), InstrDate VARCHAR(10), InstrType VARCHAR(20), ClrType VARCHAR(20), TxnAmount DECIMAL(18,2), Favouring VARCHAR(200), DrawBankCode VARCHAR(20), DrawBankBranchCode VARCHAR(20), FileSNo VARCHAR(20), FileBatchNo VARCHAR(20), FileSortCode VARCHAR(20), FileTC VARCHAR(20), Status CHAR(1), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));
-- Countries and other banks' accounts, which OM_InwardEntryEnquiry shares with OM_Batch_Open_Close
-- (issue 4 defines the same two tables).
CREATE TABLE IF NOT EXISTS SAM_tCountryMaster (CouCode VARCHAR(20) PRIMARY KEY, CouName VARCHAR(200), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));
CREATE TABLE IF NOT EXISTS CUS_tOthBnkAcct (BrID VARCHAR(20), CusId VARCHAR(20), Approve CHAR(1), SendToEdit CHAR(1), PRIMARY KEY (BrID, CusId));
