-- WELNONO schema for the SQLite stand-in of the product database.
-- Applied by DAComCon when it opens a database that holds no tables yet.

-- ==== FRAMEWORK (lead) ====
-- (section start)
CREATE TABLE SAM_tSequence (Purpose TEXT NOT NULL, BrID TEXT NOT NULL DEFAULT '', NextValue INTEGER NOT NULL, PRIMARY KEY (Purpose, BrID));
CREATE TABLE SAM_tUnAuth (PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, MnuId TEXT, KeyVal TEXT, BrId TEXT, DispFld TEXT, ScrXML TEXT, MakerId TEXT, MakerDt TEXT, Status TEXT NOT NULL DEFAULT 'P', CheckerId TEXT, CheckerDt TEXT);
CREATE TABLE SAM_tMnuAuth (MnuId TEXT PRIMARY KEY, AuthReqd TEXT NOT NULL DEFAULT 'Y');
CREATE TABLE SAM_tListItem (Purpose TEXT NOT NULL, ItemCode TEXT NOT NULL, ItemDesc TEXT, SortOrder INTEGER NOT NULL DEFAULT 0, PRIMARY KEY (Purpose, ItemCode));
CREATE TABLE SAM_tBRRule (MnuId TEXT NOT NULL, Oprtn TEXT NOT NULL, RuleNo INTEGER NOT NULL, TblName TEXT NOT NULL, ColName TEXT NOT NULL, Operator TEXT NOT NULL, RuleValue TEXT, MsgCode TEXT NOT NULL, PRIMARY KEY (MnuId, Oprtn, RuleNo));
-- (section end)
--
--
--
--

-- ==== BATCH OPEN/CLOSE (issue 2) ====
-- (section start)

-- (section end)
--
--
--
--

-- ==== BILLS STATUS (issue 3) ====
-- (section start)
-- Bills received for collection (menu BM2). Status '0' = not yet posted by the status screen.
CREATE TABLE BRS_tBillsReceivDet (
    BRDID TEXT PRIMARY KEY, BrID TEXT, BRSPrdId TEXT, BRSAcctID TEXT, AccountName TEXT, CMPID TEXT,
    InstrNo TEXT, InstrDt TEXT, InstrDepDt TEXT, InstrAmt TEXT, DrawnBnk TEXT, DrawnBr TEXT,
    Deposited TEXT, InstrStat TEXT, InstrStatDt TEXT, Status TEXT DEFAULT '0',
    CommAmt TEXT DEFAULT '0', WaiveOthBnkChrg TEXT, OthBnkChrg TEXT DEFAULT '0',
    RealzApprove TEXT, RealzReject TEXT, RealzSendToEdit TEXT, RealzLstApprvdBy TEXT, RealzLstApprvdDt TEXT,
    RealzLstModBy TEXT, RealzLstModDt TEXT, PostedBy TEXT, PostedDt TEXT);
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

-- (section end)
--
--
--
--

-- ==== DEPOSIT DETAILS (issue 4) ====
-- (section start)
-- The deposit screens work on the bills family's tables (BRS_tBillsReceivDet, BRS_tInstrAcctLink,
-- BRS_tScrGroup, section BILLS STATUS) and the maker-checker store; they need no table of their own.

-- (section end)
--
--
--
--

-- ==== LEDGER POSTING (issue 5) ====
-- (section start)

-- (section end)
--
--
--
--

-- ==== BRS POSTING SCREENS (issue 6) ====
-- (section start)

-- (section end)
--
--
--
--

-- ==== OUTWARD CLEARING (issue 7) ====
-- (section start)

-- (section end)
--
--
--
--

-- ==== ECS (issue 8) ====
-- (section start)

-- (section end)
--
--
--
--
