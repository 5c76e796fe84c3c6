Imports WELNONO.BRS_OM

''' <summary>
''' Deposit details screens: OM_BillsDepDetls and OM_BillsDepDetls_BRS, called as the
''' host calls them, on bills received seeded per test.
''' </summary>
Public Class DepositDetailsTests
    ''' <summary>
    ''' Menu id that links the SAM_tMnuAuth row, every request and the SAM_tUnAuth queries, so a
    ''' queued entry can only be found under this value.
    ''' </summary>
    Private Const Mnu As String = "BM4"

    Public Sub New()
        ' xUnit builds a new instance for each test, so each test starts from a fresh database
        ' with the same seed rows.
        TestDb.Fresh()
        ' B1 and B2 belong to branch 001 and are dated on or before the requests' UptoDate. B3 is
        ' dated after it and B4 belongs to branch 002. These are the rows the M fetches are
        ' expected to leave out. Deposited starts empty on all four.
        TestDb.Exec("INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt, DrawnBnk, Deposited) VALUES " &
                    "('B1','001','P1','A1','100001','2026-12-10','5000','SBI',''), ('B2','001','P1','A1','100002','2026-12-11','7000','SBI',''), " &
                    "('B3','001','P1','A1','100003','2026-12-20','9000','SBI',''), ('B4','002','P1','A1','200001','2026-12-10','1000','HDFC','')")
        ' Only B1 and B2 get account links (C1 and C2). FetchH and the UI event tests read these
        ' back through hdnaccdet.
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType, AcctRealzAmt) VALUES " &
                    "('001','B1','C1','SB1','SB','1','Collection','5000'), ('001','B2','C2','SB1','SB','1','Collection','7000')")
        ' AuthReqd 'Y' makes an MC save queue its entries in SAM_tUnAuth for a checker.
        ' SaveMC_WithoutChecker_WritesBillsAndLinksAtOnce turns this to 'N'.
        TestDb.Exec("INSERT INTO SAM_tMnuAuth (MnuId, AuthReqd) VALUES (@p0, 'Y')", Mnu)
    End Sub

    ''' <summary>A grid of ITEMDET rows, each given as "col=val;col=val".</summary>
    Private Shared Function Grid(ByVal ParamArray strRows() As String) As String
        ' Each row string becomes one ITEMDET element with one attribute per pair. For example,
        ' Grid("Brdid=B1", "Brdid=B2") gives two elements, each with a Brdid attribute.
        Dim sb As New Text.StringBuilder("<NewDataSet>")
        For Each strRow As String In strRows
            sb.Append("<ITEMDET")
            For Each strPair As String In strRow.Split(";"c)
                ' ';' separates pairs and '=' separates name from value, so a value containing
                ' either is split apart. Only arr(1) is kept.
                Dim arr() As String = strPair.Split("="c)
                ' Only the value goes through Esc; the attribute name is written as given.
                sb.Append(" " & arr(0) & "=""" & Esc(arr(1)) & """")
            Next
            sb.Append(" />")
        Next
        Return sb.Append("</NewDataSet>").ToString()
    End Function

    ''' <summary>
    ''' One grid row with a fixed amount and a deposit date equal to the request's DtOfDep. Passing
    ''' "No" for strDeposited gives a row that the MC save leaves unsaved and unqueued.
    ''' </summary>
    Private Shared Function Bill(ByVal strBRDID As String, ByVal strInstrNo As String, Optional ByVal strDeposited As String = "Yes") As String
        Return "BRDID=" & strBRDID & ";InstrNo=" & strInstrNo & ";DrawnBnk=SBI;InstrAmt=5000;InstrDepDt=2026-12-15;Deposited=" & strDeposited & ";OprType=Collection"
    End Function

    Private Shared Function Req(ByVal strOprtn As String, Optional ByVal strGrid As String = "", Optional ByVal strMulti As String = "", Optional ByVal strUsr As String = "MAKER",
                                Optional ByVal strLinks As String = "", Optional ByVal strFrmTo As String = "", Optional ByVal strHdu As String = "B1") As String
        ' The appended "|" guarantees two elements. "" gives {"", ""}, so both branch bounds are
        ' empty, and "001|002" gives {"001", "002", ""}.
        Dim arrFT() As String = (strFrmTo & "|").Split("|"c)
        ' The grids are embedded as attribute values, so they pass through Esc. The
        ' BRS_tInstrAcctLink element is always B1/C1. Any user other than MAKER gets a timestamp
        ' one hour later, so checker actions come after the maker's save.
        Return TestDb.Request(strOprtn, Mnu,
            "<BRS_tBillsReceivDet BrID=""001"" BRSPrdId=""P1"" BRSAcctID=""A1"" FrmBrID=""" & arrFT(0) & """ ToBrID=""" & arrFT(1) & """ />" &
            "<TBLCONTROL OpBrID="""" UptoDate=""2026-12-15"" DtOfDep=""2026-12-15"" DataGrid1=""" & Esc(strGrid) & """ GrdActDet_GrdXml=""" & Esc(strLinks) & """ Multiselect=""" & Esc(strMulti) & """ />" &
            "<TBLCONTROLDEF HDU_PK_ID=""" & strHdu & """ /><BRS_tInstrAcctLink BrID=""001"" BRDID=""B1"" AcctID=""C1"" />",
            strUsr, "001", "2026-12-15", If(strUsr = "MAKER", "2026-12-15 10:00:00", "2026-12-15 11:00:00"))
    End Function

    Private Shared Function Ids(ByVal dt As DataTable) As String
        ' Joins BRDID in row order, for example "B1,B2", so the assertions check both membership
        ' and order.
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("BRDID"))))
    End Function

    ''' <summary>
    ''' objScr is Object, so the call is late-bound and either screen class can be passed. B1 is
    ''' sent deposited and B2 as "No", leaving exactly one pending entry, keyed "001|B1".
    ''' </summary>
    Private Shared Function SaveMC(Optional ByVal objScr As Object = Nothing) As String()
        If objScr Is Nothing Then objScr = New OM_BillsDepDetls()
        Return objScr.FnSetToDB(Req("MC", Grid(Bill("B1", "100001"), Bill("B2", "100002", "No"))), False)
    End Function

    ' ---- one test per job ----

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub InitPage_DefaultsBranchesAndDepositDate(ByVal strScreen As String)
        ' The request sends BrID, OpBrID and DtOfDep empty, with login branch 007. InitPage is
        ' expected to fill them from the login branch and date.
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnInitPage(TestDb.Request("N", Mnu, "<BRS_tBillsReceivDet BrID="""" /><TBLCONTROL OpBrID="""" DtOfDep="""" />", "MAKER", "007", "2026-12-14"), False)
        Assert.Equal("-1", strRet(0))
        Assert.Contains("<BRS_tBillsReceivDet BrID=""007"" />", strRet(1))
        Assert.Contains("OpBrID=""007"" DtOfDep=""2026-12-14""", strRet(1))
    End Sub

    <Fact>
    Public Sub FetchM_ListsBillsWaitingForDeposit()
        Dim strRet() As String = New OM_BillsDepDetls().FnFetchFrmDB(Req("M"), False)
        Assert.Equal("-1", strRet(0))
        Dim dt As DataTable = GridOf(strRet(1))
        ' B3 is dated after UptoDate, B4 belongs to another branch.
        Assert.Equal("B1,B2", Ids(dt))
        ' The first row's InstrDepDt is expected to be the request's deposit date, and its OprType
        ' comes from B1's link row.
        Assert.Equal("2026-12-15|Collection", CStr(dt.Rows(0)("InstrDepDt")) & "|" & CStr(dt.Rows(0)("OprType")))
    End Sub

    <Fact>
    Public Sub FetchV_ListsTheDepositedBills()
        ' B1 is listed after the save even though its entry is still pending. B2 is absent because
        ' it was sent as "No".
        SaveMC()
        Dim strRet() As String = New OM_BillsDepDetls().FnFetchFrmDB(Req("V"), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("B1", Ids(GridOf(strRet(1))))
    End Sub

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub FetchH_ShowsTheBillWithItsAccounts(ByVal strScreen As String)
        ' HDU_PK_ID picks the bill. B2 is used so the link row read back (C2) differs from the
        ' fixed B1/C1 element in the request.
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnFetchFrmDB(Req("H", strHdu:="B2"), False)
        Assert.Equal("-1", strRet(0))
        Dim dt As DataTable = GridOf(strRet(1))
        Assert.Equal("B2", Ids(dt))
        Assert.Contains("AcctID=""C2""", CStr(dt.Rows(0)("hdnaccdet")))
    End Sub

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub FetchU_LoadsThePendingEntryWithItsBills(ByVal strScreen As String)
        SaveMC()
        ' The queue key is branch and BRDID joined by "|".
        Dim strPK As String = TestDb.Scalar("SELECT PK_ID FROM SAM_tUnAuth WHERE KeyVal = '001|B1'")
        ' The checker passes the pending row's PK_ID through Multiselect to load that entry.
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnFetchFrmDB(Req("U", strMulti:=Grid("PK_ID=" & strPK), strUsr:="CHECKER"), False)
        Assert.Equal("-1", strRet(0))
        Dim dt As DataTable = GridOf(strRet(1))
        Assert.Equal("B1", Ids(dt))
        Assert.Equal("Yes|Collection", CStr(dt.Rows(0)("Deposited")) & "|" & CStr(dt.Rows(0)("OprType")))
    End Sub

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub UIEvent_LoadsSelectedBillsAndTheirPendingEntries(ByVal strScreen As String)
        SaveMC()
        ' A second pick on the same screen object reads its own bills, not the first call's.
        Dim objScr As Object = TestDb.NewScreen(strScreen)
        ' This first call is kept so that the second one shows whether rows from an earlier call
        ' on the same object leak into the result.
        objScr.FnCallFrmUIEvent(Req("M", strMulti:=Grid("Brdid=B1", "Brdid=B2")), "Multiselect", "onchange", False)
        Dim strRet() As String = objScr.FnCallFrmUIEvent(Req("M", strMulti:=Grid("Brdid=B1", "Brdid=B2")), "Multiselect", "onchange", False)
        Assert.Equal("-1", strRet(0))
        Dim dt As DataTable = GridOf(strRet(1))
        ' The pending entry of B1 is appended after the stored bills, which stay as they are.
        Assert.Equal("B1,B2,B1", Ids(dt))
        ' Row 1 is B2, with its own instrument number and C2 link, so each stored bill keeps its
        ' own data.
        Assert.Equal("100002", CStr(dt.Rows(1)("InstrNo")))
        Assert.Contains("AcctID=""C2""", CStr(dt.Rows(1)("hdnaccdet")))
    End Sub

    ' The selected bills are no longer in the table: the grid is built from the pending entries
    ' of B1 and B2 alone, whichever selected rows have none; with none pending the screen comes
    ' back as sent.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub UIEvent_BillsGone_BuildsTheGridFromThePendingEntries(ByVal strScreen As String)
        ' Both bills are saved as deposited, so both have pending entries before the bill table is
        ' emptied.
        Dim strSave() As String = TestDb.NewScreen(strScreen).FnSetToDB(Req("MC", Grid(Bill("B1", "100001"), Bill("B2", "100002"))), False)
        Assert.Equal("-1", strSave(0))
        TestDb.Exec("DELETE FROM BRS_tBillsReceivDet")
        ' B9 and B8 have neither a bill nor an entry, so they add nothing. The grid holds B1 and
        ' B2 only, in their order of selection.
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnCallFrmUIEvent(Req("M", strMulti:=Grid("Brdid=B9", "Brdid=B1", "Brdid=B8", "Brdid=B2")), "Multiselect", "onchange", False)
        Assert.Equal("B1,B2", Ids(GridOf(strRet(1))))
        ' With no pending entry for any selected row, the request's header values, such as
        ' BRSAcctID, are expected back unchanged.
        strRet = TestDb.NewScreen(strScreen).FnCallFrmUIEvent(Req("M", strMulti:=Grid("Brdid=B9")), "Multiselect", "onchange", False)
        Assert.Equal("A1", TestDb.Col(strRet(1), "BRS_tBillsReceivDet", "BRSAcctID"))
    End Sub

    <Fact>
    Public Sub SaveMC_QueuesEachDepositedBillForApproval()
        Dim strRet() As String = SaveMC()
        Assert.Equal("-1", strRet(0))
        ' TestDb.Codes pulls the message code out of the returned XML.
        Assert.Equal("P006", TestDb.Codes(strRet(1)))
        ' B2 is not marked deposited: neither saved nor queued.
        Assert.Equal("001|B1", TestDb.Scalar("SELECT group_concat(KeyVal) FROM SAM_tUnAuth WHERE MnuId = @p0 AND Status = 'P'", Mnu))
        ' Deposited and InstrDepDt are written to the bill at save time, before any approval.
        Assert.Equal("Yes|2026-12-15", TestDb.Scalar("SELECT Deposited || '|' || InstrDepDt FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
        Assert.Equal("", TestDb.Scalar("SELECT Deposited FROM BRS_tBillsReceivDet WHERE BRDID = 'B2'"))
    End Sub

    <Fact>
    Public Sub Approve_AppliesTheDepositAndClearsTheQueue()
        SaveMC()
        ' The approval runs as CHECKER, a different user from the maker, with the later timestamp.
        Dim strRet() As String = New OM_BillsDepDetls().FnSetToDB(Req("A", Grid(Bill("B1", "100001")), strUsr:="CHECKER"), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("P003", TestDb.Codes(strRet(1)))
        Assert.Equal("Y|N|CHECKER", TestDb.Scalar("SELECT RealzApprove || '|' || RealzReject || '|' || RealzLstApprvdBy FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
        ' Approval removes the entry from the queue entirely rather than changing its status.
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
    End Sub

    ' B1 saved by MAKER and B2 by CHECKER: CHECKER's approval of both cannot take B2, so it applies
    ' to neither.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub Approve_WithAnEntryOfTheChecker_AppliesToNone(ByVal strScreen As String)
        ' The first two saves are made by different users, so each entry has a different maker.
        TestDb.NewScreen(strScreen).FnSetToDB(Req("MC", Grid(Bill("B1", "100001"))), False)
        TestDb.NewScreen(strScreen).FnSetToDB(Req("MC", Grid(Bill("B2", "100002")), strUsr:="CHECKER"), False)
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnSetToDB(Req("A", Grid(Bill("B1", "100001"), Bill("B2", "100002")), strUsr:="CHECKER"), False)
        ' Because the approval includes the checker's own entry, it applies to neither bill and
        ' returns "0".
        Assert.Equal("0", strRet(0))
        ' IFNULL maps a never-set RealzApprove to 'N', so an untouched bill reads 'N'.
        Assert.Equal("N,N", TestDb.Scalar("SELECT group_concat(IFNULL(RealzApprove, 'N')) FROM BRS_tBillsReceivDet WHERE BRDID IN ('B1', 'B2')"))
        Assert.Equal("001|B1=P,001|B2=P", TestDb.Scalar("SELECT group_concat(KeyVal || '=' || Status) FROM SAM_tUnAuth"))
    End Sub

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub Reject_DropsTheEntryAndMarksTheBillRejected(ByVal strScreen As String)
        SaveMC(TestDb.NewScreen(strScreen))
        ' The link grid's branch and BRDID columns carry the BRS_tInstrAcctLink suffix. The
        ' rejected entry is matched on these together with AcctID.
        Dim strLinks As String = Grid("BRID_BRS_tInstrAcctLink=001;BRDID_BRS_tInstrAcctLink=B1;AcctID=C1")
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnSetToDB(Req("R", Grid(Bill("B1", "100001")), strUsr:="CHECKER", strLinks:=strLinks), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("P004", TestDb.Codes(strRet(1)))
        ' The account grid comes back with the rejected entry.
        Assert.Equal("C1", CStr(GridOf(strRet(1), "GrdActDet_GrdXml").Rows(0)("AcctID")))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
        Assert.Equal("N|Y", TestDb.Scalar("SELECT RealzApprove || '|' || RealzReject FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
        ' A rejected deposit is listed again for entry.
        Assert.Equal("B1,B2", Ids(GridOf(New OM_BillsDepDetls().FnFetchFrmDB(Req("M"), False)(1))))
    End Sub

    ' B1's entry was approved already: CHECKER's later reject of it finds nothing pending, so it
    ' answers 0 and B1 stays approved.
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub Reject_OfAnEntryNoLongerPending_ChangesNothing(ByVal strScreen As String)
        SaveMC(TestDb.NewScreen(strScreen))
        ' The approval empties the queue, so the reject that follows finds no pending entry for
        ' B1.
        TestDb.NewScreen(strScreen).FnSetToDB(Req("A", Grid(Bill("B1", "100001")), strUsr:="CHECKER"), False)
        Dim strLinks As String = Grid("BRID_BRS_tInstrAcctLink=001;BRDID_BRS_tInstrAcctLink=B1;AcctID=C1")
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnSetToDB(Req("R", Grid(Bill("B1", "100001")), strUsr:="CHECKER", strLinks:=strLinks), False)
        Assert.Equal("0", strRet(0))
        Assert.Equal("Y|N", TestDb.Scalar("SELECT RealzApprove || '|' || RealzReject FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
    End Sub

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub RtnListItem_ListsThePurposeItems(ByVal strScreen As String)
        TestDb.Exec("INSERT INTO SAM_tListItem (Purpose, ItemCode, ItemDesc) VALUES ('DEPST', 'Yes', 'Deposited')")
        ' The second argument is empty; only the purpose selects the items.
        Dim strRet As String = TestDb.NewScreen(strScreen).FnRtnListItem("DEPST", "")
        Assert.Contains("<ItemCode>Yes</ItemCode>", strRet)
    End Sub

    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub TaskGroup_AppendsAControlRow(ByVal strScreen As String)
        ' TaskRow already holds one TBLOMTASK row. With IsNewDataRow:=True a second row is
        ' appended, which is why Rows(1) is read.
        Dim dsTask As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS("<NewDataSet>" & TaskRow & "</NewDataSet>")
        Call TestDb.NewScreen(strScreen).FnTaskGroup(dsTask, "DataGrid1", "Y"c, "N"c, FocusToCtlID:="DtOfDep", IsNewDataRow:=True)
        Dim dr As DataRow = dsTask.Tables("TBLOMTASK").Rows(1)
        ' READONLY is expected empty because FnTaskGroup is not given a value for it.
        Assert.Equal("DataGrid1|Y|N||DtOfDep", String.Join("|", New String() {CStr(dr("CTLID")), CStr(dr("ENABLE")), CStr(dr("VISIBLE")), CStr(dr("READONLY")), CStr(dr("FOCUSTOCTRL"))}))
    End Sub

    ' ---- the branches FnSetToDB rests on ----

    <Fact>
    Public Sub FetchV_NothingDeposited_V017()
        ' No save has been made, so no bill is deposited and the V fetch answers "0".
        Dim strRet() As String = New OM_BillsDepDetls_BRS().FnFetchFrmDB(Req("V"), False)
        Assert.Equal("0", strRet(0))
        Assert.Equal("V017", TestDb.Codes(strRet(1)))
    End Sub

    <Fact>
    Public Sub FetchM_StatusCheckFails_ReturnsItsMessage()
        ' The request's UptoDate is later than RuleValue, so this '<=' rule for operation M does
        ' not hold. The fetch returns its MsgCode and an empty grid.
        TestDb.Exec("INSERT INTO SAM_tBRRule (MnuId, Oprtn, RuleNo, TblName, ColName, Operator, RuleValue, MsgCode) VALUES (@p0, 'M', 1, 'TBLCONTROL', 'UptoDate', '<=', '2026-12-01', 'V007')", Mnu)
        Dim strRet() As String = New OM_BillsDepDetls().FnFetchFrmDB(Req("M"), False)
        Assert.Equal("1", strRet(0))
        Assert.Equal("V007", TestDb.Codes(strRet(1)))
        Assert.Equal(0, GridOf(strRet(1)).Rows.Count)
    End Sub

    ''' <summary>A pending entry of another branch: P010 comes back with the screen as sent, not an empty one.</summary>
    <Theory>
    <InlineData("BRS_OM.OM_BillsDepDetls")>
    <InlineData("BRS_OM.OM_BillsDepDetls_BRS")>
    Public Sub FetchM_PendingOfAnotherBranch_P010WithTheScreen(ByVal strScreen As String)
        ' The pending key is branch, product, account and UptoDate, matching this request's
        ' header, but it is stored under branch 002.
        TestDb.Exec("INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId) VALUES (@p0, '001|P1|A1|2026-12-15', '002')", Mnu)
        Dim strRet() As String = TestDb.NewScreen(strScreen).FnFetchFrmDB(Req("M"), False)
        ' "6" with P010 is the result expected when the request's header is already pending under
        ' another branch.
        Assert.Equal("6|P010", strRet(0) & "|" & TestDb.Codes(strRet(1)))
        Assert.Contains("BRSAcctID=""A1""", strRet(1))
    End Sub

    <Fact>
    Public Sub BRS_FetchM_CoversTheBranchRange()
        ' FrmBrID..ToBrID brings in branch 002's B4. B3 is still left out by its date.
        Dim strRet() As String = New OM_BillsDepDetls_BRS().FnFetchFrmDB(Req("M", strFrmTo:="001|002"), False)
        Assert.Equal("B1,B2,B4", Ids(GridOf(strRet(1))))
    End Sub

    <Fact>
    Public Sub SaveMC_DuplicateCheque_SavesNothing()
        ' B3 is neither deposited nor within UptoDate, yet its instrument number is enough to make
        ' B1's save count as a duplicate.
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET InstrNo = '555' WHERE BRDID = 'B3'")
        Dim strRet() As String = New OM_BillsDepDetls_BRS().FnSetToDB(Req("MC", Grid(Bill("B1", "555"))), False)
        Assert.Equal("0", strRet(0))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
        Assert.Equal("", TestDb.Scalar("SELECT Deposited FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
    End Sub

    <Fact>
    Public Sub SaveMC_WithoutChecker_WritesBillsAndLinksAtOnce()
        ' With no checker required, the save writes directly: RealzLstApprvdBy becomes 'Auto' on
        ' the bill, and the link rows are approved under the maker's name.
        TestDb.Exec("UPDATE SAM_tMnuAuth SET AuthReqd = 'N'")
        Dim strLinks As String = Grid("BRID_BRS_tInstrAcctLink=001;BRDID_BRS_tInstrAcctLink=B1;AcctID=C1")
        Dim strRet() As String = New OM_BillsDepDetls().FnSetToDB(Req("MC", Grid(Bill("B1", "100001")), strLinks:=strLinks), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
        Assert.Equal("Yes|Auto", TestDb.Scalar("SELECT Deposited || '|' || RealzLstApprvdBy FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
        Assert.Equal("Y|MAKER", TestDb.Scalar("SELECT RealzApprove || '|' || RealzLstModBy FROM BRS_tInstrAcctLink WHERE BRDID = 'B1'"))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMaker_ChangesNothing()
        SaveMC()
        ' Req defaults to MAKER, the user who saved the entry.
        Dim strRet() As String = New OM_BillsDepDetls().FnSetToDB(Req("A", Grid(Bill("B1", "100001"))), False)
        Assert.Equal("0", strRet(0))
        ' EndsWith is used because other codes may come before P014 in the message.
        Assert.EndsWith("P014", TestDb.Codes(strRet(1)))
        Assert.Equal("P", TestDb.Scalar("SELECT Status FROM SAM_tUnAuth WHERE KeyVal = '001|B1'"))
        Assert.Equal("", TestDb.Scalar("SELECT IFNULL(RealzApprove, '') FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
    End Sub

    <Fact>
    Public Sub BRS_SaveApprove_RunsTheMakerCheckerRound()
        ' SaveMC with this object runs the MC save through OM_BillsDepDetls_BRS instead of the
        ' default screen.
        Assert.Equal("-1", SaveMC(New OM_BillsDepDetls_BRS())(0))
        Dim strRet() As String = New OM_BillsDepDetls_BRS().FnSetToDB(Req("A", Grid(Bill("B1", "100001")), strUsr:="CHECKER"), False)
        Assert.Equal("P003", TestDb.Codes(strRet(1)))
        Assert.Equal("Y", TestDb.Scalar("SELECT RealzApprove FROM BRS_tBillsReceivDet WHERE BRDID = 'B1'"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
    End Sub
End Class
