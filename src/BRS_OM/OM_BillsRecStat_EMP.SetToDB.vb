' Saves a bills realization screen submission in one of three modes chosen by strmode: "MC"
' creates, "A" approves and "R" rejects. The function loads the incoming XML into entity variables
' and dsobj, picks the detail table from the menu ID and opens a connection keyed by strunqid that
' every later call shares. Grid contents move between steps as XML text in the TBLCONTROL columns
' DataGrid1 and GrdActDet_GrdXml, and each mode re-stamps them with realization flags. Create
' either posts at once or writes the screen to the unauthorised queue; approve releases queued
' entries and posts; reject marks them rejected. TxnFlag records an open transaction so that
' Finally rolls back anything left uncommitted before closing the connection.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOBO.clsWelnoNoBO
Imports WELNONOFRW.FRW.WELNONOFrmWrk
Imports WELNONOFRW.FRW.WorkFlow
Imports WELNONOFRW.FRW.TTComStruct
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP
    Inherits clsWelnoNoBO

    ''' <summary>
    ''' Returns a two-element status pair: element 0 is "-1" on success and another code otherwise,
    ''' element 1 is the screen XML carrying appended messages. In create mode, AllowOverride False
    ''' only asks for confirmation and saves nothing, so the caller must resubmit with True. StrRet
    ''' and StrLclRet are fields, not locals, so their contents can remain from earlier calls.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strXMLData As String
            Dim addreccnt As Int32
            Dim DSUnAuth As DataSet
            Dim DSUnAuth1 As DataSet
            Dim tblList As DataTable
            Dim i As Int32
            Dim j As Int32
            Dim LsFnChkApr() As String
            Dim LsFnFetchUnAuth() As String
            Dim RecBits As String
            Dim Flag As String
            Dim strstatus As String
            Dim strstatus1 As String
            Dim strPostXml As String
            Dim strItemXml As String
            Dim drv As DataView
            Dim rowcnt As Int32
            Dim drNew1 As DataRow
            Dim colcnt As Int32
            Dim rowidx As Int32
            Dim strUpdMsg As String
            Dim strPostErr As String
            Dim strApprXml As String
            Dim rejcnt As Int32

            ' Flag starts at "-1", which the create queue path reads as "commit". New String(2) {}
            ' makes arrays of three elements, indexes 0 to 2.
            DSUnAuth = New DataSet
            DSUnAuth1 = New DataSet
            Flag = "-1"
            LsFnFetchUnAuth = New String(2) {}
            LsFnChkApr = New String(2) {}

            'Call function to Assign the Values to the Entity Variable from the XMLstring
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' "BM3" reads payable details and every other menu ID reads receivable details.
            ' strTblName is the table whose row 0 supplies BrID, BRSPrdId, BRSAcctID and Valuedate
            ' to the posting calls.
            If strMnuID = "BM2" Then
                strTblName = "BRS_tBillsReceivDet"
            ElseIf strMnuID = "BM3" Then
                strTblName = "BRS_tBillsPayableDet"
            Else
                strTblName = "BRS_tBillsReceivDet"
            End If

            ' Every objDATxn, objdal and objuna call below passes strunqid, so all of them share
            ' this one connection and any transaction begun on it.
            objDATxn.FuncCreateConnection(strunqid, strconn)


            ' RecBits is passed on to record validation and to FnBRS_sBillsEntry_Upd.
            RecBits = objdal.FnFetchGroupID(strunqid, strScrID)

            ' Each mode ends either with an early Return or by falling through to the
            ' serialisation after End Select. An unmatched mode does nothing except serialise and
            ' return.
            Select Case strmode

                Case "MC" 'call create new block

                    Dim DSData1 As New DataSet
                    Dim DSData As New DataSet

                    ' The schema is set before the screen is serialised, so validation receives
                    ' XML built from the current entity variables and dsobj.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' The confirmation reply strips the closing ERRMSG tag, inserts a MSGBOXSET
                    ' block for yes/no buttons with focus and default event on "no", and then
                    ' closes the tag again. The code returns status "0" before any transaction
                    ' begins, so nothing is written.
                    If AllowOverride = False Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm", "")
                        StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                        StrErrMsg = StrErrMsg & "<MSGBOXSET>" & "<BTNTYPE>" & "yesno" & "</BTNTYPE>" & "<DEFFOCUS>" & "no" & "</DEFFOCUS>" & "<DEFEVENT>" & "no" & "</DEFEVENT>" & "</MSGBOXSET>" & "</ERRMSG>"
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                    ' Any validation result other than "-1" returns status "1" with the
                    ' validation's message text embedded in the screen XML.
                    StrLclRet = objbl.FnRecordValdtion(strunqid, XMLStr, RecBits)
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' DSData is a snapshot taken before the grid columns of dsobj are rewritten.
                    ' The queue path below serialises this snapshot and not the rewritten dsobj.
                    DSData = dsobj.Copy

                    ' The same grid text is kept twice: strxml is parsed into rows, while
                    ' strXMLData stays as text so its wrapper can be stripped and rebuilt.
                    strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                    strXMLData = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))

                    DSUnAuth = objthedll.FnXMLToDS(strxml, "")
                    ' The table is copied because a DataTable can belong to only one DataSet, and
                    ' adding the original to DSData1 would throw.
                    tblList = DSUnAuth.Tables(0).Copy
                    DSData1.Tables.Add(tblList)
                    ' TxnFlag is set only once a transaction is open, so a return before that
                    ' does not reach the rollback in Finally.
                    TxnFlag = False

                    ' A first element of "0" from the approval check means this entry bypasses the
                    ' queue. The rows are stamped as approved by "Auto" and posted directly inside
                    ' this block.
                    LsFnChkApr = objuna.FnChkApprv(strunqid, strMnuID)
                    If LsFnChkApr(0) = "0" Then
                        FnAssignToDS(DSData1, "RealzLstApprvdBy", "Auto")
                        FnAssignToDS(DSData1, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(DSData1, "RealzApprove", "Y")
                        FnAssignToDS(DSData1, "RealzReject", "N")
                        FnAssignToDS(DSData1, "RealzSendToEdit", "N")

                        ' Replace removes every occurrence on its first pass, so later passes
                        ' change nothing. If the grid has no rows, the loop does not run and the
                        ' text keeps its wrapper.
                        For i = 0 To DSUnAuth.Tables(0).Rows.Count - 1

                            strXMLData = Replace(strXMLData, "<NewDataSet>", "")
                            strXMLData = Replace(strXMLData, "</NewDataSet>", "")
                        Next

                        ' Rewrapping gives the grid rows a single root element, so FnXMLToDS can
                        ' read them as one document.
                        strPostXml = "<NewDataSet>" & strXMLData & "</NewDataSet>"

                        DSUnAuth1 = objthedll.FnXMLToDS(strPostXml, "")

                        ' FnAssignToDS1 takes a row index. Here it is 0, so these flags and the
                        ' modifier stamps are written to the first detail row.
                        FnAssignToDS1(DSUnAuth1, "RealzLstApprvdBy", "", 0)
                        FnAssignToDS1(DSUnAuth1, "RealzLstApprvdDt", "", 0)
                        FnAssignToDS1(DSUnAuth1, "RealzApprove", "Y", 0)
                        FnAssignToDS1(DSUnAuth1, "RealzReject", "N", 0)
                        FnAssignToDS1(DSUnAuth1, "RealzSendToEdit", "N", 0)
                        FnAssignToDS1(DSUnAuth1, "RealzLstModBy", strUsrID, 0)
                        FnAssignToDS1(DSUnAuth1, "RealzLstModDt", strCrtdDt, 0)

                        ' DataGrid1 receives the auto-approved grid and GrdActDet_GrdXml receives
                        ' the stamped detail, both in attribute format. strPostXml is the grid
                        ' that the checks and the posting use.
                        strPostXml = objthedll.FnXMLInAttrFrmt(DSData1)

                        strXMLData = objthedll.FnXMLInAttrFrmt(DSUnAuth1)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strPostXml
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strXMLData
                        ' DataTableCollection.Remove by name throws when the table is absent, so
                        ' dsobj must contain both tables at this point. The exception reaches
                        ' Finally, which only closes the connection because no transaction is open
                        ' yet.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("BRS_tInstrAcctLink")

                        ' A result of "0" means the user may not post to the account, and the code
                        ' returns V717 with status "0". None of these checks runs inside a
                        ' transaction, so their returns need no rollback.
                        StrLclRet = objdal.BRS_schkpostaccount_EMP(strunqid, strPostXml) 'Validate access of the user account.
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V717", "Process", objthedll.FNReadResource("V717", strlang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' The row count is compared as text. The status check runs only when the
                        ' grid holds exactly one row; for example, 2 rows give "2" and skip it.
                        strstatus = CStr(DSUnAuth.Tables(0).Rows.Count)
                        If strstatus = "1" Then
                            StrLclRet = objdal.FnBRS_schkstatus(strunqid, strPostXml)
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V709", "Process", objthedll.FNReadResource("V709", strlang, "MSG"), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        End If

                        'CHECK THE ACCOUNT WHETHER IT IS REALIZATION ACCOUNT
                        StrLclRet = objdal.BRS_schkrepaccount(strunqid, strPostXml)
                        ' A "0" from the realization-account check returns V716 with status "0".
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V716", "Process", objthedll.FNReadResource("V716", strlang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' The transaction begins only after every check has passed. From here on,
                        ' TxnFlag True lets Finally roll back if the posting call throws.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        ' The branch, product, account and value date come from row 0 of the
                        ' detail table, and the up-to date comes from TBLCONTROL. CType to String
                        ' throws if any of these cells holds DBNull.
                        StrLclRet = objdal.FnBRS_sPosting1(strunqid, _
                                                          CType(dsobj.Tables(strTblName).Rows(0).Item("BrID"), String), _
                                                          strBusnDt, _
                                                         strUsrID, _
                                                         CType(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"), String), _
                                                         strMnuID, _
                                                          CType(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), String), _
                                                          CType(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), String), _
                                                          CType(dsobj.Tables(strTblName).Rows(0).Item("Valuedate"), String), _
                                                        strPostXml)

                        ' TxnFlag is cleared before the explicit rollback, so Finally does not
                        ' roll back a second time. The P037 text is filled with the posting call's
                        ' second element by FnAssgnMsgParam.
                        If Not StrLclRet(0) = "-1" Then
                            TxnFlag = False
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                            strstatus1 = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), StrErrMsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strstatus1, "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' On success the code commits and returns "-1" with P001. The screen XML
                        ' in the reply carries the rewritten DataGrid1 and GrdActDet_GrdXml.
                        TxnFlag = False
                        objDATxn.FuncCommitTransaction(strunqid)

                        StrLclRet(0) = "-1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' The queue path starts from the unmodified snapshot, so its grid still has
                    ' the flags that arrived from the screen.
                    strXMLData = CStr(DSData.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))

                    dsnew = objthedll.FnXMLToDS(strXMLData, "")

                    ' addreccnt is never assigned in this function, so it stays 0 and the key
                    ' always uses row 0's product. For branch "01", product "P1", account "A9" and
                    ' up-to date "U", strScrMVal becomes "01|P1|A9|U". StrDispFldName joins the
                    ' six display fields of row j with "|".
                    For j = 0 To dsnew.Tables(0).Rows.Count - 1

                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + DSData.Tables(0).Rows(addreccnt)("BRSPrdId") + "|" + DSData.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        StrDispFldName = dsnew.Tables(0).Rows(j).Item("AccountName") + "|" + dsnew.Tables(0).Rows(j).Item("InstrNo") + "|" + dsnew.Tables(0).Rows(j).Item("InstrDepDt") + "|" + dsnew.Tables(0).Rows(j).Item("InstrAmt") + "|" + dsnew.Tables(0).Rows(j).Item("DrawnBnk") + "|" + dsnew.Tables(0).Rows(j).Item("DrawnBr")

                        ' On the first pass strXMLData is the snapshot grid. On later passes it is
                        ' the detail XML produced by the previous pass, so the flags written for
                        ' rows 0 to j-1 carry forward.
                        For i = 0 To DSUnAuth.Tables(0).Rows.Count - 1

                            strXMLData = Replace(strXMLData, "<NewDataSet>", "")
                            strXMLData = Replace(strXMLData, "</NewDataSet>", "")

                        Next

                        strItemXml = "<NewDataSet>" & strXMLData & "</NewDataSet>"
                        DSUnAuth1 = objthedll.FnXMLToDS(strItemXml, "")

                        ' The pending state for row j is RealzApprove "N" and RealzSendToEdit "Y",
                        ' with approver fields blank and the current user and date as modifier.
                        FnAssignToDS1(DSUnAuth1, "RealzLstApprvdBy", "", j)
                        FnAssignToDS1(DSUnAuth1, "RealzLstApprvdDt", "", j)
                        FnAssignToDS1(DSUnAuth1, "RealzApprove", "N", j)
                        FnAssignToDS1(DSUnAuth1, "RealzReject", "", j)
                        FnAssignToDS1(DSUnAuth1, "RealzSendToEdit", "Y", j)
                        FnAssignToDS1(DSUnAuth1, "RealzLstModBy", strUsrID, j)
                        FnAssignToDS1(DSUnAuth1, "RealzLstModDt", strCrtdDt, j)

                        ' DSData1 does not change inside this loop, so DataGrid1 receives the same
                        ' grid XML on every pass.
                        strItemXml = objthedll.FnXMLInAttrFrmt(DSData1)

                        strXMLData = objthedll.FnXMLInAttrFrmt(DSUnAuth1)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strItemXml
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strXMLData

                    Next j

                    Dim dsfnchkapregrid As New DataSet
                    Dim ds3Temp As New DataSet
                    Dim DsUnAuth2 As DataSet

                    ' The queued payload is built from the snapshot, not from dsobj, so the queue
                    ' holds the screen as submitted.
                    strscreenxml = objthedll.FnDSToXML(DSData)

                    ' Once TxnFlag is True, an exception in the row copy or the queue calls is
                    ' rolled back by Finally.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))

                    ds1 = objthedll.FnXMLToDS(strxml, "")
                    ' This key and display text are what the queue fetch, insert and update calls
                    ' below receive. Both use row addreccnt, which is 0, so one queue entry covers
                    ' the whole grid.
                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsobj.Tables(0).Rows(addreccnt)("BRSPrdId") + "|" + dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                    StrDispFldName = ds1.Tables(0).Rows(addreccnt).Item("AccountName") + "|" + ds1.Tables(0).Rows(addreccnt).Item("InstrNo") + "|" + ds1.Tables(0).Rows(addreccnt).Item("InstrDepDt") + "|" + ds1.Tables(0).Rows(addreccnt).Item("InstrAmt") + "|" + ds1.Tables(0).Rows(addreccnt).Item("DrawnBnk") + "|" + ds1.Tables(0).Rows(addreccnt).Item("DrawnBr")
                    ' The snapshot XML is parsed back so that its embedded DataGrid1 text can be
                    ' read as its own dataset.
                    dsfnchkapregrid = objthedll.FnXMLToDS(strscreenxml, "")
                    ds3Temp = objthedll.FnXMLToDS(CStr(dsfnchkapregrid.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")), "")
                    drv = New DataView(ds3Temp.Tables(0))
                    DsUnAuth2 = New DataSet
                    DsUnAuth2.Tables.Add("ItemDet")

                    ' Each row is rebuilt cell by cell in a new table named "ItemDet".
                    ' FnAssignToDS1 receives the column name, the value as text and the row index,
                    ' which matches the row just added. CStr throws on a DBNull cell, which stops
                    ' the save.
                    For rowcnt = 0 To drv.Table.DefaultView.Count - 1

                        drNew1 = DsUnAuth2.Tables("ItemDet").NewRow
                        DsUnAuth2.Tables("ItemDet").Rows.Add(drNew1)

                        For colcnt = 0 To drv.Table.Columns.Count - 1
                            FnAssignToDS1(DsUnAuth2, drv.Table.Columns(colcnt).ColumnName, CStr(drv.Table.DefaultView(rowcnt).Item(colcnt)), rowcnt)
                        Next colcnt
                    Next rowcnt

                    ' DataGrid1 is replaced with the rebuilt ItemDet grid, and the whole screen is
                    ' serialised again as the queue payload strscreenxml.
                    dsfnchkapregrid.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                    dsfnchkapregrid.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(DsUnAuth2)
                    strscreenxml = objthedll.FnDSToXML(dsfnchkapregrid)
                    ' A result of "0" from the fetch leads to an insert. After a failed insert the
                    ' record is updated instead, and a failure of the last call sets Flag to "0".
                    ' Any other fetch result writes nothing and leaves Flag at "-1", which
                    ' commits.
                    LsFnFetchUnAuth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If LsFnFetchUnAuth(0) = "0" Then
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                        If Not StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                        End If
                        If Not StrLclRet(0) = "-1" Then
                            Flag = "0"
                        End If
                    End If
                    ' Flag "-1" commits and returns P001; anything else rolls back and returns
                    ' the status of the last queue call without P001.
                    If Flag = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        ' This message is read from the "en-US" resource, not from strlang.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", (objthedll.FNReadResource("P001", "en-US", "MSG")), "")
                    Else
                        TxnFlag = False
                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If
                    ' If the fetch did not return "0", StrLclRet still holds the validation result
                    ' "-1". For example, a fetch returning "1" commits and the call returns "-1"
                    ' with P001.
                    StrLclRet(1) = StrErrMsg


                ' The transaction opens before the rows are examined. Any return that leaves
                ' TxnFlag True, including a posting failure, is rolled back by Finally.
                Case "A"

                    Dim DSData1 As New DataSet
                    Dim DSTemp2 As New DataSet
                    Dim DSData2 As New DataSet
                    Dim DSTemp1 As New DataSet
                    Dim vtDrw1() As String
                    Dim vtDrw() As String
                    Dim strxml1 As String
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                    DSTemp2 = objthedll.FnXMLToDS(strxml, "")


                    ' For each grid row, a key is built from that row's product, row 0's account
                    ' and the up-to date, and that entry is passed to the approval call.
                    For rowidx = 0 To DSTemp2.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsobj.Tables(0).Rows(rowidx)("BRSPrdId") + "|" + dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        StrDispFldName = DSTemp2.Tables(0).Rows(rowidx).Item("AccountName") + "|" + DSTemp2.Tables(0).Rows(rowidx).Item("InstrNo") + "|" + DSTemp2.Tables(0).Rows(rowidx).Item("InstrDepDt") + "|" + DSTemp2.Tables(0).Rows(rowidx).Item("InstrAmt") + "|" + DSTemp2.Tables(0).Rows(rowidx).Item("DrawnBnk") + "|" + DSTemp2.Tables(0).Rows(rowidx).Item("DrawnBr")

                        ' Result "1" continues with posting, while "3", "4" and "5" return P007,
                        ' V040 and P008 respectively. Any other code moves on to the next row. If
                        ' no row returns a handled code, the loop ends with TxnFlag True, so
                        ' Finally rolls back.
                        vtDrw1 = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)

                        ' Every path inside this block returns, so only the first row whose
                        ' approval returns "1" is posted. Later rows are not visited.
                        If vtDrw1(0) = "1" Then
                            strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                            strXMLData = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                            DSUnAuth1 = objthedll.FnXMLToDS(strxml, "")
                            tblList = DSUnAuth1.Tables(0).Copy
                            DSTemp1.Tables.Add(tblList)

                            ' The approver stamp uses the current user and date, unlike the "Auto"
                            ' stamp in create mode. The same flags are applied to the grid copy
                            ' and to the detail grid below.
                            FnAssignToDS(DSTemp1, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(DSTemp1, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(DSTemp1, "RealzApprove", "Y")
                            FnAssignToDS(DSTemp1, "RealzReject", "N")
                            FnAssignToDS(DSTemp1, "RealzSendToEdit", "N")
                            For i = 0 To DSUnAuth1.Tables(0).Rows.Count - 1
                                strXMLData = Replace(strXMLData, "<NewDataSet>", "")
                                strXMLData = Replace(strXMLData, "</NewDataSet>", "")
                            Next

                            strxml = "<NewDataSet>" + strXMLData + "</NewDataSet>"
                            dsnew = objthedll.FnXMLToDS(strxml, "")

                            FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsnew, "RealzApprove", "Y")
                            FnAssignToDS(dsnew, "RealzReject", "N")
                            FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                            strxml = objthedll.FnXMLInAttrFrmt(DSTemp1)
                            strXMLData = objthedll.FnXMLInAttrFrmt(dsnew)

                            ' From here DataGrid1 holds the approved grid. The FnBRS_sPosting call
                            ' further down receives this text through strxml, which is reread from
                            ' DataGrid1 a few lines later.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strXMLData

                            strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            objbl.ScrXmlSchema = _ScrXmlSchema
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            objbl.ScrXmlCaption = _ScrXmlCaption

                            DSData1 = dsobj.Copy
                            strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                            strXMLData = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                            DSUnAuth = objthedll.FnXMLToDS(strxml, "")
                            tblList = DSUnAuth.Tables(0).Copy
                            DSData2.Tables.Add(tblList)
                            TxnFlag = True

                            ' Here a result other than "0" selects FnBRS_sPosting1 with the value
                            ' date. A result of "0" instead updates the bills first and then calls
                            ' FnBRS_sPosting without a value date.
                            LsFnChkApr = objuna.FnChkApprv(strunqid, strMnuID)
                            If Not LsFnChkApr(0) = "0" Then

                                For i = 0 To DSUnAuth.Tables(0).Rows.Count - 1

                                    strXMLData = Replace(strXMLData, "<NewDataSet>", "")
                                    strXMLData = Replace(strXMLData, "</NewDataSet>", "")

                                Next

                                strApprXml = "<NewDataSet>" & strXMLData & "</NewDataSet>"
                                DSUnAuth1 = objthedll.FnXMLToDS(strApprXml, "")
                                FnAssignToDS1(DSUnAuth1, "RealzLstApprvdBy", "", 0)
                                FnAssignToDS1(DSUnAuth1, "RealzLstApprvdDt", "", 0)
                                FnAssignToDS1(DSUnAuth1, "RealzApprove", "Y", 0)
                                FnAssignToDS1(DSUnAuth1, "RealzReject", "N", 0)
                                FnAssignToDS1(DSUnAuth1, "RealzSendToEdit", "N", 0)
                                FnAssignToDS1(DSUnAuth1, "RealzLstModBy", strUsrID, 0)
                                FnAssignToDS1(DSUnAuth1, "RealzLstModDt", strCrtdDt, 0)
                                strApprXml = objthedll.FnXMLInAttrFrmt(DSData2)
                                strXMLData = objthedll.FnXMLInAttrFrmt(DSUnAuth1)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strApprXml
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strXMLData
                                ' Both tables must exist in dsobj at this point, or Remove throws.
                                dsobj.Tables.Remove("TBLCONTROLDEF")
                                dsobj.Tables.Remove("BRS_tInstrAcctLink")
                                StrLclRet = objdal.FnBRS_sPosting1(strunqid, _
                                                                  CType(dsobj.Tables(strTblName).Rows(0).Item("BrID"), String), _
                                                                  strBusnDt, _
                                                                 strUsrID, _
                                                                 CType(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"), String), _
                                                                 strMnuID, _
                                                                 CType(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), String), _
                                                                 CType(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), String), _
                                                                 CType(dsobj.Tables(strTblName).Rows(0).Item("Valuedate"), String), _
                                                                 strApprXml)
                                ' No explicit rollback happens here. TxnFlag is still True, so
                                ' Finally undoes the posting.
                                If Not StrLclRet(0) = "-1" Then
                                    StrLclRet(0) = "0"
                                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                    strPostErr = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), StrErrMsg1)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strPostErr, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                ' The bills entry update receives the full screen XML with the
                                ' approved grids. RecBits and AllowOverride are passed through
                                ' unchanged.
                                StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), RecBits, AllowOverride)

                                If Not StrRet(0) = "-1" Then
                                    TxnFlag = False
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet

                                Else
                                    ' TxnFlag is cleared before the queue entry is deleted, so a
                                    ' failed delete must be rolled back explicitly. The delete
                                    ' uses the key of the row being approved.
                                    TxnFlag = False
                                    vtDrw = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                    If Not vtDrw(0) = "-1" Then
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If
                                    objDATxn.FuncCommitTransaction(strunqid)
                                End If


                                ' At this point StrLclRet(1) is still the second element of the
                                ' posting result, because the entry update wrote to StrRet. That
                                ' value fills the P023 text, which follows P020.
                                StrLclRet(0) = "-1"
                                strUpdMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), objthedll.FNReadResource("P023", strlang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", (objthedll.FNReadResource("P020", strlang, "MSG")), "")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strUpdMsg, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                Return StrLclRet
                            Else
                                ' In this branch FnBRS_sBills_Upd receives the current DataGrid1
                                ' grid before any posting. Its failure returns "0", and Finally
                                ' rolls back.
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                DSData1 = dsobj.Copy
                                strXMLData = CStr(DSData1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                                StrLclRet = objdal.FnBRS_sBills_Upd(strunqid, strXMLData)
                                If Not StrLclRet(0) = "-1" Then
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If
                                dsnew = objthedll.FnXMLToDS(strXMLData, "")
                                For j = 0 To dsnew.Tables(0).Rows.Count - 1
                                    ' The product comes from row rowidx of the parsed grid, and
                                    ' the up-to date comes from the first table of dsobj.
                                    ' strScrMVal here is also the key used by the queue delete
                                    ' further down.
                                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + DSTemp2.Tables(0).Rows(rowidx)("BRSPrdId") + "|" + DSTemp2.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables(0).Rows(0)("UptoDate")
                                    StrDispFldName = dsnew.Tables(0).Rows(j).Item("AccountName") + "|" + dsnew.Tables(0).Rows(j).Item("InstrNo") + "|" + dsnew.Tables(0).Rows(j).Item("InstrDepDt") + "|" + dsnew.Tables(0).Rows(j).Item("InstrAmt") + "|" + dsnew.Tables(0).Rows(j).Item("DrawnBnk") + "|" + dsnew.Tables(0).Rows(j).Item("DrawnBr")

                                    ' DSUnAuth1 is replaced inside each pass, so the next pass
                                    ' strips and restamps the detail XML produced by the previous
                                    ' one. The flags of row j are set to approved with blank
                                    ' approver fields.
                                    For i = 0 To DSUnAuth1.Tables(0).Rows.Count - 1

                                        strXMLData = Replace(strXMLData, "<NewDataSet>", "")
                                        strXMLData = Replace(strXMLData, "</NewDataSet>", "")

                                    Next

                                    strxml1 = "<NewDataSet>" & strXMLData & "</NewDataSet>"
                                    DSUnAuth1 = objthedll.FnXMLToDS(strxml1, "")

                                    FnAssignToDS1(DSUnAuth1, "RealzLstApprvdBy", "", j)
                                    FnAssignToDS1(DSUnAuth1, "RealzLstApprvdDt", "", j)
                                    FnAssignToDS1(DSUnAuth1, "RealzApprove", "Y", j)
                                    FnAssignToDS1(DSUnAuth1, "RealzReject", "N", j)
                                    FnAssignToDS1(DSUnAuth1, "RealzSendToEdit", "N", j)
                                    FnAssignToDS1(DSUnAuth1, "RealzLstModBy", strUsrID, j)
                                    FnAssignToDS1(DSUnAuth1, "RealzLstModDt", strCrtdDt, j)
                                    strxml1 = objthedll.FnXMLInAttrFrmt(DSData2)

                                    strXMLData = objthedll.FnXMLInAttrFrmt(DSUnAuth1)
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml1
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strXMLData

                                Next j

                                ' strxml holds the DataGrid1 text reread after the approval stamp,
                                ' so this posting receives the approved grid.
                                StrLclRet = objdal.FnBRS_sPosting(strunqid, _
                                                                 CType(dsobj.Tables(strTblName).Rows(0).Item("BrID"), String), _
                                                                 strBusnDt, _
                                                                strUsrID, _
                                                                CType(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"), String), _
                                                                strMnuID, _
                                                                CType(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), String), _
                                                                CType(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), String), _
                                                               strxml)
                                ' A posting failure returns "0" with P037 filled from the posting
                                ' result, and Finally rolls back.
                                If Not StrLclRet(0) = "-1" Then
                                    StrLclRet(0) = "0"
                                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                    strPostErr = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), StrErrMsg1)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strPostErr, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet

                                End If
                                StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), RecBits, AllowOverride)

                                ' This update, delete, commit and reply sequence repeats the one
                                ' in the other approval branch.
                                If Not StrRet(0) = "-1" Then
                                    TxnFlag = False
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet

                                Else
                                    TxnFlag = False
                                    vtDrw = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                    If Not vtDrw(0) = "-1" Then
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If
                                    objDATxn.FuncCommitTransaction(strunqid)
                                End If

                                ' StrLclRet(1) here comes from FnBRS_sPosting and fills the P023
                                ' text.
                                StrLclRet(0) = "-1"
                                strUpdMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), objthedll.FNReadResource("P023", strlang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", (objthedll.FNReadResource("P020", strlang, "MSG")), "")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strUpdMsg, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                Return StrLclRet
                            End If

                        ElseIf vtDrw1(0) = "3" Then
                            ' These three codes return status "0" with a fixed "en-US" message.
                            ' TxnFlag remains True, so Finally rolls back.
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "PROCESS", (objthedll.FNReadResource("P007", "en-US", "MSG")), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        ElseIf vtDrw1(0) = "4" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V040", "PROCESS", (objthedll.FNReadResource("V040", "en-US", "MSG")), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        ElseIf vtDrw1(0) = "5" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P008", "PROCESS", (objthedll.FNReadResource("P008", "en-US", "MSG")), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                    Next rowidx

                ' Rejection keeps one transaction open across every queue reject and the entry
                ' update.
                Case "R"

                    Dim ds2Temp As New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                    ds1 = objthedll.FnXMLToDS(strxml, "")
                    ' Rows of one product share the key, so only the first finds the entry; the
                    ' entry update below commits only when one of them did.
                    strstatus = "0"
                    ' Example: with two rows where the first reject returns "-1" and the second
                    ' returns "1", strstatus ends as "-1" and the entry update can commit.
                    For rejcnt = 0 To ds1.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(rejcnt)("BRSPrdId") + "|" + ds1.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables(0).Rows(0)("UptoDate")
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then strstatus = "-1"
                    Next

                    ' Reject flags are stamped on the grid: RealzApprove "N", RealzReject "Y",
                    ' RealzSendToEdit "N". Approver fields are not changed.
                    strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                    DSUnAuth1 = objthedll.FnXMLToDS(strxml, "")

                    tblList = DSUnAuth1.Tables(0).Copy
                    ds2Temp.Tables.Add(tblList)
                    FnAssignToDS(ds2Temp, "RealzApprove", "N")
                    FnAssignToDS(ds2Temp, "RealzReject", "Y")
                    FnAssignToDS(ds2Temp, "RealzSendToEdit", "N")

                    For i = 0 To DSUnAuth1.Tables(0).Rows.Count - 1
                        ' Each pass takes the detail XML afresh, so its content appears once
                        ' before it is rewrapped below.
                        strXMLData = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")

                        strXMLData = Replace(strXMLData, "<NewDataSet>", "")
                        strXMLData = Replace(strXMLData, "</NewDataSet>", "")
                    Next i

                    strxml = "<NewDataSet>" & strXMLData & "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")

                    FnAssignToDS(dsnew, "RealzApprove", "N")
                    FnAssignToDS(dsnew, "RealzReject", "Y")
                    FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                    strxml = objthedll.FnXMLInAttrFrmt(ds2Temp)
                    strXMLData = objthedll.FnXMLInAttrFrmt(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strXMLData
                    ' Only TBLCONTROLDEF is removed here; BRS_tInstrAcctLink stays in the
                    ' serialised screen.
                    dsobj.Tables.Remove("TBLCONTROLDEF")

                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' In this mode the schema is set on objdal, not on objbl.
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, RecBits, AllowOverride)
                    ' When no reject succeeded, the update result is forced to "0". The code then
                    ' neither commits nor rolls back in this block, and Finally rolls back because
                    ' TxnFlag is still True.
                    If strstatus <> "-1" Then StrLclRet(0) = "0"

                    ' Only a successful update with at least one successful reject appends P004
                    ' and commits.
                    If StrLclRet(0) = "-1" Then


                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", (objthedll.FNReadResource("P004", "en-US", "MSG")), "")
                        StrLclRet(1) = StrErrMsg

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If

            End Select
            ' This line is reached by the create queue path, by approval when no row returns a
            ' handled code, and by rejection. Element 0 keeps whatever the last call left in
            ' StrLclRet.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' The exception is rethrown with its stack intact, and the Finally block still runs.
            Throw
        Finally
            ' Every path that commits or rolls back clears TxnFlag first. A True flag here
            ' therefore means a transaction was left open by a return or an exception.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            ' The connection is closed on every exit, including early returns and exceptions.
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function

End Class
End Namespace
