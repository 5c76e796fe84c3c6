Imports WELNONO.OM_BRS

Public Class ClearingTests
    ''' <summary>
    ''' Key is the pending key for GenNum 7: lodgement date, clearing type, branch, GenNum and
    ''' 2026-12-15, the same form the BTNupdate test finds in SAM_tUnAuth.
    ''' </summary>
    Private Const Hdr As String = "<BRS_tOWClrEntryHdr Lodgementdate=""2026-12-14"" /><SAM_tGeneral Descr=""GeneralClearing"" />"
    Private Const Key As String = "2026-12-14|GeneralClearing|001|7|2026-12-15"

    ''' <summary>
    ''' A new screen is built for each call, with its table and column schema and its captions.
    ''' ChequeDt's caption "Cheque Date" and BRSAcctId's "Account" are the names that appear in the
    ''' V007 and empty-account messages.
    ''' </summary>
    Private Function Screen() As OM_owclearing
        Dim obj As New OM_owclearing
        obj.ScrXmlSchema = Xsd("BRS_tOWClrEntrydtl:BrID,BRSPrdID,BRSAcctId,InstrNo,TxnAmount,ReturnDate,ReturnReason;BRS_tOWClrEntryHdr:Lodgementdate;" &
            "SAM_tGeneral:Descr;SAM_tPDC:ChequeDt;BRS_tOBanks:BnkID;TBLCONTROL:DataGrid1,ReturnCharge,GenNum,FrmDt,ToDt,PayDet_GrdXml,OprBrID;" &
            "TBLCONTROLDEF:HDU_PK_ID;TBLOMTASK:CTLID,ENABLE,VISIBLE,READONLY,ROWHIDE,CLEARCTL,FOCUSTOCTRL")
        obj.ScrXmlCaption = "<CAPTION><SAM_tPDC ChequeDt=""Cheque Date"" /><BRS_tOWClrEntrydtl BRSAcctId=""Account"" /></CAPTION>"
        Return obj
    End Function

    ' The screen reads evLogTime besides the usual event variables.
    Private Function Req(ByVal strOprtn As String, ByVal strDetail As String, Optional ByVal strUsrID As String = "MAKER") As String
        ' Replace inserts evLogTime just before the first " evBrId=" of the request, so it changes
        ' nothing if that attribute is absent.
        Return TestDb.Request(strOprtn, "OWC", strDetail, strUsrID).Replace(" evBrId=", " evLogTime=""2026-12-15 10:00:00"" evBrId=")
    End Function

    Private Function ViewReq(ByVal strAcct As String) As String
        ' An empty strAcct draws the empty-account message, and an account with no cheques draws
        ' V017.
        Return Req("V", "<BRS_tOWClrEntrydtl BrID=""001"" BRSPrdID=""SB"" BRSAcctId=""" & strAcct & """ /><TBLCONTROL FrmDt=""2026-12-01"" ToDt=""2026-12-31"" PayDet_GrdXml="""" /><TBLCONTROLDEF HDU_PK_ID="""" />")
    End Function

    ' Two cheques of account SB lodged on 2026-12-14 in general clearing; D1's cheque is dated 2026-12-01.
    Private Sub Seed(Optional ByVal strD1Status As String = "N")
        ' D1 is account A1 for 5000, cheque P1 dated 2026-12-01, under GenNum 7 with the given
        ' return status. D2 is A2 for 2500, lodged and unmarked.
        TestDb.Fresh()
        TestDb.Exec("INSERT INTO SAM_tGeneral VALUES ('G1','CLRTYPE','GeneralClearing')")
        TestDb.Exec("INSERT INTO SAM_tPDC VALUES ('P1','001','SB','A1','100001','2026-12-01','HDFC','5000'), ('P2','001','SB','A2','100002','2026-11-20','ICIC','2500')")
        TestDb.Exec("INSERT INTO BRS_tOWClrEntryHdr VALUES ('H1','001','2026-12-14','G1','MAKER','2026-12-14')")
        TestDb.Exec("INSERT INTO BRS_tOWClrEntrydtl (OWClrDtlID, OWClrID, BrID, BRSPrdID, BRSAcctId, PDCID, TxnAmount, RtnStatus, GenNum) VALUES " &
                    "('D1','H1','001','SB','A1','P1','5000',@p0,'7'), ('D2','H1','001','SB','A2','P2','2500','N',NULL)", strD1Status)
        ' Four ledger legs for an outward general-clearing return, in order 1 to 4: debit customer
        ' and credit GLCLR for the amount, then debit customer and credit GLCHG for the charge.
        TestDb.Exec("INSERT INTO BRS_tClrLdgrDef VALUES ('OUTWARD','GeneralClearing','RETURN',1,'D','CUST',NULL,'TXN'), ('OUTWARD','GeneralClearing','RETURN',2,'C','GL','GLCLR','TXN'), " &
                    "('OUTWARD','GeneralClearing','RETURN',3,'D','CUST',NULL,'CHRG'), ('OUTWARD','GeneralClearing','RETURN',4,'C','GL','GLCHG','CHRG')")
        ' The A operation requires ChequeDt >= 2026-06-15, or else it answers V007.
        TestDb.Exec("INSERT INTO SAM_tBRRule VALUES ('OWC','A',1,'SAM_tPDC','ChequeDt','>=','2026-06-15','V007')")
    End Sub

    ' The checker's request: D1 marked under GenNum 7 and waiting in SAM_tUnAuth.
    Private Function ApproveReq(ByVal strUsrID As String, Optional ByVal strChequeDt As String = "2026-12-01") As String
        ' Each call inserts one pending row before the request is built, so tests that need
        ' another pending state change that row afterwards.
        TestDb.Exec("INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId, ScrXML, MakerId, MakerDt, Status) VALUES ('OWC', @p0, '001', '<DETAIL />', 'MAKER', '2026-12-15', 'P')", Key)
        ' The default ChequeDt of 2026-12-01 passes the rule. DataGrid1 selects only D1, with a
        ' return charge of 150 under GenNum 7.
        Return Req("A", "<BRS_tOWClrEntrydtl BrID=""001"" ReturnDate=""2026-12-15"" ReturnReason=""Refer to drawer"" />" & Hdr &
            "<SAM_tPDC ChequeDt=""" & strChequeDt & """ /><TBLCONTROL DataGrid1=""" & Esc("<NewDataSet><ITEMDET Sel=""Y"" OWClrDtlID=""D1"" /></NewDataSet>") &
            """ ReturnCharge=""150"" GenNum=""7"" /><TBLCONTROLDEF HDU_PK_ID="""" />" & TaskRow, strUsrID)
    End Function

    ''' <summary>
    ''' Lodgement date 2026-12-14 matches header H1, and any other date finds no cheques. GenNum is
    ''' sent empty, and the BTNupdate answer carries the one it assigned.
    ''' </summary>
    Private Function FilterDetail(ByVal strGrid As String, Optional ByVal strLodgeDt As String = "2026-12-14") As String
        Return "<BRS_tOWClrEntrydtl BrID=""001"" InstrNo="""" TxnAmount="""" ReturnDate=""2026-12-15"" ReturnReason=""Refer to drawer"" />" &
            "<BRS_tOWClrEntryHdr Lodgementdate=""" & strLodgeDt & """ /><SAM_tGeneral Descr=""GeneralClearing"" /><SAM_tPDC ChequeDt="""" /><BRS_tOBanks BnkID="""" />" &
            "<TBLCONTROL DataGrid1=""" & Esc(strGrid) & """ ReturnCharge=""150"" GenNum="""" /><TBLCONTROLDEF HDU_PK_ID="""" />" & TaskRow
    End Function

    <Fact>
    Public Sub InitPage_DefaultsDatesBranchTypeAndCharge()
        ' All fields start empty. The answer fills the lodgement and return dates with 2026-12-15,
        ' the branch with 001, the clearing type with GeneralClearing and the charge with 0.
        Dim strRet() As String = Screen().FnInitPage(Req("N", "<BRS_tOWClrEntrydtl /><BRS_tOWClrEntryHdr /><SAM_tGeneral /><TBLCONTROL />"))
        Assert.Equal("-1", strRet(0))
        Assert.Equal("2026-12-15", Col(strRet(1), "BRS_tOWClrEntryHdr", "Lodgementdate"))
        Assert.Equal("2026-12-15", Col(strRet(1), "BRS_tOWClrEntrydtl", "ReturnDate"))
        Assert.Equal("001", Col(strRet(1), "BRS_tOWClrEntrydtl", "BrID"))
        Assert.Equal("GeneralClearing", Col(strRet(1), "SAM_tGeneral", "Descr"))
        Assert.Equal("0", Col(strRet(1), "TBLCONTROL", "ReturnCharge"))
    End Sub

    <Fact>
    Public Sub FetchV_ListsTheAccountsChequesWithTheirDetails()
        Seed()
        ' V lists only A1's cheque: D1 appears as BRDID with its cheque number 100001, and D2 does
        ' not appear at all.
        Dim strRet() As String = Screen().FnFetchFrmDB(ViewReq("A1"))
        Assert.Equal("-1", strRet(0))
        Dim strGrid As String = Col(strRet(1), "TBLCONTROL", "PayDet_GrdXml")
        Assert.Contains("BRDID=""D1""", strGrid)
        Assert.DoesNotContain("D2", strGrid)
        Assert.Contains("100001", strGrid)
    End Sub

    <Fact>
    Public Sub FetchV_EmptyKeyFieldAnswersV780AndNoAccountV017()
        Seed()
        ' An empty account is refused with 0 and the caption-based message.
        Dim strNoAcct() As String = Screen().FnFetchFrmDB(ViewReq(""))
        Assert.Equal("0", strNoAcct(0))
        Assert.Contains("Account must be given.", strNoAcct(1))
        ' Account A9 has no cheques, so the answer is 0 with V017.
        Dim strNone() As String = Screen().FnFetchFrmDB(ViewReq("A9"))
        Assert.Equal("0", strNone(0))
        Assert.Equal("V017", Codes(strNone(1)))
    End Sub

    <Fact>
    Public Sub FetchU_ReturnsThePendingSnapshot()
        Seed()
        ' The pending snapshot is stored as element XML, and the U fetch by PK returns its GenNum
        ' 7 in TBLCONTROL.
        TestDb.Exec("INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId, ScrXML, MakerId, Status) VALUES ('OWC', @p0, '001', @p1, 'MAKER', 'P')", Key,
                    "<DETAIL><TBLCONTROL><GenNum>7</GenNum></TBLCONTROL></DETAIL>")
        Dim strPK As String = TestDb.Scalar("SELECT PK_ID FROM SAM_tUnAuth")
        Dim strRet() As String = Screen().FnFetchFrmDB(Req("U", "<TBLCONTROLDEF HDU_PK_ID=""" & strPK & """ />", "CHECKER"))
        Assert.Equal("-1", strRet(0))
        Assert.Equal("7", Col(strRet(1), "TBLCONTROL", "GenNum"))
    End Sub

    <Fact>
    Public Sub BTNfilter_ListsLodgedChequesOrV017()
        Seed()
        ' Both cheques lodged on 2026-12-14 are listed unselected, D1 first.
        Dim strRet() As String = Screen().FnCallFrmUIEvent(Req("F", FilterDetail("")), "BTNfilter", "onclick")
        Assert.Equal("-1", strRet(0))
        Dim strGrid As String = Col(strRet(1), "TBLCONTROL", "DataGrid1")
        Assert.StartsWith("<NewDataSet><ITEMDET Sel=""N"" OWClrDtlID=""D1""", strGrid)
        Assert.Contains("OWClrDtlID=""D2""", strGrid)
        ' Lodgement date 2026-12-13 matches nothing, so the answer is 0 with V017.
        Dim strNone() As String = Screen().FnCallFrmUIEvent(Req("F", FilterDetail("", "2026-12-13")), "BTNfilter", "onclick")
        Assert.Equal("0", strNone(0))
        Assert.Equal("V017", Codes(strNone(1)))
    End Sub

    <Fact>
    Public Sub BTNupdate_MarksOnlySelectedRowsAndQueuesForApproval()
        Seed()
        ' Row 0 is not selected: it must not be marked.
        Dim strGrid As String = "<NewDataSet><ITEMDET Sel=""N"" OWClrDtlID=""D1"" /><ITEMDET Sel=""Y"" OWClrDtlID=""D2"" /></NewDataSet>"
        Dim strRet() As String = Screen().FnCallFrmUIEvent(Req("MC", FilterDetail(strGrid)), "BTNupdate", "onclick")
        ' The update answers P001 and V563 together.
        Assert.Equal("P001,V563", Codes(strRet(1)))
        Dim dt As DataTable = TestDb.Query("SELECT OWClrDtlID, RtnStatus, GenNum FROM BRS_tOWClrEntrydtl ORDER BY OWClrDtlID")
        Assert.Equal("N", CStr(dt.Rows(0)("RtnStatus")))
        Assert.Equal("M", CStr(dt.Rows(1)("RtnStatus")))
        ' D2 is marked M under the GenNum the answer carries, and the returned grid no longer
        ' lists D1.
        Dim strGen As String = Col(strRet(1), "TBLCONTROL", "GenNum")
        Assert.Equal(strGen, CStr(dt.Rows(1)("GenNum")))
        Assert.DoesNotContain("D1", Col(strRet(1), "TBLCONTROL", "DataGrid1"))
        Dim dtUna As DataTable = TestDb.Query("SELECT KeyVal, Status FROM SAM_tUnAuth")
        ' The pending key ends with the new GenNum and 2026-12-15.
        Assert.Equal("2026-12-14|GeneralClearing|001|" & strGen & "|2026-12-15", CStr(dtUna.Rows(0)("KeyVal")))
    End Sub

    ' D1 is already marked under GenNum 7, so a grid with it selected fails: D2 is not kept marked.
    <Fact>
    Public Sub BTNupdate_FailedMarkingMarksAndQueuesNothing()
        Seed("M")
        Dim strGrid As String = "<NewDataSet><ITEMDET Sel=""Y"" OWClrDtlID=""D1"" /><ITEMDET Sel=""Y"" OWClrDtlID=""D2"" /></NewDataSet>"
        ' No code is answered, D2 stays N and nothing is queued, so the marking is all or nothing.
        Dim strRet() As String = Screen().FnCallFrmUIEvent(Req("MC", FilterDetail(strGrid)), "BTNupdate", "onclick")
        Assert.Equal("", Codes(strRet(1)))
        Assert.Equal("N", TestDb.Scalar("SELECT RtnStatus FROM BRS_tOWClrEntrydtl WHERE OWClrDtlID = 'D2'"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM SAM_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_AppliesReturnPostsLedgerAndDropsPending()
        Seed("M")
        ' Approval by CHECKER answers -1 with P003.
        Dim strRet() As String = Screen().FnSetToDB(ApproveReq("CHECKER"), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("P003", Codes(strRet(1)))
        Dim dr As DataRow = TestDb.Query("SELECT * FROM BRS_tOWClrEntrydtl WHERE OWClrDtlID = 'D1'").Rows(0)
        ' D1 is returned with the return date, the reason, the 150 charge, ledger posted and the
        ' approver.
        Assert.Equal("R|2026-12-15|Refer to drawer|150|Y|CHECKER", String.Join("|", dr("RtnStatus"), dr("ReturnDate"), dr("ReturnReason"), dr("ReturnCharge"), dr("LdgrPosted"), dr("LstApprvdBy")))
        ' Ledger rows dated with the lodgement day follow the four legs in SlNo order: 5000 for
        ' the cheque, then 150 for the charge.
        Dim dtL As DataTable = TestDb.Query("SELECT DrCr || AcctID || '=' || Amount AS E FROM BRS_tClrLdgr WHERE TxnDate = '2026-12-14' ORDER BY SlNo")
        Assert.Equal("DA1=5000,CGLCLR=5000,DA1=150,CGLCHG=150", String.Join(",", dtL.Rows.Cast(Of DataRow).Select(Function(r) r("E"))))
        Assert.Equal(0, TestDb.Query("SELECT * FROM SAM_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_OldChequeAnswersV007WithCaptionAndChangesNothing()
        Seed("M")
        ' Cheque date 2026-03-01 fails the >= 2026-06-15 rule. The answer is 0 with V007 in the
        ' caption wording, D1 stays M and the pending entry stays P.
        Dim strRet() As String = Screen().FnSetToDB(ApproveReq("CHECKER", "2026-03-01"), False)
        Assert.Equal("0", strRet(0))
        Assert.Equal("V007", Codes(strRet(1)))
        Assert.Contains("Cheque Date must be within six months from current date.", strRet(1))
        Assert.Equal("M", TestDb.Scalar("SELECT RtnStatus FROM BRS_tOWClrEntrydtl WHERE OWClrDtlID = 'D1'"))
        Assert.Equal("P", TestDb.Scalar("SELECT Status FROM SAM_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RtnListItem_ReturnsThePurposesItems()
        Seed()
        TestDb.Exec("INSERT INTO SAM_tListItem (Purpose, ItemCode, ItemDesc) VALUES ('RTNRSN','R01','Insufficient funds')")
        ' The list comes back as element XML carrying ItemCode.
        Dim strRet As String = Screen().FnRtnListItem("RTNRSN", Req("N", "<TBLCONTROL />"))
        Assert.Contains("<ItemCode>R01</ItemCode>", strRet)
    End Sub

    <Theory>
    <InlineData("MAKER", "P", "P014")>
    <InlineData("CHECKER", "A", "P009")>
    <InlineData("CHECKER", "", "P007")>
    Public Sub Approve_UnapprovableAnswersFnApprovesMessageAndChangesNothing(ByVal strUsrID As String, ByVal strUnaStatus As String, ByVal strCode As String)
        Seed("M")
        Dim strReq As String = ApproveReq(strUsrID)
        ' After ApproveReq has queued the entry, it is set to the given status, or deleted when
        ' that status is empty; the DELETE ignores @p0. MAKER on P draws P014, status A draws P009
        ' and no pending row draws P007.
        TestDb.Exec(If(strUnaStatus = "", "DELETE FROM SAM_tUnAuth", "UPDATE SAM_tUnAuth SET Status = @p0"), strUnaStatus)
        Dim strRet() As String = Screen().FnSetToDB(strReq, False)
        ' Each case leaves D1 marked and the ledger empty.
        Assert.Equal(strCode, Codes(strRet(1)))
        Assert.Equal("M", TestDb.Scalar("SELECT RtnStatus FROM BRS_tOWClrEntrydtl WHERE OWClrDtlID = 'D1'"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM BRS_tClrLdgr").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ReturnNotMarkedAnswersE001AndRollsBackTheApproval()
        ' D1 is not waiting under GenNum 7 (still lodged), so the return mark fails after FnApprove.
        Seed("N")
        ' The approval is refused with E001, the pending entry is still P and no ledger rows are
        ' written.
        Dim strRet() As String = Screen().FnSetToDB(ApproveReq("CHECKER"), False)
        Assert.Equal("0", strRet(0))
        Assert.Equal("E001", Codes(strRet(1)))
        Assert.Equal("P", TestDb.Scalar("SELECT Status FROM SAM_tUnAuth"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM BRS_tClrLdgr").Rows.Count)
    End Sub
End Class
