' Saves one bills-realisation screen to the database and returns the rebuilt screen XML with its
' messages. It loads the request into colnEntVar and dsObj, picks the detail table from the menu
' id, opens a connection and fetches the group id, then branches on strMode. Mode "MC" validates
' and then either posts at once or stores a pending record. Mode "A" approves that pending record
' and posts it, and mode "R" rejects it. Grid rows travel as XML in the TBLCONTROL columns
' DataGrid1 and GrdActDet_GrdXml, with the Realz* audit columns set before each write. The shared
' TxnFlag tells Finally whether a transaction is still open to roll back.
#Region "Imports"
Imports OM_Reports
Imports DAL_BRS.DAL_BRS.clsDALBRS
Imports DAL_LOANS.DAL_LOANS.clsOMLoan
Imports BL_BRS.BL_BRS.clsBLBRS
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.FRW
Imports WELNONO.BRS_BL
#End Region

Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_CCC

#Region "Main FUNCTION FnSetToDB"
        ''' <summary>
        ''' Returns a two-element array. Element 0 is "-1" on the success paths and "0" on most
        ''' failures, but "1" when FnRecordValdtion rejects the record. Element 1 holds the screen
        ''' XML rebuilt by FuncSetXMLString, carrying every message appended to StrErrMsg.
        ''' Throughout this method, a callee result of "-1" in element 0 is treated as success and
        ''' any other value as failure.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim GetDS As New DataSet
                Dim postdataset As New DataSet
                ' Outcome flag that each mode reads differently. In "MC" it starts at "-1" and a
                ' failed pending-record write turns it to "0". In "R" it is reset to "0" and turns
                ' to "-1" once any FnReject call succeeds.
                Dim strOldGenMod As String = "-1"
                Dim FnChkUnAuthRet(2), FnChkApprvRet(2) As String
                Dim dt As DataTable
                Dim i, j, k As Integer
                Dim grddetdsxml As String
                Dim strcmpnyid As String

                ' Everything below reads colnEntVar and dsObj after this call, so it has to run
                ' before any other step.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsObj)

                'Getting the TblName
                If strMnuId = "BM2" Then
                    strTblName = "BRS_tBillsReceivDet"
                ElseIf strMnuId = "BM3" Then
                    strTblName = "BRS_tBillsPayableDet"
                Else
                    strTblName = "BRS_tBillsReceivDet"
                End If

                ' The connection is keyed by strUnqId, and every later DAL and transaction call
                ' passes that same key. Finally closes it on every exit, including the many early
                ' Returns inside the Select.
                objDATxn.FuncCreateConnection(strUnqId, strConn)

#Region "get cmpnyid"

                ' strcmpnyid is passed to FnRecordValdtion and to each FnBRS_sBillsEntry_Upd call
                ' in all three modes.
                strcmpnyid = objDAL.FnFetchGroupID(strUnqId, strScrId)

