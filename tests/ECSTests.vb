Imports WELNONO.BRS_OM

Public Class ECSTests
    ''' <summary>
    ''' Each test gets a new screen whose schema is built from a table:columns spec, with tables
    ''' separated by ';'.
    ''' </summary>
    Private Function Screen() As OM_ECSPrcs
        Dim obj As New OM_ECSPrcs
        obj.ScrXmlSchema = Xsd("BRS_tBillsReceivDet:BrID,CBOPurpose,TotAmt,TotRecords;TBLCONTROL:DataGrid1,ValueDate;TBLCONTROLDEF:HDU_PK_ID;" &
                               "TBLOMTASK:CTLID,ENABLE,VISIBLE,READONLY,ROWHIDE,CLEARCTL,FOCUSTOCTRL")
        obj.ScrXmlCaption = ""
        Return obj
    End Function

    ' Branch 001 has two salary records on 2026-12-15 and one on the 16th; branch 002 has none.
    Public Sub New()
        TestDb.Fresh()
        ' E1's amount has a fraction, so the total for the value date is 1000.50 + 2000 = 3000.5.
        ' E3 falls on the next day. All rows start at Status '0' with no PostedBy.
        TestDb.Exec("INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, BRSPrdId, BRSAcctID, InstrNo, InstrDepDt, InstrAmt, Status) VALUES " &
                    "('E1','001','SAL','A1','1','2026-12-15','1000.50','0'), ('E2','001','SAL','A2','2','2026-12-15','2000','0'), ('E3','001','SAL','A3','3','2026-12-16','700','0')")
    End Sub

    Private Function Req(ByVal strOprtn As String, Optional ByVal strBrID As String = "001", Optional ByVal strValueDate As String = "2026-12-15") As String
        ' TotAmt and TotRecords are sent empty for the fetch to fill. TaskRow supplies the
        ' TBLOMTASK table.
        Return TestDb.Request(strOprtn, "ECS", "<BRS_tBillsReceivDet BrID=""" & strBrID & """ CBOPurpose=""SAL"" TotAmt="""" TotRecords="""" />" &
            "<TBLCONTROL DataGrid1="""" ValueDate=""" & strValueDate & """ /><TBLCONTROLDEF HDU_PK_ID="""" />" & TaskRow, "OPR")
    End Function

    Private Function Statuses() As String
        ' Each entry is BRDID, Status and PostedBy joined. For example, "E11OPR" is E1 at status 1
        ' posted by OPR, and "E30" is E3 at status 0 with no poster.
        Return String.Join(",", TestDb.Query("SELECT BRDID || Status || IFNULL(PostedBy, '') AS S FROM BRS_tBillsReceivDet ORDER BY BRDID").Rows.Cast(Of DataRow).Select(Function(r) r("S")))
    End Function

    <Fact>
    Public Sub InitPage_DefaultsBranchAndValueDate()
        ' No user or branch is passed, so the expected 001 branch and ValueDate come from
        ' TestDb.Request's defaults.
        Dim strRet() As String = Screen().FnInitPage(TestDb.Request("N", "ECS", "<BRS_tBillsReceivDet /><TBLCONTROL /><TBLCONTROLDEF HDU_PK_ID="""" />"), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("001", Col(strRet(1), "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("2026-12-15", Col(strRet(1), "TBLCONTROL", "ValueDate"))
    End Sub

    <Fact>
    Public Sub FetchM_ListsRecordsOfTheValueDateWithTotalAndCount()
        Dim strRet() As String = Screen().FnFetchFrmDB(Req("M"), False)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("3000.5", Col(strRet(1), "BRS_tBillsReceivDet", "TotAmt"))
        Assert.Equal("2", Col(strRet(1), "BRS_tBillsReceivDet", "TotRecords"))
        Dim strGrid As String = Col(strRet(1), "TBLCONTROL", "DataGrid1")
        Assert.Contains("<BRDID>E2</BRDID>", strGrid)
        ' E3 is dated after the ValueDate, so it is not among the listed records.
        Assert.DoesNotContain("E3", strGrid)
    End Sub

    <Fact>
    Public Sub FetchM_BranchWithoutRecordsAnswersV017()
        Dim strRet() As String = Screen().FnFetchFrmDB(Req("M", "002"), False)
        Assert.Equal("0", strRet(0))
        Assert.Equal("V017", Codes(strRet(1)))
    End Sub

    <Fact>
    Public Sub SaveMC_AsksToConfirmThenUpdatesTheBranchsRecords()
        ' With the last argument False, the save stops at a yes/no prompt and changes no row.
        Dim strAsk() As String = Screen().FnSetToDB(Req("MC"), False)
        Assert.Equal("0", strAsk(0))
        Assert.Equal("P002", Codes(strAsk(1)))
        Assert.Contains("<BTNTYPE>yesno</BTNTYPE>", strAsk(1))
        Assert.Equal("E10,E20,E30", Statuses())
        ' With True, only branch 001's records for the ValueDate are updated. E3 keeps status 0.
        Dim strRet() As String = Screen().FnSetToDB(Req("MC"), True)
        Assert.Equal("-1", strRet(0))
        Assert.Equal("P020", Codes(strRet(1)))
        Assert.Equal("E11OPR,E21OPR,E30", Statuses())
    End Sub

    <Fact>
    Public Sub SaveMC_NothingToUpdateAnswersP037()
        ' Even after confirmation, a branch with no records for the date answers "0" with P037.
        Dim strRet() As String = Screen().FnSetToDB(Req("MC", "002"), True)
        Assert.Equal("0", strRet(0))
        Assert.Equal("P037", Codes(strRet(1)))
    End Sub

    <Fact>
    Public Sub SaveMC_RejectedValueDateAnswersV002BeforeAnyPrompt()
        ' A day the month does not have, stored on every row and sent as ValueDate, so the rows
        ' would match if the date were accepted.
        Dim strValueDate As String = "2026-02-30"
        TestDb.Exec("UPDATE BRS_tBillsReceivDet SET InstrDepDt = @p0", strValueDate)
        Dim strRet() As String = Screen().FnSetToDB(Req("MC", "001", strValueDate), True)
        Assert.Equal("0", strRet(0))
        ' The date check comes before the confirmed update, so V002 is returned and no status
        ' changes.
        Assert.Equal("V002", Codes(strRet(1)))
        Assert.Contains("Value Date is not valid.", strRet(1))
        Assert.Equal("E10,E20,E30", Statuses())
    End Sub

    <Fact>
    Public Sub RtnListItem_ReturnsThePurposesItems()
        TestDb.Exec("INSERT INTO SAM_tListItem (Purpose, ItemCode, ItemDesc) VALUES ('ECSPURPOSE','SAL','Salary credit')")
        Assert.Contains("<ItemCode>SAL</ItemCode>", Screen().FnRtnListItem("ECSPURPOSE", Req("N")))
    End Sub

    <Fact>
    Public Sub TaskGroup_FillsTheLastRowOrAppendsOne()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL>" & TaskRow & "</DETAIL>"))
        ' Without IsNewDataRow, FnTaskGroup fills the existing last row instead of adding one.
        Screen().FnTaskGroup(ds, "BTNPROCESS", "Y"c, "N"c, FocusToCtlID:="TXTVALUEDATE")
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Rows(0)
        Assert.Equal("BTNPROCESS|Y|N||TXTVALUEDATE", String.Join("|", dr("CTLID"), dr("ENABLE"), dr("VISIBLE"), dr("READONLY"), dr("FOCUSTOCTRL")))
        ' IsNewDataRow:=True appends a second row, leaving row 0 as filled above.
        Screen().FnTaskGroup(ds, "BTNCLEAR", yRnEnable:="N"c, IsNewDataRow:=True)
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("BTNCLEAR", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
    End Sub
End Class
