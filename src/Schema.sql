-- WELNONO schema for the SQLite stand-in of the product database.
-- Applied by DAComCon when it opens a database that holds no tables yet.

-- ==== FRAMEWORK ====
CREATE TABLE SAM_tSequence (Purpose TEXT NOT NULL, BrID TEXT NOT NULL DEFAULT '', NextValue INTEGER NOT NULL, PRIMARY KEY (Purpose, BrID));
CREATE TABLE SAM_tUnAuth (PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, MnuId TEXT, KeyVal TEXT, BrId TEXT, DispFld TEXT, ScrXML TEXT, MakerId TEXT, MakerDt TEXT, Status TEXT NOT NULL DEFAULT 'P', CheckerId TEXT, CheckerDt TEXT);
CREATE TABLE SAM_tMnuAuth (MnuId TEXT PRIMARY KEY, AuthReqd TEXT NOT NULL DEFAULT 'Y');
CREATE TABLE SAM_tListItem (Purpose TEXT NOT NULL, ItemCode TEXT NOT NULL, ItemDesc TEXT, SortOrder INTEGER NOT NULL DEFAULT 0, PRIMARY KEY (Purpose, ItemCode));
CREATE TABLE SAM_tBRRule (MnuId TEXT NOT NULL, Oprtn TEXT NOT NULL, RuleNo INTEGER NOT NULL, TblName TEXT NOT NULL, ColName TEXT NOT NULL, Operator TEXT NOT NULL, RuleValue TEXT, MsgCode TEXT NOT NULL, PRIMARY KEY (MnuId, Oprtn, RuleNo));

-- ==== BATCH OPEN/CLOSE ====
CREATE TABLE SAM_tCountryMaster (
    CouCode     TEXT NOT NULL PRIMARY KEY,
    CouName     TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);
CREATE TABLE CUS_tOthBnkAcct (
    BrID       TEXT NOT NULL,
    CusId      TEXT NOT NULL,
    DCusId     TEXT,
    OthBnkName TEXT,
    OthAcctNo  TEXT,
    PRIMARY KEY (BrID, CusId)
);
-- One row per open ("O") or close ("C") of a clearing batch; the latest row of a batch is its status.
CREATE TABLE BRS_tClearing (
    ClrEntryNo INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID       TEXT NOT NULL,
    ClrDate    TEXT NOT NULL,
    ClrType    TEXT NOT NULL,
    ClrOptn    TEXT NOT NULL,
    ClrStatus  TEXT NOT NULL
);

-- ==== BILLS STATUS ====
-- Bills received for collection (menu BM2). Status '0' = not yet posted by the status screen.
CREATE TABLE BRS_tBillsReceivDet (
    BRDID TEXT PRIMARY KEY, BrID TEXT, BRSPrdId TEXT, BRSAcctID TEXT, AccountName TEXT, CMPID TEXT,
    InstrNo TEXT, InstrDt TEXT, InstrDepDt TEXT, InstrAmt TEXT, DrawnBnk TEXT, DrawnBr TEXT,
    Deposited TEXT, InstrStat TEXT, InstrStatDt TEXT, Status TEXT DEFAULT '0',
    CommAmt TEXT DEFAULT '0', WaiveOthBnkChrg TEXT, OthBnkChrg TEXT DEFAULT '0',
    RealzApprove TEXT, RealzReject TEXT, RealzSendToEdit TEXT, RealzLstApprvdBy TEXT, RealzLstApprvdDt TEXT,
    RealzLstModBy TEXT, RealzLstModDt TEXT, PostedBy TEXT, PostedDt TEXT, JVNo TEXT);
