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

-- Clearing batches, strike blocking, other banks and branches
CREATE TABLE BRS_tClearing (BrID VARCHAR(20), ClrDate VARCHAR(10), ClrType VARCHAR(50), ClrOptn VARCHAR(20), ClrStatus CHAR(1), PRIMARY KEY (BrID, ClrDate, ClrType, ClrOptn));
CREATE TABLE SAM_tCountryMaster (CouCode VARCHAR(20) PRIMARY KEY, CouName VARCHAR(200), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdDt VARCHAR(30), CrtdBy VARCHAR(50), ApprvdDt VARCHAR(30), ApprvdBy VARCHAR(50));
CREATE TABLE CUS_tOthBnkAcct (BrID VARCHAR(20), CusId VARCHAR(20), Approve CHAR(1), SendToEdit CHAR(1), PRIMARY KEY (BrID, CusId));
CREATE TABLE BRS_tOBanks (BnkID VARCHAR(20) PRIMARY KEY, BnkName VARCHAR(200), BnkType VARCHAR(20), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE BRS_tOBanks_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BnkID VARCHAR(20), BnkName VARCHAR(200), BnkType VARCHAR(20), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE BRS_tOBBranches (OBnkID VARCHAR(20), OBBrID VARCHAR(20), OBBrName VARCHAR(200), MICRNo VARCHAR(20), SeqNo INT, LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1), PRIMARY KEY (OBnkID, OBBrID));
CREATE TABLE BRS_tOBBranches_H (PKID INT AUTO_INCREMENT PRIMARY KEY, OBnkID VARCHAR(20), OBBrID VARCHAR(20), OBBrName VARCHAR(200), MICRNo VARCHAR(20), SeqNo INT, LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1));
CREATE TABLE BRS_tOWClrEntryHdr (BrID VARCHAR(20), BatchID VARCHAR(20), Lodgementdate VARCHAR(10), Type VARCHAR(50), AuthStat CHAR(1), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), PRIMARY KEY (BrID, BatchID));
CREATE TABLE BRS_tOWClrEntrydtl (BrID VARCHAR(20), BatchID VARCHAR(20), InstrNo VARCHAR(20), InstrType VARCHAR(20), TxnAmount DECIMAL(18,2), Drawername VARCHAR(200), DrawBankCode VARCHAR(20), IssueDate VARCHAR(10), BlckType CHAR(1) DEFAULT 'U', SubBatchID INT DEFAULT 1, DrawBankBranchCode VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), DAcctID VARCHAR(30), BatchTotalAmount DECIMAL(18,2), DiscountAmt DECIMAL(18,2), DiscStat CHAR(1), ReturnDate VARCHAR(10), ReturnReason VARCHAR(200), ReturnCharge DECIMAL(18,2), GenNum VARCHAR(20), RetStat CHAR(1), PRIMARY KEY (BrID, BatchID, InstrNo));

