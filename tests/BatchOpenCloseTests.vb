Imports WELNONO.OM_BRS

''' <summary>
''' The batch open/close screen through OM_Batch_Open_Close as the host calls it: one test per job,
''' then the status check, business rules, lookup miss and delete roll-back the jobs rest on.
''' </summary>
Public Class BatchOpenCloseTests
    ''' <summary>
    ''' Menu id sent with every request; the pending records and business rules seeded below carry
    ''' it as MnuId, so they apply to this screen.
    ''' </summary>
    Private Const Mnu As String = "BOC"
    ''' <summary>
    ''' String.Format puts the clearing status asked for into {0}; the tests use "O" and "C". The
    ''' other key columns stay fixed so every entry falls in the same batch.
    ''' </summary>
    Private Const Clr As String = "<BRS_tClearing BrID=""001"" ClrDate=""2026-12-15"" ClrType=""GEN"" ClrOptn=""INWARD"" clrstatus=""{0}"" />"
    ''' <summary>
    ''' Key of the account to delete: branch 001 and CusId C42. SeedAccountWithPending joins these
    ''' as '001|C42' in KeyVal.
    ''' </summary>
    Private Const Acct As String = "<SAM_tCountryMaster BrID=""001"" /><CUS_tOthBnkAcct CusId=""C42"" DCusId=""D42"" /><TBLCONTROL BusnsDt="""" />"

    ' Country IN and the next country code 7.
    Public Sub New()
        ' xUnit makes a new instance for each test, so each one starts from this database.
        TestDb.Fresh()
        TestDb.Exec("INSERT INTO SAM_tCountryMaster (CouCode, CouName) VALUES ('IN', 'India')")
        ' The tests check NextValue stays 7 after an N fetch and moves to 8 after an MC save.
        TestDb.Exec("INSERT INTO SAM_tSequence (Purpose, BrID, NextValue) VALUES ('CONMT', '', 7)")
    End Sub

    Private Shared Function Screen() As OM_Batch_Open_Close
        ' Each call gets a new screen object, so no state passes from one call to the next.
        Return New OM_Batch_Open_Close With {.ScrXmlSchema = "", .ScrXmlCaption = ""}
    End Function

    ''' <summary>
    ''' CouName defaults to empty, so a lookup request carries only the code.
    ''' </summary>
    Private Shared Function Country(ByVal strCouCode As String, Optional ByVal strCouName As String = "") As String
        Return "<SAM_tCountryMaster CouCode=""" & strCouCode & """ CouName=""" & strCouName & """ />"
    End Function

    ''' <summary>
    ''' The account row and a pending record with status P under the same key, so a delete has both
    ''' to remove.
    ''' </summary>
    Private Shared Sub SeedAccountWithPending()
        TestDb.Exec("INSERT INTO CUS_tOthBnkAcct (BrID, CusId, DCusId) VALUES ('001', 'C42', 'D42')")
        TestDb.Exec("INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId, Status) VALUES (@p0, '001|C42', '001', 'P')", Mnu)
    End Sub

    ' ---- one test per job ----

    <Fact>
    Public Sub InitPage_TakesClearingDateFromBusinessDateAndBranchFromOperator()
        ' The named arguments set the operator's branch and business date; the reply's Table
        ' element should carry both.
        Dim r = Screen().FnInitPage(TestDb.Request("I", Mnu, "<Table ClrDate="""" BrID="""" />", strBrID:="007", strBusnsDt:="2026-12-14"))
        Assert.Equal("-1", r(0))
        Assert.Equal("2026-12-14", Col(r(1), "Table", "ClrDate"))
        Assert.Equal("007", Col(r(1), "Table", "BrID"))
    End Sub

    <Fact>
    Public Sub FetchN_GivesNextCodeWithoutAdvancingTheSequence()
        ' An empty code under N returns the next value, 7. The check below shows reading it does
        ' not consume it.
        Dim r = Screen().FnFetchFrmDB(TestDb.Request("N", Mnu, Country("")))
        Assert.Equal("-1", r(0))
        Assert.Equal("7", Col(r(1), "SAM_tCountryMaster", "CouCode"))
        Assert.Equal("7", TestDb.Scalar("SELECT NextValue FROM SAM_tSequence WHERE Purpose = 'CONMT'"))
    End Sub

    <Theory>
    <InlineData("M")>
    <InlineData("V")>
    Public Sub FetchMAndV_LoadTheCountryOfTheCode(ByVal strOprtn As String)
        Dim r = Screen().FnFetchFrmDB(TestDb.Request(strOprtn, Mnu, Country("IN")))
        Assert.Equal("-1", r(0))
        Assert.Equal("India", Col(r(1), "SAM_tCountryMaster", "CouName"))
    End Sub

    <Fact>
    Public Sub SetE_OpensTheBatchAndCommitsTheEntry()
        ' A batch with no entries yet is opened: V448 and a stored entry with status O.
        Dim r = Screen().FnSetToDB(TestDb.Request("E", Mnu, String.Format(Clr, "O")), "N")
        Assert.Equal("-1", r(0))
        Assert.Equal("V448", TestDb.Codes(r(1)))
        Assert.Equal("O", TestDb.Scalar("SELECT ClrStatus FROM BRS_tClearing WHERE BrID = '001' AND ClrDate = '2026-12-15' AND ClrType = 'GEN' AND ClrOptn = 'INWARD'"))
    End Sub

    <Fact>
    Public Sub SetMC_UpdatesTheCountryStampsItAndAdvancesTheSequence()
        ' Saving as CHECKER stamps LstModBy with the request's user, and the sequence moves from 7
        ' to 8.
        Dim r = Screen().FnSetToDB(TestDb.Request("MC", Mnu, Country("IN", "Bharat"), strUsrID:="CHECKER"), "N")
        Assert.Equal("-1", r(0))
        Assert.Equal("P001", TestDb.Codes(r(1)))
        Dim dr As DataRow = TestDb.Query("SELECT CouName, LstModBy, LstApprvdDt FROM SAM_tCountryMaster WHERE CouCode = 'IN'").Rows(0)
        Assert.Equal("Bharat", CStr(dr("CouName")))
        Assert.Equal("CHECKER", CStr(dr("LstModBy")))
        Assert.Equal("2026-12-15 10:00:00", CStr(dr("LstApprvdDt")))
        Assert.Equal("8", TestDb.Scalar("SELECT NextValue FROM SAM_tSequence WHERE Purpose = 'CONMT'"))
    End Sub

    <Fact>
    Public Sub DeleteD_RemovesPendingRecordsAndTheAccount()
        SeedAccountWithPending()
        ' One delete clears both tables: the account row and its pending record, answered with
        ' P002.
        Dim r As String() = Screen().FnDeleteFrmDB(TestDb.Request("D", Mnu, Acct))
        Assert.Equal("-1", r(0))
        Assert.Equal("P002", TestDb.Codes(r(1)))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM CUS_tOthBnkAcct"))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RtnListItem_GivesTheItemsOfThePurpose()
        ' The CY row has another purpose and must not come back. The codes are sorted before
        ' comparing because the reply's order is not asserted.
        TestDb.Exec("INSERT INTO SAM_tListItem (Purpose, ItemCode, ItemDesc) VALUES ('BSOPR', 'O', 'Open'), ('BSOPR', 'C', 'Close'), ('CY', 'IN', 'India')")
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader(Screen().FnRtnListItem("BSOPR", TestDb.Request("L", Mnu, Country("")))))
        Assert.Equal({"C", "O"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(x) CStr(x("ItemCode"))).OrderBy(Function(x) x).ToArray())
    End Sub

    ' ---- rules and error paths ----

    <Theory>
    <InlineData("M")>
    <InlineData("V")>
    Public Sub Fetch_UnknownCode_AnswersV017WithTheRequestUnchanged(ByVal strOprtn As String)
        ' An unknown code answers "0" with V017. The typed CouName comes back as sent, so the
        ' screen is not wiped.
        Dim r = Screen().FnFetchFrmDB(TestDb.Request(strOprtn, Mnu, Country("XX", "typed")))
        Assert.Equal("0", r(0))
        Assert.Equal("V017", TestDb.Codes(r(1)))
        Assert.Equal("typed", Col(r(1), "SAM_tCountryMaster", "CouName"))
    End Sub

    ''' <summary>
    ''' FnchkStat against the batch's latest entry: "1" open when open, "2" once closed;
    ''' a close of an open batch passes and records the close.
    ''' </summary>
    <Theory>
    <InlineData("O", "O", "1", "V443", "O")>
    <InlineData("O,C", "O", "2", "V444", "C")>
    <InlineData("O", "C", "-1", "V449", "C")>
    Public Sub SetE_StatusCheck(ByVal strSeeded As String, ByVal strAsked As String, ByVal strStatus As String, ByVal strCode As String, ByVal strLatest As String)
        ' Statuses are inserted in the order given. The check below takes the entry with the
        ' highest ClrEntryNo as the batch's latest.
        For Each strStat As String In strSeeded.Split(","c)
            TestDb.Exec("INSERT INTO BRS_tClearing (BrID, ClrDate, ClrType, ClrOptn, ClrStatus) VALUES ('001', '2026-12-15', 'GEN', 'INWARD', @p0)", strStat)
        Next
        Dim r = Screen().FnSetToDB(TestDb.Request("E", Mnu, String.Format(Clr, strAsked)), "N")
        Assert.Equal(strStatus, r(0))
        Assert.Equal(strCode, TestDb.Codes(r(1)))
        Assert.Equal(strLatest, TestDb.Scalar("SELECT ClrStatus FROM BRS_tClearing ORDER BY ClrEntryNo DESC LIMIT 1"))
        ' Expected count is one row per seeded status, plus one when the call passes. For "O,C"
        ' the answer is "2", so 2+0=2. For "O" asked "C", the answer is "-1", so 1+1=2, because
        ' the close is added as a new entry.
        Assert.Equal(strSeeded.Split(","c).Length + If(strStatus = "-1", 1, 0), CInt(TestDb.Scalar("SELECT COUNT(*) FROM BRS_tClearing")))
    End Sub

    <Fact>
    Public Sub SetE_BusinessRuleFailure_ReportsTheRuleAndRecordsNothing()
        ' A REQ rule on ClrType for operation E with message V007. The request below blanks
        ' ClrType so the rule fails.
        TestDb.Exec("INSERT INTO SAM_tBRRule (MnuId, Oprtn, RuleNo, TblName, ColName, Operator, RuleValue, MsgCode) VALUES (@p0, 'E', 1, 'BRS_tClearing', 'ClrType', 'REQ', NULL, 'V007')", Mnu)
        Dim r = Screen().FnSetToDB(TestDb.Request("E", Mnu, String.Format(Clr, "O").Replace("ClrType=""GEN""", "ClrType=""""")), "N")
        Assert.Equal("0", r(0))
        Assert.Equal("V007", TestDb.Codes(r(1)))
        ' A rule failure stores no clearing entry at all.
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM BRS_tClearing"))
    End Sub

    <Fact>
    Public Sub SetMC_UnknownCode_AnswersE001WithTheScreenAndLeavesTheSequence()
        ' Under MC, an unknown code answers E001 and echoes the typed name. The check at the end
        ' shows the sequence stays at 7.
        Dim r = Screen().FnSetToDB(TestDb.Request("MC", Mnu, Country("ZZ", "Nowhere")), "N")
        Assert.Equal("0", r(0))
        Assert.Equal("E001", TestDb.Codes(r(1)))
        Assert.Equal("Nowhere", Col(r(1), "SAM_tCountryMaster", "CouName"))
        Assert.Equal("7", TestDb.Scalar("SELECT NextValue FROM SAM_tSequence WHERE Purpose = 'CONMT'"))
    End Sub

    <Fact>
    Public Sub DeleteD_RuleFailureAfterPendingRemoved_RollsBothBack()
        SeedAccountWithPending()
        ' A '<>' rule on DCusId with value D42, the account's own DCusId. The test expects it to
        ' fail on delete, after the pending record is already gone.
        TestDb.Exec("INSERT INTO SAM_tBRRule (MnuId, Oprtn, RuleNo, TblName, ColName, Operator, RuleValue, MsgCode) VALUES (@p0, 'D', 1, 'CUS_tOthBnkAcct', 'DCusId', '<>', 'D42', 'V007')", Mnu)
        Dim r As String() = Screen().FnDeleteFrmDB(TestDb.Request("D", Mnu, Acct))
        Assert.Equal("0", r(0))
        Assert.Equal("V007", TestDb.Codes(r(1)))
        ' One row left in each table shows that removing the pending record was rolled back along
        ' with the delete.
        Assert.Equal("1", TestDb.Scalar("SELECT COUNT(*) FROM CUS_tOthBnkAcct"))
        Assert.Equal("1", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
    End Sub

    ''' <summary>
    ''' An account not yet in CUS_tOthBnkAcct is deleted through its pending records (the edit
    ''' check); with none pending either, nothing is deleted and the status is "0".
    ''' </summary>
    <Fact>
    Public Sub DeleteD_AccountOnlyPending_IsDeletedByTheEditCheck()
        ' Only a pending record exists for the key, with no CUS_tOthBnkAcct row.
        TestDb.Exec("INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId, Status) VALUES (@p0, '001|C42', '001', 'P')", Mnu)
        Dim r As String() = Screen().FnDeleteFrmDB(TestDb.Request("D", Mnu, Acct))
        Assert.Equal("-1", r(0))
        Assert.Equal("P002", TestDb.Codes(r(1)))
        Assert.Equal("0", TestDb.Scalar("SELECT COUNT(*) FROM SAM_tUnAuth"))
        ' Nothing is left under the key now, so the second delete answers "0" with no message
        ' codes.
        Dim r2 As String() = Screen().FnDeleteFrmDB(TestDb.Request("D", Mnu, Acct))
        Assert.Equal("0", r2(0))
        Assert.Equal("", TestDb.Codes(r2(1)))
    End Sub
End Class