-- Bills payable (menu BM3).
CREATE TABLE BRS_tBillsPayableDet (
    BRDID TEXT PRIMARY KEY, BrID TEXT, BRSPrdId TEXT, BRSAcctID TEXT, AccountName TEXT,
    InstrNo TEXT, InstrDt TEXT, InstrAmt TEXT, IssuedBnk TEXT, IssuedBr TEXT,
    InstrStat TEXT, InstrStatDt TEXT, Status TEXT DEFAULT '0',
    ColltApprove TEXT, ColltReject TEXT, ColltSendToEdit TEXT, ColltLstApprvdBy TEXT, ColltLstApprvdDt TEXT,
    ColltLstModBy TEXT, ColltLstModDt TEXT, PostedBy TEXT, PostedDt TEXT);
-- Accounts an instrument (bill) is realised into. RepAcctID: repatriation account of a 'Repatriation' row.
CREATE TABLE BRS_tInstrAcctLink (
    BrID TEXT, BRDID TEXT, AcctID TEXT, PrdID TEXT, PrdType TEXT, OprtnId TEXT, OprType TEXT,
    AcctRealzAmt TEXT DEFAULT '0', RepAcctID TEXT,
    RealzApprove TEXT, RealzReject TEXT, RealzSendToEdit TEXT, RealzLstApprvdBy TEXT, RealzLstApprvdDt TEXT,
    RealzLstModBy TEXT, RealzLstModDt TEXT,
    PRIMARY KEY (BRDID, AcctID));
-- Group of a screen (FnFetchGroupID).
CREATE TABLE BRS_tScrGroup (ScrID TEXT PRIMARY KEY, GroupID TEXT);

-- ==== DEPOSIT DETAILS ====
-- The deposit screens work on the bills family's tables (BRS_tBillsReceivDet, BRS_tInstrAcctLink,
-- BRS_tScrGroup, section BILLS STATUS) and the maker-checker store; they need no table of their own.

-- ==== LEDGER POSTING ====
-- GL heads of an operation by settlement option and product (DAL_BRSPosting.FnGetGLHeadDetl).
CREATE TABLE SAM_tOprGLHead (OprtnID TEXT NOT NULL, SetlmntOptnID TEXT NOT NULL, SetlmntOptnName TEXT,
    PrdID TEXT NOT NULL, SlNo INTEGER NOT NULL DEFAULT 1, OptnTypeID TEXT, OptnType TEXT, GLHeadID TEXT,
    GLHeadName TEXT, GLHeadIDCD TEXT, PRIMARY KEY (OprtnID, SetlmntOptnID, PrdID, SlNo));
-- Dues of an account in appropriation order; OptnTypeID 1 = principal (FnGetODAmt, closure check).
CREATE TABLE LON_tAcctDues (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, SlNo INTEGER NOT NULL,
    OptnTypeID TEXT, OptnType TEXT, GLHeadID TEXT, GLHeadName TEXT, GLHeadIDCD TEXT, DueAmt NUMERIC NOT NULL DEFAULT 0,
    PRIMARY KEY (BrID, PrdID, AcctID, SlNo));
-- The two sides (SideNo 0 customer, 1 opposite) of a commission or other-bank charge posting (FnFrameBRSComm).
CREATE TABLE BRS_tCommDef (PrdID TEXT NOT NULL, CommCode TEXT NOT NULL, SideNo INTEGER NOT NULL, LdgrPrdID TEXT,
    LdgrAcctID TEXT, OprType TEXT, OprID TEXT, OptnTypeID TEXT, OptnType TEXT, GLHeadID TEXT, GLHeadName TEXT,
    SetlmntID TEXT, SetlmntOptnName TEXT, TxnType TEXT, Ldgr TEXT, PRIMARY KEY (PrdID, CommCode, SideNo));
