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
