''' <summary>
''' The bills status screens (OM_BillsRecStat, _CCC, _EMP on bills received BM2, OM_BillsPayStat on
''' bills payable BM3) as the host calls them: one test per job, then the maker-checker branches and
''' the checks FnSetToDB rests on.
''' </summary>
Public Class BillsStatusTests
    ''' <summary>
    ''' Screen type names handed to NewScreen. The _CCC and _EMP variants are Rec with a suffix, so
    ''' every comparison with Pay treats them as received-bill screens.
    ''' </summary>
    Private Const Rec As String = "BRS_OM.OM_BillsRecStat"
    Private Const Pay As String = "BRS_OM.OM_BillsPayStat"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts from a fresh database seeded
    ''' here. The seed holds received bills 1 to 3 on branch 001, product BP1, account A1 and
    ''' company C1, each for 5000 with Status '0'. It also holds payable bills 11 and 12, and
    ''' account links for bills 1 and 11 only. The tests read Status '0' as unposted and '1' as
    ''' posted.
    ''' </summary>
    Public Sub New()
        TestDb.Fresh()
        ' Bills 1 and 2 deposited up to 2026-12-15, bill 3 after; bill 1 has an account link.
        For Each strBill As String In {"'1','100001','2026-12-10','SBI'", "'2','100002','2026-12-12','HDFC'", "'3','100003','2026-12-20','SBI'"}
            ' The loop string fills the first four columns (BRDID, InstrNo, InstrDepDt, DrawnBnk)
            ' and the rest are shared, so the three bills differ only in number, cheque, deposit
            ' date and bank.
            TestDb.Exec("INSERT INTO BRS_tBillsReceivDet (BRDID, InstrNo, InstrDepDt, DrawnBnk, BrID, BRSPrdId, BRSAcctID, AccountName, CMPID, InstrAmt, DrawnBr, Status) VALUES (" & strBill & ", '001', 'BP1', 'A1', 'Ravi', 'C1', '5000', 'MAIN', '0')")
        Next
        ' SB10 is the account that the fetch and event tests look for in the hdnaccdet column of
        ' bill 1.
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType, AcctRealzAmt) VALUES ('001', '1', 'SB10', 'SB', 'SB', 'OP1', 'Credit', '5000')")
        ' Payable bill 11 is for 1200 and is linked below to account CA20, which the pay tests
        ' look for in hdnaccdet.
        TestDb.Exec("INSERT INTO BRS_tBillsPayableDet (BRDID, BrID, BRSPrdId, BRSAcctID, AccountName, InstrNo, InstrDt, InstrAmt, IssuedBnk, IssuedBr, Status) VALUES ('11', '001', 'PP1', 'B1', 'Asha', '200001', '2026-12-05', '1200', 'SBI', 'MAIN', '0')")
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BrID, BRDID, AcctID, PrdID, PrdType, OprtnId, OprType, AcctRealzAmt) VALUES ('001', '11', 'CA20', 'CA', 'CA', 'OP2', 'Debit', '1200')")
        ' Bill 12 payable has no account link.
        TestDb.Exec("INSERT INTO BRS_tBillsPayableDet (BRDID, BrID, BRSPrdId, BRSAcctID, AccountName, InstrNo, InstrDt, InstrAmt, IssuedBnk, IssuedBr, Status) VALUES ('12', '001', 'PP1', 'B1', 'Asha', '200002', '2026-12-06', '800', 'SBI', 'MAIN', '0')")
    End Sub

    ' ---- requests ----

    Private Shared Function Row(ByVal strTag As String, ByVal ParamArray Cols() As String) As String
        ' Cols are name and value pairs in turn, e.g. Row("Table", "Brdid", "1") stands for one
        ' Table element whose Brdid is 1; every call passes an even count.
        Return "<" & strTag & Attrs(Cols) & " />"
    End Function

    Private Shared Function Grid(ByVal ParamArray Rows() As String) As String
        ' Grid rows sit under a NewDataSet root; with no rows the grid is just the empty root.
        Return "<NewDataSet>" & String.Join("", Rows) & "</NewDataSet>"
    End Function

    Private Shared Function Link(ByVal strBRDID As String, ByVal strAcct As String) As String
        ' The account grid always says Credit and 5000, whatever the bill. RecDetail uses it as
        ' the default account grid, and PayBill nests it in hdnaccdet.
        Return Grid(Row("ITEMDET", "BRID_BRS_tInstrAcctLink", "001", "BRDID_BRS_tInstrAcctLink", strBRDID, "AcctID", strAcct, "OprType", "Credit", "AcctRealzAmt", "5000"))
    End Function

    ''' <summary>A received bill of the grid with the status the user gives it.</summary>
    Private Shared Function Bill(ByVal strBRDID As String, ByVal strInstrNo As String, Optional ByVal strDepDt As String = "2026-12-10", Optional ByVal strBnk As String = "SBI") As String
        ' Every grid bill is 5000 and Realised on 2026-12-15. The default deposit date and bank
        ' are those seeded for bill 1, so other bills must pass their own to match the table.
        Return Row("ITEMDET", "BRDID", strBRDID, "BRSPrdId", "BP1", "BRSAcctID", "A1", "AccountName", "Ravi", "InstrNo", strInstrNo, "InstrDepDt", strDepDt, "InstrAmt", "5000", "DrawnBnk", strBnk, "DrawnBr", "MAIN", "Instrstat", "Realised", "InstrStatDt", "2026-12-15")
    End Function

    ''' <summary>The screen data of a received-bills screen (the _CCC range and _EMP company included).</summary>
    Private Shared Function RecDetail(Optional ByVal strGrid As String = "", Optional ByVal strValueDate As String = "2026-12-15", Optional ByVal strMulti As String = "", Optional ByVal strActs As String = "", Optional ByVal strPK As String = "1") As String
        ' UptoDate is fixed at 2026-12-15, so bills 1 and 2 (deposited 10 and 12 December) fall
        ' inside it and bill 3 (20 December) falls after; hence the "1,2" of the M fetch. The
        ' default value date equals UptoDate, while 2026-12-09 lies before bill 1's deposit on
        ' 2026-12-10. An empty strActs falls back to bill 1's SB10 link.
        Return Row("BRS_tBillsReceivDet", "BrID", "001", "BRSPrdId", "BP1", "BRSAcctID", "A1", "UptoDate", "2026-12-15", "FrmBrID", "001", "ToBrID", "009", "CMPID", "C1", "Valuedate", strValueDate) &
               Row("TBLCONTROL", "UptoDate", "2026-12-15", "ValueDate", strValueDate, "FromDate", "2026-12-01", "ToDate", "2026-12-31", "DataGrid1", strGrid, "Multiselect", strMulti, "GrdActDet_GrdXml", If(strActs = "", Link("1", "SB10"), strActs)) &
               Row("TBLCONTROLDEF", "HDU_PK_ID", strPK) & Row("BRS_tInstrAcctLink", "BRDID", "")
    End Function

    Private Shared Function PayDetail(Optional ByVal strGrid As String = "", Optional ByVal strMulti As String = "") As String
        ' Unlike RecDetail, the pay detail has no UptoDate or value date, an empty account grid
        ' and a fixed HDU_PK_ID of 11.
        Return Row("BRS_tBillsPayableDet", "BrID", "001", "BRSPrdId", "PP1", "BRSAcctID", "B1") &
               Row("TBLCONTROL", "FromDate", "2026-12-01", "ToDate", "2026-12-31", "OprBrID", "", "GrdPayDet_GrdXml", strGrid, "GrdAccDet_GrdXml", "", "Multiselect", strMulti) &
               Row("TBLCONTROLDEF", "HDU_PK_ID", "11")
    End Function

    ''' <summary>The screen saving bill 1 realised, and bill 11 paid.</summary>
    Private Shared Function RecSave() As String
        Return RecDetail(Grid(Bill("1", "100001")))
    End Function

    Private Shared Function PaySave() As String
        ' Bill 11 is sent paid, carrying its CA20 account grid. RecSave and PaySave build a new
        ' request on each call, so repeated saves send identical screens.
        Return PayDetail(Grid(PayBill("11", "200001")))
    End Function

    ''' <summary>A payable bill of the grid, paid.</summary>
    Private Shared Function PayBill(ByVal strBRDID As String, ByVal strInstrNo As String) As String
        ' Every payable grid row is 1200 and Paid on 2026-12-15, and it nests a one-row account
        ' grid for CA20 inside hdnaccdet, whatever bill it is for.
        Return Row("ITEMDET", "BRDID", strBRDID, "InstrNo", strInstrNo, "InstrDt", "2026-12-05", "InstrAmt", "1200", "IssuedBnk", "SBI", "IssuedBr", "MAIN", "InstrStat", "Paid", "InstrStatDt", "2026-12-15", "hdnaccdet", Link(strBRDID, "CA20"))
    End Function

    ''' <summary>FnCallFrmUIEvent as the host calls it when the selection changes.</summary>
    Private Shared Function UIEvent(ByVal strScreen As String, ByVal strDetail As String) As String()
        ' A new screen object is made on each call, so no state carries over between events. The
        ' operation is E, the control Multiselect and the event change.
        Return NewScreen(strScreen).FnCallFrmUIEvent(TestDb.Request("E", Mnu(strScreen), strDetail), "Multiselect", "change", False)
    End Function

    Private Shared Function Mnu(ByVal strScreen As String) As String
        ' Only Pay maps to BM3. The three received screens share BM2, so NoChecker and rule rows
        ' for BM2 reach all of them and never the pay screen.
        Return If(strScreen = Pay, "BM3", "BM2")
    End Function

    ''' <summary>FnSetToDB as the host calls it after the user confirmed.</summary>
    Private Shared Function SetToDB(ByVal strScreen As String, ByVal strOprtn As String, ByVal strDetail As String, Optional ByVal strUsr As String = "MAKER") As String()
        ' True is the call made after confirmation: WithoutOverride passes False and gets P002
        ' with nothing written. The user defaults to MAKER, and approvals pass CHECKER; passing
        ' MAKER again is the same-user case that draws P014.
        Return NewScreen(strScreen).FnSetToDB(TestDb.Request(strOprtn, Mnu(strScreen), strDetail, strUsr), True)
    End Function

    ''' <summary>A column of a grid held in TBLCONTROL of a response, joined over its rows.</summary>
    Private Shared Function GridCol(ByVal strResponse As String, ByVal strGridCol As String, ByVal strCol As String) As String
        ' Values come in grid row order joined by commas, so two rows give "1,2" and an empty grid
        ' gives "".
        Return String.Join(",", GridOf(strResponse, strGridCol).Rows.Cast(Of DataRow)().Select(Function(r) r(strCol).ToString()))
    End Function

    Private Shared Function Fetch(ByVal strScreen As String, ByVal strOprtn As String, ByVal strDetail As String, Optional ByVal strUsr As String = "MAKER") As String()
        ' Fetches go through a new screen with False as the second argument, and, as in SetToDB,
        ' the request is keyed to the screen's menu.
        Return NewScreen(strScreen).FnFetchFrmDB(TestDb.Request(strOprtn, Mnu(strScreen), strDetail, strUsr), False)
    End Function

    Private Shared Sub NoChecker()
        ' AuthReqd 'N' on BM2 makes a received-bill save post at once. With no such row the tests
        ' see the save queued in SAM_tUnAuth instead. Pay stays under maker-checker because its
        ' menu is BM3.
        TestDb.Exec("INSERT INTO SAM_tMnuAuth (MnuId, AuthReqd) VALUES ('BM2', 'N')")
    End Sub

    Private Shared Function Scalar(ByVal strSql As String) As String
        Dim dt As DataTable = TestDb.Query(strSql)
        ' Rows are joined by commas and columns by '|', and no rows gives "". So an empty Scalar
        ' over SAM_tUnAuth means the table is empty, and two pending rows (11, P) and (12, P) read
        ' "11|P,12|P". A NULL column shows as an empty field, which the queries also force with
        ' IFNULL.
        Return If(dt.Rows.Count = 0, "", String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray))))
    End Function

    Private Shared Function RecScreens() As IEnumerable(Of Object())
        ' Theory data for the three received-bill screens; the pay screen has its own tests
        ' because its tables and grid names differ.
        Return {New Object() {Rec}, New Object() {Rec & "_CCC"}, New Object() {Rec & "_EMP"}}
    End Function

    ' ---- one test per job ----

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub InitPage_DatesFromBusinessDateAndBranchFromOperator(ByVal strScreen As String)
        ' Every field starts empty. The branch 007 and business date 2026-12-14 given to the
        ' request must come back filled in, with "-1" as the success answer.
        Dim r As String() = NewScreen(strScreen).FnInitPage(TestDb.Request("I", "BM2", Row("BRS_tBillsReceivDet", "BrID", "") & Row("TBLCONTROL", "OpBrID", "", "TransDate", "", "UptoDate", ""), strBrID:="007", strBusnsDt:="2026-12-14"), False)
        Assert.Equal("-1", r(0))
        Assert.Contains("<BRS_tBillsReceivDet BrID=""007"" />", r(1))
        Assert.Contains("OpBrID=""007"" TransDate=""2026-12-14"" UptoDate=""2026-12-14""", r(1))
    End Sub

    <Fact>
    Public Sub InitPage_PayStatSetsTheOperatorBranch()
        ' Only the branch is checked for the pay screen, whose TBLCONTROL carries OprBrID rather
        ' than OpBrID.
        Dim r As String() = NewScreen(Pay).FnInitPage(TestDb.Request("I", "BM3", Row("BRS_tBillsPayableDet", "BrID", "") & Row("TBLCONTROL", "OprBrID", ""), strBrID:="007"), False)
        Assert.Equal("-1", r(0))
        Assert.Contains("<BRS_tBillsPayableDet BrID=""007"" />", r(1))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub FetchM_ListsTheAccountsBillsWaitingUpToUptoDate(ByVal strScreen As String)
        ' Bill 3 is left out because its deposit date, 2026-12-20, is after UptoDate 2026-12-15.
        Dim r As String() = Fetch(strScreen, "M", RecDetail())
        Assert.Equal("-1", r(0))
        Assert.Equal("1,2", GridCol(r(1), "DataGrid1", "BRDID"))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub FetchVAndH_ShowRecordedStatusAndTheBillsAccounts(ByVal strScreen As String)
        ' Only bill 1 gets a recorded status, so V lists bill 1 alone with Realised, while H shows
        ' the bills' account links, SB10 among them.
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET InstrStat = 'Realised', InstrStatDt = '2026-12-14' WHERE BRDID = '1'")
        Dim rV As String() = Fetch(strScreen, "V", RecDetail())
        Dim rH As String() = Fetch(strScreen, "H", RecDetail())
        Assert.Equal("1|Realised", String.Join("|", GridCol(rV(1), "DataGrid1", "BRDID"), GridCol(rV(1), "DataGrid1", "InstrStat")))
        Assert.Equal("-1", rH(0))
        Assert.Contains("SB10", GridCol(rH(1), "DataGrid1", "hdnaccdet"))
    End Sub

    <Fact>
    Public Sub FetchVAndH_PayStat()
        ' Bill 11 gets a recorded Paid status, so V carries its CA20 link and H lists it.
        TestDb.Exec("UPDATE BRS_tBillsPayableDet SET InstrStat = 'Paid', InstrStatDt = '2026-12-14' WHERE BRDID = '11'")
        Dim rV As String() = Fetch(Pay, "V", PayDetail())
        Dim rH As String() = Fetch(Pay, "H", PayDetail())
        Assert.Contains("CA20", GridCol(rV(1), "GrdPayDet_GrdXml", "hdnaccdet"))
        Assert.Equal("11", GridCol(rH(1), "GrdPayDet_GrdXml", "BRDID"))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub CallFrmUIEvent_LoadsTheSelectedBillsWithTheirAccounts(ByVal strScreen As String)
        ' The Multiselect grid names the picked bill and its account; the answer grid holds bill 1
        ' with the SB10 link in hdnaccdet.
        Dim r As String() = UIEvent(strScreen, RecDetail(strMulti:=Grid(Row("Table", "Brdid", "1", "AccountID", "A1"))))
        Assert.Equal("1", GridCol(r(1), "DataGrid1", "BRDID"))
        Assert.Contains("SB10", GridCol(r(1), "DataGrid1", "hdnaccdet"))
    End Sub

    <Fact>
    Public Sub EmptyResultTables_KeepTheirPlace()
        ' Bill 2 has no account link, and no status is recorded yet for the view.
        Assert.Equal("2", GridCol(UIEvent(Rec, RecDetail(strMulti:=Grid(Row("Table", "Brdid", "2", "AccountID", "A1"))))(1), "DataGrid1", "BRDID"))
        ' No bill has a status yet, so V still answers -1 but with an empty grid.
        Dim r As String() = Fetch(Rec, "V", RecDetail())
        Assert.Equal("-1", r(0))
        Assert.Equal("", GridCol(r(1), "DataGrid1", "BRDID"))
    End Sub

    <Fact>
    Public Sub CallFrmUIEvent_PayStat()
        ' The pay pick carries only Brdid, with no account.
        Dim r As String() = UIEvent(Pay, PayDetail(strMulti:=Grid(Row("Table", "Brdid", "11"))))
        Assert.Contains("CA20", GridCol(r(1), "GrdPayDet_GrdXml", "hdnaccdet"))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub MakerSaveThenCheckerApprove_WritesTheStatusAndClearsThePending(ByVal strScreen As String)
        ' With no SAM_tMnuAuth row the maker's save is queued with P001 under key
        ' 001|BP1|A1|2026-12-15 (branch, product, account, UptoDate). Bill 1 keeps a NULL status
        ' and Status 0.
        Dim rMC As String() = SetToDB(strScreen, "MC", RecSave())
        Assert.Equal("P001", TestDb.Codes(rMC(1)))
        Assert.Equal("001|BP1|A1|2026-12-15|MAKER|P", Scalar("SELECT KeyVal, MakerId, Status FROM SAM_tUnAuth"))
        Assert.Equal("|0", Scalar("SELECT IFNULL(InstrStat, ''), Status FROM BRS_tBillsReceivDet WHERE BRDID = '1'"))
        ' The checker's approval writes Realised, the status date, Status 1 and the approval flags
        ' on both the bill and its account link. It then drops the pending row.
        Dim rA As String() = SetToDB(strScreen, "A", RecSave(), "CHECKER")
        Assert.Equal("-1", rA(0))
        Assert.Equal("Realised|2026-12-15|1|Y|CHECKER", Scalar("SELECT InstrStat, InstrStatDt, Status, RealzApprove, RealzLstApprvdBy FROM BRS_tBillsReceivDet WHERE BRDID = '1'"))
        Assert.Equal("Y|CHECKER", Scalar("SELECT RealzApprove, RealzLstModBy FROM BRS_tInstrAcctLink WHERE BRDID = '1'"))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub Reject_DropsThePendingAndLeavesTheStatusUnrecorded(ByVal strScreen As String)
        SetToDB(strScreen, "MC", RecSave())
        ' Reject answers P004 and removes the pending entry; the bill stays unposted with
        ' RealzApprove N and RealzReject Y.
        Dim r As String() = SetToDB(strScreen, "R", RecSave(), "CHECKER")
        Assert.Equal("P004", TestDb.Codes(r(1)))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
        Assert.Equal("|0|N|Y", Scalar("SELECT IFNULL(InstrStat, ''), Status, RealzApprove, RealzReject FROM BRS_tBillsReceivDet WHERE BRDID = '1'"))
    End Sub

    ' The entry was approved already: a later reject finds nothing pending, answers 0 and leaves
    ' the bill approved.
    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub Reject_OfAnEntryNoLongerPending_ChangesNothing(ByVal strScreen As String)
        SetToDB(strScreen, "MC", RecSave())
        SetToDB(strScreen, "A", RecSave(), "CHECKER")
        Dim r As String() = SetToDB(strScreen, "R", RecSave(), "CHECKER")
        ' 0 is the refusing answer, as against -1 for success.
        Assert.Equal("0", r(0))
        Assert.Equal("Y|N", Scalar("SELECT RealzApprove, RealzReject FROM BRS_tBillsReceivDet WHERE BRDID = '1'"))
    End Sub

    ' The event closes its connection: the same request again, once the setting names a copy of
    ' the database where the bill's cheque is renumbered, reads the copy.
    <Theory>
    <InlineData(Rec)>
    <InlineData(Rec & "_CCC")>
    <InlineData(Rec & "_EMP")>
    <InlineData(Pay)>
    Public Sub CallFrmUIEvent_ClosesItsConnection(ByVal strScreen As String)
        ' Bill 1 is picked for the received screens and bill 11 for pay.
        Dim strDetail As String = If(strScreen = Pay, PayDetail(strMulti:=Grid(Row("Table", "Brdid", "11"))), RecDetail(strMulti:=Grid(Row("Table", "Brdid", "1", "AccountID", "A1"))))
        ' The first call runs against the seeded database, before the copy exists.
        UIEvent(strScreen, strDetail)
        TestDb.CopyAside()
        ' Both tables are renumbered in the copy, so the same statement serves the received and
        ' pay screens.
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET InstrNo = '900001'; UPDATE BRS_tBillsPayableDet SET InstrNo = '900001'")
        ' 900001 appears only if the second event opens a new connection that reads the copy.
        Assert.Contains("900001", GridCol(UIEvent(strScreen, strDetail)(1), If(strScreen = Pay, "GrdPayDet_GrdXml", "DataGrid1"), "InstrNo"))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub FetchU_LoadsThePendingScreen(ByVal strScreen As String)
        ' A pending save of bill 2 alone gives one SAM_tUnAuth row, whose PK_ID the checker then
        ' picks.
        SetToDB(strScreen, "MC", RecDetail(Grid(Bill("2", "100002", "2026-12-12", "HDFC"))))
        Dim strPK As String = Scalar("SELECT PK_ID FROM SAM_tUnAuth")
        ' The PK is sent both in the Multiselect grid and as HDU_PK_ID; the answer grid is bill
        ' 2's stored screen, with cheque 100002.
        Dim r As String() = Fetch(strScreen, "U", RecDetail(strMulti:=Grid(Row("Table", "PK_ID", strPK)), strPK:=strPK), "CHECKER")
        Assert.Equal("-1", r(0))
        Assert.Equal("100002", GridCol(r(1), "DataGrid1", "InstrNo"))
    End Sub

    <Fact>
    Public Sub PayStat_MakerSaveApproveAndReject()
        ' The pay save is queued under key 11 with P001.
        Assert.Equal("P001", TestDb.Codes(SetToDB(Pay, "MC", PaySave())(1)))
        Assert.Equal("11|P", Scalar("SELECT KeyVal, Status FROM SAM_tUnAuth"))
        ' While pending, bill 11 has no status or approver, ColltApprove N and ColltSendToEdit Y.
        Assert.Equal("||N|Y", Scalar("SELECT IFNULL(InstrStat, ''), IFNULL(ColltLstApprvdBy, ''), ColltApprove, ColltSendToEdit FROM BRS_tBillsPayableDet WHERE BRDID = '11'"))
        Dim strPK As String = Scalar("SELECT PK_ID FROM SAM_tUnAuth")
        Dim rU As String() = Fetch(Pay, "U", PayDetail(strMulti:=Grid(Row("Table", "PK_ID", strPK))), "CHECKER")
        Assert.Equal("200001", GridCol(rU(1), "GrdPayDet_GrdXml", "InstrNo"))
        ' The pay approval answers P003, writes Paid with the approver and empties SAM_tUnAuth.
        Assert.Equal("P003", TestDb.Codes(SetToDB(Pay, "A", PaySave(), "CHECKER")(1)))
        Assert.Equal("Paid|Y|CHECKER", Scalar("SELECT InstrStat, ColltApprove, ColltLstApprvdBy FROM BRS_tBillsPayableDet WHERE BRDID = '11'"))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
        ' Bill 11 is queued a second time after its approval; the reject then answers P004 and
        ' sets ColltReject Y.
        SetToDB(Pay, "MC", PaySave())
        Assert.Equal("P004", TestDb.Codes(SetToDB(Pay, "R", PaySave(), "CHECKER")(1)))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
        Assert.Equal("Y", Scalar("SELECT ColltReject FROM BRS_tBillsPayableDet WHERE BRDID = '11'"))
    End Sub

    <Theory>
    <InlineData(Rec)>
    <InlineData(Rec & "_CCC")>
    <InlineData(Rec & "_EMP")>
    <InlineData(Pay)>
    Public Sub RtnListItem_ListsThePurposesItems(ByVal strScreen As String)
        ' One INSTRSTAT item is seeded, and each screen must list it by its description.
        TestDb.Exec("INSERT INTO SAM_tListItem (Purpose, ItemCode, ItemDesc, SortOrder) VALUES ('INSTRSTAT', 'R', 'Realised', 1)")
        Assert.Contains("Realised", CStr(NewScreen(strScreen).FnRtnListItem("INSTRSTAT", "")))
    End Sub

    <Theory>
    <InlineData(Rec)>
    <InlineData(Rec & "_CCC")>
    <InlineData(Rec & "_EMP")>
    <InlineData(Pay)>
    Public Sub TaskGroup_AddsARowWithTheGivenFlags(ByVal strScreen As String)
        ' TaskRow wrapped as a grid gives the first row, and FnTaskGroup appends the second.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Grid(TaskRow))
        NewScreen(strScreen).FnTaskGroup(ds, "DataGrid1", "Y"c, "N"c, Chr(0), Chr(0), Chr(0), "UptoDate", True)
        ' The three Chr(0) flags come back as the three empty fields between N and UptoDate.
        Assert.Equal("DataGrid1|Y|N||||UptoDate", String.Join("|", ds.Tables(0).Rows(1).ItemArray))
    End Sub

    ' ---- maker-checker branches ----

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub NoCheckerForTheMenu_SavePostsTheStatusAtOnce(ByVal strScreen As String)
        NoChecker()
        ' With BM2 free of a checker the save posts Realised, Status 1 and PostedBy MAKER, and
        ' nothing is queued.
        Dim r As String() = SetToDB(strScreen, "MC", RecSave())
        Assert.Equal("-1", r(0))
        Assert.Equal("Realised|1|MAKER", Scalar("SELECT InstrStat, Status, PostedBy FROM BRS_tBillsReceivDet WHERE BRDID = '1'"))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
    End Sub

    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub CheckerDroppedBeforeApproval_ApprovesTheAccountsAndClearsThePending(ByVal strScreen As String)
        SetToDB(strScreen, "MC", RecSave())
        ' The checker requirement is lifted after the save was queued. Approval still answers -1,
        ' sets the link's flags to Y, N, N and clears the pending row.
        NoChecker()
        Assert.Equal("-1", SetToDB(strScreen, "A", RecSave(), "CHECKER")(0))
        Assert.Equal("Y|N|N", Scalar("SELECT RealzApprove, RealzReject, RealzSendToEdit FROM BRS_tInstrAcctLink WHERE BRDID = '1'"))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SameUserApproving_PayStatAnswersP014AndKeepsThePending()
        SetToDB(Pay, "MC", PaySave())
        ' The maker approving their own pay save is refused with 0 and P014, and the entry stays
        ' P.
        Dim r As String() = SetToDB(Pay, "A", PaySave(), "MAKER")
        Assert.Equal("0", r(0))
        Assert.Contains("P014", TestDb.Codes(r(1)))
        Assert.Equal("P", Scalar("SELECT Status FROM SAM_tUnAuth"))
    End Sub

    ''' <summary>
    ''' A checker's approve or reject of bills 11 and 12 where one of them cannot take it (11 is the
    ''' checker's own save; then 12 is no longer pending) applies to neither.
    ''' </summary>
    <Fact>
    Public Sub PayStatCheckerActionWithABillItCannotTake_AppliesToNone()
        Dim strBoth As String = PayDetail(Grid(PayBill("11", "200001"), PayBill("12", "200002")))
        ' Bill 11 is saved by CHECKER and bill 12 by MAKER, so CHECKER may approve 12 but not 11.
        SetToDB(Pay, "MC", PaySave(), "CHECKER")
        SetToDB(Pay, "MC", PayDetail(Grid(PayBill("12", "200002"))))
        ' The joint approval is refused with P014, and neither bill gets ColltApprove Y.
        Dim r As String() = SetToDB(Pay, "A", strBoth, "CHECKER")
        Assert.Equal("0", r(0))
        Assert.Contains("P014", TestDb.Codes(r(1)))
        Assert.Equal("11|N,12|N", Scalar("SELECT BRDID, ColltApprove FROM BRS_tBillsPayableDet ORDER BY BRDID"))
        ' Bill 12 alone is approved with P003, so it is no longer pending.
        Assert.Equal("P003", TestDb.Codes(SetToDB(Pay, "A", PayDetail(Grid(PayBill("12", "200002"))), "CHECKER")(1)))
        ' A reject of both is refused with 0 because 12 is no longer pending. Bill 11 keeps a NULL
        ' ColltReject, 12 stays approved, and 11's pending row remains.
        Assert.Equal("0", SetToDB(Pay, "R", strBoth, "MAKER")(0))
        Assert.Equal("11|N|,12|Y|N", Scalar("SELECT BRDID, ColltApprove, IFNULL(ColltReject, '') FROM BRS_tBillsPayableDet ORDER BY BRDID"))
        Assert.Equal("11|P", Scalar("SELECT KeyVal, Status FROM SAM_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SameUserApproving_RecStatApprovesNothing()
        SetToDB(Rec, "MC", RecSave())
        ' No code is checked here; the checks are that the pending row stays P and bill 1 stays
        ' unposted.
        SetToDB(Rec, "A", RecSave(), "MAKER")
        Assert.Equal("P", Scalar("SELECT Status FROM SAM_tUnAuth"))
        Assert.Equal("|0", Scalar("SELECT IFNULL(InstrStat, ''), Status FROM BRS_tBillsReceivDet WHERE BRDID = '1'"))
    End Sub

    ' ---- checks of FnSetToDB ----

    <Theory>
    <InlineData(Rec)>
    <InlineData(Rec & "_CCC")>
    Public Sub ValueDateBeforeTheDeposit_AnswersV002WithTheInstrument(ByVal strScreen As String)
        ' 2026-12-09 is one day before bill 1's deposit date of 2026-12-10, so the save is refused
        ' with the message naming cheque 100001, and nothing is queued.
        Dim r As String() = SetToDB(strScreen, "MC", RecDetail(Grid(Bill("1", "100001")), strValueDate:="2026-12-09"))
        Assert.Equal("0", r(0))
        Assert.Contains("TEXT=""Value Date For Instrument No 100001 is not valid.""", r(1))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
    End Sub

    <Fact>
    Public Sub WithoutOverride_AsksForConfirmationAndWritesNothing()
        ' Called with False, the save stops at the confirmation question P002.
        Dim r As String() = NewScreen(Rec).FnSetToDB(TestDb.Request("MC", "BM2", RecSave()), False)
        Assert.Equal("P002", TestDb.Codes(r(1)))
        Assert.Equal("", Scalar("SELECT * FROM SAM_tUnAuth"))
    End Sub

    ''' <summary>
    ''' The checks of the save without checker, each answering with its message and posting nothing:
    ''' a cheque already on another bill, no principal account, a bill already posted, a
    ''' repatriation row without its account.
    ''' </summary>
    <Theory>
    <InlineData("2", "100001", "INSERT INTO BRS_tInstrAcctLink (BRDID, AcctID) VALUES ('2', 'SB11')", "")>
    <InlineData("2", "100002", "", "V717")>
    <InlineData("1", "100001", "UPDATE BRS_tBillsReceivDet SET Status = '1' WHERE BRDID = '1'", "V709")>
    <InlineData("1", "100001", "UPDATE BRS_tInstrAcctLink SET OprType = 'Repatriation' WHERE BRDID = '1'", "V716")>
    Public Sub SaveChecks_AnswerWithTheirMessage(ByVal strBRDID As String, ByVal strInstrNo As String, ByVal strSeed As String, ByVal strCode As String)
        ' Without a checker each save would post at once, so any posting would show in PostedBy.
        NoChecker()
        ' An empty seed leaves the fresh data as it is.
        If strSeed <> "" Then TestDb.Exec(strSeed)
        Dim r As String() = SetToDB(Rec, "MC", RecDetail(Grid(Bill(strBRDID, strInstrNo))))
        Assert.Equal("0", r(0))
        Assert.Equal(strCode, TestDb.Codes(r(1)))
        ' Only the duplicate-cheque case has no code. Bill 2 is sent with bill 1's cheque 100001
        ' and is given an account link by its seed, so the message text is checked instead.
        If strCode = "" Then Assert.Contains("Cheque number 100001 is already entered on another bill.", r(1))
        ' None of the four cases may post any bill.
        Assert.Equal("", Scalar("SELECT BRDID FROM BRS_tBillsReceivDet WHERE PostedBy IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub EmpSave_NeedsTheBillsCompany()
        NoChecker()
        ' An empty company on bill 1 draws V717, the same code as a bill without its account.
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET CMPID = '' WHERE BRDID = '1'")
        Assert.Equal("V717", TestDb.Codes(SetToDB(Rec & "_EMP", "MC", RecSave())(1)))
    End Sub

    <Theory>
    <InlineData(Rec)>
    <InlineData(Pay)>
    Public Sub StatusCheckRule_StopsTheFetchWithItsMessage(ByVal strScreen As String)
        ' Both details send FromDate 2026-12-01, so the '=' 'x' condition fails for the M
        ' operation, and the fetch answers 1 with V002 instead of its data.
        TestDb.Exec("INSERT INTO SAM_tBRRule (MnuId, Oprtn, RuleNo, TblName, ColName, Operator, RuleValue, MsgCode) VALUES (@p0, 'M', 1, 'TBLCONTROL', 'FromDate', '=', 'x', 'V002')", Mnu(strScreen))
        Dim r As String() = Fetch(strScreen, "M", If(strScreen = Pay, PayDetail(), RecDetail()))
        Assert.Equal("1", r(0))
        Assert.Equal("V002", TestDb.Codes(r(1)))
    End Sub

    ' ---- merged pending rows, grids as loaded, status posting ----

    ''' <summary>The checker picks two pending saves, of bills 1 and 2 and of bill 3: the grid holds all three.</summary>
    <Theory>
    <InlineData(Rec)>
    <InlineData(Rec & "_EMP")>
    Public Sub FetchU_MergesEveryRowOfThePickedPendings(ByVal strScreen As String)
        ' Bills 1 and 2 go into one pending save.
        SetToDB(strScreen, "MC", RecDetail(Grid(Bill("1", "100001"), Bill("2", "100002", "2026-12-12", "HDFC"))))
        ' Changing the first key before the next save leaves two pending rows, PK_ID 1 and 2, for
        ' the checker to pick.
        TestDb.Exec("UPDATE SAM_tUnAuth SET KeyVal = 'earlier'")
        SetToDB(strScreen, "MC", RecDetail(Grid(Bill("3", "100003", "2026-12-14"))))
        ' Picking both PKs merges every row of both stored screens: bills 1 and 2 from the first,
        ' and 3 from the second.
        Dim r As String() = Fetch(strScreen, "U", RecDetail(strMulti:=Grid(Row("Table", "PK_ID", "1"), Row("Table", "PK_ID", "2"))), "CHECKER")
        Assert.Equal("1,2,3", GridCol(r(1), "DataGrid1", "BRDID"))
    End Sub

    ''' <summary>Bills 11 and 12 both pending: the event lists both bills, then the pending row of each.</summary>
    <Fact>
    Public Sub CallFrmUIEvent_PayStatAddsThePendingRowOfEachBill()
        ' Both bills go into one pending save. The event lists the stored bills first, with no
        ' status, then the pending row of each with Paid.
        SetToDB(Pay, "MC", PayDetail(Grid(PayBill("11", "200001"), PayBill("12", "200002"))))
        Dim r As String() = UIEvent(Pay, PayDetail(strMulti:=Grid(Row("Table", "Brdid", "11"), Row("Table", "Brdid", "12"))))
        Assert.Equal("11,12,11,12", GridCol(r(1), "GrdPayDet_GrdXml", "BRDID"))
        Assert.Equal(",,Paid,Paid", GridCol(r(1), "GrdPayDet_GrdXml", "InstrStat"))
    End Sub

    ''' <summary>
    ''' Bills 21, 22 and 23, not stored, each with a pending save, picked alone or after bill 20 that
    ''' has none: the first pending screen, then the row of each later one; bill 20 alone: the request.
    ''' </summary>
    <Theory>
    <InlineData("21,22,23", "21,22,23")>
    <InlineData("20,21,22,23", "21,22,23")>
    <InlineData("20", "")>
    Public Sub CallFrmUIEvent_PayStatMergesThePendingOfBillsNotStored(ByVal strPicked As String, ByVal strRows As String)
        For Each strBRDID As String In {"21", "22", "23"}
            ' Bills 21 to 23 exist only as separate pending saves keyed by bill number, with
            ' cheques 300021 to 300023.
            SetToDB(Pay, "MC", PayDetail(Grid(PayBill(strBRDID, "3000" & strBRDID))))
        Next
        ' strPicked becomes one Multiselect row per bill, in the given order.
        Dim r As String() = UIEvent(Pay, PayDetail(strMulti:=Grid(strPicked.Split(","c).Select(Function(b) Row("Table", "Brdid", b)).ToArray())))
        Assert.Equal(strRows, GridCol(r(1), "GrdPayDet_GrdXml", "BRDID"))
    End Sub

    ''' <summary>
    ''' Bills 1 (account A1) and 2 (account A2) picked, a pending save only under bill 2's key: its row
    ''' follows both bills. Bills 8 and 9, not stored, with the save only under bill 9's key: its screen.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub CallFrmUIEvent_AddsThePendingOfALaterAccount(ByVal strScreen As String)
        SetToDB(strScreen, "MC", RecDetail(Grid(Bill("2", "100002", "2026-12-12", "HDFC"))))
        ' The pending save is re-keyed to '001|2|A2|BP1', bill 2's key under account A2.
        TestDb.Exec("UPDATE SAM_tUnAuth SET KeyVal = '001|2|A2|BP1'")
        Dim r As String() = UIEvent(strScreen, RecDetail(strMulti:=Grid(Row("Table", "Brdid", "1", "AccountID", "A1"), Row("Table", "Brdid", "2", "AccountID", "A2"))))
        ' Bills 1 and 2 come from the table without a status, followed by the pending row of bill
        ' 2 with Realised.
        Assert.Equal("1,2,2|,,Realised", GridCol(r(1), "DataGrid1", "BRDID") & "|" & GridCol(r(1), "DataGrid1", "Instrstat"))
        ' The key now names bill 9, which is not stored. Picking 8 and 9 yields only the pending
        ' screen, whose grid still holds bill 2.
        TestDb.Exec("UPDATE SAM_tUnAuth SET KeyVal = '001|9|A2|BP1'")
        r = UIEvent(strScreen, RecDetail(strMulti:=Grid(Row("Table", "Brdid", "8", "AccountID", "A1"), Row("Table", "Brdid", "9", "AccountID", "A2"))))
        Assert.Equal("2", GridCol(r(1), "DataGrid1", "BRDID"))
    End Sub

    ''' <summary>The maker saves the pay grid exactly as the event loaded it: bill 11 with its account, bill 12 without.</summary>
    <Theory>
    <InlineData("11")>
    <InlineData("12")>
    Public Sub PayStatMakerSave_TakesTheGridAsTheEventLoadedIt(ByVal strBRDID As String)
        ' Col pulls the grid from TBLCONTROL as the event returned it, and it is sent back
        ' unchanged as the maker's grid.
        Dim strGrid As String = Col(UIEvent(Pay, PayDetail(strMulti:=Grid(Row("Table", "Brdid", strBRDID))))(1), "TBLCONTROL", "GrdPayDet_GrdXml")
        Assert.Equal("P001", TestDb.Codes(SetToDB(Pay, "MC", PayDetail(strGrid))(1)))
        ' The pay pending key is the bill number alone.
        Assert.Equal(strBRDID & "|P", Scalar("SELECT KeyVal, Status FROM SAM_tUnAuth"))
    End Sub

    ''' <summary>Bill 11 pending, then bills 11 and 12 saved together: 11's pending is replaced, 12 is marked and queued.</summary>
    <Fact>
    Public Sub PayStatMakerSave_OfAPendingBillWithANewOne()
        SetToDB(Pay, "MC", PaySave())
        ' The second save answers P001 again, and SAM_tUnAuth ends with one row per bill, with 11
        ' not doubled.
        Dim r As String() = SetToDB(Pay, "MC", PayDetail(Grid(PayBill("11", "200001"), PayBill("12", "200002"))))
        Assert.Equal("P001", TestDb.Codes(r(1)))
        Assert.Equal("11|P,12|P", Scalar("SELECT KeyVal, Status FROM SAM_tUnAuth ORDER BY KeyVal"))
        ' Bill 12 is marked as pending on its own bill row.
        Assert.Equal("N|Y", Scalar("SELECT ColltApprove, ColltSendToEdit FROM BRS_tBillsPayableDet WHERE BRDID = '12'"))
    End Sub

    ''' <summary>A save without checker of bills 1, already posted, and 2: P037 names bill 1 and bill 2 stays unposted.</summary>
    <Theory>
    <MemberData(NameOf(RecScreens))>
    Public Sub SaveOfABillAlreadyPosted_AnswersP037NamingIt(ByVal strScreen As String)
        NoChecker()
        ' Bill 1 is already posted and bill 2 is given an account link, so only bill 1 fails its
        ' checks.
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET Status = '1' WHERE BRDID = '1'")
        TestDb.Exec("INSERT INTO BRS_tInstrAcctLink (BRDID, AcctID) VALUES ('2', 'SB11')")
        Dim r As String() = SetToDB(strScreen, "MC", RecDetail(Grid(Bill("1", "100001"), Bill("2", "100002", "2026-12-12", "HDFC"))))
        Assert.Equal("0", r(0))
        Assert.Equal("P037", TestDb.Codes(r(1)))
        ' The message ends with 100001, the only failed instrument.
        Assert.Contains("Posting failed for the instruments: 100001""", r(1))
        ' Bill 2 passes its own checks yet stays at Status 0, so nothing of the save is posted.
        Assert.Equal("0", Scalar("SELECT Status FROM BRS_tBillsReceivDet WHERE BRDID = '2'"))
    End Sub
End Class
