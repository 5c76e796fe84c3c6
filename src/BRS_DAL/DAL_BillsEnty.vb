Imports System.Collections.Generic
Imports System.IO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BRS_DAL
    ''' <summary>
    ''' Data access of the bills family (bills received BM2 in BRS_tBillsReceivDet, bills payable BM3
    ''' in BRS_tBillsPayableDet, their accounts in BRS_tInstrAcctLink). Results follow the family
    ''' convention: String() with the status in (0) and XML in (1), or a DataSet.
    ''' The _CCC/_EMP classes and the deposit-details DAL inherit from this one.
    ''' </summary>
    Public Class DAL_BillsEnty
        Protected Const TblRecv As String = "BRS_tBillsReceivDet"
        Protected Const TblPay As String = "BRS_tBillsPayableDet"
        Protected Const TblLink As String = "BRS_tInstrAcctLink"
        Protected Const LinkSuffix As String = "_BRS_tInstrAcctLink"
        ' Grid columns that are never written back to a table: the key, the nested account grid
        ' and the posting marks, which only the posting routine sets.
        Private Shared ReadOnly NotWritten As String() = {"BRDID", "hdnaccdet", "Status", "PostedBy", "PostedDt"}
        ' The bill columns the screens show and read (FnSelBills). The approval marks (Realz*, Collt*),
        ' which the screens add to the grid themselves, and the posting marks are left out.
        Private Const RecvCols As String = "BRDID, BrID, BRSPrdId, BRSAcctID, AccountName, CMPID, InstrNo, InstrDt, InstrDepDt, InstrAmt, DrawnBnk, DrawnBr, Deposited, InstrStat, InstrStatDt, CommAmt, WaiveOthBnkChrg, OthBnkChrg, JVNo"
        Private Const PayCols As String = "BRDID, BrID, BRSPrdId, BRSAcctID, AccountName, InstrNo, InstrDt, InstrAmt, IssuedBnk, IssuedBr, InstrStat, InstrStatDt"

        Protected objthedll As New StrManip()

        Public Property ScrXmlSchema As String

#Region "Selects"
        ''' <summary>The group of a screen (BRS_tScrGroup); "" when the screen has none.</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String
            Try
                Dim objVal As Object = DAComCon.FnScalar(strUnqID, "SELECT GroupID FROM BRS_tScrGroup WHERE ScrID = @p0", strScrID)
                If objVal Is Nothing OrElse IsDBNull(objVal) Then Return ""
                Return CStr(objVal)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Bills of one account still waiting for their status (Status '0'), deposited up to
        ''' UptoDate. The menu picks the table (BM3 payable, else received). One table ITEMDET; the
        ''' column AccountID repeats BRSAcctID for the screen's multiselect.
        ''' </summary>
        Public Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDate As String, ByVal strMnuID As String) As DataSet
            Dim lstCond As New List(Of String)
            Dim lstArgs As New List(Of Object)
            FnAddCond(lstCond, lstArgs, "BrID = @p{0}", strBrID)
            Return FnRecStatSel(strUnqID, strPrdID, strAcctID, strUptoDate, strMnuID, lstCond, lstArgs)
        End Function

        ''' <summary>
        ''' Selected bills of the multiselect grid (rows carrying Brdid) from BRS_tBillsReceivDet.
        ''' (0) "1" when bills came back, else "0"; (1) XML of Table (bills), Table1 (their account
        ''' links, BrID/BRDID named BRID_/BRDID_BRS_tInstrAcctLink) and Table2 (their BRDIDs).
        ''' </summary>
        Public Function FnBRS_sBillsRecevd_Sel(ByVal strUnqID As String, ByVal strMultiSelXML As String) As String()
            Return FnSelMultiSel(strUnqID, TblRecv, strMultiSelXML)
        End Function

        ''' <summary>Like FnBRS_sBillsRecevd_Sel, on BRS_tBillsPayableDet.</summary>
        Public Function FnBRS_sBillsPayAcc_sel(ByVal strUnqID As String, ByVal strMultiSelXML As String) As String()
            Return FnSelMultiSel(strUnqID, TblPay, strMultiSelXML)
        End Function

        ''' <summary>
        ''' Bills of one account whose status is already recorded (InstrStat given) with status date up
        ''' to UptoDate: (0) "-1", (1) Table, Table1, Table2 as in FnBRS_sBillsRecevd_Sel.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDate As String) As String()
            Return FnSelBills(strUnqID, TblRecv, "BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 AND IFNULL(InstrStat, '') <> '' AND InstrStatDt <= @p3", _
                              New Object() {strBrID, strPrdID, strAcctID, strUptoDate}, "-1")
        End Function

        ''' <summary>Bills payable of one account with status recorded between FromDate and ToDate.</summary>
        Public Function FnBRS_sSelBillsPayView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strFromDate As String, ByVal strToDate As String) As String()
            Return FnSelBills(strUnqID, TblPay, "BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 AND IFNULL(InstrStat, '') <> '' AND InstrStatDt BETWEEN @p3 AND @p4", _
                              New Object() {strBrID, strPrdID, strAcctID, strFromDate, strToDate}, "-1")
        End Function

        ''' <summary>History of one bill received (BRDID = the screen's HDU_PK_ID), shaped as FnBRS_sSelBillsView.</summary>
        Public Function FnBRS_sBillsStat_Sel_H(ByVal strUnqID As String, ByVal strLinkID As String) As String()
            Return FnSelBills(strUnqID, TblRecv, "BRDID = @p0", New Object() {strLinkID}, "-1")
        End Function

        ''' <summary>History of one bill payable, shaped as FnBRS_sSelBillsView.</summary>
        Public Function FnBRS_sBillsPayStat_Sel_H(ByVal strUnqID As String, ByVal strLinkID As String) As String()
            Return FnSelBills(strUnqID, TblPay, "BRDID = @p0", New Object() {strLinkID}, "-1")
        End Function