-- Product category and type (FnSAM_sGetPrdCatgy).
CREATE TABLE SAM_tPrdCatgy (PrdID TEXT PRIMARY KEY, PrdName TEXT, PrdCatgy TEXT, PrdType TEXT NOT NULL);
-- Charges that apply to a menu/operation/settlement option; '' BrID or AcctID = all (Fn_SAM_sGetChrgs).
CREATE TABLE SAM_tChrgApplc (MnuID TEXT NOT NULL, OprtnID TEXT NOT NULL, SetlmntOptnID TEXT NOT NULL,
    BrID TEXT NOT NULL DEFAULT '', PrdID TEXT NOT NULL, AcctID TEXT NOT NULL DEFAULT '', SlNo INTEGER NOT NULL DEFAULT 1,
    PrdChrgID TEXT NOT NULL, Amt NUMERIC DEFAULT 0, Yrs INTEGER DEFAULT 0, Mnths INTEGER DEFAULT 0, Days INTEGER DEFAULT 0,
    CalcDays INTEGER DEFAULT 365, EffDt TEXT);
-- Product charge definitions: CalcType F flat, P percent of Amt, T percent a year over the period (FnChrgRoutine).
CREATE TABLE SAM_tPrdChrg (PrdID TEXT NOT NULL, PrdChrgID TEXT NOT NULL, ChrgName TEXT, OptnTypeID TEXT, OptnType TEXT,
    GLHeadID TEXT, GLHeadName TEXT, CalcType TEXT NOT NULL DEFAULT 'F', ChrgRate NUMERIC DEFAULT 0,
    MinAmt NUMERIC DEFAULT 0, MaxAmt NUMERIC DEFAULT 0, PRIMARY KEY (PrdID, PrdChrgID));
-- Posted ledgers, appropriations, FAS voucher lines and ITEMDET rows (clsInstLdgrPosting).
CREATE TABLE SAM_tLdgrHdr (PostRef TEXT NOT NULL, LdgrSlNo INTEGER NOT NULL, BrID TEXT, PrdID TEXT, AcctID TEXT,
    OprBrID TEXT, TxnID TEXT, FASTxnID TEXT, InsGrpID TEXT, OprType TEXT, OprID TEXT, BusnsDt TEXT, Ldgr TEXT, CyFK TEXT,
    Approve TEXT, TxnMode TEXT, MnuID TEXT, CrtdBy TEXT, CrtdDt TEXT, RowXml TEXT);
CREATE TABLE SAM_tLdgrDet (PostRef TEXT NOT NULL, LdgrSlNo INTEGER NOT NULL, DetSlNo INTEGER NOT NULL, TxnID TEXT,
    TxnIDSubSlNo TEXT, OptnTypeID TEXT, OptnType TEXT, OptnID TEXT NOT NULL CHECK (OptnID <> ''), TxnType TEXT,
    Amount NUMERIC NOT NULL, TxnBrID TEXT, TxnPrdID TEXT, TxnACNo TEXT, TxnChqNo TEXT, ValueDt TEXT, BRDID TEXT, RowXml TEXT);
CREATE TABLE SAM_tLdgrAppr (PostRef TEXT NOT NULL, LdgrSlNo INTEGER NOT NULL, AcctID TEXT, BrID TEXT, PrdID TEXT,
    OptnTypeID TEXT, OptnAmt NUMERIC, OverDueAmt NUMERIC, CDAmt NUMERIC, PendAmt NUMERIC);
CREATE TABLE FAS_tTxnDetails (PostRef TEXT NOT NULL, SlNo INTEGER NOT NULL, OprtngBrID TEXT, VchType TEXT, VchNo TEXT,
    PrdID TEXT, GLHeadID TEXT NOT NULL CHECK (GLHeadID <> ''), AcctID TEXT, AcctBrID TEXT, ValDt TEXT, TxnType TEXT,
    DrAmt NUMERIC NOT NULL DEFAULT 0, CrAmt NUMERIC NOT NULL DEFAULT 0, CyID TEXT, Narration TEXT, InitFrom TEXT);
CREATE TABLE SAM_tItemDet (PostRef TEXT NOT NULL, BrID TEXT, BusnDt TEXT, CrtdBy TEXT, CrtdDt TEXT, FASTxnID TEXT, Amount TEXT);