-- The instrument ledger, charges and the BRS posting
-- Products (with their group), operations and their GL heads per settlement option (filled by
-- other modules). The bills screens read them too; a product may need a DDC number.
CREATE TABLE SAM_tProduct (PrdID VARCHAR(20) PRIMARY KEY, PrdName VARCHAR(200), PrdType VARCHAR(10), PrdCatgy VARCHAR(20), GroupID VARCHAR(20), IsDDCReq CHAR(1));
CREATE TABLE SAM_tOperation (OprID VARCHAR(20) PRIMARY KEY, OprName VARCHAR(200), OprType VARCHAR(20));
CREATE TABLE SAM_tOprsOptions (PKID INT AUTO_INCREMENT PRIMARY KEY, OprID VARCHAR(20), PrdID VARCHAR(20), SetlmntOptnID VARCHAR(20), SetlmntOptnName VARCHAR(100), OptnTypeID VARCHAR(10), OptnType VARCHAR(50), GLHeadID VARCHAR(20), GLHeadName VARCHAR(100), GLHeadIDCD CHAR(1), MainHead CHAR(1), SeqOrder INT);
-- What an account owes under each head (interest, charges, ...), and the charges of an operation.
CREATE TABLE SAM_tAcctDue (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), OptnTypeID VARCHAR(10), DueAmt DECIMAL(18,2));
CREATE TABLE SAM_tPrdChrg (PrdChrgID VARCHAR(20), PrdID VARCHAR(20), OprID VARCHAR(20), SetlmntOptnID VARCHAR(20), EffDt VARCHAR(10), Amt DECIMAL(18,2), Yrs INT, Mnths INT, Days INT, CalcDays INT, OptnTypeID VARCHAR(10), PRIMARY KEY (PrdChrgID, PrdID));
-- The two sides of a commission or charge entry, per purpose (SlNo 1 charged, 2 credited).
CREATE TABLE BRS_tCommSetup (Purpose VARCHAR(30), SlNo INT, PrdID VARCHAR(20), AcctID VARCHAR(30), OprID VARCHAR(20), OprType VARCHAR(20), Ldgr VARCHAR(10), OptnTypeID VARCHAR(10), OptnType VARCHAR(50), GLHeadID VARCHAR(20), GLHeadName VARCHAR(100), SetlmntID VARCHAR(20), SetlmntOptnName VARCHAR(100), TxnType CHAR(1), VchType VARCHAR(10), Narration VARCHAR(200), PRIMARY KEY (Purpose, SlNo));
-- The instrument ledger: headers, their detail rows, the voucher lines and the screen rows of a posting.
CREATE TABLE INT_tInstLdgrHdr (PKID INT AUTO_INCREMENT PRIMARY KEY, InsGrpID VARCHAR(20), BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), OprBrID VARCHAR(20), TxnID VARCHAR(30), FASTxnID VARCHAR(20), JVNo VARCHAR(30), OprType VARCHAR(20), OprID VARCHAR(20), BusnsDt VARCHAR(10), BusnDt VARCHAR(10), GrdRecStatus CHAR(1), CyFK VARCHAR(5), CyID VARCHAR(5), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve VARCHAR(1), Reject VARCHAR(1), SendToEdit VARCHAR(1), HdrUnqID VARCHAR(5), MnLdgrInsGrpID VARCHAR(20), MnLdgrInsGrpSlNo VARCHAR(10), FrmIDH VARCHAR(1), Ldgr VARCHAR(10), TxnSrc VARCHAR(5), CrtdDt VARCHAR(30), CrtdBy VARCHAR(50), RVersion VARCHAR(10), SunRevBrId VARCHAR(20), SunRevBusnsDt VARCHAR(10), SunRevTxnId VARCHAR(30), SunReversed VARCHAR(1));
CREATE TABLE INT_tInstLdgrDet (PKID INT AUTO_INCREMENT PRIMARY KEY, HdrPKID INT, InsGrpID VARCHAR(20), TxnIDSubSlNo VARCHAR(5), OptnType VARCHAR(50), OptnTypeID VARCHAR(10), OptnName VARCHAR(100), OptnID VARCHAR(20), SetlmntID VARCHAR(20), SetlmntOptnName VARCHAR(100), Amount DECIMAL(18,2), TxnID VARCHAR(30), FASTxnID VARCHAR(20), ContraOprtnID VARCHAR(20), BRDID VARCHAR(20), TxnBrID VARCHAR(20), TxnPrdID VARCHAR(20), TxnACNo VARCHAR(30), TxnJVNo VARCHAR(30), TxnChqNo VARCHAR(30), TxnChqDt VARCHAR(10), TxnDraweeBnk VARCHAR(100), TxnDraweeBrn VARCHAR(100), TxnInFavourof VARCHAR(100), ValueDt VARCHAR(10), AvailDt VARCHAR(10), Narration VARCHAR(200), Realised VARCHAR(10), RealisedDt VARCHAR(10), GrdRecStatus VARCHAR(5), HdrUnqID VARCHAR(5), InsGrpSlNo VARCHAR(10), MnLdgrInsGrpID VARCHAR(20), MnLdgrInsGrpSlNo VARCHAR(10), Ldgr VARCHAR(10), TxnType CHAR(1), BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), HeadName VARCHAR(100), TxnAmount DECIMAL(18,2), TxnBranch VARCHAR(20), TxnProduct VARCHAR(20), TxnInFavour VARCHAR(100), GLType CHAR(1), GLHead VARCHAR(20), `Option` VARCHAR(20), IDHID VARCHAR(20), AutoCr CHAR(1), GLHeadGrp VARCHAR(20), VchType VARCHAR(10), AOprtnID VARCHAR(20), IsIDH CHAR(1), TokenNo VARCHAR(20), TmpVch VARCHAR(20), OprID VARCHAR(20), CyID VARCHAR(5), DDCID VARCHAR(20));
CREATE TABLE FAS_tTxnDetails (PKID INT AUTO_INCREMENT PRIMARY KEY, InsGrpID VARCHAR(20), OprtngBrID VARCHAR(20), VchType VARCHAR(10), VchNo VARCHAR(20), PrdID VARCHAR(20), GLHeadID VARCHAR(20), AcctID VARCHAR(30), AcctBrID VARCHAR(20), ValDt VARCHAR(10), AvalDt VARCHAR(10), TxnType CHAR(1), DrAmt DECIMAL(18,2), CrAmt DECIMAL(18,2), CyID VARCHAR(5), Narration VARCHAR(200), InitFrom VARCHAR(10));
CREATE TABLE INT_tLdgrScrTxn (PKID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(50), TxnSrc VARCHAR(5), TxnAmt DECIMAL(18,2), BrID VARCHAR(20), BusnDt VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), FASTxnID VARCHAR(20));
-- Clearing entries waiting for the automatic ledger posting (FNAutoLdgrPost), filled by the clearing screens.
CREATE TABLE BRS_tAutoLdgr (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BusnDt VARCHAR(10), ClrOptn VARCHAR(20), ClrType VARCHAR(50), Purpose VARCHAR(30), InstrNo VARCHAR(30), InstrDt VARCHAR(10), Amount DECIMAL(18,2), DrPrdID VARCHAR(20), DrAcctID VARCHAR(30), DrGLHeadID VARCHAR(20), CrPrdID VARCHAR(20), CrAcctID VARCHAR(30), CrGLHeadID VARCHAR(20), Posted CHAR(1) DEFAULT 'N', InsGrpID VARCHAR(20));