#End Region

                ' Only "MC", "A" and "R" do any work here. Any other mode skips straight to the
                ' common tail, which just rebuilds the screen XML.
                Select Case strMode
                    Case "MC"
                        Dim ControlDS As New DataSet
                        Dim dsBeforeEdit As New DataSet
                        Dim ValDate As String
                        Dim ValGridStr As String
                        Dim strgrid() As String
                        Dim grddatasetF As DataSet
                        Dim Instrstatus As String
                        Dim strValMsg As String
                        Dim strPostXml As String
                        Dim strEditXml As String
                        Dim cntval As String
                        Dim i1, j1 As Integer

                        ' The schema and caption are set on objBL around the re-serialisation, so
                        ' FnRecordValdtion later receives XMLStr built from the current dsObj.
                        objBL.ScrXmlSchema = _ScrXmlSchema   'Setting the XML Schema to class variable
                        XMLStr = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                        objBL.ScrXmlCaption = _ScrXmlCaption

                        'Converting Datasets to Grid XML
                        ReDim strgrid(2)
                        ' The grid XML arrives entity-escaped inside TBLCONTROL. Both single
                        ' (&lt;) and double (&amp;lt;) escaped brackets are turned back into
                        ' markup before parsing.
                        ValDate = dsObj.Tables("TBLCONTROL").Rows(0)("ValueDate")
                        ValGridStr = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ValGridStr = ValGridStr.Replace("&lt;", "<")
                        ValGridStr = ValGridStr.Replace("&gt;", ">")
                        ' Example: "&amp;lt;Row&amp;gt;" contains neither "&lt;" nor "&gt;", so
                        ' the first two replacements leave it alone, and these two turn it into
                        ' "<Row>".
                        ValGridStr = ValGridStr.Replace("&amp;gt;", ">")
                        ValGridStr = ValGridStr.Replace("&amp;lt;", "<")
                        grddatasetF = New DataSet
                        grddatasetF = objthedll.FnXMLToDS(ValGridStr, "")
                        ' When the loop ends, strgrid(0) holds the InstrNo of the last grid row.
                        ' The V002 message below names that instrument. With no rows, strgrid(0)
                        ' stays Nothing.
                        For j = 0 To grddatasetF.Tables(0).Rows.Count - 1
                            strgrid(0) = grddatasetF.Tables(0).Rows(j)("InstrNo")
                            Instrstatus = grddatasetF.Tables(0).Rows(j)("Instrstat")

                        Next
                        ' The value-date check runs on the unescaped grid XML, before the
                        ' confirmation prompt and before any write. A result of "0" ends the call
                        ' with V002.
                        StrLclRet = objDAL.FnBRS_schkValueDate(strUnqId, ValGridStr, ValDate)
                        If StrLclRet(0) = "0" Then

                            strValMsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date For Instrument No " & strgrid(0), objthedll.FNReadResource("V002", strlang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strValMsg)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                            Return StrLclRet

                        End If

                        ' This is a two-pass protocol. The first submit, with AllowOverride False,
                        ' only returns a yes/no prompt and writes nothing. The client must
                        ' resubmit with AllowOverride True to reach validation and the writes.
                        If AllowOverride = False Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm")
                            ' The closing ERRMSG tag is stripped so the MSGBOXSET block lands
                            ' inside ERRMSG, and the tag is then re-added. The block asks for
                            ' yes/no buttons, with focus and the default event both on "no".
                            StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                            StrErrMsg = StrErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                            Return StrRet

                        Else
                            'Validate the values here...                
                            StrLclRet = objBL.FnRecordValdtion(strUnqId, XMLStr, strcmpnyid)
                            ' Any result other than "-1" from FnRecordValdtion is a failure. Its
                            ' message text in element 1 becomes StrErrMsg, and element 0 is set to
                            ' "1" rather than "0".
                            If (StrLclRet(0) <> "-1") Then
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                Return StrLclRet
                            End If
                        End If

                        ' The snapshot is taken before DataGrid1 and GrdActDet_GrdXml are
                        ' rewritten. The pending-approval path below builds the stored screen XML
                        ' from these pre-edit values.
                        dsBeforeEdit = dsObj.Copy

                        ' DataGrid1 is read here as stored, without the unescaping applied to
                        ' ValGridStr. ControlDS receives a copy of its first table, so ControlDS
                        ' can be changed without touching GetDS.
                        strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        grddetdsxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        GetDS = objthedll.FnXMLToDS(strxml, "")
                        dt = GetDS.Tables(0).Copy()
                        ControlDS.Tables.Add(dt)

                        '###############  Approval rights facility  ###############
                        TxnFlag = False '  "TxnFlag" will be set true write from transaction-Begin/Rollback/Commit
                        ' When FnChkApprv returns "0", this block posts at once and returns on
                        ' every path. Any other result skips the block and falls through to the
                        ' pending-approval code after it.
                        FnChkApprvRet = objuna.FnChkApprv(strUnqId, strMnuId)
                        If FnChkApprvRet(0) = "0" Then
                            '#### If Maker is not Checker "FnApprove(0)=0" insert it in  T-files only ####
                            FnAssignToDS(ControlDS, "RealzLstApprvdBy", "Auto")
                            FnAssignToDS(ControlDS, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(ControlDS, "RealzApprove", "Y")
                            FnAssignToDS(ControlDS, "RealzReject", "N")
                            FnAssignToDS(ControlDS, "RealzSendToEdit", "N")

                            ' Replace removes every wrapper tag on the first pass, so later passes
                            ' change nothing. The next statement puts back a single NewDataSet
                            ' root.
                            For k = 0 To GetDS.Tables(0).Rows.Count - 1
                                grddetdsxml = Replace(grddetdsxml, "<NewDataSet>", "")
                                grddetdsxml = Replace(grddetdsxml, "</NewDataSet>", "")
                            Next
                            strPostXml = "<NewDataSet>" & grddetdsxml & "</NewDataSet>"
                            postdataset = objthedll.FnXMLToDS(strPostXml, "")
                            ' The trailing argument is the row position, as in the ItemDet copy
                            ' loop further down. Here only row 0 is stamped.
                            FnAssignToDS1(postdataset, "RealzLstApprvdBy", "", 0)
                            FnAssignToDS1(postdataset, "RealzLstApprvdDt", "", 0)
                            FnAssignToDS1(postdataset, "RealzApprove", "Y", 0)
                            FnAssignToDS1(postdataset, "RealzReject", "N", 0)
                            FnAssignToDS1(postdataset, "RealzSendToEdit", "N", 0)
                            FnAssignToDS1(postdataset, "RealzLstModBy", strUsrID, 0)
                            FnAssignToDS1(postdataset, "RealzLstModDt", strCrtdDt, 0)

                            ' From here on, DataGrid1 (and strPostXml) hold ControlDS in attribute
                            ' format, and GrdActDet_GrdXml holds the stamped postdataset. The
                            ' account checks and the posting call all read strPostXml.
                            strPostXml = objthedll.FnXMLInAttrFrmt(ControlDS)
                            grddetdsxml = objthedll.FnXMLInAttrFrmt(postdataset)
                            dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strPostXml
                            dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grddetdsxml

                            ' Both tables are dropped before dsObj is serialised for
                            ' FnBRS_sBillsEntry_Upd. DataTableCollection.Remove throws
                            ' ArgumentException if either name is missing, so the request must
                            ' carry both tables.
                            dsObj.Tables.Remove("TBLCONTROLDEF")
                            dsObj.Tables.Remove("BRS_tInstrAcctLink")

                            '--------------------------------------------------------------------------------------------------------------------------
                            'Chk whether Principal Account number is defined in Bills Receivable muliti acct-Bank Code Link Maintainance(BM2-Dtls)

                            StrLclRet = objDAL.BRS_schkpostaccount(strUnqId, strPostXml)

                            If StrLclRet(0) = "0" Then

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V717", "Process", objthedll.FNReadResource("V717", strlang, "MSG"))
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                Return StrLclRet

                            End If

                            '-----------------------------------------------------------------------------------------------------------------------

                            ' Chk whether Status has '0'  (only  s tatus '0' would be de-marked in the Poistng proc)
                            cntval = GetDS.Tables(0).Rows.Count

                            If (cntval = "1") Then

                                StrLclRet = objDAL.FnBRS_schkstatus(strUnqId, strPostXml)

                                If StrLclRet(0) = "0" Then

                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V709", "Process", objthedll.FNReadResource("V709", strlang, "MSG"))
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = StrErrMsg
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    Return StrLclRet

                                End If

                            End If

                            '-----------------------------------------------------------------------------------------------------------------------
                            'Chk whether Repatriation Principal Account number is defined in BillsReceivable muliti acct-Bank Code Link Maintainance(BM2-Dtls)

                            StrLclRet = objDAL.BRS_schkrepaccount(strUnqId, strPostXml)

                            If StrLclRet(0) = "0" Then

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V716", "Process", objthedll.FNReadResource("V716", strlang, "MSG"))
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                Return StrLclRet

                            End If

                            'Chk whether cheque no exisits
                            StrLclRet = objDAL.BRS_sChequedistinct(strUnqId, strPostXml)

                            If StrLclRet(0) = "0" Then

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1))
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                Return StrLclRet

                            End If

                            '-----------------------------------------------------------------------------------------------------------------------

                            ' transaction
                            objDATxn.FuncBeginTransaction(strUnqId, DAComCon.UdtTransactionLevel.LockTransactions)
                            TxnFlag = True

                            '1.Posting Changes only if status=0.Thw changes are made to tblBilsReceivDet only-deductions are made there.
                            StrLclRet = objDAL.FnBRS_sPosting1(strUnqId, dsObj.Tables(strTblName).Rows(0)("BrID"), strBusnDt, strUsrID, dsObj.Tables("TBLCONTROL").Rows(0)("ValueDate"), strMnuId, dsObj.Tables(strTblName).Rows(0)("BRSPrdId"), dsObj.Tables(strTblName).Rows(0)("BRSAcctID"), strPostXml)

                            ' On failure the P037 message is returned. TxnFlag is cleared first, so
                            ' the Finally block does not roll back again.
                            If (StrLclRet(0) <> "-1") Then

                                TxnFlag = False
                                objDATxn.FuncRollbackTransaction(strUnqId)
                                StrLclRet(0) = "0"
                                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrErrMsg1, StrLclRet(1))
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                Return StrLclRet

                            End If

                            ' The update receives the whole screen XML, re-serialised from dsObj
                            ' after the grid rewrite and the table removals. TxnFlag is cleared
                            ' before the rollback or commit, so Finally does not roll back a
                            ' second time.
                            StrRet = objDAL.FnBRS_sBillsEntry_Upd(strUnqId, objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg), strcmpnyid, AllowOverride)
                            If (StrRet(0) <> "-1") Then
                                TxnFlag = False
                                objDATxn.FuncRollbackTransaction(strUnqId)
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                Return StrLclRet
                            Else
                                TxnFlag = False
                                objDATxn.FuncCommitTransaction(strUnqId)
                            End If
                            ' Direct posting succeeded: return "-1" with P020.
                            StrLclRet(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"))
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' Pending-approval path. It is reached only when FnChkApprv did not return
                        ' "0", and it works from the pre-edit grid.
                        grddetdsxml = dsBeforeEdit.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        dsnew = objthedll.FnXMLToDS(grddetdsxml, "")

                        For j = 0 To dsnew.Tables(0).Rows.Count - 1
                            ' The key is branch|BRSPrdId|BRSAcctID|UptoDate. For example, values
                            ' B1, P1, A1 and D1 give "B1|P1|A1|D1". i is never assigned in this
                            ' method, so the product always comes from row 0.
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsBeforeEdit.Tables(0).Rows(i)("BRSPrdId") + "|" + dsBeforeEdit.Tables(0).Rows(0)("BRSAcctID") + "|" + dsObj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                            ' After the loop, StrDispFldName holds the six pipe-joined display
                            ' fields of the last grid row.
                            StrDispFldName = dsnew.Tables(0).Rows(j)("AccountName") + "|" + dsnew.Tables(0).Rows(j)("InstrNo") + "|" + dsnew.Tables(0).Rows(j)("InstrDepDt") + "|" + dsnew.Tables(0).Rows(j)("InstrAmt") + "|" + dsnew.Tables(0).Rows(j)("DrawnBnk") + "|" + dsnew.Tables(0).Rows(j)("DrawnBr")

                            For k = 0 To GetDS.Tables(0).Rows.Count - 1
                                grddetdsxml = Replace(grddetdsxml, "<NewDataSet>", "")
                                grddetdsxml = Replace(grddetdsxml, "</NewDataSet>", "")
                            Next

                            strEditXml = "<NewDataSet>" & grddetdsxml & "</NewDataSet>"
                            postdataset = objthedll.FnXMLToDS(strEditXml, "")
                            ' Row j is marked as sent to edit: approve "N", reject blank,
                            ' send-to-edit "Y". The modifier and date are also stamped.
                            FnAssignToDS1(postdataset, "RealzLstApprvdBy", "", j)
                            FnAssignToDS1(postdataset, "RealzLstApprvdDt", "", j)
                            FnAssignToDS1(postdataset, "RealzApprove", "N", j)
                            FnAssignToDS1(postdataset, "RealzReject", "", j)
                            FnAssignToDS1(postdataset, "RealzSendToEdit", "Y", j)
                            FnAssignToDS1(postdataset, "RealzLstModBy", strUsrID, j)
                            FnAssignToDS1(postdataset, "RealzLstModDt", strCrtdDt, j)

                            ' In this path ControlDS still holds the grid copied from DataGrid1
                            ' with no Realz stamps, because those are set only in the
                            ' direct-posting branch.
                            strEditXml = objthedll.FnXMLInAttrFrmt(ControlDS)
                            grddetdsxml = objthedll.FnXMLInAttrFrmt(postdataset)
                            dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strEditXml
                            dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grddetdsxml

                        Next
                        Dim ObjOldSet As New DataSet
                        Dim DSTran As DataSet

                        ' strscreenxml starts as the pre-edit screen. The stored pending record is
                        ' built from it, not from the rewritten dsObj.
                        strscreenxml = objthedll.FnDSToXML(dsBeforeEdit)
                        Dim objnewset As New DataSet
                        ' The pending-record write runs in its own transaction. TxnFlag makes
                        ' Finally roll it back if an exception occurs.
                        objDATxn.FuncBeginTransaction(strUnqId, DAComCon.UdtTransactionLevel.LockTransactions)
                        TxnFlag = True

                        strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ds1 = objthedll.FnXMLToDS(strxml, "")
                        ' This key is the one passed to FnFetchFrmUnAuth, FnInsertUnAuth and
                        ' FnUpdateUnAuth. It is read from dsObj table 0 rather than from the grid.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsObj.Tables(0).Rows(i)("BRSPrdId") + "|" + dsObj.Tables(0).Rows(0)("BRSAcctID") + "|" + dsObj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        StrDispFldName = ds1.Tables(0).Rows(i)("AccountName") + "|" + ds1.Tables(0).Rows(i)("InstrNo") + "|" + ds1.Tables(0).Rows(i)("InstrDepDt") + "|" + ds1.Tables(0).Rows(i)("InstrAmt") + "|" + ds1.Tables(0).Rows(i)("DrawnBnk") + "|" + ds1.Tables(0).Rows(i)("DrawnBr")

                        ObjOldSet = objthedll.FnXMLToDS(strscreenxml, "")

                        objnewset = objthedll.FnXMLToDS(ObjOldSet.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")

                        ' The pre-edit grid is copied cell by cell into a fresh table named
                        ' ItemDet, so the stored screen carries the grid under that table name.
                        Dim dview As New DataView(objnewset.Tables(0))
                        DSTran = New DataSet
                        DSTran.Tables.Add("ItemDet")
                        ' The default view has no filter, so this loop visits every row of
                        ' objnewset's first table in order.
                        For i1 = 0 To dview.Table.DefaultView.Count - 1
                            Dim r1 As DataRow
                            r1 = DSTran.Tables("ItemDet").NewRow
                            DSTran.Tables("ItemDet").Rows.Add(r1)


                            For j1 = 0 To dview.Table.Columns.Count - 1
                                ' Each new row is added before its cells are assigned, so row
                                ' position i1 already exists when FnAssignToDS1 writes to it.
                                FnAssignToDS1(DSTran, dview.Table.Columns(j1).ColumnName(), dview.Table.DefaultView.Item(i1)(j1), i1)
                            Next

                        Next

                        ObjOldSet.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

                        ' DataGrid1 of the pre-edit screen now holds the ItemDet XML, and
                        ' strscreenxml is rebuilt from it for the insert or update below.
                        ObjOldSet.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(DSTran)
                        strscreenxml = objthedll.FnDSToXML(ObjOldSet)

                        ' A pending record is written only when FnFetchFrmUnAuth returns "0"; if the
                        ' insert fails, the same key is updated instead. strOldGenMod stays "-1"
                        ' unless the last call fails, which sends the transaction to rollback below.
                        FnChkUnAuthRet = objuna.FnFetchFrmUnAuth(strUnqId, strMnuId, strScrMVal, StrOprBrId)
                        If FnChkUnAuthRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(strUnqId, strMnuId, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, _
                                                                 strCrtdDt, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqId, strMnuId, strScrMVal, StrOprBrId, StrDispFldName, _
                                                                      strscreenxml, strUsrID, strCrtdDt)
                            End If

                            If StrLclRet(0) <> "-1" Then
                                strOldGenMod = "0"
                            End If
                        End If

                        ' Commit when strOldGenMod is still "-1" and add P001; otherwise roll
                        ' back. P001 is read with "en-US" rather than strlang. TxnFlag is cleared
                        ' in both branches.
                        If strOldGenMod = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqId)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqId)
                            TxnFlag = False
                        End If

                        ' Element 0 keeps whatever the last call that assigned StrLclRet left
                        ' there. The common tail then replaces element 1 with the full screen XML.
                        StrLclRet(1) = StrErrMsg

                    Case "A"
                        Dim Dsmain As New DataSet
                        Dim DS21 As New DataSet
                        Dim DS11 As New DataSet
                        Dim DSs As New DataSet
                        Dim arrApprove() As String
                        Dim i1 As Integer
                        Dim strApprXml, strEditXml As String

                        ' One transaction covers the whole approval. Each failure return below
                        ' either rolls back explicitly or leaves TxnFlag True, so Finally rolls
                        ' back.
                        objDATxn.FuncBeginTransaction(strUnqId, DAComCon.UdtTransactionLevel.LockTransactions)
                        TxnFlag = True

                        strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                        DS21 = objthedll.FnXMLToDS(strxml, "")
                        For i1 = 0 To DS21.Tables(0).Rows.Count - 1
                            ' The product is read from dsObj table 0 at the grid row position i1,
                            ' while the account always comes from row 0.
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsObj.Tables(0).Rows(i1)("BRSPrdId") + "|" + dsObj.Tables(0).Rows(0)("BRSAcctID") + "|" + dsObj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                            StrDispFldName = DS21.Tables(0).Rows(i1)("AccountName") + "|" + DS21.Tables(0).Rows(i1)("InstrNo") + "|" + DS21.Tables(0).Rows(i1)("InstrDepDt") + "|" + DS21.Tables(0).Rows(i1)("InstrAmt") + "|" + DS21.Tables(0).Rows(i1)("DrawnBnk") + "|" + DS21.Tables(0).Rows(i1)("DrawnBr")

                            '###############  Call Function to UpDate Audit Trail for Approval  ###############    
                            arrApprove = objuna.FnApprove(strUnqId, strMnuId, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)

                            Select Case arrApprove(0)
                                Case "1"

                                    Dim postVal As String()
                                    'XML to Dataset for posdting the grid details  

                                    strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    grddetdsxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    postdataset = objthedll.FnXMLToDS(strxml, "")
                                    dt = postdataset.Tables(0).Copy()
                                    DSs.Tables.Add(dt)


                                    ' On approval, the approver is the current user, unlike the
                                    ' "Auto" stamp in direct posting.
                                    FnAssignToDS(DSs, "RealzLstApprvdBy", strUsrID)
                                    FnAssignToDS(DSs, "RealzLstApprvdDt", strCrtdDt)
                                    FnAssignToDS(DSs, "RealzApprove", "Y")
                                    FnAssignToDS(DSs, "RealzReject", "N")
                                    FnAssignToDS(DSs, "RealzSendToEdit", "N")


                                    For k = 0 To postdataset.Tables(0).Rows.Count - 1
                                        grddetdsxml = Replace(grddetdsxml, "<NewDataSet>", "")
                                        grddetdsxml = Replace(grddetdsxml, "</NewDataSet>", "")
                                    Next
                                    strxml = "<NewDataSet>" & grddetdsxml & "</NewDataSet>"
                                    ' dsnew holds the same grid rows rewrapped in a single
                                    ' NewDataSet root, stamped with the same approval values as
                                    ' DSs.
                                    dsnew = objthedll.FnXMLToDS(strxml, "")

                                    FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                                    FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                                    FnAssignToDS(dsnew, "RealzApprove", "Y")
                                    FnAssignToDS(dsnew, "RealzReject", "N")
                                    FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                                    'Edit Audit Trail values in T-files from NewDS
                                    'Authorize:   dsobj only has next version of values which are posted here 
                                    strxml = objthedll.FnXMLInAttrFrmt(DSs)
                                    ' DataGrid1 now holds the approved DSs, and GrdActDet_GrdXml
                                    ' holds dsnew. strxml and XMLStr are then rebuilt from this
                                    ' state.
                                    grddetdsxml = objthedll.FnXMLInAttrFrmt(dsnew)
                                    dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                                    dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grddetdsxml
                                    strxml = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    objBL.ScrXmlSchema = _ScrXmlSchema   'Setting the XML Schema to class variable
                                    XMLStr = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    objBL.ScrXmlCaption = _ScrXmlCaption

                                    Dsmain = dsObj.Copy

                                    ' strxml now holds DataGrid1 as it stands after the approval
                                    ' stamps. The later FnBRS_sPosting call still uses this value,
                                    ' because the loop below never reassigns strxml.
                                    strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    grddetdsxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    GetDS = objthedll.FnXMLToDS(strxml, "")
                                    dt = GetDS.Tables(0).Copy()
                                    DS11.Tables.Add(dt)

                                    TxnFlag = True
                                    FnChkApprvRet = objuna.FnChkApprv(strUnqId, strMnuId)
                                    ' A non-"0" FnChkApprv result posts with FnBRS_sPosting1 and
                                    ' ValueDate. A "0" result skips this block and uses
                                    ' FnBRS_sBills_Upd and FnBRS_sPosting with UptoDate.
                                    If (FnChkApprvRet(0) <> "0") Then

                                        For k = 0 To GetDS.Tables(0).Rows.Count - 1
                                            grddetdsxml = Replace(grddetdsxml, "<NewDataSet>", "")
                                            grddetdsxml = Replace(grddetdsxml, "</NewDataSet>", "")
                                        Next
                                        strApprXml = "<NewDataSet>" & grddetdsxml & "</NewDataSet>"
                                        postdataset = objthedll.FnXMLToDS(strApprXml, "")
                                        FnAssignToDS1(postdataset, "RealzLstApprvdBy", "", 0)
                                        FnAssignToDS1(postdataset, "RealzLstApprvdDt", "", 0)
                                        FnAssignToDS1(postdataset, "RealzApprove", "Y", 0)
                                        FnAssignToDS1(postdataset, "RealzReject", "N", 0)
                                        FnAssignToDS1(postdataset, "RealzSendToEdit", "N", 0)
                                        FnAssignToDS1(postdataset, "RealzLstModBy", strUsrID, 0)
                                        FnAssignToDS1(postdataset, "RealzLstModDt", strCrtdDt, 0)

                                        strApprXml = objthedll.FnXMLInAttrFrmt(DS11)
                                        grddetdsxml = objthedll.FnXMLInAttrFrmt(postdataset)
                                        dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strApprXml
                                        dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grddetdsxml
                                        ' Both tables must be present here too, or Remove throws.
                                        ' The exception is rethrown, and Finally rolls back.
                                        dsObj.Tables.Remove("TBLCONTROLDEF")
                                        dsObj.Tables.Remove("BRS_tInstrAcctLink")
                                        'Posting Changes only if status=0.
                                        StrLclRet = objDAL.FnBRS_sPosting1(strUnqId, dsObj.Tables(strTblName).Rows(0)("BrID"), strBusnDt, strUsrID, dsObj.Tables("TBLCONTROL").Rows(0)("ValueDate"), strMnuId, dsObj.Tables(strTblName).Rows(0)("BRSPrdId"), dsObj.Tables(strTblName).Rows(0)("BRSAcctID"), strApprXml)
                                        ' The posting failure returns without an explicit
                                        ' rollback. TxnFlag is still True, so Finally rolls back.
                                        If (StrLclRet(0) <> "-1") Then
                                            StrLclRet(0) = "0"
                                            Dim Strmsg As String
                                            StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                            ' The DAL's element 1 is inserted into the P037
                                            ' resource text as its parameter.
                                            Strmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", Strmsg)
                                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                            Return StrLclRet
                                        End If

                                        StrRet = objDAL.FnBRS_sBillsEntry_Upd(strUnqId, objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg), strcmpnyid, AllowOverride)
                                        If (StrRet(0) <> "-1") Then
                                            TxnFlag = False
                                            objDATxn.FuncRollbackTransaction(strUnqId)
                                            StrLclRet(0) = "0"
                                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                            Return StrLclRet
                                        Else
                                            TxnFlag = False
                                            ' The pending record is deleted inside the same
                                            ' transaction. TxnFlag is already False, so a failed
                                            ' delete needs the explicit rollback that follows.
                                            postVal = objuna.FnDeleteUnAuth(strUnqId, strMnuId, strScrMVal, StrOprBrId)
                                            If (postVal(0) <> "-1") Then
                                                objDATxn.FuncRollbackTransaction(strUnqId)
                                                StrLclRet(0) = "0"
                                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                                Return StrLclRet
                                            End If
                                            objDATxn.FuncCommitTransaction(strUnqId)
                                        End If
                                        ' Approval posted and pending record removed: return "-1"
                                        ' with P003.
                                        StrLclRet(0) = "-1"
                                        strMsgID = "P003"
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"))
                                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                        Return StrLclRet
                                    End If

                                    XMLStr = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)

                                    Dsmain = dsObj.Copy
                                    grddetdsxml = Dsmain.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    ' The grid update receives DataGrid1 from the copied dataset.
                                    ' A failure returns "0", and Finally rolls back because
                                    ' TxnFlag is still True.
                                    StrLclRet = objDAL.FnBRS_sBills_Upd(strUnqId, grddetdsxml)
                                    If (StrLclRet(0) <> "-1") Then
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                        Return StrLclRet
                                    End If

                                    dsnew = objthedll.FnXMLToDS(grddetdsxml, "")

                                    For j = 0 To dsnew.Tables(0).Rows.Count - 1
                                        ' i1 is the row that FnApprove accepted. Its product, with
                                        ' the account from DS21 row 0, forms the key used by the
                                        ' later FnDeleteUnAuth call.
                                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + DS21.Tables(0).Rows(i1)("BRSPrdId") + "|" + DS21.Tables(0).Rows(0)("BRSAcctID") + "|" + dsObj.Tables(0).Rows(0)("UptoDate")
                                        StrDispFldName = dsnew.Tables(0).Rows(j)("AccountName") + "|" + dsnew.Tables(0).Rows(j)("InstrNo") + "|" + dsnew.Tables(0).Rows(j)("InstrDepDt") + "|" + dsnew.Tables(0).Rows(j)("InstrAmt") + "|" + dsnew.Tables(0).Rows(j)("DrawnBnk") + "|" + dsnew.Tables(0).Rows(j)("DrawnBr")

                                        For k = 0 To postdataset.Tables(0).Rows.Count - 1
                                            grddetdsxml = Replace(grddetdsxml, "<NewDataSet>", "")
                                            grddetdsxml = Replace(grddetdsxml, "</NewDataSet>", "")

                                        Next
                                        strEditXml = "<NewDataSet>" & grddetdsxml & "</NewDataSet>"
                                        postdataset = objthedll.FnXMLToDS(strEditXml, "")
                                        ' Each row j is stamped as approved with a blank approver.
                                        ' DataGrid1 is reset to DS11's XML on every pass.
                                        FnAssignToDS1(postdataset, "RealzLstApprvdBy", "", j)
                                        FnAssignToDS1(postdataset, "RealzLstApprvdDt", "", j)
                                        FnAssignToDS1(postdataset, "RealzApprove", "Y", j)
                                        FnAssignToDS1(postdataset, "RealzReject", "N", j)
                                        FnAssignToDS1(postdataset, "RealzSendToEdit", "N", j)
                                        FnAssignToDS1(postdataset, "RealzLstModBy", strUsrID, j)
                                        FnAssignToDS1(postdataset, "RealzLstModDt", strCrtdDt, j)

                                        strEditXml = objthedll.FnXMLInAttrFrmt(DS11)
                                        grddetdsxml = objthedll.FnXMLInAttrFrmt(postdataset)
                                        dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strEditXml
                                        dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grddetdsxml
                                    Next

                                    ' This posting uses UptoDate rather than ValueDate, and it
                                    ' takes strxml as set before the FnChkApprv call.
                                    StrLclRet = objDAL.FnBRS_sPosting(strUnqId, dsObj.Tables(strTblName).Rows(0)("BrID"), strBusnDt, strUsrID, dsObj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuId, dsObj.Tables(strTblName).Rows(0)("BRSPrdId"), dsObj.Tables(strTblName).Rows(0)("BRSAcctID"), strxml)


                                    If (StrLclRet(0) <> "-1") Then
                                        StrLclRet(0) = "0"
                                        Dim Strmsg As String
                                        StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                        Strmsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", Strmsg)
                                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                        Return StrLclRet
                                    End If

                                    ' Same rule as the other path: a failed update rolls back, and
                                    ' on success the pending record is deleted before the commit.
                                    StrRet = objDAL.FnBRS_sBillsEntry_Upd(strUnqId, objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg), strcmpnyid, AllowOverride)

                                    If (StrRet(0) <> "-1") Then
                                        TxnFlag = False
                                        objDATxn.FuncRollbackTransaction(strUnqId)
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                        Return StrLclRet
                                    Else
                                        TxnFlag = False
                                        postVal = objuna.FnDeleteUnAuth(strUnqId, strMnuId, strScrMVal, StrOprBrId)
                                        If (postVal(0) <> "-1") Then
                                            objDATxn.FuncRollbackTransaction(strUnqId)
                                            StrLclRet(0) = "0"
                                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                            Return StrLclRet
                                        End If
                                        objDATxn.FuncCommitTransaction(strUnqId)
                                    End If


                                    StrLclRet(0) = "-1"
                                    Dim Strmsg1 As String
                                    ' P023 is filled with element 1 returned by FnBRS_sPosting and
                                    ' appended after P020. Element 0 stays "-1".
                                    Strmsg1 = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"))
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", Strmsg1)

                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    Return StrLclRet

                                Case "3"
                                    StrLclRet(0) = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P007", "PROCESS", objthedll.FNReadResource("P007", "en-US", "MSG"))
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    Return StrLclRet

                                Case "4"
                                    StrLclRet(0) = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V040", "PROCESS", objthedll.FNReadResource("V040", "en-US", "MSG"))
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    Return StrLclRet

                                Case "5"
                                    StrLclRet(0) = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P008", "PROCESS", objthedll.FNReadResource("P008", "en-US", "MSG"))
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                                    Return StrLclRet

                            End Select
                        Next

                    Case "R"
                        Dim ForRejDs As New DataSet

                        objDATxn.FuncBeginTransaction(strUnqId, DAComCon.UdtTransactionLevel.LockTransactions)
                        TxnFlag = True

                        strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                        ds1 = objthedll.FnXMLToDS(strxml, "")
                        ' Rows of one product share the key, so only the first finds the entry; the
                        ' update below commits only when one of them did.
                        strOldGenMod = "0"
                        ' Each grid row builds its own key from its product, with the account from
                        ' row 0 and the date from dsObj table 0.
                        For j = 0 To ds1.Tables(0).Rows.Count - 1
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(j)("BRSPrdId") + "|" + ds1.Tables(0).Rows(0)("BRSAcctID") + "|" + dsObj.Tables(0).Rows(0)("UptoDate")
                            StrLclRet = objuna.FnReject(strUnqId, strMnuId, strScrMVal, StrOprBrId)
                            If StrLclRet(0) = "-1" Then strOldGenMod = "-1"
                        Next

                        strxml = dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        postdataset = objthedll.FnXMLToDS(strxml, "")
                        dt = postdataset.Tables(0).Copy()
                        ForRejDs.Tables.Add(dt)

                        ' The rejection stamps set only approve, reject and send-to-edit. No
                        ' approver or modifier columns are written.
                        FnAssignToDS(ForRejDs, "RealzApprove", "N")
                        FnAssignToDS(ForRejDs, "RealzReject", "Y")
                        FnAssignToDS(ForRejDs, "RealzSendToEdit", "N")

                        For k = 0 To postdataset.Tables(0).Rows.Count - 1
                            ' Each pass reloads GrdActDet_GrdXml before stripping it, so the
                            ' result does not depend on the row count as long as there is at least
                            ' one row.
                            grddetdsxml = dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                            grddetdsxml = Replace(grddetdsxml, "<NewDataSet>", "")
                            grddetdsxml = Replace(grddetdsxml, "</NewDataSet>", "")
                        Next
                        strxml = "<NewDataSet>" & grddetdsxml & "</NewDataSet>"
                        dsnew = objthedll.FnXMLToDS(strxml, "")
                        FnAssignToDS(dsnew, "RealzApprove", "N")
                        FnAssignToDS(dsnew, "RealzReject", "Y")
                        FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                        strxml = objthedll.FnXMLInAttrFrmt(ForRejDs)
                        grddetdsxml = objthedll.FnXMLInAttrFrmt(dsnew)

                        dsObj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                        dsObj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = grddetdsxml

                        ' Only TBLCONTROLDEF is removed in this mode. BRS_tInstrAcctLink stays in
                        ' the XML sent to the update.
                        dsObj.Tables.Remove("TBLCONTROLDEF")

                        strxml = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                        ' The schema is set on objDAL here, not on objBL as in the other modes.
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objDAL.FnBRS_sBillsEntry_Upd(strUnqId, strxml, strcmpnyid, AllowOverride)
                        ' When no FnReject call succeeded, the update's result is forced to "0".
                        ' In that case neither branch below runs, TxnFlag stays True, and Finally
                        ' rolls back the update.
                        If strOldGenMod <> "-1" Then StrLclRet(0) = "0"
                        If StrLclRet(0) = "-1" Then
                            ' The commit and P004 happen only when both the update and at least
                            ' one reject succeeded.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"))
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                            If StrLclRet(0) = "-1" Then

                                objDATxn.FuncCommitTransaction(strUnqId)
                                TxnFlag = False
                            Else

                                objDATxn.FuncRollbackTransaction(strUnqId)
                                TxnFlag = False
                            End If
                        End If
                End Select
                ' Common tail for the "MC" pending path, for "R", and for unknown modes. It
                ' rebuilds element 1 from the final dsObj and StrErrMsg.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsObj, StrErrMsg)
                Return StrLclRet

            Catch ex As Exception
                ' Throw with no operand rethrows the original exception with its stack trace.
                ' Finally still runs before the exception leaves the method.
                Throw
            Finally
                ' TxnFlag is still True only when an open transaction was neither committed nor
                ' rolled back: after an exception, or after a return that left it set. Paths that
                ' finish a transaction clear the flag first.
                If TxnFlag = True Then

                    objDATxn.FuncRollbackTransaction(strUnqId)

                End If
                ' Runs on every exit, including exceptions, so each call releases the connection
                ' it opened.
                objDATxn.FuncCloseConnection(strUnqId)
            End Try
        End Function

#End Region


    End Class

End Namespace
