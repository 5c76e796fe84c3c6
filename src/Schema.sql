-- WELNONO schema for the SQLite stand-in of the product database.
-- Applied by DAComCon when it opens a database that holds no tables yet.

-- ==== FRAMEWORK (lead) ====
-- (section start)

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