-- BRS account creation (addresses), custodian registration, clean tally
CREATE TABLE SAM_tAddress (AddID INT AUTO_INCREMENT PRIMARY KEY, PURPOSE VARCHAR(20), ID VARCHAR(200), SUBID VARCHAR(20), AddType VARCHAR(20), Add1 VARCHAR(200), Add2 VARCHAR(200), City VARCHAR(100), LSTAPPRVDBY VARCHAR(50), LSTAPPRVDDT VARCHAR(30), APPROVE CHAR(1), REJECT CHAR(1), SENDTOEDIT CHAR(1), CRTDBY VARCHAR(50), CRTDDT VARCHAR(30), LSTMODBY VARCHAR(50), LSTMODDT VARCHAR(30));
CREATE TABLE BRS_tInstEnt (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), OBnkID VARCHAR(20), OBrID VARCHAR(20), AcctName VARCHAR(200), SigAuthority VARCHAR(200), BnkAcctID VARCHAR(40), AcctOpeningDate VARCHAR(30), Status VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1), PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE BRS_tInstEnt_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), OBnkID VARCHAR(20), OBrID VARCHAR(20), AcctName VARCHAR(200), SigAuthority VARCHAR(200), BnkAcctID VARCHAR(40), AcctOpeningDate VARCHAR(30), Status VARCHAR(10), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1));
CREATE TABLE DEP_tInstruInvStatus (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), InvID VARCHAR(20), SlNo VARCHAR(10), InstrType VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1), PRIMARY KEY (BrID, PrdID, AcctID, InvID, SlNo));
CREATE TABLE DEP_tInstruInvStatus_H (PKID INT AUTO_INCREMENT PRIMARY KEY, CopyID INT, BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), InvID VARCHAR(20), SlNo VARCHAR(10), InstrType VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), SendToEdit CHAR(1));
-- Batch opening: its country columns beside those of batch open/close, and each clearing run
CREATE TABLE BRS_tClrProcessStatus (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), Purpose VARCHAR(30), BusnsDt VARCHAR(30), ClrOptn VARCHAR(20), ClrType VARCHAR(20), Status CHAR(1));

