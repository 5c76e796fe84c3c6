' Saves, approves and rejects bill deposit entries carried in a screen XML message, and fills
' defaults when the page opens. FnSetToDB unpacks the message into colnEntVar and dsobj, opens one
' connection and transaction, and acts by strmode. MC saves the grid rows directly or queues each
' deposited row for authorisation, A approves queued rows and deletes their queue entries, and R
' rejects them. Every path rewrites the Realz flags in the DataGrid1 XML, reserialises dsobj and
' hands it to FnBRS_sBillsEntry_Upd. Status strings use "-1" for success and "0" for failure, and
' the Finally block rolls back whenever TxnFlag is still True.
Imports System.Data
Imports System.Data.SqlTypes
Imports WELNONO.BRS_DAL
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports System.Xml
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls

    Dim _ScrXmlSchema As String
#Region "XSD"

    ''' <summary>
    ''' Returns StrLclRet. Element 0 is "-1" when the work was committed and "0" otherwise. Element
    ''' 1 is the reserialised screen XML carrying any appended messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim TempStr As String
        Dim dr As DataRow
        Dim TmpDS As New DataSet
        Dim TmpDS2 As New DataSet
        Dim dt As DataTable
        Dim tCnt As Integer
        Dim tcnt1, tcnt2 As Integer
        Dim Success As Object
        Dim AuthorFlg As String
        Dim RepeatFinYr As String
        Dim RepeatBRSPrdId As String
        Dim GroupID As String
        Dim TmpDS3, TmpDS4 As DataSet
        Dim ScrMVal As String
        Dim CommitStatue As String = "-1"
        Dim StrArr As String() = New String(2) {}
        Dim Arr As String() = New String(2) {}
        Dim StrArr1 As String
        Dim flag As String
        Dim TmpDS5, TmpDS6 As DataSet
        Dim returnStr As String
        Dim dsflag As DataSet
        Dim TmpDS7, TmpDS8 As DataSet
        Dim dv As DataView
        Dim Accountid As String
        Dim TmpDS9 As DataSet
        Dim InstrAcctDtlsNewDS As String
        Dim RNO As Integer
        Dim CNO As Integer
        Dim dr2 As DataRow
        Dim EntityID As String
        Dim dstblerromsg As DataSet
        Dim EntXmlColnArr() As Collection
        Dim ReturnXMlStr As String
        Dim RNE As Integer
        Dim GridTmpDSNew As DataSet
        Dim GridTmpDS As DataSet
        Dim GridTmpStr1 As String
        Dim drGridTmpDS As DataRow
        Dim SrvTime As Date
        Dim TmpReminderDate As String
        Dim BRAcctid As String
        Dim BRACtPrdid As String
        Dim InstrDtlStr As String
        Dim BRAcctDS As DataSet
        Try
            ' This must run first, because every later step reads the entity values in colnEntVar
            ' and the screen tables in dsobj that it fills from XMLStr.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            strTblName = "BRS_tBillsReceivDet"

            ' Every later transaction, DAL call and the final close pass strunqid, so they all act
            ' on the connection opened here.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            GroupID = objdal.FnFetchGroupID(strunqid, strScrID)
            Select Case strmode
                Case "MC"
                    Dim TmpDS10, TmpDS11 As New DataSet
                    Dim Strarr2() As String = New String(2) {}
                    Dim TmpStr As String

                    objbl.ScrXmlSchema = _ScrXmlSchema

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' This copy is taken before any flag changes, so the queue path starts each
                    ' row's screen from the message as it arrived.
                    TmpDS11 = dsobj.Copy

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    ' TmpDS10 receives a copy of the grid's first table. Its flags are written
                    ' back to DataGrid1 only on the auto-approval path.
                    TmpDS = objthedll.FnXMLToDS(strxml, "")
                    dt = TmpDS.Tables(0).Copy
                    TmpDS10.Tables.Add(dt)
                    strconn = objsys.GetCnStr

                    ' The transaction starts before the distinct-cheque check. An early return
                    ' below therefore leaves TxnFlag True, and the Finally block rolls it back.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tClsLevel)
                    TxnFlag = True
                    StrLclRet = objdal.BRS_sChequedistinct(strunqid, strxml)
                    'Here into each row in grid attribute of SlCurrBRSEnty call this procedure ("BRS_sChequedistinct")
                    If StrLclRet(0) = "0" Then
                        ' A "0" from the check ends the save at once. The procedure's text becomes
                        ' a Process message, and the reply carries the screen XML with that
                        ' message.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' A "0" from FnChkApprv selects the auto-approval path, which saves everything
                    ' in one update. Any other result queues each grid row for a later approver.
                    Arr = objuna.FnChkApprv(strunqid, strMnuID)
                    'Here Auto approvals is checked
                    If Arr(0) = "0" Then
                        ' The grid rows are marked as approved by "Auto" at the creation date. The
                        ' account detail rows in TmpDS2 get RealzApprove "Y" and the modifier
                        ' fields instead.
                        Call FnAssignToDS(TmpDS10, "APPROVE", "N")

                        Call FnAssignToDS(TmpDS10, "RealzLstApprvdBy", "Auto")
                        Call FnAssignToDS(TmpDS10, "RealzLstApprvdDt", strCrtdDt)
                        Call FnAssignToDS(TmpDS10, "RealzApprove", "N")
                        Call FnAssignToDS(TmpDS10, "RealzReject", "N")
                        Call FnAssignToDS(TmpDS10, "RealzSendToEdit", "N")

                        ' Each pass reads GrdActDet_GrdXml afresh, so the result equals a single
                        ' pass. For example, "<NewDataSet><R a='1'/></NewDataSet>" becomes "<R
                        ' a='1'/>" before the wrap. With no grid rows TempStr stays Nothing, and
                        ' the wrap yields an empty NewDataSet.
                        For tcnt1 = 0 To dt.Rows.Count - 1
                            TempStr = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")
                            TempStr = Replace(TempStr, "<NewDataSet>", "")
                            TempStr = Replace(TempStr, "</NewDataSet>", "")
                        Next
                        returnStr = "<NewDataSet>" & TempStr & "</NewDataSet>"
                        TmpDS2 = objthedll.FnXMLToDS(returnStr, "")

                        Call FnAssignToDS(TmpDS2, "RealzLstApprvdBy", "")
                        Call FnAssignToDS(TmpDS2, "RealzLstApprvdDt", "")
                        Call FnAssignToDS(TmpDS2, "RealzApprove", "Y")
                        Call FnAssignToDS(TmpDS2, "RealzReject", "N")
                        Call FnAssignToDS(TmpDS2, "RealzSendToEdit", "N")
                        Call FnAssignToDS(TmpDS2, "RealzLstModBy", strUsrID)
                        Call FnAssignToDS(TmpDS2, "RealzLstModDt", strCrtdDt)

                        returnStr = objthedll.FnXMLInAttrFrmt(TmpDS10)
                        TempStr = objthedll.FnXMLInAttrFrmt(TmpDS2)

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = returnStr
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = TempStr

                        ' Both tables are dropped from dsobj before it is serialised, so the
                        ' update receives only the remaining tables.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("BRS_tInstrAcctLink")
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), GroupID, AllowOverride)
                        ' CommitStatue stays "-1", which allows the commit below, only when the
                        ' update reports "-1".
                        If Not StrLclRet(0) = "-1" Then
                            CommitStatue = "0"
                        End If
                    Else
                        TmpDS3 = New DataSet
                        TmpDS4 = New DataSet
                        TmpDS5 = New DataSet
                        ' TmpDS3 holds every grid row. Each pass replaces DataGrid1 in TmpDS11
                        ' with a single row, so each row is saved and queued on its own.
                        TmpStr = TmpDS11.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                        TmpDS3 = objthedll.FnXMLToDS(TmpStr, "")
                        For tCnt = 0 To TmpDS3.Tables(0).Rows.Count - 1
                            TmpDS11.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                            dr = TmpDS3.Tables(0).Rows(tCnt)

                            ' TmpDS5 is rebuilt each pass with one empty ITEMDET row.
                            ' FnAssignToDS1 fills it column by column at row index 0.
                            TmpDS5 = New DataSet
                            TmpDS5.Tables.Add("ITEMDET")
                            dr2 = TmpDS5.Tables("ITEMDET").NewRow
                            TmpDS5.Tables("ITEMDET").Rows.Add(dr2)
                            For tcnt2 = 0 To TmpDS3.Tables(0).Columns.Count - 1
                                Call FnAssignToDS1(TmpDS5, TmpDS3.Tables(0).Columns(tcnt2).ColumnName, TmpDS3.Tables(0).Rows(tCnt)(tcnt2), 0)
                            Next
                            TmpStr = objthedll.FnXMLInAttrFrmt(TmpDS5)
                            ' The flags are set only on the first pass. TmpDS11 is rebuilt from
                            ' its own serialised XML each pass, so the flags carry over to later
                            ' rows.
                            If tCnt = 0 Then

                                Call FnAssignToDS(TmpDS11, "RealzLstApprvdBy", "")
                                Call FnAssignToDS(TmpDS11, "RealzLstApprvdDt", "")
                                Call FnAssignToDS(TmpDS11, "RealzApprove", "Y")
                                Call FnAssignToDS(TmpDS11, "RealzReject", "N")
                                Call FnAssignToDS(TmpDS11, "RealzSendToEdit", "Y")
                                Call FnAssignToDS(TmpDS11, "RealzLstModBy", strUsrID)
                                Call FnAssignToDS(TmpDS11, "RealzLstModDt", strCrtdDt)
                            End If


                            ' The queue key is branch|BRDID, the key approve, reject and the
                            ' event lookup use. For example, branch 01, BRDID 5 gives "01|5".
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + TmpDS5.Tables(0).Rows(0).Item("BRDID")
                            ' The display text pairs operation type and instrument number. For
                            ' example, OprType "D" and InstrNo "100045" give "D|100045".
                            StrDispFldName = TmpDS5.Tables(0).Rows(0).Item("OprType") + "|" + TmpDS5.Tables(0).Rows(0).Item("InstrNo")
                            TmpDS11.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = TmpStr
                            ' The XML round trip yields a fresh TmpDS11 and a TmpDS6 parsed from
                            ' the single-row DataGrid1.
                            strscreenxml = objthedll.FnDSToXML(TmpDS11)

                            TmpDS6 = New DataSet
                            TmpDS11 = objthedll.FnXMLToDS(strscreenxml, "")
                            TmpDS6 = objthedll.FnXMLToDS(TmpDS11.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"), "")
                            dv = New DataView(TmpDS6.Tables(0))
                            ' The filter is set on the table's DefaultView, which the loop below
                            ' reads. A row whose Deposited value is not exactly "Yes" produces no
                            ' passes, so it is neither saved nor queued and CommitStatue is left
                            ' unchanged.
                            dv.Table.DefaultView.RowFilter = ("Deposited" & "='" & "Yes" & "'")

                            ' TmpDS9 starts empty for each grid row. Each filtered row is
                            ' appended, and FnAssignToDS1 writes it at index tcnt1.
                            TmpDS9 = New DataSet
                            TmpDS9.Tables.Add("ItemDet")

                            For tcnt1 = 0 To dv.Table.DefaultView.Count - 1
                                dr2 = TmpDS9.Tables("ItemDet").NewRow
                                TmpDS9.Tables("ItemDet").Rows.Add(dr2)
                                For tcnt2 = 0 To dv.Table.Columns.Count - 1
                                    Call FnAssignToDS1(TmpDS9, dv.Table.Columns(tcnt2).ColumnName, dv.Table.DefaultView(tcnt1)(tcnt2), tcnt1)
                                Next
                                'To overwrite the datagrid1 xml with the deposited rows

                                TmpDS11.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

                                ' DataGrid1 is replaced by the deposited rows gathered so far.
                                ' strscreenxml is then rebuilt, so the queued screen matches what
                                ' is saved.
                                TmpDS11.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(TmpDS9)
                                strscreenxml = objthedll.FnDSToXML(TmpDS11)

                                'Here to update the BRSAcct and prdid using dsobj 
                                InstrDtlStr = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                                ' The account and period come from the first BRS_tBillsReceivDet
                                ' row of dsobj, and the grid comes from dsobj's DataGrid1, not
                                ' from TmpDS11. Every pass therefore sends the same values.
                                BRAcctid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                                InstrAcctDtlsNewDS = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                objdal.FnBRS_sUpdateBRSAcctID(strunqid, InstrAcctDtlsNewDS, InstrDtlStr, BRAcctid)

                                ' The save serialises TmpDS11, so it carries only the current
                                ' row's deposited grid.
                                StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, TmpDS11, StrErrMsg), GroupID, AllowOverride)
                                If Not StrLclRet(0) = "-1" Then
                                    CommitStatue = "0"
                                End If
                                ' A queue entry is written only after a successful save. When the
                                ' fetch reports anything other than "-1", a new entry holding
                                ' strscreenxml is inserted; on "-1" the existing entry for the key
                                ' is updated. A failure of either marks the batch for rollback.
                                If StrLclRet(0) = "-1" Then
                                    StrArr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                    If Not (StrArr(0) = "-1") Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                                    Else
                                        StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                                    End If
                                    If Not StrLclRet(0) = "-1" Then
                                        CommitStatue = "0"
                                    End If
                                End If
                            Next
                        Next
                    End If

                    ' One failed row rolls back the saves and queue entries of every row in the
                    ' batch, and the save answers "0" without P006.
                    If CommitStatue = "-1" Then
                        ' On commit, TxnFlag is cleared so the Finally block does not roll back,
                        ' and message P006 is appended.
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                    End If
                    ' This value is replaced after the Select by the reserialised dsobj carrying
                    ' StrErrMsg.
                    StrLclRet(1) = StrErrMsg
                Case "A"
                    Dim TmpDSR2, TmpDS14, TmpDS12, TmpDS13 As New DataSet
                    Dim SrcColIndex As Integer
                    Dim Arr1() As String

                    'object creation for get values
                    Dim Obj_OM_CurrBRSEntyFromChequeBook As BRS_DAL.DAL_BillsEnty
                    Dim Obj_OM_CurrBRSEntyFromChequeBook1 As BRS_DAL.DAL_BillsEnty

                    Dim BRSAcctId As String
                    Dim BRSPrdId As String
                    Dim BrID As String
                    Dim BSPrevBalAmt As String
                    Dim DtOfDep As String
                    Dim UpToDate As String
                    Dim GrdActDet_GrdXml As String
                    Dim DataGrid1 As String
                    Dim InstrNoArr() As String
                    Dim InstrNoCmd As Integer

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tClsLevel)
                    TxnFlag = True
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    TmpDS12 = objthedll.FnXMLToDS(strxml, "")
                    ' here Brid & InstrNo for build auth scn                   
                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + TmpDS12.Tables(0).Rows(SrcColIndex).Item("BRDID")
                    StrDispFldName = TmpDS12.Tables(0).Rows(0).Item("OprType") + "|" + TmpDS12.Tables(0).Rows(0).Item("InstrNo")
                    ' FnApprove results "0" and "1" let the approval proceed. Results "2" to "5"
                    ' map to messages P014, P007, V040 and P008 with status "0" and no save. The
                    ' transaction stays open, and the Finally block rolls it back.
                    Arr1 = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                    Obj_OM_CurrBRSEntyFromChequeBook = New BRS_DAL.DAL_BillsEnty
                    Obj_OM_CurrBRSEntyFromChequeBook1 = New BRS_DAL.DAL_BillsEnty

                    BrID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID")
                    UpToDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
                    BRSPrdId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                    BRSAcctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                    GrdActDet_GrdXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    If Arr1(0) = "2" Then
                        strMsgID = "P014"
                        StrLclRet(0) = "0"
                        ' StrErrMsg is first set to the key alone, so any earlier messages are
                        ' dropped before P014 is appended.
                        StrErrMsg = strScrMVal
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                    ElseIf Arr1(0) = "3" Then
                        strMsgID = "P007"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")

                    ElseIf Arr1(0) = "4" Then
                        strMsgID = "V040"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")

                    ElseIf Arr1(0) = "5" Then
                        strMsgID = "P008"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                    End If

                    If Arr1(0) = "1" Or Arr1(0) = "0" Then

                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        TmpDS2 = objthedll.FnXMLToDS(strxml, "")
                        dt = TmpDS2.Tables(0).Copy
                        TmpDS13.Tables.Add(dt)

                        'to make deposite flag yes to avoid this record in next authorisation
                        Call FnAssignToDS(TmpDS13, "RealzLstApprvdBy", strUsrID)
                        Call FnAssignToDS(TmpDS13, "RealzLstApprvdDt", strCrtdDt)
                        Call FnAssignToDS(TmpDS13, "RealzApprove", "Y")
                        Call FnAssignToDS(TmpDS13, "RealzReject", "N")
                        Call FnAssignToDS(TmpDS13, "RealzSendToEdit", "N")

                        ' Each pass takes GrdActDet_GrdXml afresh and strips the NewDataSet tags. The
                        ' wrap that follows gives the string exactly one root element for FnXMLToDS.
                        For tcnt1 = 0 To dt.Rows.Count - 1
                            TempStr = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")
                            TempStr = Replace(TempStr, "<NewDataSet>", "")
                            TempStr = Replace(TempStr, "</NewDataSet>", "")
                        Next
                        strxml = "<NewDataSet>" & TempStr & "</NewDataSet>"
                        dsnew = objthedll.FnXMLToDS(strxml, "")
                        strxml = objthedll.FnXMLInAttrFrmt(TmpDS13)
                        TempStr = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = TempStr
                        ' Unlike MC, the A path keeps BRS_tInstrAcctLink in the message and
                        ' removes only TBLCONTROLDEF.
                        dsobj.Tables.Remove("TBLCONTROLDEF")

                        'Call Auth Procedure
                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The update result becomes StrLclRet. The row loop below can only turn
                        ' its status to "0", never back to "-1".
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, GroupID, AllowOverride)
                        TmpDS3 = New DataSet

                        strxml = ""
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                        ' This DataGrid1 is the flagged grid written above, so the loop walks the
                        ' same rows that were saved.
                        TmpDS3 = objthedll.FnXMLToDS(strxml, "")
                        ' The key is rebuilt as branch|BRDID per row, the same form used when
                        ' the entries were queued.
                        For tCnt = 0 To TmpDS3.Tables(0).Rows.Count - 1
                            'here Brid & InstrNo for build Delete from Auth screen
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + TmpDS3.Tables(0).Rows(tCnt).Item("BRDID")
                            StrDispFldName = TmpDS3.Tables(0).Rows(tCnt).Item("OprType") + "|" + TmpDS3.Tables(0).Rows(tCnt).Item("InstrNo")
                            Arr1 = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                            ' Row 0 was approved above; any other row that cannot be approved
                            ' leaves the whole approval uncommitted.
                            If tCnt > 0 And Not (Arr1(0) = "1" Or Arr1(0) = "0") Then StrLclRet(0) = "0"

                            'here to build auth screen to delete from auth
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + TmpDS3.Tables(0).Rows(tCnt).Item("BRDID")
                            StrDispFldName = TmpDS3.Tables(0).Rows(tCnt).Item("InstrNo") + "|" + TmpDS3.Tables(0).Rows(tCnt).Item("InstrDepDt") + "|" + TmpDS3.Tables(0).Rows(tCnt).Item("InstrAmt") + "|" + TmpDS3.Tables(0).Rows(tCnt).Item("InstrDepDt")
                            ' Deleting the queue entry for the key keeps an approved row off the
                            ' authorisation list. Any result other than "-1" blocks the commit.
                            InstrNoArr = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            If InstrNoArr(0) <> "-1" Then StrLclRet(0) = "0"
                        Next
                        ' Commit requires the bills update and every queue delete to report
                        ' "-1". Multiselect is cleared only on commit, so the selection survives a
                        ' rollback.
                        If StrLclRet(0) = "-1" And InstrNoArr(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)

                            dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect") = ""
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If

                        ' On success P003 is appended. On failure only strMsgID is set to E014,
                        ' and no message is added to StrErrMsg.
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                        Else
                            strMsgID = "E014"
                        End If
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Returning here still runs the Finally block, which closes the connection and
                    ' rolls back if a refusal code left TxnFlag True.
                    Return StrLclRet
                Case "R"
                    Dim TmpDS10 As New DataSet
                    ' Rejection first withdraws each grid row's queue entry by its branch|BRDID
                    ' key, then saves the rows flagged as rejected.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tClsLevel)
                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strxml, "")
                    For tcnt1 = 0 To ds1.Tables(0).Rows.Count - 1
                        ' here Brid & InstrNo for build Delete from Auth screen
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(tcnt1).Item("BRDID")
                        ' A reject that finds no pending entry keeps the save below from committing.
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then CommitStatue = "0"

                    Next
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    TmpDS2 = objthedll.FnXMLToDS(strxml, "")
                    dt = TmpDS2.Tables(0).Copy
                    TmpDS10.Tables.Add(dt)
                    ' Only the approve, reject and send-to-edit flags are set. The approver and
                    ' modifier fields keep their incoming values.
                    Call FnAssignToDS(TmpDS10, "RealzApprove", "N")
                    Call FnAssignToDS(TmpDS10, "RealzReject", "Y")
                    Call FnAssignToDS(TmpDS10, "RealzSendToEdit", "N")
                    For tcnt1 = 0 To dt.Rows.Count - 1
                        TempStr = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")
                        TempStr = Replace(TempStr, "<NewDataSet>", "")
                        TempStr = Replace(TempStr, "</NewDataSet>", "")
                    Next
                    strxml = "<NewDataSet>" & TempStr & "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")
                    strxml = objthedll.FnXMLInAttrFrmt(TmpDS10)
                    TempStr = objthedll.FnXMLInAttrFrmt(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = TempStr
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' The DAL receives the screen schema before the save.
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, GroupID, AllowOverride)
                    ' A failed reject from the loop overrides a successful save, so both must
                    ' report "-1" for the commit.
                    If CommitStatue <> "-1" Then StrLclRet(0) = "0"
                    ' When the save or a reject fails no rollback is issued here. TxnFlag is still
                    ' True, so the Finally block rolls back.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' This branch is reached only when the status is "-1", so it always
                        ' commits.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If

            End Select
            ' For MC, R and any unlisted mode, the reply is the reserialised dsobj with the
            ' accumulated StrErrMsg. The status in element 0 is left as set above.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet

        Catch ex As Exception
            ' Rethrowing keeps the original exception, and the Finally block still runs.
            Throw
        Finally
            ' This rolls back any transaction not explicitly committed or rolled back, including
            ' early returns. The connection is then always closed.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Prepares a new screen. It parses strxml with _ScrXmlSchema into a DETAIL dataset and sets
    ''' the operating branch, entry branch and deposit date defaults. It returns "-1" with the
    ''' reserialised XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim ds1 As New DataSet
            Dim strlclret(2) As String
            ds1.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds1, StrErrMsg, _ScrXmlSchema)
            ds1.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds1.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            ' The deposit date defaults to the session's business date, not the server clock.
            ds1.Tables("TBLCONTROL").Rows(0).Item("DtOfDep") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            strlclret(0) = "-1"
            strlclret(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds1, StrErrMsg)
            Return strlclret
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
End Namespace
