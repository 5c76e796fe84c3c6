' Saves, approves or rejects bills-receivable deposit grid rows according to strmode, and fills
' defaults for a new-mode screen. On save, rows are either written straight through
' FnBRS_sBillsEntry_Upd or, when FnChkApprv does not return "0", written one at a time and queued
' in the unauthorized store under the key branch|BRDID. Approve and reject later find those queue
' entries by the same key. Each mode's database work runs in one read-committed transaction on the
' connection named by strunqid, and class-level state (dsobj, colnEntVar, StrLclRet, StrErrMsg,
' TxnFlag) carries data between the helper calls.
Imports System.Data.SqlClient
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_BL
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized


Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS
    '*****************************************************************
    '  purpose      : Class of the Bills Receivable Deposit Details.
    '*****************************************************************

    Dim _ScrXmlSchema As String

#Region "FnSetToDB"
    ' *******************************************************************************************************************
    ' Description     : To enter values into database
    ' ********************************************************************************************************************
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' The Finally block rolls back whenever TxnFlag is still True, so a return or exception
        ' between a begin and an explicit commit or rollback never leaves the transaction open;
        ' the connection is closed on every exit.
        Try

            Dim RecArr As Integer
            Dim CarryXML As String
            Dim RecCnt As Integer, ClmCnt As Integer
            Dim ds1 As New DataSet
            Dim ds2 As New DataSet
            Dim dtdifSession As DataTable
            Dim grdActXml As String
            ' AuthDel starts at "-1" and is set to "0" by any update or queue call that returns
            ' something other than "-1"; MC and R use it as the all-calls-succeeded flag.
            Dim AuthDel As String = "-1"
            Dim StrPrvldgs() As String = New String(2) {}
            Dim DelPrvldgs() As String = New String(2) {}
            Dim CrpId As String
            Dim grpID As String

            Dim xmlstr1 As String


            Dim dr As DataRow
            Dim DtlsDet As DataSet
            Dim xmlstrgrd As String
            Dim dsitem As DataSet
            Dim dvgrddet As DataView
            Dim dsgrddet As DataSet
            Dim rowcount As Integer
            Dim ColumnName As String
            Dim brdid As String
            Dim BrSPrdId As String
            Dim BrsAcctid As String
            Dim StrGrp1 As String
            Dim dsupd As DataSet
            Dim strprocess As String
            Dim objbilltype As BRS_DAL.DAL_BillsEnty
            Dim objbills As BRS_DAL.DAL_BillsEnty
            Dim strBrID As String
            Dim GrpDeps As String
            Dim UpToDate As String
            Dim StrRetVal() As String
            Dim strInstrNo() As String
            Dim strPrdId As String
            Dim strAcctId As String
            Dim grdGrp As String
            Dim DelFromUnAuth() As String

            Dim IntCount As Integer

            Dim FnStrPrvldgs As String

            '**************end code***********************


            Dim dsauth As DataSet
            Dim dsunauth As DataSet
            Dim Blflg As Integer
            Dim flg As Integer

            ' Every branch below reads dsobj and colnEntVar, so this call with the incoming XML
            ' comes before them.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)


            strTblName = "BRS_tBillsReceivDet"


            ' The connection is registered under strunqid; every later objDATxn, objdal and objuna
            ' call passes strunqid so they all work on it.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' The group ID is passed unchanged to every FnBRS_sBillsEntry_Upd call in all three
            ' modes.
            grpID = objdal.FnFetchGroupID(strunqid, strScrID)

            ' MC saves, A approves, R rejects; any other mode skips straight to the final XML
            ' refresh and returns StrLclRet as it stands.
            Select Case strmode
                '  The Mode will be coming as MC if the User has mannualy changed the Modification state.

                Case "MC"
                    dsunauth = New DataSet
                    dsauth = New DataSet
                    Dim dsdtls As DataSet
                    Dim dsGrd As DataSet
                    Dim strbrdgrd As String
                    Dim arr(2) As String
                    '**********end code

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' dsdtls is a separate copy, so the per-row rewriting of DataGrid1 in the
                    ' approval path does not disturb dsobj.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    dsdtls = dsobj.Copy

                    ' DataGrid1 holds the grid rows as an XML string, parsed here into ds1.
                    strXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strXml)

                    ' The table is copied because a DataTable can belong to only one DataSet;
                    ' adding ds1's own table to dsunauth would throw.
                    dtdifSession = ds1.Tables(0).Copy
                    dsunauth.Tables.Add(dtdifSession)
                    '********end code

                    strconn = objsys.GetCnStr
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.cXActLvlReadCommitted)
                    TxnFlag = True

                    ' A "0" result returns the check's message immediately; the transaction begun
                    ' above is then rolled back by the Finally block, since TxnFlag is still True.
                    StrLclRet = objdal.BRS_sChequedistinct(strunqid, strXml)

                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1))
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    ' FnChkApprv returning "0" takes the direct path: one update for the whole
                    ' grid. Any other result takes the path that saves each row separately and
                    ' queues it for approval.
                    StrPrvldgs = objuna.FnChkApprv(strunqid, strMnuID)
                    If StrPrvldgs(0) = "0" Then
                        ' Grid rows go in unapproved, with "Auto" as last approver, while the
                        ' action-detail rows below are marked approved with the current user as
                        ' modifier.
                        FnAssignToDS(dsunauth, "APPROVE", "N")
                        FnAssignToDS(dsunauth, "RealzLstApprvdBy", "Auto")
                        FnAssignToDS(dsunauth, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsunauth, "RealzApprove", "N")
                        FnAssignToDS(dsunauth, "RealzReject", "N")
                        FnAssignToDS(dsunauth, "RealzSendToEdit", "N")


                        ' Each pass reads the same field, so the result equals a single pass. With
                        ' an empty grid, xmlstrgrd stays unset and xmlstr1 becomes just the empty
                        ' root.
                        For RecArr = 0 To ds1.Tables(0).Rows.Count - 1
                            xmlstrgrd = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                            xmlstrgrd = Replace(xmlstrgrd, "<NewDataSet>", "")
                            xmlstrgrd = Replace(xmlstrgrd, "</NewDataSet>", "")
                        Next

                        xmlstr1 = "<NewDataSet>" + xmlstrgrd + "</NewDataSet>"
                        ds2 = objthedll.FnXMLToDS(xmlstr1)

                        FnAssignToDS(ds2, "RealzLstApprvdBy", "")
                        FnAssignToDS(ds2, "RealzLstApprvdDt", "")
                        FnAssignToDS(ds2, "RealzApprove", "Y")
                        FnAssignToDS(ds2, "RealzReject", "N")
                        FnAssignToDS(ds2, "RealzSendToEdit", "N")
                        FnAssignToDS(ds2, "RealzLstModBy", strUsrID)
                        FnAssignToDS(ds2, "RealzLstModDt", strCrtdDt)
                        xmlstr1 = objthedll.FnXMLInAttrFrmt(dsunauth)
                        grdActXml = objthedll.FnXMLInAttrFrmt(ds2)


                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = xmlstr1
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grdActXml
                        ' These two tables are dropped before serialising, so the XML handed to
                        ' the update omits them.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("BRS_tInstrAcctLink")

                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), grpID, AllowOverride)
                        ' Any result other than "-1" sets AuthDel, which sends the mode to the
                        ' rollback below.
                        If StrLclRet(0) <> "-1" Then AuthDel = "0"

                    Else
                        dsauth = New DataSet
                        DtlsDet = New DataSet
                        dsunauth = New DataSet

                        ' The grid is read from the dsdtls copy, so dsobj's DataGrid1 is still
                        ' intact when it is read again below.
                        xmlstrgrd = dsdtls.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                        dsitem = objthedll.FnXMLToDS(xmlstrgrd)

                        ' Each grid row is handled alone: it is copied into a one-row ITEMDET set
                        ' and written back as DataGrid1, so the saved and queued screen XML
                        ' describes only that row.
                        For RecCnt = 0 To dsitem.Tables(0).Rows.Count - 1
                            dsdtls.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                            dr = dsitem.Tables(0).Rows(RecCnt)

                            dsgrddet = New DataSet
                            dsgrddet.Tables.Add("ITEMDET")
                            Dim dr1 As DataRow
                            dr1 = dsgrddet.Tables("ITEMDET").NewRow
                            dsgrddet.Tables("ITEMDET").Rows.Add(dr1)

                            For ClmCnt = 0 To dsitem.Tables(0).Columns.Count - 1
                                ' Passing 0 as the row index fills the single ITEMDET row column
                                ' by column.
                                FnAssignToDS1(dsgrddet, dsitem.Tables(0).Columns(ClmCnt).ColumnName, dsitem.Tables(0).Rows(RecCnt)(ClmCnt), 0)
                            Next

                            xmlstrgrd = objthedll.FnXMLInAttrFrmt(dsgrddet)

                            ' The approval fields are set only on the first row. They survive the
                            ' XML round-trip at the end of each pass, so later rows carry them
                            ' too.
                            If RecCnt = 0 Then
                                FnAssignToDS(dsdtls, "RealzLstApprvdBy", "")
                                FnAssignToDS(dsdtls, "RealzLstApprvdDt", "")
                                FnAssignToDS(dsdtls, "RealzApprove", "Y")
                                FnAssignToDS(dsdtls, "RealzReject", "N")
                                FnAssignToDS(dsdtls, "RealzSendToEdit", "Y")
                                FnAssignToDS(dsdtls, "RealzLstModBy", strUsrID)
                                FnAssignToDS(dsdtls, "RealzLstModDt", strCrtdDt)

                            End If

                            ' Queue key is branch|BRDID, the key approve, reject and the event
                            ' lookup use, and the display text is OprType|InstrNo. Both come from
                            ' the single-row copy.
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsgrddet.Tables(0).Rows(0)("BRDID")

                            StrDispFldName = dsgrddet.Tables(0).Rows(0)("OprType") + "|" + dsgrddet.Tables(0).Rows(0)("InstrNo")

                            dsdtls.Tables("TBLCONTROL").Rows(0)("DataGrid1") = xmlstrgrd
                            ' dsdtls is rebuilt from its own XML, and the single-row DataGrid1 is
                            ' then parsed again into dsGrd.
                            strscreenxml = objthedll.FnDSToXML(dsdtls)
                            dsGrd = New DataSet
                            dsdtls = objthedll.FnXMLToDS(strscreenxml)
                            strbrdgrd = dsdtls.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            dsGrd = objthedll.FnXMLToDS(strbrdgrd)

                            dvgrddet = New DataView(dsGrd.Tables(0))
                            ' The filter is set on the table's DefaultView, which the loop below
                            ' reads. For example, a row with Deposited='No' gives a count of 0, so
                            ' that row is neither saved nor queued.
                            dvgrddet.Table.DefaultView.RowFilter = "Deposited='Yes'"

                            dsgrddet = New DataSet
                            dsgrddet.Tables.Add("ItemDet")

                            ' rowcount is passed to FnAssignToDS1 so each filtered row fills its
                            ' own newly added ItemDet row.
                            For rowcount = 0 To dvgrddet.Table.DefaultView.Count - 1
                                dr1 = dsgrddet.Tables("ItemDet").NewRow
                                dsgrddet.Tables("ItemDet").Rows.Add(dr1)

                                For ClmCnt = 0 To dvgrddet.Table.Columns.Count - 1
                                    FnAssignToDS1(dsgrddet, dvgrddet.Table.Columns(ClmCnt).ColumnName, dvgrddet.Table.DefaultView(rowcount)(ClmCnt), rowcount)
                                Next

                                dsdtls.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                                ' DataGrid1 is replaced with the accumulated ItemDet rows, and the
                                ' screen XML that may be queued below is rebuilt from it.
                                dsdtls.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsgrddet)
                                strscreenxml = objthedll.FnDSToXML(dsdtls)

                                StrPrdId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId")
                                StrAcctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctId")
                                ' grdGrp is the full grid taken from dsobj, not the single-row
                                ' copy held in dsdtls.
                                grdGrp = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                                objdal.FnBRS_sUpdateBRSAcctID(strunqid, grdGrp, StrPrdId, StrAcctId)


                                ' The update receives the screen XML built from dsdtls, which
                                ' holds only the current row.
                                StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsdtls, StrErrMsg), grpID, AllowOverride)

                                If StrLclRet(0) <> "-1" Then AuthDel = "0"

                                If StrLclRet(0) = "-1" Then
                                    ' FnFetchFrmUnAuth decides between the two calls: a result
                                    ' other than "-1" inserts a new queue entry for this key, and
                                    ' "-1" updates the existing entry with the current screen XML.
                                    StrPrvldgs = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                                    If StrPrvldgs(0) <> "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                                    Else
                                        StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                                    End If

                                    ' A failed insert or update of the queue entry also forces the
                                    ' rollback below.
                                    If StrLclRet(0) <> "-1" Then AuthDel = "0"

                                End If

                            Next


                        Next

                        '*************end code*************

                    End If

                    ' AuthDel stays "-1" only if every update and queue call in this mode returned
                    ' "-1". A single other result rolls back the whole batch, and the save answers
                    ' "0" without P006.
                    If AuthDel = "-1" Then
                        ' The commit happens only when AuthDel is still "-1"; TxnFlag is cleared
                        ' so the Finally block does not roll back committed work.
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006"))
                    Else
                        'Procedure to rollback whole database related transaction here
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        ' After a rollback the save reports "0" regardless of the last call's
                        ' result.
                        StrLclRet(0) = "0"
                    End If


                    ' In this mode the value set here is replaced by the full screen XML after the
                    ' Select.
                    StrLclRet(1) = StrErrMsg

                ' Approve mode approves the queued entries and writes the approval flags back to
                ' the bills entry, all in one transaction.
                Case "A"
                    dsupd = New DataSet
                    dsauth = New DataSet
                    dsunauth = New DataSet
                    ds1 = New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.cXActLvlReadCommitted)
                    TxnFlag = True

                    strXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strXml)

                    ' RecArr has not been assigned in this mode, so it is 0 and the key is that of
                    ' the first grid row.
                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(RecArr)("BRDID")
                    StrDispFldName = ds1.Tables(0).Rows(0)("OprType") + "|" + ds1.Tables(0).Rows(0)("InstrNo")

                    ' Only results "0" and "1" go on to update; "2" to "5" each select a message
                    ' ID and leave StrLclRet(0) at "0".
                    StrRetVal = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)

                    objbilltype = New DAL_BillsEnty()
                    objbills = New DAL_BillsEnty()

                    strBrID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BrID")
                    UptoDate = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                    strPrdId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId")
                    StrAcctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctId")
                    grdGrp = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    ' On these codes nothing is committed; the open transaction is rolled back in
                    ' the Finally block.
                    If StrRetVal(0) = "2" Then
                        strMsgID = "P014"
                        StrLclRet(0) = "0"
                        ' For this code only, the message starts from the key itself, so earlier
                        ' messages in StrErrMsg are dropped.
                        StrErrMsg = strScrMVal
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID) + ":" + strScrMVal)
                    ElseIf StrRetVal(0) = "3" Then
                        strMsgID = "P007"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID) + ":" + strScrMVal)
                    ElseIf StrRetVal(0) = "4" Then
                        strMsgID = "V040"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID) + ":" + strScrMVal)
                    ElseIf StrRetVal(0) = "5" Then
                        strMsgID = "P008"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID) + ":" + strScrMVal)

                    End If

                    If StrRetVal(0) = "1" Or StrRetVal(0) = "0" Then


                        strXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ds2 = objthedll.FnXMLToDS(strxml)
                        ' This is copied for the same reason as on the saving path; the original table stays
                        ' in ds2.
                        dtdifSession = ds2.Tables(0).Copy
                        dsauth.Tables.Add(dtdifSession)

                        ' The whole grid copy is marked approved by the current user at strCrtdDt
                        ' before it replaces DataGrid1.
                        FnAssignToDS(dsauth, "RealzLstApprvdBy", strUsrID)
                        FnAssignToDS(dsauth, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsauth, "RealzApprove", "Y")
                        FnAssignToDS(dsauth, "RealzReject", "N")
                        FnAssignToDS(dsauth, "RealzSendToEdit", "N")

                        ' The action-detail XML is taken afresh on each pass and stripped of its
                        ' root, so it appears once inside the single root added below.
                        For RecArr = 0 To ds2.Tables(0).Rows.Count - 1
                            xmlstrgrd = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                            xmlstrgrd = Replace(xmlstrgrd, "<NewDataSet>", "")
                            xmlstrgrd = Replace(xmlstrgrd, "</NewDataSet>", "")
                        Next

                        xmlstr1 = "<NewDataSet>" + xmlstrgrd + "</NewDataSet>"
                        ' dsnew rebuilds the action-detail rows so they can be written back in
                        ' attribute format.
                        dsnew = objthedll.FnXMLToDS(xmlstr1)

                        strxml = objthedll.FnXMLInAttrFrmt(dsauth)
                        xmlstrgrd = objthedll.FnXMLInAttrFrmt(dsnew)

                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrgrd
                        ' TBLCONTROLDEF is dropped before serialising; BRS_tInstrAcctLink is kept
                        ' here, unlike the direct save path.
                        dsobj.Tables.Remove("TBLCONTROLDEF")

                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        ' The update's result is the baseline for the commit test; the loop below
                        ' can only lower it to "0".
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, grpID, AllowOverride)

                        'code for deleting records from unauth 

                        ds2 = New DataSet

                        strXml = ""
                        ' DataGrid1 now holds the grid with the approval flags written above.
                        strXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                        ' The grid is parsed again so the loop walks the same rows whose flags
                        ' were just written.
                        ds2 = objthedll.FnXMLToDS(strXml)

                        ' Each row is approved and then removed from the unauthorized queue. A
                        ' failed delete of any row sets StrLclRet to "0", so nothing is committed.
                        For RecArr = 0 To ds2.Tables(0).Rows.Count - 1
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds2.Tables(0).Rows(RecArr)("BRDID")

                            StrDispFldName = ds2.Tables(0).Rows(RecArr)("OprType") + "|" + ds2.Tables(0).Rows(RecArr)("InstrNo")

                            StrRetVal = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                            ' Row 0 was approved above; any other row that cannot be approved
                            ' leaves the whole approval uncommitted.
                            If RecArr > 0 And Not (StrRetVal(0) = "1" Or StrRetVal(0) = "0") Then StrLclRet(0) = "0"

                            ' The key is rebuilt in the same form for the queue delete that
                            ' follows.
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds2.Tables(0).Rows(RecArr)("BRDID")

                            StrDispFldName = ds2.Tables(0).Rows(RecArr)("InstrNo") + "|" + ds2.Tables(0).Rows(RecArr)("InstrDepDt") + "|" + ds2.Tables(0).Rows(RecArr)("InstrAmt") + "|" + ds2.Tables(0).Rows(RecArr)("InstrDepDt")


                            ' The queue entry is removed by the same branch|BRDID key that the
                            ' save path used to insert it.
                            DelFromUnAuth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            If DelFromUnAuth(0) <> "-1" Then StrLclRet(0) = "0"

                        Next

                        ' Commit needs both the update result and the last delete to be "-1";
                        ' failures on earlier rows have already set StrLclRet(0) to "0" inside the
                        ' loop.
                        If StrLclRet(0) = "-1" And DelFromUnAuth(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            ' Multiselect is cleared only on commit, so after a rollback the
                            ' returned XML keeps the user's selection.
                            dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect") = ""

                            TxnFlag = False
                        Else
                            'Procedure to rollback whole database related transaction here
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If

                        ' On failure strMsgID becomes E014, but no message is appended to
                        ' StrErrMsg.
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID))
                        Else
                            strMsgID = "E014"
                        End If
                    End If

                    ' Approve mode returns here with the refreshed screen XML and does not reach
                    ' the shared refresh after the Select.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    Return StrLclRet

                    '*************end code*************
                Case "R"
                    ' Reject mode rejects each queued row, then writes the rejection flags to the
                    ' bills entry in the same transaction.
                    dsauth = New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.cXActLvlReadCommitted)
                    TxnFlag = True

                    strXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    Me.ds1 = objthedll.FnXMLToDS(strXml)

                    ' A reject that finds no pending entry keeps the update after the loop from
                    ' committing.
                    For RecArr = 0 To Me.ds1.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + Me.ds1.Tables(0).Rows(RecArr)("BRDID")

                        ' Each row's queue entry is rejected by the branch|BRDID key; only AuthDel
                        ' keeps track of failures, since StrLclRet is overwritten on the next
                        ' pass.
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then AuthDel = "0"
                    Next


                    strXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds2 = objthedll.FnXMLToDS(strXml)
                    dtdifSession = ds2.Tables(0).Copy
                    dsauth.Tables.Add(dtdifSession)

                    ' Only the three state flags change here; unlike approval, the last-approver
                    ' fields are not written.
                    FnAssignToDS(dsauth, "RealzApprove", "N")
                    FnAssignToDS(dsauth, "RealzReject", "Y")
                    FnAssignToDS(dsauth, "RealzSendToEdit", "N")

                    ' As in the other modes, each pass reads the same field, so one root-stripped
                    ' copy is rewrapped below.
                    For RecArr = 0 To ds2.Tables(0).Rows.Count - 1
                        xmlstrgrd = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                        xmlstrgrd = Replace(xmlstrgrd, "<NewDataSet>", "")
                        xmlstrgrd = Replace(xmlstrgrd, "</NewDataSet>", "")
                    Next

                    xmlstr1 = "<NewDataSet>" + xmlstrgrd + "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(xmlstr1)

                    strxml = objthedll.FnXMLInAttrFrmt(dsauth)
                    xmlstrgrd = objthedll.FnXMLInAttrFrmt(dsnew)

                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrgrd
                    dsobj.Tables.Remove("TBLCONTROLDEF")

                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' The screen schema is handed to objdal before the update runs.
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, grpID, AllowOverride)
                    ' A failed reject overrides the update's own result, so the block below
                    ' neither reports P004 nor commits.
                    If AuthDel <> "-1" Then StrLclRet(0) = "0"

                    '*****************end code
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The outer test already requires "-1", so this always commits. When the
                        ' outer test fails, the rollback comes from the Finally block, because
                        ' TxnFlag is still True.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            'Procedure to rollback whole database related transaction here
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        ''*****************end code
                    End If
            End Select

            ' MC and R reach this point; StrLclRet(1) becomes the current dsobj screen XML
            ' together with StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            Return StrLclRet

        Catch ex As Exception
            ' Rethrowing keeps the original exception; the Finally block still rolls back and
            ' closes the connection.
            Throw
        Finally
            ' TxnFlag is True only when a begin was not matched by an explicit commit or rollback.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

#End Region

#Region "Initialise page for New Mode"
    '*************************************
    'Purpose    :   Initialises page for new mode
    'Input      :   strxml- XMLPassed
    'Return     :   String array with the new mode XML values
    '*************************************
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try

            Dim ds As New DataSet
            Dim StrRetVal(2) As String

            ' DETAIL is the name given to the dataset that FuncGetXMLString fills from the
            ' incoming XML.
            ds.DataSetName = "DETAIL"


            ' The incoming XML is parsed against _ScrXmlSchema into ds and colnEntVar before the
            ' defaults are written.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' Both the operating branch and the entry's branch default to the session branch, and
            ' the deposit date defaults to the business date.
            ds.Tables("TBLCONTROL").Rows(0)("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")

            ds.Tables("TBLCONTROL").Rows(0)("DtOfDep") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            ' "-1" is the success code, as in FnSetToDB; element 1 carries the filled screen XML.
            StrRetVal(0) = "-1"
            StrRetVal(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

            Return StrRetVal

        Catch
            Throw
        End Try
    End Function
#End Region
End Class
End Namespace