-- The BRS reconciliation screen: claims reconciled per branch pair (KeyVal "OprBrID|Brid"), their history, and the claim master.
CREATE TABLE SAM_tClaim (PKID INT AUTO_INCREMENT PRIMARY KEY, KeyVal VARCHAR(50), Brid VARCHAR(20), Fromdate VARCHAR(10), Todate VARCHAR(10), Txntype VARCHAR(10), RefiID VARCHAR(20), EligiId VARCHAR(20), RefiAc VARCHAR(30), ClaimNo VARCHAR(30), ClaimAmt DECIMAL(18,2), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));
CREATE TABLE SAM_tClaim_H (HPKID INT AUTO_INCREMENT PRIMARY KEY, PKID INT, KeyVal VARCHAR(50), Brid VARCHAR(20), Fromdate VARCHAR(10), Todate VARCHAR(10), Txntype VARCHAR(10), RefiID VARCHAR(20), EligiId VARCHAR(20), RefiAc VARCHAR(30), ClaimNo VARCHAR(30), ClaimAmt DECIMAL(18,2), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));
CREATE TABLE SAM_tClaimMst (RefiID VARCHAR(20), EligiId VARCHAR(20), RefiAc VARCHAR(30), ClaimNo VARCHAR(30), ClaimAmt DECIMAL(18,2), PRIMARY KEY (RefiID, EligiId));

-- Inward clearing entry, entry screen and enquiry
-- One row per inward instrument of a batch. OM_InwardClearingEntry keys its batches by BrID, BusnsDt
-- and BatchID, OM_IW_EntryScreen by BrID, LodgementDate and BatchID. Status: A approved, P waiting
-- for approval, R rejected. The _H table keeps each row as it was before a change.
CREATE TABLE BRS_tIWClrEntry (BrID VARCHAR(20), BusnsDt VARCHAR(10), LodgementDate VARCHAR(10), BatchID VARCHAR(20), Rownum INT, AcctBrID VARCHAR(20), AcctPrID VARCHAR(20), AcctID VARCHAR(20), DAcctID VARCHAR(20), InstrNo VARCHAR(20), InstrDate VARCHAR(10), InstrType VARCHAR(20), ClrType VARCHAR(20), TxnAmount DECIMAL(18,2), Favouring VARCHAR(200), DrawBankCode VARCHAR(20), DrawBankBranchCode VARCHAR(20), FileSNo VARCHAR(20), FileBatchNo VARCHAR(20), FileSortCode VARCHAR(20), FileTC VARCHAR(20), Status CHAR(1), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), RetType VARCHAR(30), ReturnReason VARCHAR(200), ReturnCharge DECIMAL(18,2), RetStat CHAR(1), RetBy VARCHAR(50), RetDt VARCHAR(30), RetApprvdBy VARCHAR(50), RetApprvdDt VARCHAR(30));
CREATE TABLE BRS_tIWClrEntry_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BusnsDt VARCHAR(10), LodgementDate VARCHAR(10), BatchID VARCHAR(20), Rownum INT, AcctBrID VARCHAR(20), AcctPrID VARCHAR(20), AcctID VARCHAR(20), DAcctID VARCHAR(20), InstrNo VARCHAR(20), InstrDate VARCHAR(10), InstrType VARCHAR(20), ClrType VARCHAR(20), TxnAmount DECIMAL(18,2), Favouring VARCHAR(200), DrawBankCode VARCHAR(20), DrawBankBranchCode VARCHAR(20), FileSNo VARCHAR(20), FileBatchNo VARCHAR(20), FileSortCode VARCHAR(20), FileTC VARCHAR(20), Status CHAR(1), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));