#End Region

#Region "Checks"
        ''' <summary>
        ''' The value date may not fall before the deposit date of any instrument in the grid.
        ''' "0" when it does, else "-1".
        ''' </summary>
        Public Function FnBRS_schkValueDate(ByVal strUnqID As String, ByVal strGridXML As String, ByVal strValueDate As String) As String()
            Try
                Dim dsGrid As DataSet = FnGridDS(strGridXML)
                If dsGrid.Tables.Count > 0 AndAlso dsGrid.Tables(0).Columns.Contains("InstrDepDt") Then
                    For Each drRow As DataRow In dsGrid.Tables(0).Rows
                        If String.CompareOrdinal(strValueDate, FnCol(drRow, "InstrDepDt")) < 0 Then Return FnResult("0", "")
                    Next
                End If
                Return FnResult("-1", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Every bill of the grid needs a principal account in BRS_tInstrAcctLink (a link row with an
        ''' AcctID). "0" when one has none.
        ''' </summary>
        Public Function BRS_schkpostaccount(ByVal strUnqID As String, ByVal strGridXML As String) As String()
            Return FnChkEachBill(strUnqID, strGridXML, "SELECT COUNT(*) FROM BRS_tInstrAcctLink WHERE BRDID = @p0 AND IFNULL(AcctID, '') <> ''")
        End Function

        ''' <summary>
        ''' A repatriation row (OprType 'Repatriation') of a bill of the grid needs its repatriation
        ''' account (RepAcctID). "0" when one lacks it.
        ''' </summary>
        Public Function BRS_schkrepaccount(ByVal strUnqID As String, ByVal strGridXML As String) As String()
            Return FnChkEachBill(strUnqID, strGridXML, "SELECT NOT EXISTS (SELECT 1 FROM BRS_tInstrAcctLink WHERE BRDID = @p0 AND OprType = 'Repatriation' AND IFNULL(RepAcctID, '') = '')")
        End Function

        ''' <summary>
        ''' Only a bill still at Status '0' may be posted. "0" when a bill of the grid is already
        ''' posted or unknown.
        ''' </summary>
        Public Function FnBRS_schkstatus(ByVal strUnqID As String, ByVal strGridXML As String) As String()
            Return FnChkEachBill(strUnqID, strGridXML, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BRDID = @p0 AND IFNULL(Status, '0') = '0'")
        End Function

        ''' <summary>
        ''' A cheque (InstrNo of one drawee bank) may appear once: not twice in the grid and not on
        ''' another bill received. "0" with the message text in (1) when it does.
        ''' </summary>
        Public Function BRS_sChequedistinct(ByVal strUnqID As String, ByVal strGridXML As String) As String()
            Try
                Dim dsGrid As DataSet = FnGridDS(strGridXML)
                Dim lstSeen As New List(Of String)
                If dsGrid.Tables.Count = 0 Then Return FnResult("-1", "")
                For Each drRow As DataRow In dsGrid.Tables(0).Rows
                    Dim strInstrNo As String = FnCol(drRow, "InstrNo")
                    Dim strBnk As String = FnCol(drRow, "DrawnBnk")
                    Dim strKey As String = strInstrNo & "|" & strBnk
                    If lstSeen.Contains(strKey) OrElse _
                       FnCount(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE InstrNo = @p0 AND IFNULL(DrawnBnk, '') = @p1 AND BRDID <> @p2", strInstrNo, strBnk, FnCol(drRow, "BRDID")) > 0 Then
                        Return FnResult("0", clsXMLMessage.FnAssgnMsgParam(strInstrNo, objthedll.FNReadResource("BS001", "en-US", "MSG")))
                    End If
                    lstSeen.Add(strKey)
                Next
                Return FnResult("-1", "")
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Updates"
        ''' <summary>
        ''' Writes a screen's grids to the bill tables: every row of the bill grid (DataGrid1 or
        ''' GrdPayDet_GrdXml) updates the bill it names by BRDID, in BRS_tBillsPayableDet when the screen
        ''' XML carries that table, else in BRS_tBillsReceivDet; every row of the account grid
        ''' (GrdActDet_GrdXml or GrdAccDet_GrdXml) updates the bill's account links in BRS_tInstrAcctLink
        ''' (by BRDID, and AcctID when the row has one). Only the columns the table has are written, the
        ''' status (InstrStat, InstrStatDt) only on a row approved (RealzApprove or ColltApprove "Y").
        ''' (0) "-1", (1) the number of rows written. The group and the override flag are taken as the
        ''' screens pass them; the update does not depend on them.
        ''' </summary>
        Public Function FnBRS_sBillsEntry_Upd(ByVal strUnqID As String, ByVal strScreenXML As String, ByVal strGroupID As String, ByVal blnAllowOverride As Boolean) As String()
            Try
                Dim colnEnt() As Collection = Nothing
                Dim dsScreen As New DataSet
                Dim strErr As String = "<ERRMSG></ERRMSG>"
                Dim objxmlmsg As New clsXMLMessage()
                Dim strTable As String = TblRecv
                Dim intRows As Integer = 0

                objxmlmsg.FuncGetXMLString(strScreenXML, colnEnt, dsScreen, strErr, ScrXmlSchema)
                If dsScreen.Tables.Contains(TblPay) Then strTable = TblPay
                If dsScreen.Tables.Contains("TBLCONTROL") AndAlso dsScreen.Tables("TBLCONTROL").Rows.Count > 0 Then
                    Dim drCtl As DataRow = dsScreen.Tables("TBLCONTROL").Rows(0)
                    For Each strGrid As String In New String() {"DataGrid1", "GrdPayDet_GrdXml"}
                        intRows += FnUpdGrid(strUnqID, strTable, FnCol(drCtl, strGrid))
                    Next
                    For Each strGrid As String In New String() {"GrdActDet_GrdXml", "GrdAccDet_GrdXml"}
                        intRows += FnUpdGrid(strUnqID, TblLink, FnCol(drCtl, strGrid))
                    Next
                End If
                Return FnResult("-1", CStr(intRows))
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>Writes the grid rows to BRS_tBillsReceivDet as FnBRS_sBillsEntry_Upd does. (0) "-1".</summary>
        Public Function FnBRS_sBills_Upd(ByVal strUnqID As String, ByVal strGridXML As String) As String()
            Try
                Return FnResult("-1", CStr(FnUpdGrid(strUnqID, TblRecv, strGridXML)))
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Posts the status of the bills of the grid that are still at Status '0': Status '1', the
        ''' grid's Instrstat, status date strStatDt, posted by/on. The menu picks the table; only bills
        ''' of the given product and account are touched (strBrID is the operating branch, not a filter:
        ''' the collection centre posts other branches' bills). (0) "-1", (1) the instrument numbers posted;
        ''' "0" when a bill of the grid was not posted (unknown, or already posted), (1) the instrument
        ''' numbers not posted.
        ''' </summary>
        Public Function FnBRS_sPosting1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strStatDt As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGridXML As String) As String()
            Return FnPostStatus(strUnqID, strBusnDt, strUsrID, strStatDt, strMnuID, strPrdID, strAcctID, strGridXML, True)
        End Function

        ''' <summary>As FnBRS_sPosting1, for every bill of the grid whatever its Status.</summary>
        Public Function FnBRS_sPosting(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strStatDt As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGridXML As String) As String()
            Return FnPostStatus(strUnqID, strBusnDt, strUsrID, strStatDt, strMnuID, strPrdID, strAcctID, strGridXML, False)
        End Function
#End Region

#Region "Shared work of the family"
        Protected Shared Function FnBillTable(ByVal strMnuID As String) As String
            If strMnuID = "BM3" Then Return TblPay
            Return TblRecv
        End Function

        Private Shared Function FnDateCol(ByVal strTable As String) As String
            If strTable = TblPay Then Return "InstrDt"
            Return "InstrDepDt"
        End Function

        ''' <summary>Adds "cond" with the value as the next positional parameter.</summary>
        Protected Shared Sub FnAddCond(ByVal lstCond As List(Of String), ByVal lstArgs As List(Of Object), ByVal strCond As String, ByVal objVal As Object)
            lstCond.Add(String.Format(strCond, lstArgs.Count))
            lstArgs.Add(objVal)
        End Sub

        ''' <summary>The branch filter on strCol: FrmBrID..ToBrID when both are given, else BrID alone.</summary>
        Protected Shared Sub FnAddBrCond(ByVal lstCond As List(Of String), ByVal lstArgs As List(Of Object), ByVal strCol As String, ByVal strBrID As String, ByVal strFrmBrID As String, ByVal strToBrID As String)
            If strFrmBrID <> "" And strToBrID <> "" Then
                FnAddCond(lstCond, lstArgs, strCol & " >= @p{0}", strFrmBrID)
                FnAddCond(lstCond, lstArgs, strCol & " <= @p{0}", strToBrID)
            Else
                FnAddCond(lstCond, lstArgs, strCol & " = @p{0}", strBrID)
            End If
        End Sub

        ''' <summary>
        ''' The select behind FnBRS_sRecStatDetls; lstCond/lstArgs carry the caller's own filters
        ''' (branch, ranges), product/account/date/status are added here.
        ''' </summary>
        Protected Function FnRecStatSel(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDate As String, ByVal strMnuID As String, ByVal lstCond As List(Of String), ByVal lstArgs As List(Of Object)) As DataSet
            Try
                Dim strTable As String = FnBillTable(strMnuID)
                FnAddCond(lstCond, lstArgs, "BRSPrdId = @p{0}", strPrdID)
                FnAddCond(lstCond, lstArgs, "BRSAcctID = @p{0}", strAcctID)
                FnAddCond(lstCond, lstArgs, FnDateCol(strTable) & " <= @p{0}", strUptoDate)
                lstCond.Add("IFNULL(Status, '0') = '0'")
                Dim dsRet As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT *, BRSAcctID AS AccountID FROM " & strTable & " WHERE " & String.Join(" AND ", lstCond) & " ORDER BY BRDID", lstArgs.ToArray())
                FnNoNulls(dsRet)
                Return FnAsGrid(dsRet)
            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Function FnSelMultiSel(ByVal strUnqID As String, ByVal strTable As String, ByVal strMultiSelXML As String) As String()
            Dim lstIDs As List(Of String) = FnGridBRDIDs(strMultiSelXML)
            If lstIDs.Count = 0 Then Return FnResult("0", "")
            Return FnSelBills(strUnqID, strTable, "BRDID IN (" & FnParamList(lstIDs.Count) & ")", lstIDs.ToArray(), "1")
        End Function

        ''' <summary>"@p0, @p1, ..." for intCount values (an IN list).</summary>
        Protected Shared Function FnParamList(ByVal intCount As Integer) As String
            Return String.Join(", ", Enumerable.Range(0, intCount).Select(Function(i) "@p" & i))
        End Function

        ''' <summary>The first table as the grid's ITEMDET rows of a NewDataSet.</summary>
        Protected Shared Function FnAsGrid(ByVal dsRet As DataSet) As DataSet
            dsRet.DataSetName = "NewDataSet"
            If dsRet.Tables.Count > 0 Then dsRet.Tables(0).TableName = "ITEMDET"
            Return dsRet
        End Function

        ''' <summary>
        ''' Bills matching strWhere with their account links: Table (bills, the columns RecvCols or
        ''' PayCols), Table1 (links), Table2 (BRDID). Tables are kept in the XML even when empty
        ''' (inline schema). (0) strFound when Table has rows, else "0" for a selection ("1") and "-1"
        ''' otherwise.
        ''' </summary>
        Protected Function FnSelBills(ByVal strUnqID As String, ByVal strTable As String, ByVal strWhere As String, ByVal objArgs() As Object, ByVal strFound As String) As String()
            Try
                Dim strIDs As String = "SELECT BRDID FROM " & strTable & " WHERE " & strWhere
                Dim dsRet As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT " & If(strTable = TblPay, PayCols, RecvCols) & " FROM " & strTable & " WHERE " & strWhere & " ORDER BY BRDID;" & _
                           "SELECT BrID AS BRID" & LinkSuffix & ", BRDID AS BRDID" & LinkSuffix & _
                           ", AcctID, PrdID, PrdType, OprtnId, OprType, AcctRealzAmt, RepAcctID FROM " & TblLink & " WHERE BRDID IN (" & strIDs & ") ORDER BY BRDID, AcctID;" & _
                           strIDs & " ORDER BY BRDID", objArgs)
                dsRet.DataSetName = "NewDataSet"
                FnNoNulls(dsRet)
                Dim strStat As String = strFound
                If dsRet.Tables("Table").Rows.Count = 0 AndAlso strFound = "1" Then strStat = "0"
                Dim swXml As New StringWriter()
                dsRet.WriteXml(swXml, XmlWriteMode.WriteSchema)
                Return FnResult(strStat, swXml.ToString())
            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Function FnPostStatus(ByVal strUnqID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strStatDt As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGridXML As String, ByVal blnOnlyNew As Boolean) As String()
            Try
                Dim strTable As String = FnBillTable(strMnuID)
                Dim dsGrid As DataSet = FnGridDS(strGridXML)
                Dim lstPosted As New List(Of String)
                Dim lstNotPosted As New List(Of String)
                Dim strSql As String = "UPDATE " & strTable & " SET Status = '1', InstrStat = @p0, InstrStatDt = @p1, PostedBy = @p2, PostedDt = @p3" & _
                                       " WHERE BRDID = @p4 AND BRSPrdId = @p5 AND BRSAcctID = @p6"
                If blnOnlyNew Then strSql &= " AND IFNULL(Status, '0') = '0'"
                If dsGrid.Tables.Count > 0 Then
                    For Each drRow As DataRow In dsGrid.Tables(0).Rows
                        If DAComCon.FnExecute(strUnqID, strSql, FnCol(drRow, "InstrStat"), strStatDt, strUsrID, strBusnDt, FnCol(drRow, "BRDID"), strPrdID, strAcctID) > 0 Then
                            lstPosted.Add(FnCol(drRow, "InstrNo"))
                        Else
                            lstNotPosted.Add(FnCol(drRow, "InstrNo"))
                        End If
                    Next
                End If
                If lstNotPosted.Count > 0 Then Return FnResult("0", String.Join(",", lstNotPosted))
                Return FnResult("-1", String.Join(",", lstPosted))
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Updates the row each grid row names in strTable: a bill by BRDID or, for BRS_tInstrAcctLink,
        ''' the links of BRDID (BRDID_BRS_tInstrAcctLink or BRDID) and AcctID when given. Returns the rows written.
        ''' </summary>
        Protected Function FnUpdGrid(ByVal strUnqID As String, ByVal strTable As String, ByVal strGridXML As String) As Integer
            Dim dsGrid As DataSet = FnGridDS(strGridXML)
            Dim intRows As Integer = 0
            If dsGrid.Tables.Count = 0 Then Return 0
            Dim dtGrid As DataTable = dsGrid.Tables(0)
            Dim blnLink As Boolean = (strTable = TblLink)
            Dim strKeyCol As String = "BRDID"
            If blnLink AndAlso dtGrid.Columns.Contains("BRDID" & LinkSuffix) Then strKeyCol = "BRDID" & LinkSuffix
            If Not dtGrid.Columns.Contains(strKeyCol) Then Return 0
            Dim lstTblCols As List(Of String) = FnTableCols(strUnqID, strTable)
            For Each drRow As DataRow In dtGrid.Rows
                Dim lstSet As New List(Of String)
                Dim lstArgs As New List(Of Object)
                ' The status (InstrStat, InstrStatDt) is written only with the approval of the row.
                Dim blnApproved As Boolean = FnCol(drRow, "RealzApprove") = "Y" OrElse FnCol(drRow, "ColltApprove") = "Y"
                For Each dcCol As DataColumn In dtGrid.Columns
                    Dim strCol As String = dcCol.ColumnName
                    If strCol.EndsWith(LinkSuffix, StringComparison.OrdinalIgnoreCase) Then
                        If Not blnLink Then Continue For
                        strCol = strCol.Substring(0, strCol.Length - LinkSuffix.Length)
                    End If
                    Dim strTblCol As String = lstTblCols.Find(Function(c) String.Equals(c, strCol, StringComparison.OrdinalIgnoreCase))
                    If strTblCol Is Nothing OrElse Array.Exists(NotWritten, Function(c) String.Equals(c, strTblCol, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    If blnLink AndAlso (strTblCol = "BrID" OrElse strTblCol = "AcctID") Then Continue For
                    If Not blnApproved AndAlso (strTblCol = "InstrStat" OrElse strTblCol = "InstrStatDt") Then Continue For
                    FnAddCond(lstSet, lstArgs, strTblCol & " = @p{0}", FnCol(drRow, dcCol.ColumnName))
                Next
                If lstSet.Count = 0 Then Continue For
                Dim strWhere As String = " WHERE BRDID = @p" & lstArgs.Count
                lstArgs.Add(FnCol(drRow, strKeyCol))
                If blnLink AndAlso FnCol(drRow, "AcctID") <> "" Then
                    strWhere &= " AND AcctID = @p" & lstArgs.Count
                    lstArgs.Add(FnCol(drRow, "AcctID"))
                End If
                intRows += DAComCon.FnExecute(strUnqID, "UPDATE " & strTable & " SET " & String.Join(", ", lstSet) & strWhere, lstArgs.ToArray())
            Next
            Return intRows
        End Function

        Private Shared Function FnTableCols(ByVal strUnqID As String, ByVal strTable As String) As List(Of String)
            Dim lstCols As New List(Of String)
            Dim dsCols As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT name FROM pragma_table_info(@p0)", strTable)
            If dsCols.Tables.Count > 0 Then
                For Each drRow As DataRow In dsCols.Tables(0).Rows
                    lstCols.Add(CStr(drRow(0)))
                Next
            End If
            Return lstCols
        End Function

        ''' <summary>
        ''' A check of every bill of the grid: strSql (the BRDID as @p0) must count a row for each.
        ''' "0" with the first BRDID it counts none for, else "-1".
        ''' </summary>
        Protected Function FnChkEachBill(ByVal strUnqID As String, ByVal strGridXML As String, ByVal strSql As String) As String()
            Try
                For Each strBRDID As String In FnGridBRDIDs(strGridXML)
                    If FnCount(strUnqID, strSql, strBRDID) = 0 Then Return FnResult("0", strBRDID)
                Next
                Return FnResult("-1", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>The BRDIDs of a grid (column BRDID or Brdid).</summary>
        Protected Function FnGridBRDIDs(ByVal strGridXML As String) As List(Of String)
            Dim lstIDs As New List(Of String)
            Dim dsGrid As DataSet = FnGridDS(strGridXML)
            If dsGrid.Tables.Count > 0 Then
                For Each drRow As DataRow In dsGrid.Tables(0).Rows
                    lstIDs.Add(FnCol(drRow, "BRDID"))
                Next
            End If
            Return lstIDs
        End Function

        Protected Function FnGridDS(ByVal strGridXML As String) As DataSet
            If strGridXML Is Nothing OrElse strGridXML.Trim() = "" Then Return New DataSet
            Return objthedll.FnXMLToDS(strGridXML, "")
        End Function

        ''' <summary>A row's value as a string; "" when the column is absent or null.</summary>
        Protected Shared Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return CStr(drRow(strCol))
        End Function

        Protected Shared Function FnCount(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray objArgs() As Object) As Integer
            Dim objVal As Object = DAComCon.FnScalar(strUnqID, strSql, objArgs)
            If objVal Is Nothing OrElse IsDBNull(objVal) Then Return 0
            Return CInt(objVal)
        End Function

        Protected Shared Sub FnNoNulls(ByVal dsData As DataSet)
            For Each dtTable As DataTable In dsData.Tables
                For Each drRow As DataRow In dtTable.Rows
                    For Each dcCol As DataColumn In dtTable.Columns
                        If IsDBNull(drRow(dcCol)) Then drRow(dcCol) = ""
                    Next
                Next
            Next
        End Sub

        Protected Shared Function FnResult(ByVal strStatus As String, ByVal strValue As String) As String()
            Dim strRet(2) As String
            strRet(0) = strStatus
            strRet(1) = strValue
            Return strRet
        End Function
#End Region
    End Class
End Namespace
