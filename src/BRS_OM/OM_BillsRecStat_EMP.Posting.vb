' Posts realised bill instruments from a screen grid to the ledger, committing each instrument in
' its own database transaction. FnPostSetToDB unpacks the screen XML and narrows the grid to
' realised rows. For each remaining item it builds header and opposite ledger XML for the realised
' amount, plus commission and other-bank-charge legs where they apply, and passes them with the
' FAS XML to the instrument ledger insert. Charge appropriation rows start from FnGetODAmt and are
' adjusted one charge at a time through FnAppendAdjChrgs. Class-level fields such as dsxml,
' dsOppxml, dsfas and StrHdrXML hold per-item state, so they are reset after each item and emptied
' again in Finally.
Imports System.Data
Imports System.Math
Imports System.Diagnostics
Imports WELNONOFRW
Imports TTDataAccess.FRW.TTDataAccess


Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP

#Region "Variable Declaration"

#End Region


    ''' <summary>
    ''' Posts every realised instrument in the grid. Each one gets a ledger entry for the amount,
    ''' and entries for commission and other-bank charge where they apply. Element 0 of the returned
    ''' array is the status and element 1 is the message XML. When an exception is caught, the
    ''' transaction is rolled back, the status is "0" and the exception's message is added.
    ''' </summary>
    Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim TempAmt As String
        Dim strfilchrg1 As String
        ' dblOptnAmt holds one item's closure sum and is set back to 0 after that item's main leg.
        Dim dblOptnAmt As Double
        Dim strApprXML As String
        Dim blnAcc As Boolean
        Dim intBrdID As Integer
        Dim intBrdID1 As Integer
        Dim drMainRw As DataRow
        Dim drrowChrg As DataRow
        Dim Dsnew1 As DataSet
        Dim Dsact As DataSet
        Dim DsChrgTrn As DataSet
        Dim DsAppr As DataSet
        Dim DsChrgCal As DataSet
        Dim dtChq As DataTable
        Dim StrAccDetlXml As String
        Dim tempstr As String
        Dim intChrgCnt As Integer
        Dim intApprRw As Integer
        Dim StrRtn() As String
        Dim strBRDId As String
        Dim strChrgDtsls As String
        Dim strBrID As String
        Dim strIntPostXML As String
        Dim OperationID As String
        Dim strstatmsg As String
        Dim RtnCode As String
        Dim StrUserErr As String
        Dim strMainXML As String
        Dim StrClsRet() As String

        Try
            Dsnew1 = New DataSet
            Dsact = New DataSet
            RtnCode = "-1"
            DsChrgTrn = New DataSet
            DsAppr = New DataSet
            ' The header reads below need dsobj to hold a first table with at least one row.
            Me.FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strTblName = "BRS_tBillsReceivDet"

            strInputDate = dsobj.Tables(0).Rows(0).Item("InstrDepDt")
            strTxnPrdID = dsobj.Tables(0).Rows(0).Item("BRSPrdID") 'Change 2023/05/08 EMP
            strTxnAcctID = dsobj.Tables(0).Rows(0).Item("BRSAcctID") 'Change 2023/05/08 EMP
            strTxnBrID = dsobj.Tables(0).Rows(0).Item("BrID")

            strconn = objconfig.GetCnStr
            ' Every later transaction call uses the same strunqid key, and the Finally block
            ' closes this connection on every exit path.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            StrRtn = New String(2) {}

            objbl.ScrXmlSchema = _ScrXmlSchema

            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            ' strxml is the grid's own XML, held in the DataGrid1 cell of TBLCONTROL.
            strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")

            Dsnew1 = objthedll.FnXMLToDS(strxml)

            ' The table is copied because a DataTable can belong to only one DataSet. Dsnew1 keeps
            ' the original with its hdnaccdet column, which the loop below still reads after that
            ' column is dropped from ds.
            dtChq = Dsnew1.Tables(0).Copy()
            ds.Tables.Add(dtChq)

            ' Without an hdnaccdet column, this filtering is skipped and dsnew keeps whatever it
            ' already holds.
            If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                ds.Tables(0).Columns.Remove("hdnaccdet")
                dsnew = New DataSet
                For i = 0 To Dsnew1.Tables(0).Rows.Count - 1
                    ' Only the exact text "Realised" counts. Rows with any other status add
                    ' nothing to dsnew.
                    If Dsnew1.Tables(0).Rows(i)("Instrstat") = "Realised" Then
                        StrAccDetlXml = Dsnew1.Tables(0).Rows(i)("hdnaccdet")
                        ' Each grid row carries its own account-detail XML document in hdnaccdet.
                        Dsact = objthedll.FnXMLToDS(StrAccDetlXml)

                        ' The first realised row's account-detail set is copied whole. Later realised rows
                        ' are appended as new ITEMDET rows.
                        If dsnew.Tables.Count = 0 Then
                            dsnew = Dsact.Copy
                        Else

                            ' tempstr is read before the add, so it is the index the new row
                            ' receives. For example, with one row already present it is "1".
                            tempstr = dsnew.Tables(0).Rows.Count
                            Dim NewRowDB316 As DataRow
                            NewRowDB316 = dsnew.Tables("ITEMDET").NewRow
                            dsnew.Tables("ITEMDET").Rows.Add(NewRowDB316)
                            For k = 0 To Dsact.Tables(0).Rows.Count - 1
                                For j = 0 To Dsact.Tables(0).Columns.Count - 1
                                    ' The column name comes from dsnew and the value from Dsact by
                                    ' the same position j, so both sets must share column order.
                                    FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, Dsact.Tables(0).Rows(k).Item(j), tempstr)
                                Next
                            Next
                        End If


                    End If
                Next

                ' Only realised rows were taken into dsnew, so ds keeps the same rows in the same
                ' order.
                For i = ds.Tables(0).Rows.Count - 1 To 0 Step -1
                    If ds.Tables(0).Rows(i)("Instrstat") <> "Realised" Then
                        ds.Tables(0).Rows.RemoveAt(i)
                    End If
                Next

            End If
            Dim blnanypost As Boolean = False
            ' blnTxnOpen is True while the current item is uncommitted. Any Exit For leaves it
            ' True, and that triggers the rollback after the loop.
            Dim blnTxnOpen As Boolean = False
            Dim blnCommChrg As Boolean = False
            StrXMLPost = ""
            StrFASPost = ""
            'Local Ledger Posting Process
            objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)

            ' One group ID is drawn for the whole batch and written as FASTxnID on every item's
            ' ITEMDET element.
            strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
            ' Row j of ds supplies commission, the charge flag, BRDID and InstrNo. Row j of dsnew
            ' supplies the account-link values.
            For j = 0 To dsnew.Tables(0).Rows.Count - 1
                IntHdrCnt = j
                blnTxnOpen = True
                ' Cleared so that after the loop, Nothing shows the item never reached the ledger
                ' insert.
                StrRtnILP = Nothing
                ' Unlike the two charge columns below, CommAmt is read with no column or DBNull
                ' check, so it must exist and hold a number.
                dblCommChrg = ds.Tables(0).Rows(j)("CommAmt") 'Change 2023/10/24 EMP
                strfilchrg1 = ""
                dblOBChrg = 0
                ' When the column value is DBNull, strfilchrg1 stays empty.
                If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                    If IsDBNull(ds.Tables(0).Rows(j)("WaiveOthBnkChrg")) = False Then
                        strfilchrg1 = ds.Tables(0).Rows(j)("WaiveOthBnkChrg")
                    End If
                End If
                If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                    ' Likewise, dblOBChrg stays 0 when this column is DBNull.
                    If IsDBNull(ds.Tables(0).Rows(j)("OthBnkChrg")) = False Then
                        dblOBChrg = ds.Tables(0).Rows(j)("OthBnkChrg")
                    End If
                End If

                StrHdrXML = ""
                StrOppXML = ""

                StrXMLPost = ""
                StrFASPost = ""

                strIntPostXML = ""

                strBrID = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                strBRDId = ds.Tables(0).Rows(j)("BRDID")
                InstrNo = ds.Tables(0).Rows(j)("InstrNo")
                OperationID = dsnew.Tables(0).Rows(j)("OprtnId")
                intBrdID = ds.Tables(0).Rows(j)("BRDID")
                ' Both IDs are read from the same BRDID cell, so the test below holds for every
                ' item.
                intBrdID1 = ds.Tables(0).Rows(j)("BRDID")
                dblAcctRealzAmt = dsnew.Tables(0).Rows(j)("AcctRealzAmt")

                If dblCommChrg > 0 Then
                    ' For example, AcctRealzAmt 1000 with CommAmt 25 gives 975. That net amount
                    ' drives the closure check and FnGetODAmt.
                    dblAcctRealzAmt = dblAcctRealzAmt - dblCommChrg
                    If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                        StrClsRet = objdal1.FnBRS_sBillsStat_Chk_Closure(strunqid, OperationID, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), strBrID, strBusnDt, strBusnDt, dsnew.Tables(0).Rows(j)("OprType"), dblAcctRealzAmt, strMnuID)
                        ' A result of "0" stops the whole batch with V082. Only the current item's
                        ' transaction is rolled back, and items committed earlier stay. Finally
                        ' still runs after this Return.
                        If StrClsRet(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V082", "VALIDATION", objthedll.FNReadResource("V082", "en-US", "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            objDATxn.FuncRollbackTransaction(strunqid)
                            Return StrLclRet
                        End If
                    End If
                End If

                ' dblAcctRealzAmt1 keeps the gross amount (1000 in the example) unless the closure
                ' branch below overwrites it.
                dblAcctRealzAmt1 = dsnew.Tables(0).Rows(j)("AcctRealzAmt")
                blnAcc = True

                If intBrdID = intBrdID1 Then
                    FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j)("PrdType") & "TXN")
                    ' Each builder returns False to stop. Exit For then leaves the transaction
                    ' open for the rollback after the loop.
                    If Not FnFormHeaderLdgr(dsxml) Then
                        Exit For
                    End If

                    strChrgDtsls = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, OperationID, "BCHK", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("AcctID"), strBusnDt)
                    If strChrgDtsls <> "" Then
                        DsChrgTrn = objthedll.FnXMLToDS(strChrgDtsls)
                    Else
                        ' Clearing leaves DsChrgTrn with no tables, so the check below skips
                        ' charge handling, including any set left from a previous item.
                        ProcClearDS(DsChrgTrn)
                    End If
                    If DsChrgTrn.Tables.Count > 0 Then
                        If DsChrgTrn.Tables(0).Rows.Count > 0 Then
                            For intChrgCnt = 0 To DsChrgTrn.Tables(0).Rows.Count - 1
                                DsChrgCal = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j)("PrdID"), DsChrgTrn.Tables(0).Rows(intChrgCnt)("PrdChrgID"), DsChrgTrn.Tables(0).Rows(intChrgCnt)("Amt"), DsChrgTrn.Tables(0).Rows(intChrgCnt)("Yrs"), DsChrgTrn.Tables(0).Rows(intChrgCnt)("Mnths"), DsChrgTrn.Tables(0).Rows(intChrgCnt)("Days"), DsChrgTrn.Tables(0).Rows(intChrgCnt)("CalcDays"))
                                ' The first charge seeds the appropriation from FnGetODAmt at the
                                ' net amount. Each later charge builds on the previous result's
                                ' XML, so all the adjustments add up.
                                If intChrgCnt = 0 Then
                                    strApprXML = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt, dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(j)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                                    DsAppr = FnAppendAdjChrgs(strunqid, DsChrgTrn, intChrgCnt, dsnew.Tables(0).Rows(j)("PrdID"), strApprXML)
                                Else
                                    DsAppr = FnAppendAdjChrgs(strunqid, DsChrgTrn, intChrgCnt, dsnew.Tables(0).Rows(j)("PrdID"), DsAppr.GetXml)
                                End If
                                ProcClearDS(DsChrgCal)
                            Next

                            ' Stops at the first row of type 15 or 186 with a positive OverDueAmt,
                            ' and keeps that amount in dblPreClose.
                            For intApprRw = 0 To DsAppr.Tables(0).Rows.Count - 1
                                If DsAppr.Tables(0).Rows(intApprRw)("OptnTypeID") = "15" Or DsAppr.Tables(0).Rows(intApprRw)("OptnTypeID") = "186" Then
                                    drrowChrg = DsAppr.Tables(0).Rows(intApprRw)
                                    dblPreClose = drrowChrg("OverDueAmt")
                                    If dblPreClose > 0 Then
                                        blnCommChrg = True
                                        Exit For
                                    End If
                                End If
                            Next

                            If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                                For i = 0 To DsAppr.Tables(0).Rows.Count - 1
                                    If DsAppr.Tables(0).Rows(i)("OptnTypeID") <> "1" Then
                                        drMainRw = DsAppr.Tables(0).Rows(i)
                                        dblOptnAmt = dblOptnAmt + CDbl(drMainRw("OptnAmt"))
                                    End If
                                Next
                                ' Row index 2 receives what remains of the net amount after every
                                ' row whose OptnTypeID is not "1" is summed. For example, net 975
                                ' less a sum of 300 gives 675, which is also copied to OverDueAmt,
                                ' CDAmt, PendAmt and dblAcctRealzAmt1. The table needs at least
                                ' three rows.
                                DsAppr.Tables(0).Rows(2)("OptnAmt") = dblAcctRealzAmt - dblOptnAmt
                                DsAppr.Tables(0).Rows(2)("OverDueAmt") = DsAppr.Tables(0).Rows(2)("OptnAmt")
                                DsAppr.Tables(0).Rows(2)("CDAmt") = DsAppr.Tables(0).Rows(2)("OptnAmt")
                                DsAppr.Tables(0).Rows(2)("PendAmt") = DsAppr.Tables(0).Rows(2)("OptnAmt")
                                dblAcctRealzAmt1 = DsAppr.Tables(0).Rows(2)("OptnAmt")
                            End If

                            ' The renames set the element names that appear in the
                            ' attribute-format XML.
                            DsAppr.DataSetName = "Apprptn"
                            DsAppr.Tables(0).TableName = "ApprRec"
                            strApprXML = objthedll.FnXMLInAttrFrmt(DsAppr)
                        End If
                        ' When the charge set has tables but no rows, strApprXML keeps its earlier
                        ' value, which is reset to empty after each item.
                        ProcClearDS(DsAppr)
                    End If

                    If Not FnFormDetailLdgr(dsxml, strApprXML) Then
                        Exit For
                    End If
                    strMainXML = objthedll.FnXMLInAttrFrmt(dsxml)
                    ' Each Ledger element holds the main ledger XML followed by the appropriation
                    ' XML.
                    StrHdrXML = StrHdrXML & "<Ledger>" & strMainXML & strApprXML & "</Ledger>"
                    If Not FnGetFASXml(dsfas) Then
                        Exit For
                    End If

                    StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"))
                    ' "-1" signals success, and StrRet(2) then gives the product type used for the
                    ' opposite side's transaction ID.
                    If StrRet(0) = "-1" Then
                        strPrdType = StrRet(2)
                        FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                        If Not FnFormOppHeaderLdgr(dsOppxml) Then
                            Exit For
                        End If
                        If Not FnFormOppDetailLedger(dsOppxml) Then
                            Exit For
                        End If
                        strMainXML = objthedll.FnXMLInAttrFrmt(dsOppxml)
                        StrOppXML = StrOppXML & "<Ledger>" & strMainXML & "</Ledger>"
                        If Not FnGetFASOppXml(dsfas) Then
                            Exit For
                        End If
                    Else
                        ' An unresolved product category lists this instrument as failed and stops
                        ' the loop with its transaction still open.
                        ProcFailedInstrNo(InstrNo)
                        Exit For
                    End If

                    ' One ITEMDET element is added per item. All items share the batch group ID as
                    ' FASTxnID.
                    strIntPostXML = strIntPostXML & "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"

                    ' These resets keep values from this item's main leg out of the next item.
                    dblAcctRealzAmt = 0
                    dblPreClose = 0
                    dblOptnAmt = 0
                    blnCommChrg = False
                    strApprXML = ""
                    StrAccDetlXml = ""
                    ' Read before dsOppxml is cleared just below. It becomes the amount handed to
                    ' the ledger insert.
                    TempAmt = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                    ProcClearDS(dsxml)
                    ProcClearDS(dsOppxml)
                End If

                ' The commission leg is formed only after the main leg, and only when CommAmt is
                ' positive.
                If dblCommChrg > 0 Then
                    If Not FnFormCommLdgr(dsxml) Then
                        Exit For
                    End If
                    If Not FnFormOppCommLdgr(dsOppxml) Then
                        Exit For
                    End If
                    If Not FnFormCommRecpt(dsfas) Then
                        Exit For
                    End If
                    ' VB compares a Nothing string as empty, so any non-empty TempAmt is replaced
                    ' here. The amount passed on therefore comes from the last leg formed.
                    If TempAmt <> Nothing Then
                        TempAmt = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                    End If
                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                    ProcClearDS(dsxml)
                    ProcClearDS(dsOppxml)
                End If

                ' The other-bank-charge leg needs the flag to be exactly "Y" and a positive
                ' amount. A DBNull in either column leaves this leg out.
                If strfilchrg1 = "Y" And dblOBChrg > 0 Then
                    If Not FnFormOBChrgLdgr(dsxml) Then
                        Exit For
                    End If
                    If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                        Exit For
                    End If
                    If Not FnFormOBRecpt(dsfas) Then
                        Exit For
                    End If
                    If TempAmt <> Nothing Then
                        TempAmt = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                    End If
                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                End If

                ' All header ledgers come before all opposite ledgers in the posting XML.
                StrXMLPost = StrHdrXML & StrOppXML
                ' dsfas goes to each receipt step and is cleared only after the insert, so this
                ' one serialisation covers whatever those steps left in it.
                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                strIntPostXML = "<NewDataSet>" & strIntPostXML & "</NewDataSet>"
                StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strIntPostXML, "MT", strlang, StrErrMsg, True, strMnuID, TempAmt)
                ' Any status other than "-1" counts as a refused posting and stops the loop with
                ' the transaction open.
                If StrRtnILP(0) <> "-1" Then
                    Exit For
                End If
                objDATxn.FuncCommitTransaction(strunqid)
                blnTxnOpen = False
                ' A new transaction opens only when items remain, so after the last item none is
                ' open.
                If j < dsnew.Tables(0).Rows.Count - 1 Then
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                End If
                ProcClearDS(dsxml)
                ProcClearDS(dsOppxml)
                ProcClearDS(dsfas)
                ProcClearDS(dsfas2)
                StrXMLPost = ""
                StrFASPost = ""
                StrHdrXML = ""
                StrOppXML = ""
                strIntPostXML = ""
            Next

            ' An item left uncommitted sets status "0" and rolls back. A refused posting also
            ' lists the item as failed (a failed form step has listed it already).
            If blnTxnOpen Then
                ' A non-Nothing StrRtnILP means the stop came from the ledger insert rather than
                ' from a build step.
                If StrRtnILP IsNot Nothing Then
                    If StrRtnILP(0) = Nothing Then
                        StrErrMsg = StrRtnILP(1)
                    End If
                    ProcFailedInstrNo(InstrNo)
                End If
                StrLclRet(0) = "0"
                objDATxn.FuncRollbackTransaction(strunqid)
            Else
                ' On success the status is "-1", and P020 and P023 are appended. P023 carries the
                ' insert's second element as its parameter.
                If StrRtnILP(0) = "-1" Then
                    StrLclRet(0) = StrRtnILP(0)
                    StrUserErr = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", StrUserErr, "")
                End If
            End If

            ' A pending StrInstrNo together with an uncommitted item adds P037 naming that
            ' instrument.
            If StrInstrNo <> "" And blnTxnOpen Then
                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                strstatmsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strstatmsg, "")
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Else
                ' Emptying these fields means the returned XML carries blank product, account,
                ' date and grid values.
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet

        Catch ex As Exception
            ' Rolls back whichever item transaction is open. Items committed earlier in the loop
            ' remain.
            objDATxn.FuncRollbackTransaction(strunqid)
            StrLclRet(0) = "0"
            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", ex.Message, "")
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Finally
            ' Also runs after the early Return in the closure check, so the connection is closed
            ' and the shared sets are emptied on every exit.
            objDATxn.FuncCloseConnection(strunqid)
            ProcClearDS(dsxml)
            ProcClearDS(dsOppxml)
            ProcClearDS(dsfas)
            ' ds and dsnew are emptied here, so the next call starts with ds holding no tables.
            ProcClearDS(ds)
            ProcClearDS(dsnew)
            StrXMLPost = ""
            StrFASPost = ""
        End Try

    End Function

