Option Strict Off

''' <summary>
''' The BRS posting screens (OM_BRSPosting, _BRS, _CCC) as the host calls them: open, fetch N,
''' load the picked cheques, post E and list items. Each variant runs the same cases.
''' </summary>
Public Class BRSPostingTests

    ' Cheques of BRS account BRSPOOL: 1 (into S100) and 2 (into S101 and S102) pending realisation,
    ' 3 already posted, 4 into S200 of product SB9, which has no GL head for the operation.
    Private Const Seed As String =
        "INSERT INTO SAM_tPrdCatgy VALUES ('BRS1','Bills','BRS','BRS'),('SB1','Savings','SB','SB'),('SB9','Old savings','SB','SB');" &
        "INSERT INTO SAM_tOprGLHead VALUES ('BRCR','BCHK','Bills cheque','BRS1',1,'1','Clearing','GL-BRS1','Bills in clearing','D')," &
        "('BRCR','BCHK','Bills cheque','SB1',1,'1','Deposit','GL-SB1','Savings','C');" &
        "INSERT INTO BRS_tBillsReceivDet (BRDID,BrID,BRSPrdId,BRSAcctID,InstrNo,InstrDt,DrawnBnk,DrawnBr,InstrStat,InstrStatDt,CommAmt,JVNo,WaiveOthBnkChrg,OthBnkChrg) VALUES " &
        "('1','001','BRS1','BRSPOOL','CHQ1','2026-12-01','SBI','MAIN','R','2026-12-14','0','JV1','N','0')," &
        "('2','001','BRS1','BRSPOOL','CHQ2','2026-12-01','HDFC','MAIN','R','2026-12-14','0','JV2','N','0')," &
        "('3','001','BRS1','BRSPOOL','CHQ3','2026-12-01','SBI','MAIN','Posted','2026-12-10','0','JV3','N','0')," &
        "('4','001','BRS1','BRSPOOL','CHQ4','2026-12-01','SBI','MAIN','R','2026-12-14','0','JV4','N','0');" &
        "INSERT INTO BRS_tInstrAcctLink (BrID,BRDID,AcctID,PrdID,PrdType,OprtnId,OprType,AcctRealzAmt) VALUES " &
        "('001','1','S100','SB1','SB','BRCR','Deposit','5000'),('001','2','S101','SB1','SB','BRCR','Deposit','2000')," &
        "('001','2','S102','SB1','SB','BRCR','Deposit','1000'),('001','4','S200','SB9','SB','BRCR','Deposit','700');"

    Private Shared intCall As Integer

    Public Sub New()
        TestDb.Fresh()
        TestDb.Exec(Seed)
    End Sub

    Public Shared ReadOnly Screens As New TheoryData(Of String) From {"OM_BRSPosting", "OM_BRSPosting_BRS", "OM_BRSPosting_CCC"}

    Private Shared Function Screen(ByVal strName As String) As Object
        Return TestDb.NewScreen("OM_BRS." & strName)
    End Function

    ' The screen's request; every call gets its own time, so its own connection key.
    Private Shared Function Req(ByVal strOprtn As String, ByVal strAcct As String, Optional ByVal strPicked As String = "", Optional ByVal strGrid As String = "") As String
        intCall += 1
        Dim strMulti As String = ""
        If strPicked <> "" Then strMulti = "<NewDataSet>" & String.Concat(strPicked.Split(","c).Select(Function(b) "<Table Brdid=""" & b & """ />")) & "</NewDataSet>"
        Dim strDetail As String = "<BRS_tBillsReceivDet BrID=""001"" BRSPrdId=""BRS1"" BRSAcctID=""" & strAcct & """ InstrDepDt=""2026-12-15"" />" &
            "<TBLCONTROL OprBrID=""001"" Multiselect=""" & Esc(strMulti) & """ GrdStatUpd_GrdXml=""" & Esc(strGrid) & """ />" &
            "<TBLCONTROLDEF HDU_PK_ID="""" />"
        Return TestDb.Request(strOprtn, "BRSMPost", strDetail, "U1", "001", "2026-12-15", "2026-12-15 10:" & intCall.ToString("00000"))
    End Function

    ' The grid the UI event builds for the picked cheques.
    Private Shared Function LoadGrid(ByVal strName As String, ByVal strPicked As String) As String
        Dim StrRet() As String = Screen(strName).FnCallFrmUIEvent(Req("N", "BRSPOOL", strPicked), "Multiselect", "onchange", False)
        Assert.Equal("-1", StrRet(0))
        Return Col(StrRet(1), "TBLCONTROL", "GrdStatUpd_GrdXml")
    End Function

    Private Shared Function Post(ByVal strName As String, ByVal strPicked As String) As String()
        Return Screen(strName).FnSetToDB(Req("E", "BRSPOOL", strPicked, LoadGrid(strName, strPicked)), False)
    End Function

    <Theory, MemberData(NameOf(Screens))>
    Public Sub InitPage_FillsBranchFromUser(ByVal strName As String)
        Dim StrRet() As String = Screen(strName).FnInitPage(Req("N", ""), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("001", Col(StrRet(1), "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("001", Col(StrRet(1), "TBLCONTROL", "OprBrID"))
    End Sub

    <Theory, MemberData(NameOf(Screens))>
    Public Sub FetchN_AccountWithPendingCheques_ReturnsScreen(ByVal strName As String)
        Dim StrRet() As String = Screen(strName).FnFetchFrmDB(Req("N", "BRSPOOL"), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("", TestDb.Codes(StrRet(1)))
        Assert.Equal("BRSPOOL", Col(StrRet(1), "BRS_tBillsReceivDet", "BRSAcctID"))
    End Sub

    ' Posted or other accounts' cheques do not count: the status check fails with V002.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub FetchN_NoChequePendingRealisation_AnswersV002(ByVal strName As String)
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET InstrStat = 'Posted'")
        Dim StrRet() As String = Screen(strName).FnFetchFrmDB(Req("N", "BRSPOOL"), False)
        Assert.Equal("1", StrRet(0))
        Assert.Equal("V002", TestDb.Codes(StrRet(1)))
        Assert.Contains("NOPEND", StrRet(1))
    End Sub

    ' The picked cheques still pending come back as grid rows, each carrying its own accounts.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub UIEvent_LoadsPickedPendingChequesWithTheirAccounts(ByVal strName As String)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(LoadGrid(strName, "1,2,3"))
        Assert.Equal({"CHQ1", "CHQ2"}, ds.Tables("ITEMDET").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstrNo"))).ToArray())
        Dim dsAcct As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(ds.Tables("ITEMDET").Rows(1)("hdnaccdet")))
        Assert.Equal({"S101", "S102"}, dsAcct.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AcctID"))).ToArray())
    End Sub

    ' A picked cheque no longer pending is looked up among the unauthorised records by its BRDID.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub UIEvent_NoPickedChequePending_LoadsItsUnauthorisedRecord(ByVal strName As String)
        Dim strStored As String = Req("N", "STORED")
        TestDb.Exec("INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId, ScrXML, MakerId, Status) VALUES ('BRSMPost','3','001',@p0,'U2','P')",
                    strStored.Substring(strStored.IndexOf("<DETAIL>")).Replace("<ERRMSG /></WELNONO>", ""))
        Dim StrRet() As String = Screen(strName).FnCallFrmUIEvent(Req("N", "BRSPOOL", "3"), "Multiselect", "onchange", False)
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("STORED", Col(StrRet(1), "BRS_tBillsReceivDet", "BRSAcctID"))
    End Sub

    ' A picked cheque neither pending nor stored: the screen comes back as sent.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub UIEvent_PickedChequeNeitherPendingNorStored_ReturnsTheScreen(ByVal strName As String)
        Dim StrRet() As String = Screen(strName).FnCallFrmUIEvent(Req("N", "BRSPOOL", "3"), "Multiselect", "onchange", False)
        Assert.Equal("BRSPOOL", Col(StrRet(1), "BRS_tBillsReceivDet", "BRSAcctID"))
    End Sub

    ' Both cheques post every account of their own (cheque 2 into S101 and S102) once, with the
    ' reference in P023, their status is Posted and the screen is cleared.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_PostsEachChequeIntoItsAccounts(ByVal strName As String)
        Dim StrRet() As String = Post(strName, "1,2")
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("P020,P023", TestDb.Codes(StrRet(1)))
        Assert.Equal("S100,S101,S102", TestDb.Scalar("SELECT group_concat(AcctID) FROM (SELECT AcctID FROM SAM_tLdgrHdr WHERE AcctID LIKE 'S%' ORDER BY AcctID)"))
        Assert.Equal("3", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tLdgrHdr WHERE AcctID = 'BRSPOOL'"))
        Assert.Equal("1=Posted,2=Posted", TestDb.Scalar("SELECT group_concat(BRDID || '=' || InstrStat) FROM BRS_tBillsReceivDet WHERE BRDID IN ('1','2')"))
        Assert.Equal("", Col(StrRet(1), "BRS_tBillsReceivDet", "BRSAcctID"))
        Assert.Contains("Posting reference: " & TestDb.Scalar("SELECT MAX(PostRef) FROM SAM_tLdgrHdr"), StrRet(1))
    End Sub

    ' The two sides of the commission and of the other-bank charge of product BRS1.
    Private Const CommDef As String =
        "INSERT INTO BRS_tCommDef VALUES ('BRS1','BRSComm',0,'BRS1','BRSPOOL','Comm','BRCM','1','Commission','GL-BRS1','Bills','BCHK','Bills cheque','D','BRS')," &
        "('BRS1','BRSComm',1,'INC1','COMMINC','Comm','BRCM','1','Commission','GL-COMM','Commission','BCHK','Bills cheque','C','GL')," &
        "('BRS1','BRSOthBnkCom',0,'BRS1','BRSPOOL','Chrg','BROC','1','Charge','GL-BRS1','Bills','BCHK','Bills cheque','D','BRS')," &
        "('BRS1','BRSOthBnkCom',1,'INC1','OBCINC','Chrg','BROC','1','Charge','GL-OBC','Other bank','BCHK','Bills cheque','C','GL');"

    ' Cheque 1 carries commission 40 and cheque 2 an other-bank charge of 15: each charge posts
    ' its own customer and income ledgers and two FAS lines beside the cheque's, all balanced.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_PostsCommissionAndOtherBankCharge(ByVal strName As String)
        TestDb.Exec(CommDef & "DELETE FROM BRS_tInstrAcctLink WHERE AcctID = 'S102'; UPDATE BRS_tBillsReceivDet SET CommAmt = '40' WHERE BRDID = '1';" &
                    "UPDATE BRS_tBillsReceivDet SET OthBnkChrg = '15', WaiveOthBnkChrg = 'Y' WHERE BRDID = '2'")
        Dim StrRet() As String = Post(strName, "1,2")
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("P020,P023", TestDb.Codes(StrRet(1)))
        Assert.Equal("CHQ1:COMMINC,CHQ2:OBCINC", TestDb.Scalar("SELECT group_concat(c) FROM (SELECT d.TxnChqNo || ':' || h.AcctID AS c FROM SAM_tLdgrHdr h JOIN SAM_tLdgrDet d USING (PostRef, LdgrSlNo) WHERE h.AcctID LIKE '%INC' ORDER BY c)"))
        Assert.Equal("GL-COMM:40,GL-OBC:15", TestDb.Scalar("SELECT group_concat(GLHeadID || ':' || CrAmt) FROM FAS_tTxnDetails WHERE GLHeadID IN ('GL-COMM','GL-OBC')"))
        Assert.Equal("0", TestDb.Scalar("SELECT SUM(DrAmt) - SUM(CrAmt) FROM FAS_tTxnDetails"))
        Assert.Equal("1=Posted,2=Posted", TestDb.Scalar("SELECT group_concat(BRDID || '=' || InstrStat) FROM BRS_tBillsReceivDet WHERE BRDID IN ('1','2')"))
    End Sub

    ' Cheque 2, realised into S101 and S102, carries commission 40 and an other-bank charge of 15:
    ' each charge posts once for the cheque, not once for each of its accounts.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_ChargesOfAChequeInTwoAccountsPostOnce(ByVal strName As String)
        TestDb.Exec(CommDef & "UPDATE BRS_tBillsReceivDet SET CommAmt = '40', OthBnkChrg = '15', WaiveOthBnkChrg = 'Y' WHERE BRDID = '2'")
        Dim StrRet() As String = Post(strName, "2")
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("S101,S102", TestDb.Scalar("SELECT group_concat(AcctID) FROM (SELECT AcctID FROM SAM_tLdgrHdr WHERE AcctID LIKE 'S%' ORDER BY AcctID)"))
        Assert.Equal("GL-COMM:40,GL-OBC:15", TestDb.Scalar("SELECT group_concat(GLHeadID || ':' || CrAmt) FROM FAS_tTxnDetails WHERE GLHeadID IN ('GL-COMM','GL-OBC')"))
    End Sub

    ' Cheque 2 is realised into accounts of branch 002: the postings of the two branches get
    ' references of their own, so no reference holds the ledger detail rows of both cheques.
    <Fact>
    Public Sub SetToDB_E_PostingsOfTwoBranchesKeepTheirLedgerRowsApart()
        TestDb.Exec("UPDATE BRS_tInstrAcctLink SET BrID = '002' WHERE BRDID = '2'")
        Assert.Equal("-1", Post("OM_BRSPosting", "1,2")(0))
        Assert.Equal("2", TestDb.Scalar("SELECT COUNT(DISTINCT TxnChqNo) FROM SAM_tLdgrDet"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM (SELECT PostRef FROM SAM_tLdgrDet GROUP BY PostRef HAVING COUNT(DISTINCT TxnChqNo) > 1)"))
    End Sub

    ' Cheque 4 cannot form its ledger (no GL head): it is listed in P037 and left pending, while
    ' cheque 1 posts.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_FailingChequeListedOthersPosted(ByVal strName As String)
        Dim StrRet() As String = Post(strName, "1,4")
        Assert.Equal("P020,P023,P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("CHQ4", StrRet(1))
        Assert.Equal("1=Posted,4=R", TestDb.Scalar("SELECT group_concat(BRDID || '=' || InstrStat) FROM BRS_tBillsReceivDet WHERE BRDID IN ('1','4')"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tLdgrHdr WHERE AcctID = 'S200'"))
    End Sub

    ' The ledger of the first cheque is refused (empty GL head) while cheque 2 could post: the
    ' whole batch is rolled back, the answer is 0 and both cheques are listed.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_RefusedFirstPostingRollsBackBatch(ByVal strName As String)
        TestDb.Exec("INSERT INTO SAM_tOprGLHead VALUES ('BRCR','BCHK','Bills cheque','SB9',1,'1','Deposit','','Old savings','C');" &
                    "UPDATE BRS_tInstrAcctLink SET PrdID = 'SB9' WHERE BRDID = '1'")
        Dim StrRet() As String = Post(strName, "1,2")
        Assert.Equal("0", StrRet(0))
        Assert.Equal("E501,P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("instruments: CHQ1,CHQ2", StrRet(1))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE InstrStat = 'Posted' AND BRDID <> '3'"))
    End Sub

    ' Cheque 1 comes first and its account S100 appropriates nothing (realised 0, after a charge
    ' of 50 that applies to S100 alone): it is listed in P037, and cheque 2 still posts its full
    ' 2000 and 1000, with no charge or appropriation left over from cheque 1.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_FailingFirstChequeLeavesNothingToLaterCheques(ByVal strName As String)
        TestDb.Exec("UPDATE BRS_tInstrAcctLink SET AcctRealzAmt = '0' WHERE BRDID = '1';" &
                    "INSERT INTO SAM_tChrgApplc (MnuID, OprtnID, SetlmntOptnID, PrdID, AcctID, PrdChrgID) VALUES ('BRSMPost','BRCR','BCHK','SB1','S100','FEE');" &
                    "INSERT INTO SAM_tPrdChrg (PrdID, PrdChrgID, OptnTypeID, OptnType, GLHeadID, CalcType, ChrgRate) VALUES ('SB1','FEE','15','Fee','GL-FEE','F',50)")
        Dim StrRet() As String = Post(strName, "1,2")
        Assert.Equal("P020,P023,P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("CHQ1", StrRet(1))
        Assert.Equal("1=R,2=Posted", TestDb.Scalar("SELECT group_concat(BRDID || '=' || InstrStat) FROM BRS_tBillsReceivDet WHERE BRDID IN ('1','2')"))
        Assert.Equal("S101:2000,S102:1000", TestDb.Scalar("SELECT group_concat(a) FROM (SELECT h.AcctID || ':' || SUM(d.Amount) AS a FROM SAM_tLdgrHdr h JOIN SAM_tLdgrDet d USING (PostRef, LdgrSlNo) WHERE h.AcctID LIKE 'S%' GROUP BY h.AcctID ORDER BY a)"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tLdgrAppr WHERE AcctID = 'S100'"))
        Assert.Equal("0", TestDb.Scalar("SELECT SUM(DrAmt) - SUM(CrAmt) FROM FAS_tTxnDetails"))
    End Sub

    ' Account S100 has dues 1000 and 9000 and a charge of 50, but no overdue (option 15) row to
    ' take it: cheque 1 posts its full 5000 into both dues, each with its voucher, all balanced.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_ChargeWithNoOverdueRowPostsTheFullAmountBalanced(ByVal strName As String)
        TestDb.Exec("INSERT INTO LON_tAcctDues VALUES ('001','SB1','S100',1,'1','Principal','GL-SB1','Savings','C',1000),('001','SB1','S100',2,'2','Interest','GL-INT','Interest','C',9000);" &
                    "INSERT INTO SAM_tChrgApplc (MnuID, OprtnID, SetlmntOptnID, PrdID, AcctID, PrdChrgID) VALUES ('BRSMPost','BRCR','BCHK','SB1','S100','FEE');" &
                    "INSERT INTO SAM_tPrdChrg (PrdID, PrdChrgID, OptnTypeID, OptnType, GLHeadID, CalcType, ChrgRate) VALUES ('SB1','FEE','15','Fee','GL-FEE','F',50)")
        Assert.Equal("-1", Post(strName, "1")(0))
        Assert.Equal("GL-INT:4000,GL-SB1:1000", TestDb.Scalar("SELECT group_concat(g) FROM (SELECT GLHeadID || ':' || CrAmt AS g FROM FAS_tTxnDetails WHERE AcctID = 'S100' ORDER BY g)"))
        Assert.Equal("0", TestDb.Scalar("SELECT SUM(DrAmt) - SUM(CrAmt) FROM FAS_tTxnDetails"))
    End Sub

    ' Account S100 has an overdue (option 15) row and two charges, 100 then 50: both land on it.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_EveryChargeOfTheAccountApplied(ByVal strName As String)
        TestDb.Exec("INSERT INTO LON_tAcctDues VALUES ('001','SB1','S100',1,'15','Charges','GL-FEE','Charges','C',0),('001','SB1','S100',2,'1','Principal','GL-SB1','Savings','C',9000);" &
                    "INSERT INTO SAM_tChrgApplc (MnuID, OprtnID, SetlmntOptnID, PrdID, AcctID, SlNo, PrdChrgID) VALUES ('BRSMPost','BRCR','BCHK','SB1','S100',1,'FEE'),('BRSMPost','BRCR','BCHK','SB1','S100',2,'SVC');" &
                    "INSERT INTO SAM_tPrdChrg (PrdID, PrdChrgID, OptnTypeID, OptnType, GLHeadID, CalcType, ChrgRate) VALUES ('SB1','FEE','15','Fee','GL-FEE','F',100),('SB1','SVC','15','Fee','GL-FEE','F',50)")
        Assert.Equal("-1", Post(strName, "1")(0))
        Assert.Equal("150", TestDb.Scalar("SELECT OptnAmt FROM SAM_tLdgrAppr WHERE OptnTypeID = '15'"))
    End Sub

    ' One screen object posts three times: cheque 1, cheque 4 (which cannot form its ledger), then
    ' cheque 2. Each call answers for its own cheques: the second 0, the third -1 with the screen
    ' cleared.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_EachPostOnOneScreenAnswersForItsOwnCheques(ByVal strName As String)
        Dim objScreen As Object = Screen(strName)
        Dim StrRet() As String = Nothing
        For Each strPicked As String In {"1", "4", "2"}
            StrRet = objScreen.FnSetToDB(Req("E", "BRSPOOL", strPicked, LoadGrid(strName, strPicked)), False)
            Assert.Equal(If(strPicked = "4", "0", "-1"), StrRet(0))
        Next
        Assert.Equal("", Col(StrRet(1), "BRS_tBillsReceivDet", "BRSAcctID"))
    End Sub

    ' The ledger of the last cheque is refused (empty GL head): the whole batch is rolled back,
    ' nothing is posted, the answer is 0 and both cheques are listed, the first one too.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_RefusedLastPostingRollsBackBatch(ByVal strName As String)
        TestDb.Exec("INSERT INTO SAM_tOprGLHead VALUES ('BRCR','BCHK','Bills cheque','SB9',1,'1','Deposit','','Old savings','C')")
        Dim StrRet() As String = Post(strName, "1,4")
        Assert.Equal("0", StrRet(0))
        Assert.Equal("E501,P037", TestDb.Codes(StrRet(1)))
        Assert.Contains("instruments: CHQ1,CHQ4", StrRet(1))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE InstrStat = 'Posted' AND BRDID <> '3'"))
    End Sub

    ' Cheque 2 has no commission amount, so it cannot be read: the error goes back to the caller
    ' and cheque 1, posted before it, is rolled back.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub SetToDB_E_UnreadableChequeThrowsAndPostsNothing(ByVal strName As String)
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET CommAmt = NULL WHERE BRDID = '2'")
        Assert.ThrowsAny(Of Exception)(Function() Post(strName, "1,2"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tLdgrHdr"))
    End Sub

    ' The event and the fetch close their connection: the same request again, once the setting
    ' names a copy of the database where cheque 1 is renamed, reads the copy.
    <Theory, MemberData(NameOf(Screens))>
    Public Sub UIEventAndFetch_CloseTheirConnection(ByVal strName As String)
        Dim strReq As String = Req("N", "BRSPOOL", "1")
        Screen(strName).FnCallFrmUIEvent(strReq, "Multiselect", "onchange", False)
        Screen(strName).FnFetchFrmDB(strReq, False)
        TestDb.CopyAside()
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET InstrNo = 'NEW1' WHERE BRDID = '1'")
        Dim StrRet() As String = Screen(strName).FnCallFrmUIEvent(strReq, "Multiselect", "onchange", False)
        Assert.Contains("NEW1", Col(StrRet(1), "TBLCONTROL", "GrdStatUpd_GrdXml"))
    End Sub

    <Theory, MemberData(NameOf(Screens))>
    Public Sub RtnListItem_ReturnsThePurposeItems(ByVal strName As String)
        TestDb.Exec("INSERT INTO SAM_tListItem (Purpose, ItemCode, ItemDesc, SortOrder) VALUES ('INSTRSTAT','R','Realised',1),('INSTRSTAT','D','Dishonoured',2)")
        Dim strXml As String = Screen(strName).FnRtnListItem("INSTRSTAT", Req("N", ""))
        Assert.Contains("<ItemCode>R</ItemCode>", strXml)
        Assert.Contains("<ItemDesc>Dishonoured</ItemDesc>", strXml)
    End Sub
End Class
