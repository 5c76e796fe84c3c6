Imports WELNONO.BRS_OM

''' <summary>
''' Posting of realised instruments (FnPostSetToDB) through the bills status and deposit screens,
''' on the ledger posting layer.
''' </summary>
Public Class PostingTests

    ' Products, GL heads, the dues of loan L100 (charges 0, interest 200, principal 9800), two
    ' charges of type 15 for LN1 (1% of 10000, then a flat 50) and the commission voucher sides.
    ' Product LN2 has no GL head for the operation, so its postings are refused.
    Private Const Seed As String =
        "INSERT INTO SAM_tPrdCatgy VALUES ('BRS1','Bills','BRS','BRS'),('SB1','Savings','SB','SB'),('LN1','Loan','LON','LON'),('LN2','Staff loan','LON','LON');" &
        "INSERT INTO SAM_tOprGLHead VALUES ('BRCR','BCHK','Bills cheque','BRS1',1,'1','Clearing','GL-BRS1','Bills in clearing','D')," &
        "('BRCR','BCHK','Bills cheque','SB1',1,'1','Deposit','GL-SB1','Savings','C'),('BRCR','BCHK','Bills cheque','LN1',1,'1','Principal','GL-LN1','Loan','C')," &
        "('BRCR','BCHK','Bills cheque','LN2',1,'1','Principal','','Staff loan','C');" &
        "INSERT INTO LON_tAcctDues VALUES ('001','LN1','L100',1,'15','Charges','GL-CHG','Charges','C',0)," &
        "('001','LN1','L100',2,'2','Interest','GL-INT','Interest','C',200),('001','LN1','L100',3,'1','Principal','GL-LN1','Loan','C',9800);" &
        "INSERT INTO SAM_tChrgApplc (MnuID,OprtnID,SetlmntOptnID,BrID,PrdID,AcctID,SlNo,PrdChrgID,Amt) VALUES " &
        "('MNU','BRCR','BCHK','','LN1','',1,'PCC',10000),('MNU','BRCR','BCHK','','LN1','',2,'SVC',0);" &
        "INSERT INTO SAM_tPrdChrg VALUES ('LN1','PCC','Pre-closure','15','Charges','GL-CHG','Charges','P',1,0,0),('LN1','SVC','Service','15','Charges','GL-CHG','Charges','F',50,0,0);" &
        "INSERT INTO BRS_tCommDef VALUES ('BRS1','BRSComm',0,'BRS1','BRSPOOL','Comm','BRCM','1','Commission','GL-BRS1','Bills','BCHK','Bills cheque','D','BRS')," &
        "('BRS1','BRSComm',1,'INC1','COMMINC','Comm','BRCM','1','Commission','GL-COMM','Commission','BCHK','Bills cheque','C','GL');"

    Public Sub New()
        TestDb.Fresh()
        TestDb.Exec(Seed)
    End Sub

    ' One account an instrument is realised into (a row of hdnaccdet / GrdActDet_GrdXml).
    Private Shared Function Acct(ByVal strPrd As String, ByVal strAcct As String, ByVal strAmt As String, Optional ByVal strOprType As String = "Deposit", Optional ByVal blnWithType As Boolean = True) As String
        Dim strRow As String = "<ITEMDET" & Attrs("BRID_BRS_tInstrAcctLink", "001", "PrdID", strPrd, "AcctID", strAcct, "OprtnId", "BRCR", "AcctRealzAmt", strAmt)
        If blnWithType Then strRow &= Attrs("OprType", strOprType, "PrdType", If(strPrd = "SB1", "SB", "LON"))
        Return "<NewDataSet>" & strRow & " /></NewDataSet>"
    End Function

    ' A realised instrument of the grid; strAccDet (if any) is its hdnaccdet.
    Private Shared Function Instr(ByVal strBRDID As String, ByVal strNo As String, ByVal strComm As String, ByVal strAccDet As String) As String
        Dim strRow As String = "<Table" & Attrs("BRDID", strBRDID, "InstrNo", strNo, "InstrStat", "Realised", "InstrStatDt", "2026-12-14", "DrawnBnk", "SBI", "DrawnBr", "MAIN", "CommAmt", strComm, "WaiveOthBnkChrg", "N", "OthBnkChrg", "0")
        If strAccDet IsNot Nothing Then strRow &= Attrs("hdnaccdet", strAccDet)
        Return strRow & " />"
    End Function

    ' An account row of the deposit screens' account grid (their code adds OprType, PrdType and
    ' OprtngBrID from the instrument link); with blnTyped the row as an instrument's own hdnaccdet.
    Private Shared Function DepAcct(ByVal strBRDID As String, ByVal strAcct As String, ByVal strAmt As String, ByVal blnTyped As Boolean) As String
        Dim strRow As String = Attrs("BRID_BRS_tInstrAcctLink", "001", "BRDID_BRS_tInstrAcctLink", strBRDID, "PrdID", "SB1", "AcctID", strAcct, "OprtnId", "BRCR", "AcctRealzAmt", strAmt)
        If blnTyped Then Return "<NewDataSet><ITEMDET" & strRow & Attrs("OprType", "Deposit", "PrdType", "SB", "OprtngBrID", "001") & " /></NewDataSet>"
        Return "<NewDataSet><Table" & strRow & " /></NewDataSet>"
    End Function

    ' Deposit screens: CHQ1 (commission 25) into S100, CHQ2 into S101; the account grid holds the
    ' last instrument's accounts. Each instrument must post only into its own account.
    Private Shared Sub DepositPostsEachInstrumentOnce(ByVal objScreen As Object)
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType, AcctRealzAmt) VALUES ('001','2','S101','SB1','SB','BRCR','Deposit','3000');" &
                    "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, InstrNo, InstrStat) VALUES ('1','001','CHQ1','R'),('2','001','CHQ2','R')")
        Dim StrRet() As String = Post(objScreen, Instr("1", "CHQ1", "25", DepAcct("1", "S100", "5000", True)) & Instr("2", "CHQ2", "0", Nothing),
                                      Attrs("GrdActDet_GrdXml", DepAcct("2", "S101", "3000", False)))
        AssertBothPosted(StrRet)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr WHERE AcctID = 'S100'"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr WHERE AcctID = 'S101'"))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE InstrStat = 'Posted'"))
    End Sub

    Private Shared Function Post(ByVal objScreen As Object, ByVal strGrid As String, Optional ByVal strControl As String = "") As String()
        objScreen.ScrXmlSchema = ""
        objScreen.ScrXmlCaption = ""
        Dim strDetail As String = "<BRS_tBillsReceivDet BrID=""001"" BRSPrdId=""BRS1"" BRSAcctID=""BRSPOOL"" InstrDepDt=""2026-12-10"" />" &
            "<TBLCONTROL UptoDate=""2026-12-15""" & Attrs("DataGrid1", "<NewDataSet>" & strGrid & "</NewDataSet>") & strControl & " /><TBLCONTROLDEF HDU_PK_ID=""1"" />"
        Return objScreen.FnPostSetToDB(TestDb.Request("P", "MNU", strDetail, "U1"), False)
    End Function

    Private Shared Function Count(ByVal strSql As String) As Integer
        Return CInt(TestDb.Query(strSql).Rows(0)(0))
    End Function

    ' Bill 1 into S100, then bill 2, the grid's last, into S101 (700) and S102 (300): all three
    ' amounts are posted (one posting an account), and every ledger detail row of a posting
    ' carries its own bill's cheque number and BRDID.
    <Fact>
    Public Sub DepDetls_LaterBillPostsEveryAccountUnderItsOwnCheque()
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType) VALUES ('001','2','S101','SB1','SB','BRCR','Deposit');" &
                    "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, InstrNo, InstrStat) VALUES ('1','001','CHQ1','R'),('2','001','CHQ2','R')")
        Dim strAccts As String = DepAcct("2", "S101", "700", False).Replace("</NewDataSet>", "") & DepAcct("2", "S102", "300", False).Replace("<NewDataSet>", "")
        AssertBothPosted(Post(New OM_BillsDepDetls(), Instr("1", "CHQ1", "0", DepAcct("1", "S100", "5000", True)) & Instr("2", "CHQ2", "0", Nothing), Attrs("GrdActDet_GrdXml", strAccts)))
        Assert.Equal("S100:5000,S101:700,S102:300", TestDb.Scalar("SELECT group_concat(a) FROM (SELECT h.AcctID || ':' || d.Amount AS a FROM SAM_tLdgrHdr h JOIN SAM_tLdgrDet d USING (PostRef, LdgrSlNo) WHERE h.AcctID LIKE 'S%' ORDER BY a)"))
        Assert.Equal("1:CHQ1:1,2:CHQ2:2,3:CHQ2:2", TestDb.Scalar("SELECT group_concat(c) FROM (SELECT PostRef || ':' || group_concat(DISTINCT TxnChqNo) || ':' || MAX(BRDID) AS c FROM SAM_tLdgrDet GROUP BY PostRef ORDER BY PostRef)"))
    End Sub

    ' CHQ1 is a repayment of 3000 on L100, whose product takes two charges (100, then 50): both
    ' land on the charge row of the appropriation, not only the last one.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub DepDetls_EveryChargeOfTheAccountApplied(ByVal strScreen As String)
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType) VALUES ('001','1','L100','LN1','LON','BRCR','Repayment');" &
                    "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, InstrNo, InstrStat) VALUES ('1','001','CHQ1','R')")
        Dim StrRet() As String = Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", Nothing), Attrs("GrdActDet_GrdXml", DepAcct("1", "L100", "3000", False).Replace("SB1", "LN1")))
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("150", TestDb.Scalar("SELECT OptnAmt FROM SAM_tLdgrAppr WHERE OptnTypeID = '15'"))
    End Sub

    ' CHQ1 is realised into a product with no GL head, so its posting is refused; CHQ2 would
    ' post. Nothing is committed and both are named.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub DepDetls_EarlierInstrumentRefused_NothingCommitted(ByVal strScreen As String)
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType) VALUES ('001','2','S101','SB1','SB','BRCR','Deposit');" &
                    "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, InstrNo, InstrStat) VALUES ('1','001','CHQ1','R'),('2','001','CHQ2','R')")
        Dim StrRet() As String = Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", DepAcct("1", "S100", "5000", True).Replace("SB1", "LN2")) & Instr("2", "CHQ2", "0", Nothing),
                                      Attrs("GrdActDet_GrdXml", DepAcct("2", "S101", "3000", False)))
        Assert.Equal("0", StrRet(0))
        Assert.Equal("E501,P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("instruments: CHQ1,CHQ2", StrRet(1))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE InstrStat = 'Posted'"))
    End Sub

    ' CHQ2 has no commission amount, so it cannot be read: the error goes back to the caller and
    ' CHQ1, posted before it, is rolled back.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub DepDetls_UnreadableInstrumentThrowsAndPostsNothing(ByVal strScreen As String)
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType) VALUES ('001','2','S101','SB1','SB','BRCR','Deposit');" &
                    "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, InstrNo, InstrStat) VALUES ('1','001','CHQ1','R'),('2','001','CHQ2','R')")
        Assert.ThrowsAny(Of Exception)(Function() Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", DepAcct("1", "S100", "5000", True)) & Instr("2", "CHQ2", "", Nothing),
                                                       Attrs("GrdActDet_GrdXml", DepAcct("2", "S101", "3000", False))))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
    End Sub

    ' CHQ1's account S100 appropriates nothing (realised 0, after a charge of 50 that applies to
    ' S100 alone): CHQ1 is listed in P037, and CHQ2 still posts into S101 with no charge of CHQ1's.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub DepDetls_FailingFirstInstrumentLeavesNothingToTheNext(ByVal strScreen As String)
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType) VALUES ('001','2','S101','SB1','SB','BRCR','Deposit');" &
                    "INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, InstrNo, InstrStat) VALUES ('1','001','CHQ1','R'),('2','001','CHQ2','R');" &
                    "INSERT INTO SAM_tChrgApplc (MnuID, OprtnID, SetlmntOptnID, PrdID, AcctID, PrdChrgID) VALUES ('MNU','BRCR','BCHK','SB1','S100','FEE');" &
                    "INSERT INTO SAM_tPrdChrg (PrdID, PrdChrgID, OptnTypeID, OptnType, GLHeadID, CalcType, ChrgRate) VALUES ('SB1','FEE','15','Fee','GL-FEE','F',50)")
        Dim StrRet() As String = Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", DepAcct("1", "S100", "0", True)) & Instr("2", "CHQ2", "0", Nothing),
                                      Attrs("GrdActDet_GrdXml", DepAcct("2", "S101", "3000", False)))
        Assert.Contains("instruments: CHQ1""", StrRet(1))
        Assert.Equal("S101", TestDb.Scalar("SELECT group_concat(DISTINCT AcctID) FROM SAM_tLdgrHdr WHERE AcctID LIKE 'S%'"))
        Assert.Equal("0", TestDb.Scalar("SELECT SUM(DrAmt) - SUM(CrAmt) FROM FAS_tTxnDetails"))
    End Sub

    ' Two realised instruments, the first with commission 25, the second a repayment on L100.
    Private Shared ReadOnly TwoInstr As String = Instr("1", "CHQ1", "25", Acct("SB1", "S100", "5000")) & Instr("2", "CHQ2", "0", Acct("LN1", "L100", "3000", "Repayment"))

    Private Shared Sub AssertBothPosted(ByVal StrRet() As String)
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("P020,P023", TestDb.Codes(StrRet(1)))
        Assert.Contains("Posting reference: " & TestDb.Scalar("SELECT MAX(PostRef) FROM SAM_tLdgrHdr"), StrRet(1))
        Assert.Equal(2, Count("SELECT COUNT(DISTINCT TxnChqNo) FROM SAM_tLdgrDet"))
        Assert.True(Count("SELECT COUNT(*) FROM FAS_tTxnDetails WHERE GLHeadID = 'GL-BRS1' AND DrAmt > 0") >= 2)
    End Sub

    <Fact>
    Public Sub RecStat_PostsEachRealisedInstrument()
        AssertBothPosted(Post(New OM_BillsRecStat(), TwoInstr))
        ' The commission goes to its own pair of ledgers: 4 for CHQ1, 2 for CHQ2.
        Assert.Equal(6, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM FAS_tTxnDetails WHERE GLHeadID = 'GL-COMM' AND CrAmt = 25"))
    End Sub

    <Fact>
    Public Sub RecStatCCC_PostsEachRealisedInstrument()
        AssertBothPosted(Post(New OM_BillsRecStat_CCC(), TwoInstr))
    End Sub

    <Fact>
    Public Sub RecStatEMP_PostsEachRealisedInstrument()
        AssertBothPosted(Post(New OM_BillsRecStat_EMP(), TwoInstr))
    End Sub

    <Fact>
    Public Sub DepDetls_PostsEachInstrumentIntoItsOwnAccounts()
        DepositPostsEachInstrumentOnce(New OM_BillsDepDetls())
    End Sub

    <Fact>
    Public Sub DepDetlsBRS_PostsEachInstrumentIntoItsOwnAccounts()
        DepositPostsEachInstrumentOnce(New OM_BillsDepDetls_BRS())
    End Sub

    ' CHQ2, the second instrument, is realised into an account of branch 002 and carries both
    ' charges: their ledgers go to branch 002, and every ledger header names its approver.
    <Theory>
    <InlineData("BRS_OM.OM_BillsRecStat")>
    <InlineData("BRS_OM.OM_BillsRecStat_CCC")>
    <InlineData("BRS_OM.OM_BillsRecStat_EMP")>
    Public Sub RecStat_ChargesPostedInTheInstrumentsBranch(ByVal strScreen As String)
        TestDb.Exec("INSERT INTO BRS_tCommDef VALUES ('BRS1','BRSOthBnkCom',0,'BRS1','BRSPOOL','Chrg','BROC','1','Charge','GL-BRS1','Bills','BCHK','Bills cheque','D','BRS')," &
                    "('BRS1','BRSOthBnkCom',1,'INC1','OBCINC','Chrg','BROC','1','Charge','GL-OBC','Other bank','BCHK','Bills cheque','C','GL')")
        Dim strChq2 As String = Instr("2", "CHQ2", "25", Acct("SB1", "S101", "3000").Replace("""001""", """002""")).Replace("""N"" OthBnkChrg=""0""", """Y"" OthBnkChrg=""10""")
        AssertBothPosted(Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", Acct("SB1", "S100", "5000")) & strChq2))
        Assert.Equal("COMMINC:002,OBCINC:002", TestDb.Scalar("SELECT group_concat(AcctID || ':' || BrID) FROM SAM_tLdgrHdr WHERE AcctID LIKE '%INC'"))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr WHERE RowXml NOT LIKE '%LstApprvdBy=%'"))
    End Sub

    ' A closure of L100 (dues 10000) realised at 10200 with commission 100 passes the check on
    ' 10100; the two charges (100 then 50) both land on the charge row, and the principal row
    ' takes what is left: 10100 - 150 - 200 = 9750.
    <Fact>
    Public Sub Closure_ChargesAppliedInTurn_PrincipalTakesTheRest()
        Dim StrRet() As String = Post(New OM_BillsRecStat(), Instr("1", "CHQ1", "100", Acct("LN1", "L100", "10200", "Closure")))
        Assert.Equal("P020,P023", TestDb.Codes(StrRet(1)))
        Dim dt As DataTable = TestDb.Query("SELECT OptnTypeID, OptnAmt FROM SAM_tLdgrAppr ORDER BY OptnTypeID")
        Assert.Equal({"1:9750", "15:150", "2:200"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)).ToArray())
        Assert.Equal(9750, CDbl(TestDb.Query("SELECT Amount FROM SAM_tLdgrDet WHERE OptnID = 'GL-LN1'").Rows(0)(0)))
    End Sub

    ' 10000 realised covers the dues of 10000, but not once the commission of 150 is taken off:
    ' the run stops with V082 and nothing is posted, not even the sound instrument after it.
    <Fact>
    Public Sub Closure_ShortAfterCommission_V082PostsNothing()
        Dim StrRet() As String = Post(New OM_BillsRecStat_CCC(), Instr("1", "CHQ1", "150", Acct("LN1", "L100", "10000", "Closure")) & Instr("2", "CHQ2", "0", Acct("SB1", "S100", "5000")))
        Assert.Equal("0", StrRet(0))
        Assert.Equal("V082", TestDb.Codes(StrRet(1)))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr") + Count("SELECT COUNT(*) FROM FAS_tTxnDetails") + Count("SELECT COUNT(*) FROM SAM_tSequence WHERE Purpose = 'IGRP'"))
    End Sub

    ' CHQ2's account has no GL head, so its posting is refused part-way (headers are written
    ' before the details): CHQ2 is listed in P037 and none of its rows stay; CHQ1 stays posted.
    <Fact>
    Public Sub RefusedInstrument_ListedInP037_AndRolledBack()
        Dim StrRet() As String = Post(New OM_BillsRecStat_EMP(), Instr("1", "CHQ1", "0", Acct("SB1", "S100", "5000")) & Instr("2", "CHQ2", "0", Acct("LN2", "L200", "4000")))
        Assert.Equal("0", StrRet(0))
        Assert.Equal("E501,P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("instruments: CHQ2", StrRet(1))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr WHERE AcctID = 'L200' OR PrdID = 'LN2'"))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM FAS_tTxnDetails"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM SAM_tItemDet"))
    End Sub

    ' A returned cheque heads the grid; a repayment on L100 (which takes charges) and a deposit
    ' without charges follow: each posts under its own cheque and BRDID, the deposit uncharged.
    <Theory>
    <InlineData("BRS_OM.OM_BillsRecStat")>
    <InlineData("BRS_OM.OM_BillsRecStat_CCC")>
    <InlineData("BRS_OM.OM_BillsRecStat_EMP")>
    Public Sub ReturnedFirstRow_EachRealisedInstrumentPostsAsItself(ByVal strScreen As String)
        Dim StrRet() As String = Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", Acct("SB1", "S100", "5000")).Replace("Realised", "Returned") &
                                      Instr("2", "CHQ2", "0", Acct("LN1", "L100", "3000", "Repayment")) & Instr("3", "CHQ3", "0", Acct("SB1", "S101", "4000")))
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("2:CHQ2,3:CHQ3", TestDb.Scalar("SELECT group_concat(c) FROM (SELECT DISTINCT BRDID || ':' || TxnChqNo AS c FROM SAM_tLdgrDet WHERE BRDID <> '' ORDER BY c)"))
        Assert.Equal("L100", TestDb.Scalar("SELECT group_concat(DISTINCT AcctID) FROM SAM_tLdgrAppr"))
    End Sub

    ' CHQ2's other-bank charge has no charge set up, so its ledgers cannot be formed: the run
    ' answers "0" with P037 naming CHQ2 once, not a success; CHQ1 stays posted.
    <Theory>
    <InlineData("BRS_OM.OM_BillsRecStat")>
    <InlineData("BRS_OM.OM_BillsRecStat_CCC")>
    <InlineData("BRS_OM.OM_BillsRecStat_EMP")>
    Public Sub LaterInstrumentNotFormed_AnsweredAsFailed(ByVal strScreen As String)
        Dim StrRet() As String = Post(TestDb.NewScreen(strScreen), Instr("1", "CHQ1", "0", Acct("SB1", "S100", "5000")) &
                                      Instr("2", "CHQ2", "0", Acct("SB1", "S101", "4000")).Replace("WaiveOthBnkChrg=""N"" OthBnkChrg=""0""", "WaiveOthBnkChrg=""Y"" OthBnkChrg=""30"""))
        Assert.Equal("0", StrRet(0))
        Assert.Equal("P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("instruments: CHQ2""", StrRet(1))
        Assert.Equal("S100", TestDb.Scalar("SELECT group_concat(DISTINCT AcctID) FROM SAM_tLdgrHdr WHERE AcctID <> 'BRSPOOL'"))
    End Sub
End Class