#Region "Function/Procedures "

    ''' <summary>
    ''' Recomputes one charge and adds its ChrgAmt to the appropriation rows with the same
    ''' OptnTypeID, then zeroes PendAmt. For example, OptnAmt 500 plus a charge of 50 gives 550.
    ''' An exception is passed on to the caller.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Dim dsChrgTrn As DataSet
        Dim dsChrgTrn1 As DataSet
        Dim dsAppr As DataSet
        Dim dvOptn As DataView
        Dim intrw As Integer
        Dim strXML As String
        Dim rwFilter As String
        Try
            dsChrgTrn = New DataSet
            dsChrgTrn1 = New DataSet
            dsAppr = New DataSet

            strXML = StrApprXML

            ' Only row 0 of the recomputed charge is used, for its ChrgAmt and OptnTypeID.
            dsChrgTrn = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))
            dsChrgTrn1 = objthedll.FnXMLToDS(strXML)

            ' Each row builds a filter for its own account, branch and product, combined with the
            ' charge's amount and type.
            For intrw = 0 To dsChrgTrn1.Tables(0).Rows.Count - 1
                dvOptn = New DataView(dsChrgTrn1.Tables(0))
                rwFilter = "AcctID='" & dsChrgTrn1.Tables(0).Rows(intrw).Item("AcctID") & "' and BrID='" & dsChrgTrn1.Tables(0).Rows(intrw).Item("BrID") & "' And PrdID='" & dsChrgTrn1.Tables(0).Rows(intrw).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsChrgTrn.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsChrgTrn.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                ' The filter is set on the table's DefaultView rather than on dvOptn itself, so
                ' the count below is taken across the whole table.
                dvOptn.Table.DefaultView.RowFilter = rwFilter
                ' A count of zero means no row for that account already has an OverDueAmt equal to
                ' the charge, which keeps the same charge from being added twice. For example,
                ' OverDueAmt 0 with a charge of 50 matches nothing and becomes 50.
                If dvOptn.Table.DefaultView.Count = 0 Then
                    ' Only rows whose OptnTypeID equals the charge's type are adjusted.
                    If dsChrgTrn.Tables(0).Rows(0).Item("OptnTypeID") = dsChrgTrn1.Tables(0).Rows(intrw).Item("OptnTypeID") Then
                        dsChrgTrn1.Tables(0).Rows(intrw).Item("OptnAmt") = CDbl(dsChrgTrn1.Tables(0).Rows(intrw).Item("OptnAmt")) + CDbl(dsChrgTrn.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsChrgTrn1.Tables(0).Rows(intrw).Item("OverDueAmt") = CDbl(dsChrgTrn1.Tables(0).Rows(intrw).Item("OverDueAmt")) + CDbl(dsChrgTrn.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsChrgTrn1.Tables(0).Rows(intrw).Item("PendAmt") = 0
                    End If
                End If
            Next
            ' The result is a new DataSet. StrApprXML is not written back, although it is passed
            ' ByRef.
            Return dsChrgTrn1
        Catch ex As Exception
            ' The rethrow sends the error to the caller's Catch, which rolls back the transaction.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the tables and then clears the data, while keeping the same DataSet instance so
    ''' later Tables.Count checks see 0. DS must not be Nothing.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub 'Sub

#End Region

End Class
End Namespace