-- Bills receivable entry (and _BRS), bills payable entry, bills for collection
-- Bills receivable, their history, and the customer accounts linked to a bill (BRS_tInstrAcctLink,
-- keyed by the bill's branch and BRDID; the bills payable items use it alike).
CREATE TABLE BRS_tBillsReceivDet (BrID VARCHAR(20), BRDID VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), InstrDepDt VARCHAR(10), DrawnBnk VARCHAR(20), DrawnBr VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(40), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), JVNo VARCHAR(30), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), CommAmt DECIMAL(18,2), OthBnkChrg DECIMAL(18,2), WaiveOthBnkChrg CHAR(1), PostStat CHAR(1) DEFAULT 'N', Deposited VARCHAR(5), RealzApprove CHAR(1), RealzReject CHAR(1), RealzSendToEdit CHAR(1), RealzLstApprvdBy VARCHAR(50), RealzLstApprvdDt VARCHAR(30), RealzLstModBy VARCHAR(50), RealzLstModDt VARCHAR(30), PRIMARY KEY (BrID, BRDID), CMPID VARCHAR(20));
CREATE TABLE BRS_tBillsReceivDet_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BRDID VARCHAR(20), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), InstrDepDt VARCHAR(10), DrawnBnk VARCHAR(20), DrawnBr VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(40), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), CommAmt DECIMAL(18,2), OthBnkChrg DECIMAL(18,2), WaiveOthBnkChrg CHAR(1), RealzApprove CHAR(1), RealzReject CHAR(1), RealzSendToEdit CHAR(1), RealzLstApprvdBy VARCHAR(50), RealzLstApprvdDt VARCHAR(30));
CREATE TABLE BRS_tInstrAcctLink (PKID INT AUTO_INCREMENT PRIMARY KEY, BRID_BRS_tInstrAcctLink VARCHAR(20), BRDID_BRS_tInstrAcctLink VARCHAR(20), PrdID VARCHAR(20), OprtnID VARCHAR(20), AcctID VARCHAR(40), AcctRealzAmt DECIMAL(18,2), PostStat CHAR(1) DEFAULT 'N');
-- Bills payable items, filled by other modules.
CREATE TABLE BRS_tBillsPayableDet (BrID VARCHAR(20), BRDID VARCHAR(20), BRSPrdID VARCHAR(20), BRSAcctId VARCHAR(40), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), PRIMARY KEY (BrID, BRDID), IssuedBnk VARCHAR(20), IssuedBr VARCHAR(20), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), ColltApprove CHAR(1), ColltReject CHAR(1), ColltSendToEdit CHAR(1), ColltLstApprvdBy VARCHAR(50), ColltLstApprvdDt VARCHAR(30), ColltLstModBy VARCHAR(50), ColltLstModDt VARCHAR(30));
-- Bills for collection. AuthStat: "U" waiting for approval, "A" approved, "R" rejected.
CREATE TABLE BRS_tBCBookEnt (BrID VARCHAR(20), BCID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), DraweeName VARCHAR(200), DraweeBnk VARCHAR(20), DraweeBr VARCHAR(20), BnkAddr1 VARCHAR(200), BnkAddr2 VARCHAR(200), BnkPinCode VARCHAR(10), Tenure VARCHAR(20), InstrNo VARCHAR(40), InstrDt VARCHAR(10), InstrAmt DECIMAL(18,2), LRNo VARCHAR(40), LRDt VARCHAR(10), TransOprName VARCHAR(200), RealizedAmt DECIMAL(18,2), CommissionAmt DECIMAL(18,2), DueDt VARCHAR(10), `Condition` VARCHAR(200), Narration VARCHAR(500), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), AuthStat CHAR(1), PRIMARY KEY (BrID, BCID));
-- Setting: the group of each screen (DAL_BillsEnty.FnFetchGroupID); the bills payable entry
-- takes only products of its screen's group.
CREATE TABLE BRS_tScrGrp (ScrID VARCHAR(50) PRIMARY KEY, GroupID VARCHAR(20));
-- Masters that other modules fill: branches, and customer accounts, by branch, product and
-- account (PrdID; the bills screens look an account up by the operation of its link,
-- BRS_tInstrAcctLink.OprtnID, which for an account is its product's code); AccountName is the
-- holder's name, AcctStatus C closed, DepAmt the deposit amount. Products and operations are
-- SAM_tProduct and SAM_tOperation, other banks and BRS accounts as
-- above.
CREATE TABLE SAM_tBrMst (BrID VARCHAR(20) PRIMARY KEY, BrName VARCHAR(200));
CREATE TABLE SAM_tAccount (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(40), AccountName VARCHAR(200), CusID VARCHAR(20), AcctStatus CHAR(1), DepAmt DECIMAL(18,2), PRIMARY KEY (BrID, PrdID, AcctID));

-- IBT register
-- The register of inter-branch transactions: the originating side fills the IBT (number, operation,
-- account, amount); the response of the branch that takes it up is recorded beside it (RestTxnId:
-- its ledger group; RespStat U waiting for approval, A approved, R rejected).
CREATE TABLE IBT_tRegister (PKID INT AUTO_INCREMENT PRIMARY KEY, IBTNo VARCHAR(30) UNIQUE, OprtnName VARCHAR(100), OptionType VARCHAR(20), MainBrId VARCHAR(20), MainPrdId VARCHAR(20), MainAcctId VARCHAR(30), TxnAmt DECIMAL(18,2), ValueDt VARCHAR(10), Remarks VARCHAR(200), RestTxnId VARCHAR(20), OppBOOprId VARCHAR(20), OppBOPrdId VARCHAR(20), OprBrId VARCHAR(20), BusnsDt VARCHAR(10), AppTag CHAR(1), RespStat CHAR(1), RespBy VARCHAR(50), ApprvdBy VARCHAR(50));
-- Responses waiting for approval, with the BO rows they were posted with.
CREATE TABLE IBT_tRegisterUnAuth (PKID INT AUTO_INCREMENT PRIMARY KEY, IBTNo VARCHAR(30), OprBrId VARCHAR(20), OrgOprID VARCHAR(20), OrgTxnId VARCHAR(20), BusnsDt VARCHAR(10), MainPrdId VARCHAR(20), MainAcctId VARCHAR(30), BOXML LONGTEXT, CrtdBy VARCHAR(50));
-- Settings: the operation, product and account a branch responds to an IBT with, per BO name (IBT_<OptionType>).
CREATE TABLE IBT_tAutoBO (BrID VARCHAR(20), BOName VARCHAR(50), MainBOID VARCHAR(20), MainPrdID VARCHAR(20), MainAcctID VARCHAR(30), PRIMARY KEY (BrID, BOName));
-- Settings: the BO row that reverses excess interest of a head (option type) on preclosure.
CREATE TABLE SAM_tXsIntRevBO (MnuID VARCHAR(50), OprID VARCHAR(20), OptnTypeID VARCHAR(10), PrdID VARCHAR(20), AOprtnID VARCHAR(20), SetlmntID VARCHAR(20), HeadName VARCHAR(100), GLHeadGrp VARCHAR(20), VchType VARCHAR(10), GLType CHAR(1), GLHead VARCHAR(20), AutoCr CHAR(1), IDHID VARCHAR(20), PRIMARY KEY (MnuID, OprID, OptnTypeID, PrdID));
-- Settings: the parameters of a report, in order (ParamSection D screen field, H event value, X XML, V fixed value).
CREATE TABLE RPT_tReportParam (RptCode VARCHAR(30), ParamOrder INT, ParameterName VARCHAR(50), ParamTblName VARCHAR(100), ParameterField VARCHAR(100), ParamSection CHAR(1), ParamValue VARCHAR(200), PRIMARY KEY (RptCode, ParamOrder));
-- Amounts of products 1115 to 1129 approved on the register, for their DIV1 journal.
CREATE TABLE IBT_tJLPostingDIV1 (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BusnDt VARCHAR(10), PrdID VARCHAR(20), AcctID VARCHAR(30), TxnAmt DECIMAL(18,2), CrtdBy VARCHAR(50));
-- History of ledger entries: a copy of the header (HPKID) and of its detail rows (HdrHPKID) each time.
CREATE TABLE INT_tInstLdgrHdr_H (HPKID INT AUTO_INCREMENT PRIMARY KEY, PKID INT, InsGrpID VARCHAR(20), BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), OprBrID VARCHAR(20), TxnID VARCHAR(30), FASTxnID VARCHAR(20), JVNo VARCHAR(30), OprType VARCHAR(20), OprID VARCHAR(20), BusnsDt VARCHAR(10), BusnDt VARCHAR(10), GrdRecStatus CHAR(1), CyFK VARCHAR(5), CyID VARCHAR(5), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30), Approve VARCHAR(1), Reject VARCHAR(1), SendToEdit VARCHAR(1), HdrUnqID VARCHAR(5), MnLdgrInsGrpID VARCHAR(20), MnLdgrInsGrpSlNo VARCHAR(10), FrmIDH VARCHAR(1), Ldgr VARCHAR(10), TxnSrc VARCHAR(5), CrtdDt VARCHAR(30), CrtdBy VARCHAR(50), RVersion VARCHAR(10), SunRevBrId VARCHAR(20), SunRevBusnsDt VARCHAR(10), SunRevTxnId VARCHAR(30), SunReversed VARCHAR(1));
CREATE TABLE INT_tInstLdgrDet_H (HPKID INT AUTO_INCREMENT PRIMARY KEY, HdrHPKID INT, PKID INT, HdrPKID INT, InsGrpID VARCHAR(20), TxnIDSubSlNo VARCHAR(5), OptnType VARCHAR(50), OptnTypeID VARCHAR(10), OptnName VARCHAR(100), OptnID VARCHAR(20), SetlmntID VARCHAR(20), SetlmntOptnName VARCHAR(100), Amount DECIMAL(18,2), TxnID VARCHAR(30), FASTxnID VARCHAR(20), ContraOprtnID VARCHAR(20), BRDID VARCHAR(20), TxnBrID VARCHAR(20), TxnPrdID VARCHAR(20), TxnACNo VARCHAR(30), TxnJVNo VARCHAR(30), TxnChqNo VARCHAR(30), TxnChqDt VARCHAR(10), TxnDraweeBnk VARCHAR(100), TxnDraweeBrn VARCHAR(100), TxnInFavourof VARCHAR(100), ValueDt VARCHAR(10), AvailDt VARCHAR(10), Narration VARCHAR(200), Realised VARCHAR(10), RealisedDt VARCHAR(10), GrdRecStatus VARCHAR(5), HdrUnqID VARCHAR(5), InsGrpSlNo VARCHAR(10), MnLdgrInsGrpID VARCHAR(20), MnLdgrInsGrpSlNo VARCHAR(10), Ldgr VARCHAR(10), TxnType CHAR(1), BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), HeadName VARCHAR(100), TxnAmount DECIMAL(18,2), TxnBranch VARCHAR(20), TxnProduct VARCHAR(20), TxnInFavour VARCHAR(100), GLType CHAR(1), GLHead VARCHAR(20), `Option` VARCHAR(20), IDHID VARCHAR(20), AutoCr CHAR(1), GLHeadGrp VARCHAR(20), VchType VARCHAR(10), AOprtnID VARCHAR(20), IsIDH CHAR(1), TokenNo VARCHAR(20), TmpVch VARCHAR(20), OprID VARCHAR(20), CyID VARCHAR(5), DDCID VARCHAR(20));

