' Saves, approves or rejects a batch of bills-realisation grid rows, depending on the screen mode.
' The screen XML is parsed once into dsobj, and every branch works on that DataSet and its
' TBLCONTROL grids. Mode "MC" checks and then either posts at once or queues the batch for a
' checker, mode "A" approves a queued entry and posts it, and mode "R" rejects queued entries. All
' branches share one connection keyed by strunqid, and TxnFlag records whether a transaction is
' open so the Finally block can roll it back. Most calls report success with "-1" in the first
' element of a two-string array, and this method returns the same shape, with the second element
' carrying the screen XML and messages.
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW

Namespace BRS_OM
Partial Public Class OM_BillsRecStat

    ''' <summary>
    ''' XMLStr is the whole screen as XML. AllowOverride is False on a first save and True once the
    ''' user has answered yes to the confirmation box; it is also passed on to every
    ''' FnBRS_sBillsEntry_Upd call.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsset As New DataSet
            Dim dsmain3 As New DataSet
            ' stret starts at "-1". The maker-checker save sets it to "0" only when the last queue
            ' call fails, and the reject path resets it to "0" before counting successful
            ' rejections.
            Dim stret As String = "-1"
            ' Receives the FnFetchFrmUnAuth result; only element 0 is tested.
            Dim XmlArray1(2) As String
            ' Overwritten by each FnChkApprv call; element 0 picks the branch.
            Dim strchkcheck(2) As String
            Dim groupid As String
            Dim xmlstrmain As String
            Dim xmlstred As String
            Dim grouping As String
            Dim strrowcount As String
            Dim dt As DataTable
            Dim i As Integer
            Dim j As Integer
            ' rowind is never assigned, so each lookup through it reads row 0.
            Dim rowind As Integer

            ' Every later step reads screen values from dsobj and colnEntVar, which this call is
            ' given to fill from XMLStr. It has to run first.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' BM2 selects the receivable detail table and BM3 the payable one; any other menu id
            ' falls back to the receivable table. strTblName is used only to read BrID, BRSPrdId
            ' and BRSAcctID for posting.
            If strMnuID = "BM2" Then
                strTblName = "BRS_tBillsReceivDet"
            ElseIf strMnuID = "BM3" Then
                strTblName = "BRS_tBillsPayableDet"
            Else
                strTblName = "BRS_tBillsReceivDet"
            End If
            ' Every data call, transaction, commit and rollback below is addressed by strunqid, so
            ' they all run on this one connection. The Finally block closes it on every exit.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' groupid is passed to FnRecordValdtion and to each FnBRS_sBillsEntry_Upd call.
            groupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' Any mode other than "MC", "A" or "R" skips all work and goes straight to the closing
            ' rebuild of the screen XML after the Select.
            Select Case strmode
                Case "MC"
                    Dim dsmain As New DataSet
                    Dim dsfetch As New DataSet
                    Dim strarr2(2) As String
                    Dim newdataset2 As DataSet
                    Dim newdataset3 As DataSet
                    Dim newdataset4 As DataSet
                    Dim newdataset5 As DataSet
                    Dim ds2 As DataSet
                    Dim ds3 As DataSet
                    Dim dataview1 As DataView
                    Dim row1 As DataRow
                    Dim rowindex As Integer
                    Dim k As Integer
                    Dim strvalmsg As String
                    Dim strpostmsg As String
                    ' Schema and caption are set on objbl before FnRecordValdtion runs further
                    ' down.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' XMLStr is rebuilt from the parsed screen so that FnRecordValdtion below sees the
                    ' same content as dsobj.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim strarrupto() As String
                    Dim strtmpupto As String
                    'value date checking
                    Dim AccOpenDt As String
                    Dim InstrStat As String

                    ' Three elements are made room for, but only element 0 is used, to name an
                    ' instrument in the V002 message.
                    ReDim strarrupto(2)
                    ' AccOpenDt holds TBLCONTROL ValueDate. It is the date the value-date check
                    ' compares against.
                    AccOpenDt = dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate")
                    strtmpupto = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ' The grid arrives escaped, possibly twice. Single-escaped "&lt;Row&gt;" and
                    ' double-escaped "&amp;lt;Row&amp;gt;" both become "<Row>". No replacement
                    ' here creates the pattern of another, so the order does not matter.
                    strtmpupto = strtmpupto.Replace("&lt;", "<")
                    strtmpupto = strtmpupto.Replace("&gt;", ">")
                    strtmpupto = strtmpupto.Replace("&amp;gt;", ">")
                    strtmpupto = strtmpupto.Replace("&amp;lt;", "<")
                    Dim dstmp As New DataSet
                    ' The decoded grid is parsed only to pick out instrument numbers; the check
                    ' below receives the decoded string itself.
                    dstmp = objthedll.FnXMLToDS(strtmpupto, "")
                    ' Each pass overwrites strarrupto(0) and InstrStat, so after the loop they
                    ' hold the last row's values. For rows with InstrNo 101 and 102, the V002
                    ' message names 102.
                    For i = 0 To dstmp.Tables(0).Rows.Count - 1
                        strarrupto(0) = dstmp.Tables(0).Rows(i)("InstrNo")
                        InstrStat = dstmp.Tables(0).Rows(i)("Instrstat")
                    Next

                    ' A "0" in element 0 means the check failed. The batch is stopped before the
                    ' confirmation prompt and before any transaction begins.
                    StrLclRet = objdal.FnBRS_schkValueDate(strunqid, strtmpupto, AccOpenDt)
                    If StrLclRet(0) = "0" Then
                        ' FnAssgnMsgParam puts the instrument phrase into the V002 resource text
                        ' read for strlang.
                        strvalmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date For Instrument No " + strarrupto(0) + "", _
                                                objthedll.FNReadResource("V002", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strvalmsg, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        ' Element 1 ends up as the whole screen rebuilt with StrErrMsg inside it,
                        ' and that is what goes back to the caller.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Confirmation takes two passes. The first call, with AllowOverride False,
                    ' returns P002 with a yes/no box, and the caller must resubmit with
                    ' AllowOverride True. FnRecordValdtion and everything after it run only
                    ' on that second pass.
                    If AllowOverride = False Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm", "")
                        ' The closing ERRMSG tag is cut off so that the MSGBOXSET element can be
                        ' added inside it, and the next line closes it again. "<ERRMSG>…</ERRMSG>"
                        ' becomes "<ERRMSG>…<MSGBOXSET>…</MSGBOXSET></ERRMSG>".
                        StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                        StrErrMsg &= "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                        ' This return uses StrRet, not StrLclRet. Element 0 is "0", and element 1
                        ' carries the prompt built above.
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                    ' Runs on XMLStr as rebuilt from dsobj before any grid rewriting. "-1" means
                    ' every record passed.
                    StrLclRet = objbl.FnRecordValdtion(strunqid, XMLStr, groupid)

                    ' A failed validation returns "1" in element 0 rather than "0". The
                    ' validator's own messages become StrErrMsg, and element 1 carries the screen
                    ' XML built from them.
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' This copy is taken before the grid columns are rewritten and before tables
                    ' are removed. The maker-checker path below rebuilds the stored
                    ' screen from this snapshot.
                    dsfetch = dsobj.Copy()
                    ' strxml and xmlstrmain start as the same grid string. xmlstrmain is then
                    ' reshaped into the account-detail grid, while dsset and dsmain carry the grid
                    ' that goes back into DataGrid1.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    xmlstrmain = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    dsset = objthedll.FnXMLToDS(strxml, "")
                    ' The table is copied because an ADO.NET DataTable can belong to only one
                    ' DataSet, and dsset still owns the original.
                    dt = dsset.Tables(0).Copy()
                    dsmain.Tables.Add(dt)
                    ' No transaction is open yet, so an exception from the checks below leaves
                    ' nothing for Finally to roll back.
                    TxnFlag = False
                    ' A result of "0" means this menu needs no checker. The batch is stamped as
                    ' approved by "Auto", posted and updated at once. Any other result falls
                    ' through to the Else branch, where the batch is queued for authorisation.
                    strchkcheck = objuna.FnChkApprv(strunqid, strMnuID)
                    If (strchkcheck(0) = "0") Then
                        ' These stamps go on dsmain, which becomes the new DataGrid1. They record
                        ' the automatic approval at strCrtdDt.
                        FnAssignToDS(dsmain, "RealzLstApprvdBy", "Auto")
                        FnAssignToDS(dsmain, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsmain, "RealzApprove", "Y")
                        FnAssignToDS(dsmain, "RealzReject", "N")
                        FnAssignToDS(dsmain, "RealzSendToEdit", "N")
                        ' The same replacement runs once per row, but it finds nothing after the
                        ' first pass, so the result is the same as one pass. With an empty grid
                        ' the loop body never runs and the tags stay in place.
                        For j = 0 To dsset.Tables(0).Rows.Count - 1
                            xmlstrmain = Replace(xmlstrmain, "<NewDataSet>", "")
                            xmlstrmain = Replace(xmlstrmain, "</NewDataSet>", "")
                        Next
                        ' Any NewDataSet tags inside the string are stripped, so the rebuilt
                        ' string has a single NewDataSet root. For example, "<NewDataSet><Row
                        ' …/></NewDataSet>" becomes "<Row …/>" and is wrapped again.
                        xmlstred = "<NewDataSet>" & xmlstrmain & "</NewDataSet>"
                        dsmain3 = objthedll.FnXMLToDS(xmlstred, "")
                        ' The last argument is a row index, and only 0 is passed here. The
                        ' approver fields stay blank in this grid, while DataGrid1 carries "Auto".
                        FnAssignToDS1(dsmain3, "RealzLstApprvdBy", "", 0)
                        FnAssignToDS1(dsmain3, "RealzLstApprvdDt", "", 0)
                        FnAssignToDS1(dsmain3, "RealzApprove", "Y", 0)
                        FnAssignToDS1(dsmain3, "RealzReject", "N", 0)
                        FnAssignToDS1(dsmain3, "RealzSendToEdit", "N", 0)
                        FnAssignToDS1(dsmain3, "RealzLstModBy", strUsrID, 0)
                        FnAssignToDS1(dsmain3, "RealzLstModDt", strCrtdDt, 0)
                        ' Both grids are written back in attribute format. DataGrid1 gets the
                        ' approval-stamped copy, and GrdActDet_GrdXml gets the grid with modifier
                        ' details.
                        xmlstred = objthedll.FnXMLInAttrFrmt(dsmain)
                        xmlstrmain = objthedll.FnXMLInAttrFrmt(dsmain3)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = xmlstred
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrmain

                        ' These tables are dropped so that the screen XML handed to
                        ' FnBRS_sBillsEntry_Upd leaves them out. DataTableCollection.Remove throws
                        ' ArgumentException if a named table is not present.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("BRS_tInstrAcctLink")
                        ' The posting-account check reads the stamped DataGrid1 string. "0" means
                        ' it failed, and the V717 message is returned.
                        StrLclRet = objdal.BRS_schkpostaccount(strunqid, xmlstred)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V717", "Process", objthedll.FNReadResource("V717", strlang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' The row count becomes a string here and is compared with "1". A one-row
                        ' grid gets the status check; a grid of two or more rows skips it.
                        strrowcount = dsset.Tables(0).Rows.Count
                        If strrowcount = "1" Then
                            StrLclRet = objdal.FnBRS_schkstatus(strunqid, xmlstred)
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V709", "Process", objthedll.FNReadResource("V709", strlang, "MSG"), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        End If
                        ' "0" from this account check stops the batch with V716, still before any
                        ' transaction.
                        StrLclRet = objdal.BRS_schkrepaccount(strunqid, xmlstred)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V716", "Process", objthedll.FNReadResource("V716", strlang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' On failure the checker's own text in element 1 becomes the message, with
                        ' an empty message code.
                        StrLclRet = objdal.BRS_sChequedistinct(strunqid, xmlstred)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' Posting and the bills update run in one transaction, so rolling back the
                        ' update also undoes the posting.
                        objDATxn.FuncBeginTransaction(strunqid, _
                                                 UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' The saving path posts with TBLCONTROL ValueDate. The approval paths (mode
                        ' "A") pass UptoDate in the same position.
                        StrLclRet = objdal.FnBRS_sPosting1(strunqid, _
                                    dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                    strBusnDt, _
                                    strUsrID, _
                                    dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"), _
                                    strMnuID, _
                                    dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                    dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), _
                                    xmlstred)

                        ' TxnFlag is cleared before the explicit rollback so that Finally does not
                        ' roll back a second time. The text returned by the posting fills the P037
                        ' message parameter.
                        If Not StrLclRet(0) = "-1" Then
                            TxnFlag = False
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                            strpostmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strpostmsg, "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' The update receives the screen rebuilt from dsobj after the grid rewrite
                        ' and table removal. AllowOverride is True by this point, since the False
                        ' case has already returned.
                        StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, _
                                                   objxmlmsg.FuncSetXMLString(colnEntVar, _
                                                        dsobj, _
                                                        StrErrMsg), _
                                                   groupid, _
                                                   AllowOverride)
                        ' Only a "-1" from the update commits the posting as well. Any other value
                        ' undoes both.
                        If Not StrRet(0) = "-1" Then
                            TxnFlag = False
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        Else
                            TxnFlag = False
                            objDATxn.FuncCommitTransaction(strunqid)
                        End If

                        ' "-1" with P020 reports a completed immediate posting.
                        StrLclRet(0) = "-1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' The maker-checker path starts from the snapshot taken before the
                    ' auto-approval branch, so it reads the grid as submitted.
                    xmlstrmain = dsfetch.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    ' dsnew, strScrMVal, StrDispFldName and strscreenxml are class-level, so their
                    ' last values here are the ones the queue calls below see.
                    dsnew = objthedll.FnXMLToDS(xmlstrmain, "")
                    ' The key is branch|product|account|UptoDate, joined by "|". For example,
                    ' evBrID "001", BRSPrdId "P1", BRSAcctID "A9" and UptoDate "D" give
                    ' "001|P1|A9|D". Product and account come from the snapshot's first table,
                    ' both at row 0.
                    For i = 0 To dsnew.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" _
                        + dsfetch.Tables(0).Rows(rowind)("BRSPrdId") + "|" _
                        + dsfetch.Tables(0).Rows(0)("BRSAcctID") + "|" _
                        + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                        ' The display value joins six grid columns of row i with "|", in a fixed
                        ' order.
                        StrDispFldName = dsnew.Tables(0).Rows(i)("AccountName") + "|" _
                        + dsnew.Tables(0).Rows(i)("InstrNo") + "|" _
                        + dsnew.Tables(0).Rows(i)("InstrDepDt") + "|" _
                        + dsnew.Tables(0).Rows(i)("InstrAmt") + "|" _
                        + dsnew.Tables(0).Rows(i)("DrawnBnk") + "|" _
                        + dsnew.Tables(0).Rows(i)("DrawnBr")

                        ' On later passes xmlstrmain already holds the grid written at the end of
                        ' the previous pass, so each pass builds on the flags set before it.
                        For j = 0 To dsset.Tables(0).Rows.Count - 1
                            xmlstrmain = Replace(xmlstrmain, "<NewDataSet>", "")
                            xmlstrmain = Replace(xmlstrmain, "</NewDataSet>", "")
                        Next
                        grouping = "<NewDataSet>" & xmlstrmain & "</NewDataSet>"
                        dsmain3 = objthedll.FnXMLToDS(grouping, "")
                        ' Row i is marked not approved and sent for editing, and carries the
                        ' maker's id and date.
                        FnAssignToDS1(dsmain3, "RealzLstApprvdBy", "", i)
                        FnAssignToDS1(dsmain3, "RealzLstApprvdDt", "", i)
                        FnAssignToDS1(dsmain3, "RealzApprove", "N", i)
                        FnAssignToDS1(dsmain3, "RealzReject", "", i)
                        FnAssignToDS1(dsmain3, "RealzSendToEdit", "Y", i)
                        FnAssignToDS1(dsmain3, "RealzLstModBy", strUsrID, i)
                        FnAssignToDS1(dsmain3, "RealzLstModDt", strCrtdDt, i)
                        ' dsmain holds the grid copied from DataGrid1 with no flag changes, so DataGrid1
                        ' gets the grid as submitted.
                        grouping = objthedll.FnXMLInAttrFrmt(dsmain)
                        xmlstrmain = objthedll.FnXMLInAttrFrmt(dsmain3)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = grouping
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrmain
                    Next

                    ' Several of these DataSets are replaced by the results of later FnXMLToDS
                    ' calls.
                    newdataset3 = New DataSet
                    newdataset4 = New DataSet
                    ds2 = New DataSet
                    newdataset5 = New DataSet
                    ' The screen queued for the checker is serialised from the snapshot, not from
                    ' dsobj, whose grids were rewritten above.
                    strscreenxml = objthedll.FnDSToXML(dsfetch)
                    ds3 = New DataSet
                    ' The queue writes run in their own transaction, which is ended by the commit
                    ' or rollback near the end of this branch.
                    objDATxn.FuncBeginTransaction(strunqid, _
                                                    UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' ds1 is parsed from the DataGrid1 that the loop above wrote, so it is only
                    ' used for the display value.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strxml, "")

                    ' This replaces the key built in the loop. The queue entry is keyed by row 0's
                    ' product and account in dsobj's first table.
                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" _
                    + dsobj.Tables(0).Rows(rowind)("BRSPrdId") + "|" _
                    + dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" _
                    + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                    StrDispFldName = ds1.Tables(0).Rows(rowind)("AccountName") + "|" _
                    + ds1.Tables(0).Rows(rowind)("InstrNo") + "|" _
                    + ds1.Tables(0).Rows(rowind)("InstrDepDt") + "|" _
                    + ds1.Tables(0).Rows(rowind)("InstrAmt") + "|" _
                    + ds1.Tables(0).Rows(rowind)("DrawnBnk") + "|" _
                    + ds1.Tables(0).Rows(rowind)("DrawnBr")
                    ' The snapshot screen is parsed again so its grid can be rebuilt under a new
                    ' table name.
                    ds2 = objthedll.FnXMLToDS(strscreenxml, "")
                    ds3 = objthedll.FnXMLToDS(ds2.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")
                    ' With no filter or sort on the default view, its count equals the grid's row
                    ' count. Every cell is copied through FnAssignToDS1, so a 3-row, 10-column
                    ' grid makes 30 calls.
                    dataview1 = New DataView(ds3.Tables(0))
                    newdataset2 = New DataSet
                    ' The copied rows land in a table named ItemDet, so the stored screen's grid
                    ' uses that name.
                    newdataset2.Tables.Add("ItemDet")
                    For rowindex = 0 To dataview1.Table.DefaultView.Count - 1
                        row1 = newdataset2.Tables("ItemDet").NewRow
                        newdataset2.Tables("ItemDet").Rows.Add(row1)
                        For k = 0 To dataview1.Table.Columns.Count - 1
                            FnAssignToDS1(newdataset2, dataview1.Table.Columns.Item(k).ColumnName, dataview1.Table.DefaultView.Item(rowindex).Item(k), rowindex)
                        Next
                    Next
                    ' DataGrid1 in ds2 is first cleared, then replaced with the ItemDet grid in
                    ' attribute format.
                    ds2.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                    ds2.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(newdataset2)
                    strscreenxml = objthedll.FnDSToXML(ds2)
                    ' The insert below runs only when element 0 is "0". Any other result queues
                    ' nothing, leaves stret at "-1", and still commits with P001.
                    XmlArray1 = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If XmlArray1(0) = "0" Then
                        ' If the insert fails, the same key is tried as an update of an existing
                        ' entry.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, _
                                        StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                        If Not StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, _
                                                              StrOprBrId, StrDispFldName, _
                                                              strscreenxml, strUsrID, strCrtdDt)
                        End If
                        ' stret becomes "0" only when the last of these calls did not return "-1".
                        ' That leads to the rollback below.
                        If Not StrLclRet(0) = "-1" Then
                            stret = "0"
                        End If
                    End If
                    ' stret stays "-1" unless the last queue call failed. Both branches clear
                    ' TxnFlag because the transaction is ended here.
                    If stret = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        ' This message is read with "en-US" rather than strlang.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    ' Element 0 keeps the last queue call's result, or the "-1" from
                    ' FnRecordValdtion if no queue call ran. Element 1 is replaced again after the
                    ' Select.
                    StrLclRet(1) = StrErrMsg

                ' Approval opens one transaction before the loop. Each row's key is sent to
                ' FnApprove, and every outcome of "1", "3", "4" or "5" returns from the method, so
                ' the loop moves to another row only when FnApprove returns some other value.
                Case "A"
                    Dim m1 As Integer
                    Dim dsmain4 As DataSet
                    Dim dsmain1 As DataSet
                    Dim dsds As DataSet
                    Dim dsmain2 As DataSet
                    Dim dsmain1_temp As DataSet
                    Dim strapr As String
                    Dim strapr1 As String
                    Dim strapr2() As String
                    Dim strdelunauth() As String
                    Dim ruleappr() As String
                    Dim strpostmsg As String
                    Dim strapprmsg As String
                    dsmain4 = New DataSet
                    dsmain1 = New DataSet
                    dsds = New DataSet
                    dsmain2 = New DataSet
                    dsmain1_temp = New DataSet
                    ReDim strapr2(2)
                    ' The early returns below for "3", "4" and "5" leave TxnFlag True, so Finally
                    ' rolls this transaction back.
                    objDATxn.FuncBeginTransaction(strunqid, _
                        UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    dsds = objthedll.FnXMLToDS(strxml, "")
                    For m1 = 0 To dsds.Tables(0).Rows.Count - 1

                        ' Product comes from row m1 of dsobj's first table, not from the grid.
                        ' Account and UptoDate are taken as in the save key, so the key matches
                        ' the one queued for that product.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" _
                        + dsobj.Tables(0).Rows(m1)("BRSPrdId") + "|" _
                        + dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" _
                        + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                        StrDispFldName = dsds.Tables(0).Rows(m1)("AccountName") + "|" _
                        + dsds.Tables(0).Rows(m1)("InstrNo") + "|" _
                        + dsds.Tables(0).Rows(m1)("InstrDepDt") + "|" _
                        + dsds.Tables(0).Rows(m1)("InstrAmt") + "|" _
                        + dsds.Tables(0).Rows(m1)("DrawnBnk") + "|" _
                        + dsds.Tables(0).Rows(m1)("DrawnBr")

                        'Call approve Transaction
                        ruleappr = objuna.FnApprove(strunqid, _
                                                    strMnuID, _
                                                    strScrMVal, _
                                                    StrOprBrId, _
                                                    strUsrID, _
                                                    strCrtdDt)

                        ' "1" means this user's approval stands. The batch is restamped and then
                        ' posted.
                        If ruleappr(0) = "1" Then
                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            xmlstrmain = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            dsmain3 = objthedll.FnXMLToDS(strxml, "")
                            ' The table is copied because a DataTable can belong to only one
                            ' DataSet and dsmain3 still owns it.
                            dt = dsmain3.Tables(0).Copy()
                            dsmain1_temp.Tables.Add(dt)
                            ' Unlike the save path, the approver recorded here is strUsrID, not
                            ' "Auto".
                            FnAssignToDS(dsmain1_temp, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(dsmain1_temp, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsmain1_temp, "RealzApprove", "Y")
                            FnAssignToDS(dsmain1_temp, "RealzReject", "N")
                            FnAssignToDS(dsmain1_temp, "RealzSendToEdit", "N")
                            ' Strips the NewDataSet tags so the string can be wrapped again with a
                            ' single root, as on the save path.
                            For j = 0 To dsmain3.Tables(0).Rows.Count - 1
                                xmlstrmain = Replace(xmlstrmain, "<NewDataSet>", "")
                                xmlstrmain = Replace(xmlstrmain, "</NewDataSet>", "")
                            Next
                            strxml = "<NewDataSet>" & xmlstrmain & "</NewDataSet>"
                            dsnew = objthedll.FnXMLToDS(strxml, "")
                            FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsnew, "RealzApprove", "Y")
                            FnAssignToDS(dsnew, "RealzReject", "N")
                            FnAssignToDS(dsnew, "RealzSendToEdit", "N")
                            ' Both grids are written back approval-stamped before XMLStr and the
                            ' copies below are taken from dsobj.
                            strxml = objthedll.FnXMLInAttrFrmt(dsmain1_temp)
                            xmlstrmain = objthedll.FnXMLInAttrFrmt(dsnew)
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrmain
                            strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            ' XMLStr is rebuilt after the stamping, with schema and caption set on
                            ' objbl as on the save path.
                            objbl.ScrXmlSchema = _ScrXmlSchema
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            objbl.ScrXmlCaption = _ScrXmlCaption
                            dsmain1 = dsobj.Copy
                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            xmlstrmain = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            ' dsset and dsmain2 hold the approval-stamped DataGrid1. dsmain2
                            ' becomes DataGrid1 on both paths that follow.
                            dsset = objthedll.FnXMLToDS(strxml, "")
                            dt = dsset.Tables(0).Copy()
                            dsmain2.Tables.Add(dt)
                            ' The transaction opened before the loop is still open, so TxnFlag
                            ' stays True until an explicit commit or rollback.
                            TxnFlag = True
                            ' This test is the reverse of the one on the saving path. When FnChkApprv returns
                            ' something other than "0", the approval posts through FnBRS_sPosting1
                            ' and deletes the unauthorised entry. When it returns "0", control
                            ' falls through to the FnBRS_sBills_Upd and FnBRS_sPosting path in the
                            ' Else branch.
                            strchkcheck = objuna.FnChkApprv(strunqid, strMnuID)
                            If Not (strchkcheck(0) = "0") Then
                                For j = 0 To dsset.Tables(0).Rows.Count - 1
                                    xmlstrmain = Replace(xmlstrmain, "<NewDataSet>", "")
                                    xmlstrmain = Replace(xmlstrmain, "</NewDataSet>", "")
                                Next
                                strapr = "<NewDataSet>" & xmlstrmain & "</NewDataSet>"
                                dsmain3 = objthedll.FnXMLToDS(strapr, "")
                                ' Only row 0 is stamped in the account-detail grid. Its approver
                                ' fields are blanked, while DataGrid1 keeps strUsrID.
                                FnAssignToDS1(dsmain3, "RealzLstApprvdBy", "", 0)
                                FnAssignToDS1(dsmain3, "RealzLstApprvdDt", "", 0)
                                FnAssignToDS1(dsmain3, "RealzApprove", "Y", 0)
                                FnAssignToDS1(dsmain3, "RealzReject", "N", 0)
                                FnAssignToDS1(dsmain3, "RealzSendToEdit", "N", 0)
                                FnAssignToDS1(dsmain3, "RealzLstModBy", strUsrID, 0)
                                FnAssignToDS1(dsmain3, "RealzLstModDt", strCrtdDt, 0)
                                strapr = objthedll.FnXMLInAttrFrmt(dsmain2)
                                xmlstrmain = objthedll.FnXMLInAttrFrmt(dsmain3)
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strapr
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrmain

                                ' These tables are removed only on this path. The fall-through
                                ' path below sends the update with them still in dsobj.
                                dsobj.Tables.Remove("TBLCONTROLDEF")
                                dsobj.Tables.Remove("BRS_tInstrAcctLink")

                                ' This runs inside the transaction begun above. On failure it
                                ' returns without rolling back and leaves TxnFlag True, so the
                                ' Finally block does the rollback.
                                StrLclRet = objdal.FnBRS_sPosting1(strunqid, _
                                               dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                            strBusnDt, _
                                            strUsrID, _
                                            dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), _
                                            strMnuID, _
                                            dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                            dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), _
                                            strapr)

                                ' The text returned by the posting fills the P037 message
                                ' parameter.
                                If Not StrLclRet(0) = "-1" Then
                                    StrLclRet(0) = "0"
                                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                    strpostmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strpostmsg, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                ' The update sees the stamped grids and the reduced table set,
                                ' inside the same transaction as the posting.
                                StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, _
                                                           objxmlmsg.FuncSetXMLString(colnEntVar, _
                                                                dsobj, _
                                                                StrErrMsg), _
                                                           groupid, _
                                                           AllowOverride)
                                ' A failed update rolls back the posting too, because both are in
                                ' one transaction.
                                If Not StrRet(0) = "-1" Then
                                    TxnFlag = False
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                Else
                                    ' TxnFlag is cleared here because each outcome below ends the
                                    ' transaction explicitly.
                                    TxnFlag = False
                                    ' The unauthorised entry is deleted inside the same
                                    ' transaction as the update, so it is removed only if the
                                    ' commit below goes through.
                                    strdelunauth = objuna.FnDeleteUnAuth(strunqid, _
                                                strMnuID, _
                                                strScrMVal, _
                                                StrOprBrId)
                                    ' A failed delete rolls back the posting and the update along
                                    ' with it.
                                    If Not strdelunauth(0) = "-1" Then
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If
                                    objDATxn.FuncCommitTransaction(strunqid)
                                End If
                                ' StrLclRet still holds the FnBRS_sPosting1 result, so its element
                                ' 1 fills the P023 parameter.
                                StrLclRet(0) = "-1"
                                strapprmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, _
                                                        objthedll.FNReadResource("P023", strlang, "MSG"))

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strapprmsg, "")

                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                            ' Reached when FnChkApprv returned "0". XMLStr and dsmain1 are
                            ' refreshed from the stamped dsobj, and the bills update runs before
                            ' posting.
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            dsmain1 = dsobj.Copy
                            xmlstrmain = dsmain1.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            StrLclRet = objdal.FnBRS_sBills_Upd(strunqid, xmlstrmain)
                            ' This returns with TxnFlag still True, so Finally rolls back.
                            If Not StrLclRet(0) = "-1" Then
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                            ' Same per-row stamping as on the save path, but each row is marked
                            ' approved and not sent for editing.
                            dsnew = objthedll.FnXMLToDS(xmlstrmain, "")
                            For i = 0 To dsnew.Tables(0).Rows.Count - 1
                                ' UptoDate is read here from dsobj's first table, not from
                                ' TBLCONTROL. The key left by the last pass is the one
                                ' FnDeleteUnAuth receives below.
                                strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" _
                                + dsds.Tables(0).Rows(m1)("BRSPrdId") + "|" _
                                + dsds.Tables(0).Rows(0)("BRSAcctID") + "|" _
                                + dsobj.Tables(0).Rows(0)("UptoDate")
                                StrDispFldName = dsnew.Tables(0).Rows(i)("AccountName") + "|" _
                                + dsnew.Tables(0).Rows(i)("InstrNo") + "|" _
                                + dsnew.Tables(0).Rows(i)("InstrDepDt") + "|" _
                                + dsnew.Tables(0).Rows(i)("InstrAmt") + "|" _
                                + dsnew.Tables(0).Rows(i)("DrawnBnk") + "|" _
                                + dsnew.Tables(0).Rows(i)("DrawnBr")

                                ' The loop bound uses dsmain3 as it stood before this pass rebuilt
                                ' it. The replacements find nothing after the first pass either
                                ' way.
                                For j = 0 To dsmain3.Tables(0).Rows.Count - 1
                                    xmlstrmain = Replace(xmlstrmain, "<NewDataSet>", "")
                                    xmlstrmain = Replace(xmlstrmain, "</NewDataSet>", "")
                                Next
                                strapr1 = "<NewDataSet>" & xmlstrmain & "</NewDataSet>"
                                dsmain3 = objthedll.FnXMLToDS(strapr1, "")
                                FnAssignToDS1(dsmain3, "RealzLstApprvdBy", "", i)
                                FnAssignToDS1(dsmain3, "RealzLstApprvdDt", "", i)
                                FnAssignToDS1(dsmain3, "RealzApprove", "Y", i)
                                FnAssignToDS1(dsmain3, "RealzReject", "N", i)
                                FnAssignToDS1(dsmain3, "RealzSendToEdit", "N", i)
                                FnAssignToDS1(dsmain3, "RealzLstModBy", strUsrID, i)
                                FnAssignToDS1(dsmain3, "RealzLstModDt", strCrtdDt, i)
                                ' DataGrid1 is set from dsmain2 on every pass, so it stays the
                                ' grid stamped before the FnChkApprv test.
                                strapr1 = objthedll.FnXMLInAttrFrmt(dsmain2)
                                xmlstrmain = objthedll.FnXMLInAttrFrmt(dsmain3)
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strapr1
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrmain
                            Next

                            ' strxml was last set before the FnChkApprv test, to DataGrid1 as stamped there, so this
                            ' posting sees the rows approved by strUsrID.
                            StrLclRet = objdal.FnBRS_sPosting(strunqid, _
                                           dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                            strBusnDt, _
                                            strUsrID, _
                                            dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), _
                                            strMnuID, _
                                            dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                            dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), _
                                            strxml)
                            ' This failure return leaves TxnFlag True, so Finally rolls back the
                            ' bills update made above.
                            If Not StrLclRet(0) = "-1" Then
                                StrLclRet(0) = "0"
                                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                strpostmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strpostmsg, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If

                            ' The update is the last write before the delete. Its failure rolls
                            ' back the bills update and the posting.
                            StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, _
                                                           objxmlmsg.FuncSetXMLString(colnEntVar, _
                                                                dsobj, _
                                                                StrErrMsg), _
                                                           groupid, _
                                                           AllowOverride)
                            If Not StrRet(0) = "-1" Then
                                TxnFlag = False
                                objDATxn.FuncRollbackTransaction(strunqid)
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            Else
                                TxnFlag = False
                                ' The delete uses the key left by the last pass of the stamping
                                ' loop.
                                strdelunauth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                If Not strdelunauth(0) = "-1" Then
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If
                                objDATxn.FuncCommitTransaction(strunqid)
                            End If
                            StrLclRet(0) = "-1"

                            ' Element 1 here comes from the FnBRS_sPosting result, which fills the
                            ' P023 parameter.
                            strapprmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, _
                                                    objthedll.FNReadResource("P023", strlang, "MSG"))

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strapprmsg, "")

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        ElseIf ruleappr(0) = "3" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "PROCESS", objthedll.FNReadResource("P007", "en-US", "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        ElseIf ruleappr(0) = "4" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V040", "PROCESS", objthedll.FNReadResource("V040", "en-US", "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        ElseIf ruleappr(0) = "5" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P008", "PROCESS", objthedll.FNReadResource("P008", "en-US", "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                    Next

                ' Reject opens one transaction, rejects each row's queued entry, stamps both grids
                ' as rejected, and runs the bills update. It commits only when at least one
                ' rejection and the update both succeeded.
                Case "R"
                    Dim dsrejvar As DataSet
                    Dim n As Integer

                    dsrejvar = New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, _
                                                        UdtTransactionLevel.ReadCommitted)
                    ' Any exception or unmatched outcome below leaves this set, so Finally rolls
                    ' back.
                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strxml, "")

                    ' Each grid row's unauthorised entry is rejected under a key built the same
                    ' way as on the maker-checker save: the row's product, row 0's account, and UptoDate.
                    ' Rows of one product share the key, so only the first finds the entry; the
                    ' update below commits only when one of them did.
                    stret = "0"
                    For n = 0 To ds1.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" _
                        + ds1.Tables(0).Rows(n)("BRSPrdId") + "|" _
                        + ds1.Tables(0).Rows(0)("BRSAcctID") + "|" _
                        + dsobj.Tables(0).Rows(0)("UptoDate")

                        StrLclRet = objuna.FnReject(strunqid, _
                                                        strMnuID, _
                                                        strScrMVal, _
                                                        StrOprBrId)
                        ' A single successful rejection is enough to mark the batch as rejected.
                        If StrLclRet(0) = "-1" Then stret = "-1"
                    Next

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    ' The table is copied into dsrejvar because dsmain3 still owns it. The reject
                    ' stamps go on the copy, which becomes the new DataGrid1.
                    dsmain3 = objthedll.FnXMLToDS(strxml, "")
                    dt = dsmain3.Tables(0).Copy()
                    dsrejvar.Tables.Add(dt)

                    FnAssignToDS(dsrejvar, "RealzApprove", "N")
                    FnAssignToDS(dsrejvar, "RealzReject", "Y")
                    FnAssignToDS(dsrejvar, "RealzSendToEdit", "N")

                    ' Each pass rereads GrdActDet_GrdXml, so the result equals a single pass. With
                    ' an empty grid xmlstrmain stays unassigned, and the wrap below gives an empty
                    ' NewDataSet.
                    For j = 0 To dsmain3.Tables(0).Rows.Count - 1
                        xmlstrmain = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                        xmlstrmain = Replace(xmlstrmain, "<NewDataSet>", "")
                        xmlstrmain = Replace(xmlstrmain, "</NewDataSet>", "")
                    Next

                    strxml = "<NewDataSet>" & xmlstrmain & "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")
                    ' The account-detail grid gets the same reject flags as DataGrid1, but no
                    ' approver or modifier fields are set.
                    FnAssignToDS(dsnew, "RealzApprove", "N")
                    FnAssignToDS(dsnew, "RealzReject", "Y")
                    FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                    strxml = objthedll.FnXMLInAttrFrmt(dsrejvar)
                    xmlstrmain = objthedll.FnXMLInAttrFrmt(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = xmlstrmain
                    ' Only TBLCONTROLDEF is removed here. BRS_tInstrAcctLink stays in the screen
                    ' sent to the update.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The schema is set on objdal here, because the update is called directly
                    ' rather than through objbl.
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, _
                                            strxml, _
                                            groupid, _
                                            AllowOverride)
                    ' If no rejection succeeded, element 0 is forced to "0" whatever the update
                    ' returned. For two rows whose rejections both fail, the update's work is left
                    ' to Finally's rollback.
                    If stret <> "-1" Then StrLclRet(0) = "0"

                    If StrLclRet(0) = "-1" Then
                        ' P004 is read with "en-US". Element 1 is rebuilt after the Select in any
                        ' case.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = (StrErrMsg)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            ' The commit covers the rejections and the bills update together.
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If

            End Select
            ' Every path that reaches here, including the maker-checker save and the reject,
            ' returns the screen rebuilt with the messages gathered in StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' The rethrow keeps the original stack trace. The Finally block still runs, rolling
            ' back when TxnFlag is set and always closing the connection opened at the start.
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
End Class
End Namespace
