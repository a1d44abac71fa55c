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

-- issue 8: the instrument ledger, charges and the BRS posting
-- Products, operations and their GL heads per settlement option (filled by other modules).
CREATE TABLE SAM_tProduct (PrdID VARCHAR(20) PRIMARY KEY, PrdName VARCHAR(200), PrdType VARCHAR(10), PrdCatgy VARCHAR(20));
CREATE TABLE SAM_tOperation (OprID VARCHAR(20) PRIMARY KEY, OprName VARCHAR(200), OprType VARCHAR(20));
CREATE TABLE SAM_tOprsOptions (PKID INT AUTO_INCREMENT PRIMARY KEY, OprID VARCHAR(20), PrdID VARCHAR(20), SetlmntOptnID VARCHAR(20), SetlmntOptnName VARCHAR(100), OptnTypeID VARCHAR(10), OptnType VARCHAR(50), GLHeadID VARCHAR(20), GLHeadName VARCHAR(100), GLHeadIDCD CHAR(1), MainHead CHAR(1), SeqOrder INT);
-- What an account owes under each head (interest, charges, ...), and the charges of an operation.
CREATE TABLE SAM_tAcctDue (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), OptnTypeID VARCHAR(10), DueAmt DECIMAL(18,2));
CREATE TABLE SAM_tPrdChrg (PrdChrgID VARCHAR(20), PrdID VARCHAR(20), OprID VARCHAR(20), SetlmntOptnID VARCHAR(20), EffDt VARCHAR(10), Amt DECIMAL(18,2), Yrs INT, Mnths INT, Days INT, CalcDays INT, OptnTypeID VARCHAR(10), PRIMARY KEY (PrdChrgID, PrdID));
-- The two sides of a commission or charge entry, per purpose (SlNo 1 charged, 2 credited).
CREATE TABLE BRS_tCommSetup (Purpose VARCHAR(30), SlNo INT, PrdID VARCHAR(20), AcctID VARCHAR(30), OprID VARCHAR(20), OprType VARCHAR(20), Ldgr VARCHAR(10), OptnTypeID VARCHAR(10), OptnType VARCHAR(50), GLHeadID VARCHAR(20), GLHeadName VARCHAR(100), SetlmntID VARCHAR(20), SetlmntOptnName VARCHAR(100), TxnType CHAR(1), VchType VARCHAR(10), Narration VARCHAR(200), PRIMARY KEY (Purpose, SlNo));
-- Instruments received and the accounts they are realised to.
CREATE TABLE BRS_tBillsReceivDet (BRDID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(30), InstrDepDt VARCHAR(10), InstrNo VARCHAR(30), InstrDt VARCHAR(10), InstrAmt DECIMAL(18,2), DrawnBnk VARCHAR(100), DrawnBr VARCHAR(100), JVNo VARCHAR(30), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), CommAmt DECIMAL(18,2), OthBnkChrg DECIMAL(18,2), WaiveOthBnkChrg CHAR(1), PostStat CHAR(1) DEFAULT 'N');
CREATE TABLE BRS_tInstrAcctLink (PKID INT AUTO_INCREMENT PRIMARY KEY, BRDID INT, BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), OprtnId VARCHAR(20), AcctRealzAmt DECIMAL(18,2), PostStat CHAR(1) DEFAULT 'N');
-- The instrument ledger: headers, their detail rows, the voucher lines and the screen rows of a posting.
CREATE TABLE INT_tInstLdgrHdr (PKID INT AUTO_INCREMENT PRIMARY KEY, InsGrpID VARCHAR(20), BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), OprBrID VARCHAR(20), TxnID VARCHAR(30), FASTxnID VARCHAR(20), JVNo VARCHAR(30), OprType VARCHAR(20), OprID VARCHAR(20), BusnsDt VARCHAR(10), BusnDt VARCHAR(10), GrdRecStatus CHAR(1), CyFK VARCHAR(5), CyID VARCHAR(5), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve VARCHAR(1), Reject VARCHAR(1), SendToEdit VARCHAR(1), HdrUnqID VARCHAR(5), MnLdgrInsGrpID VARCHAR(20), MnLdgrInsGrpSlNo VARCHAR(10), FrmIDH VARCHAR(1), Ldgr VARCHAR(10), TxnSrc VARCHAR(5), CrtdDt VARCHAR(30), CrtdBy VARCHAR(50), RVersion VARCHAR(10), SunRevBrId VARCHAR(20), SunRevBusnsDt VARCHAR(10), SunRevTxnId VARCHAR(30), SunReversed VARCHAR(1));
CREATE TABLE INT_tInstLdgrDet (PKID INT AUTO_INCREMENT PRIMARY KEY, HdrPKID INT, InsGrpID VARCHAR(20), TxnIDSubSlNo VARCHAR(5), OptnType VARCHAR(50), OptnTypeID VARCHAR(10), OptnName VARCHAR(100), OptnID VARCHAR(20), SetlmntID VARCHAR(20), SetlmntOptnName VARCHAR(100), Amount DECIMAL(18,2), TxnID VARCHAR(30), FASTxnID VARCHAR(20), ContraOprtnID VARCHAR(20), BRDID VARCHAR(20), TxnBrID VARCHAR(20), TxnPrdID VARCHAR(20), TxnACNo VARCHAR(30), TxnJVNo VARCHAR(30), TxnChqNo VARCHAR(30), TxnChqDt VARCHAR(10), TxnDraweeBnk VARCHAR(100), TxnDraweeBrn VARCHAR(100), TxnInFavourof VARCHAR(100), ValueDt VARCHAR(10), AvailDt VARCHAR(10), Narration VARCHAR(200), Realised VARCHAR(10), RealisedDt VARCHAR(10), GrdRecStatus CHAR(1), HdrUnqID VARCHAR(5), InsGrpSlNo VARCHAR(10), MnLdgrInsGrpID VARCHAR(20), MnLdgrInsGrpSlNo VARCHAR(10), Ldgr VARCHAR(10), TxnType CHAR(1));
CREATE TABLE FAS_tTxnDetails (PKID INT AUTO_INCREMENT PRIMARY KEY, InsGrpID VARCHAR(20), OprtngBrID VARCHAR(20), VchType VARCHAR(10), VchNo VARCHAR(20), PrdID VARCHAR(20), GLHeadID VARCHAR(20), AcctID VARCHAR(30), AcctBrID VARCHAR(20), ValDt VARCHAR(10), AvalDt VARCHAR(10), TxnType CHAR(1), DrAmt DECIMAL(18,2), CrAmt DECIMAL(18,2), CyID VARCHAR(5), Narration VARCHAR(200), InitFrom VARCHAR(10));
CREATE TABLE INT_tLdgrScrTxn (PKID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(50), TxnSrc VARCHAR(5), TxnAmt DECIMAL(18,2), BrID VARCHAR(20), BusnDt VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), FASTxnID VARCHAR(20));
-- Clearing entries waiting for the automatic ledger posting (FNAutoLdgrPost), filled by the clearing screens.
CREATE TABLE BRS_tAutoLdgr (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BusnDt VARCHAR(10), ClrOptn VARCHAR(20), ClrType VARCHAR(50), Purpose VARCHAR(30), InstrNo VARCHAR(30), InstrDt VARCHAR(10), Amount DECIMAL(18,2), DrPrdID VARCHAR(20), DrAcctID VARCHAR(30), DrGLHeadID VARCHAR(20), CrPrdID VARCHAR(20), CrAcctID VARCHAR(30), CrGLHeadID VARCHAR(20), Posted CHAR(1) DEFAULT 'N', InsGrpID VARCHAR(20));