-- ECS processing and ECS file generation
-- The ECS records of a branch, per purpose and value date, until they are processed (Status Y).
CREATE TABLE BRS_tECSRcds (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), Purpose VARCHAR(20), ValueDate VARCHAR(10), PrdID VARCHAR(20), AcctID VARCHAR(30), AcctName VARCHAR(200), Amount DECIMAL(18,2), Status CHAR(1) DEFAULT 'N', PrcsdBy VARCHAR(50));
-- Accounts whose instruments are collected by ECS, with their sponsor bank (filled by other modules).
CREATE TABLE BRS_tECSAcct (BrID VARCHAR(20), PrdID VARCHAR(20), AcctID VARCHAR(30), SpncrBnkNme VARCHAR(100), PRIMARY KEY (BrID, PrdID, AcctID));
-- An ECS file's process (its accounts in BRS_tECSProcessDet) and the earlier versions of its header.
CREATE TABLE BRS_tECSProcess (BrID VARCHAR(20), ECSID VARCHAR(20), SpncrBnkNme VARCHAR(100), EcsFrmDt VARCHAR(10), EcsToDt VARCHAR(10), ProcessDt VARCHAR(10), Status VARCHAR(10), PrcsDtTime VARCHAR(30), ECSStatus VARCHAR(10), Draft VARCHAR(10), LstModBy VARCHAR(50), PRIMARY KEY (BrID, ECSID));
CREATE TABLE BRS_tECSProcess_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), ECSID VARCHAR(20), SpncrBnkNme VARCHAR(100), EcsFrmDt VARCHAR(10), EcsToDt VARCHAR(10), ProcessDt VARCHAR(10), Status VARCHAR(10), PrcsDtTime VARCHAR(30), ECSStatus VARCHAR(10), Draft VARCHAR(10), LstModBy VARCHAR(50));
CREATE TABLE BRS_tECSProcessDet (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), ECSID VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(30), NoOfChq INT, Amount DECIMAL(18,2));