-- ==== BRS POSTING SCREENS ====
-- The BRS posting screens work on the bills family's tables (BRS_tBillsReceivDet with the JVNo
-- they copy to a cheque's ledgers, BRS_tInstrAcctLink) and the posting tables; none of their own.

-- ==== OUTWARD CLEARING ====
-- Clearing types and other coded descriptions (Purpose 'CLRTYPE': Descr is the clearing type, e.g. GeneralClearing).
CREATE TABLE SAM_tGeneral (
    GenID    TEXT PRIMARY KEY,
    Purpose  TEXT NOT NULL,
    Descr    TEXT NOT NULL
);
-- Cheques received from customers (drawee bank, cheque date, amount, the account they are lodged for).
CREATE TABLE SAM_tPDC (
    PDCID     TEXT PRIMARY KEY,
    BrID      TEXT NOT NULL,
    BRSPrdID  TEXT,
    BRSAcctId TEXT,
    InstrNo   TEXT NOT NULL,
    ChequeDt  TEXT,
    BnkID     TEXT,
    Amount    TEXT
);
-- One outward clearing lodgement: branch, lodgement date, clearing type (SAM_tGeneral.GenID).
CREATE TABLE BRS_tOWClrEntryHdr (
    OWClrID       TEXT PRIMARY KEY,
    BrID          TEXT NOT NULL,
    Lodgementdate TEXT NOT NULL,
    GenID         TEXT NOT NULL,
    CrtdBy        TEXT,
    CrtdDt        TEXT
);
-- The cheques of a lodgement. RtnStatus: N lodged, M return marked (waiting for approval), R returned.
-- LdgrPosted: Y once the return's ledger entries are posted.
CREATE TABLE BRS_tOWClrEntrydtl (
    OWClrDtlID   TEXT PRIMARY KEY,
    OWClrID      TEXT NOT NULL,
    BrID         TEXT NOT NULL,
    BRSPrdID     TEXT,
    BRSAcctId    TEXT,
    PDCID        TEXT NOT NULL,
    TxnAmount    TEXT NOT NULL,
    RtnStatus    TEXT NOT NULL DEFAULT 'N',
    GenNum       TEXT,
    ReturnDate   TEXT,
    ReturnReason TEXT,
    ReturnCharge TEXT,
    LdgrPosted   TEXT NOT NULL DEFAULT 'N',
    LstApprvdBy  TEXT,
    LstApprvdDt  TEXT
);
-- Ledger entries of a clearing option, type and purpose: AcctSrc CUST posts to the cheque's account,
-- GL to GLHead; AmtSrc TXN takes the cheque amount, CHRG the return charge. DrCr is D or C.
CREATE TABLE BRS_tClrLdgrDef (
    ClrOptn  TEXT NOT NULL,
    ClrType  TEXT NOT NULL,
    Purpose  TEXT NOT NULL,
    SlNo     INTEGER NOT NULL,
    DrCr     TEXT NOT NULL,
    AcctSrc  TEXT NOT NULL,
    GLHead   TEXT,
    AmtSrc   TEXT NOT NULL,
    PRIMARY KEY (ClrOptn, ClrType, Purpose, SlNo)
);
-- The ledger entries FNAutoLdgrPost writes.
CREATE TABLE BRS_tClrLdgr (
    LdgrID     INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID       TEXT NOT NULL,
    TxnDate    TEXT NOT NULL,
    ClrOptn    TEXT NOT NULL,
    ClrType    TEXT NOT NULL,
    Purpose    TEXT NOT NULL,
    OWClrDtlID TEXT NOT NULL,
    SlNo       INTEGER NOT NULL,
    DrCr       TEXT NOT NULL,
    AcctID     TEXT NOT NULL,
    Amount     TEXT NOT NULL,
    CrtdBy     TEXT
);

-- ==== ECS ====