-- issue 10: bills deposit details (OM_BillsDepDetls, OM_BillsDepDetls_BRS)
-- A bill's deposit into a BRS account, its realisation and the approval of both.
ALTER TABLE BRS_tBillsReceivDet ADD COLUMN IF NOT EXISTS Deposited VARCHAR(5), ADD COLUMN IF NOT EXISTS RealzApprove CHAR(1), ADD COLUMN IF NOT EXISTS RealzReject CHAR(1), ADD COLUMN IF NOT EXISTS RealzSendToEdit CHAR(1), ADD COLUMN IF NOT EXISTS RealzLstApprvdBy VARCHAR(50), ADD COLUMN IF NOT EXISTS RealzLstApprvdDt VARCHAR(30), ADD COLUMN IF NOT EXISTS RealzLstModBy VARCHAR(50), ADD COLUMN IF NOT EXISTS RealzLstModDt VARCHAR(30);
-- The earlier deposit details of a bill, kept by each save (the history fetch reads them by PKID).
CREATE TABLE BRS_tBillsDepDetls_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BRDID INT, BrID VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(30), InstrNo VARCHAR(30), InstrDt VARCHAR(10), InstrAmt DECIMAL(18,2), DrawnBnk VARCHAR(100), DrawnBr VARCHAR(100), InstrDepDt VARCHAR(10), Deposited VARCHAR(5), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), CommAmt DECIMAL(18,2), OthBnkChrg DECIMAL(18,2), WaiveOthBnkChrg CHAR(1), RealzApprove CHAR(1), RealzReject CHAR(1), RealzSendToEdit CHAR(1), RealzLstApprvdBy VARCHAR(50), RealzLstApprvdDt VARCHAR(30), RealzLstModBy VARCHAR(50), RealzLstModDt VARCHAR(30));
-- Setting: the group of each screen (as issue 7 has it).
CREATE TABLE IF NOT EXISTS BRS_tScrGrp (ScrID VARCHAR(50) PRIMARY KEY, GroupID VARCHAR(20));
-- BRS accounts (as the BRS account screen, issue 3, has them): the status check reads them.
CREATE TABLE IF NOT EXISTS BRS_tInstEnt (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), OBnkID VARCHAR(20), OBrID VARCHAR(20), AcctName VARCHAR(200), SigAuthority VARCHAR(200), BnkAcctID VARCHAR(40), AcctOpeningDate VARCHAR(30), Status VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1), PRIMARY KEY (BrID, PrdID, AcctID));