-- Outward clearing entry, cheque discounting, return marking, inward clearing rejection
-- Columns added in their tables: BRS_tOWClrEntryHdr (AuthStat A approved, U waiting, R rejected; who
-- made, changed and approved the batch); BRS_tOWClrEntrydtl (sub-batch, the account credited,
-- discounting: DiscStat U waiting, A discounted, R rejected; return marking: RetStat U waiting,
-- A returned, GenNum the marking's reference); BRS_tIWClrEntry (rejection type, reason, charge,
-- RetStat U waiting or A approved, who made and approved it).
-- The outward batch header as it was before each change.
CREATE TABLE BRS_tOWClrEntryHdr_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BatchID VARCHAR(20), Lodgementdate VARCHAR(10), Type VARCHAR(50), AuthStat CHAR(1), CrtdBy VARCHAR(50), CrtdDt VARCHAR(30), LstModBy VARCHAR(50), LstModDt VARCHAR(30), LstApprvdBy VARCHAR(50), LstApprvdDt VARCHAR(30));

-- Bills deposit details (OM_BillsDepDetls, OM_BillsDepDetls_BRS)
-- A bill's deposit into a BRS account, its realisation and the approval of both are columns of
-- BRS_tBillsReceivDet (Deposited, Realz*). The earlier deposit details of a bill, kept by each
-- save (the history fetch reads them by PKID):
CREATE TABLE BRS_tBillsDepDetls_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BRDID VARCHAR(20), BRSPrdId VARCHAR(20), BRSAcctID VARCHAR(40), InstrNo VARCHAR(40), InstrDt VARCHAR(10), InstrAmt DECIMAL(18,2), DrawnBnk VARCHAR(20), DrawnBr VARCHAR(20), InstrDepDt VARCHAR(10), Deposited VARCHAR(5), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), CommAmt DECIMAL(18,2), OthBnkChrg DECIMAL(18,2), WaiveOthBnkChrg CHAR(1), RealzApprove CHAR(1), RealzReject CHAR(1), RealzSendToEdit CHAR(1), RealzLstApprvdBy VARCHAR(50), RealzLstApprvdDt VARCHAR(30), RealzLstModBy VARCHAR(50), RealzLstModDt VARCHAR(30));

-- Bills receivable and payable status (realisation)
-- The realisation of a bill: its status (InstrStat, e.g. Realised or Returned) and date, the
-- commission and other bank's charge, the accounts' realised amounts (BRS_tInstrAcctLink) and the
-- approval of the realisation (Realz*) are columns of BRS_tBillsReceivDet; CMPID: the company a bill
-- is from (the EMP screen's filter).
-- The history keeps a bill's realisation as it was before each change.
-- Bills payable: the issuing bank and branch, the status of the item and the approval of its
-- collection (Collt*); the history keeps each item as it was before a change of status.
CREATE TABLE BRS_tBillsPayableDet_H (PKID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), BRDID VARCHAR(20), BRSPrdID VARCHAR(20), BRSAcctId VARCHAR(40), InstrNo VARCHAR(40), InstrAmt DECIMAL(18,2), InstrDt VARCHAR(10), IssuedBnk VARCHAR(20), IssuedBr VARCHAR(20), InstrStat VARCHAR(10), InstrStatDt VARCHAR(10), ColltApprove CHAR(1), ColltReject CHAR(1), ColltSendToEdit CHAR(1), ColltLstApprvdBy VARCHAR(50), ColltLstApprvdDt VARCHAR(30));
