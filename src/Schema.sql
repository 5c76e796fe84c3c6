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
-- The BRS posting screens copy a cheque's JVNo to its ledgers (table owned by the BILLS STATUS section).
ALTER TABLE BRS_tBillsReceivDet ADD COLUMN JVNo TEXT;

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
