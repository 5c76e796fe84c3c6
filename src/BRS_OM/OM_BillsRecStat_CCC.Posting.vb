' Posts realised bills-receivable instruments from a screen grid to the ledger, using one database
' transaction per instrument. FnPostSetToDB unpacks the screen XML and pairs each realised grid
' row with the account-detail XML held in its hdnaccdet cell. For each pair it builds header,
' opposite-side, commission and other-bank-charge ledger XML plus FAS XML, then hands them to
' FnInsertInstLdgrEntry. Charges are folded into an instrument's appropriation rows one at a time
' by FnAppendAdjChrgs, and each call is fed the previous call's result as XML. Datasets such as
' ds, dsnew, dsxml, dsOppxml and dsfas are not locals, so they keep their contents between
' instruments and calls until ProcClearDS empties them in place.
Imports System.Xml
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW

Imports WELNONO.DAL_BRS
Imports WELNONO.DAL_LOANS
Imports WELNONO.BRS_BL
Imports WELNONO.OM_Reports

Imports System.Collections.ObjectModel
Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_CCC

        ''' <summary>
        ''' Posts every realised instrument on the grid. Slot 0 of the result is the status, where
        ''' "-1" means posted, and slot 1 is the screen XML with messages. If an exception is
        ''' caught, the transaction is rolled back and slot 0 is "0".
        ''' </summary>
        Public Function FnPostSetToDB(XMLStr As String, AllowOverride As Boolean) As String()
            ' This outer Try has only a Finally, so closing the connection and clearing the
            ' datasets happen on every exit path. That includes the early V082 return and the
            ' Catch return.
            Try
                Dim DTTable As DataTable
                Dim IntBRDID As Integer, IntBRDID1 As Integer
                Dim StrCommAcct, StrCommAcct1 As String
                Dim StrInstrDepDt As String
                Dim blnPoolExists As Boolean
                Dim BlnODPres As Boolean
                Dim strFASTxnID As String
                Dim strExpr, ExpBefClose As String
                Dim StrRetVal As String
                Dim dsrefund As DataSet
                Dim BRDRState As DataColumnCollection
                Dim dr, drrefund, drn As DataRow
                Dim dsChrgs, dsChrg As DataSet
                Dim dsn As DataSet
                Dim strBkTyp, strAdjPrdTxnID As String
                Dim intChrg, intChrg3 As Integer
                Dim strReverse As String
                Dim dblChange As Double
                Dim strDefaultedPrdID As String
                Dim StrChrgerrcd, strPrdId As String
                Dim LngHdrCnt As Long
                Dim StrTp(), StrRetPosVal(), StrPrdCat(), StrChkRet() As String
                Dim StrPrin, StrXMLAppr, strocp, StrTxnDtlID, StrIntRt, StrCompAdj, StrYld As String
                Dim StrDefTxn, StrFormDefPrd, strOBChrgDetYN, blrefund As String


                Try

                    dsn = New DataSet
                    Dim dsnew2 As DataSet
                    dsnew2 = New DataSet
                    Dim strAcctBRID, strBRID, strRowNo As String
                    strBRID = "-1"
                    dsChrgs = New DataSet
                    dsrefund = New DataSet
                    ' Row 0 of dsobj's first table carries the header fields read next. If that
                    ' row is absent, these reads raise, and the Catch returns status "0".
                    FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                    strTblName = "BRS_tBillsReceivDet"
                    strInputDate = dsobj.Tables(0).Rows(0)("InstrDepDt")
                    strTxnPrdID = dsobj.Tables(0).Rows(0)("BRSPrdID")
                    strTxnAcctID = dsobj.Tables(0).Rows(0)("BRSAcctID")
                    strTxnBrID = dsobj.Tables(0).Rows(0)("BrID")

                    strconn = objconfig.GetCnStr
                    ' Every data-access and transaction call in this method passes the same
                    ' strunqid key, so they all share this connection until the Finally closes it.
                    objDATxn.FuncCreateConnection(strunqid, strconn)

                    ReDim StrRetPosVal(2)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The grid arrives as an XML string in the DataGrid1 cell of TBLCONTROL. Its
                    ' first table in dsn has one row per grid line.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    dsn = objthedll.FnXMLToDS(strxml, "")

                    DTTable = dsn.Tables(0).Copy
                    ' Later code treats ds.Tables(0) as this grid, so ds must be empty on entry.
                    ' The Finally clears ds for the next call.
                    ds.Tables.Add(DTTable)
                    If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                        ' The hidden column is removed from ds only. dsn keeps it, so each row's
                        ' account XML can still be read below.
                        ds.Tables(0).Columns.Remove("hdnaccdet")
                        dsnew = New DataSet
                        For i = 0 To dsn.Tables(0).Rows.Count - 1
                            If dsn.Tables(0).Rows(i)("Instrstat") = "Realised" Then
                                strAcctBRID = dsn.Tables(0).Rows(i)("hdnaccdet")
                                dsnew2 = objthedll.FnXMLToDS(strAcctBRID, "")
                                ' The first realised row's dataset becomes the base. Later rows are
                                ' appended one ITEMDET row at a time.
                                If dsnew.Tables.Count = 0 Then
                                    dsnew = dsnew2.Copy
                                Else
                                    ' The count is taken before the blank row is added, so when
                                    ' ITEMDET is the first table it equals the new row's index.
                                    ' For example, after one earlier realised row it is "1".
                                    strRowNo = dsnew.Tables(0).Rows.Count
                                    Dim ide As DataRow
                                    ide = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(ide)
                                    For k = 0 To dsnew2.Tables(0).Rows.Count - 1
                                        For j = 0 To dsnew2.Tables(0).Columns.Count - 1
                                            ' Values are matched by position: the column name
                                            ' comes from column j of dsnew and the value from
                                            ' column j of dsnew2. Both tables must therefore share
                                            ' their column order.
                                            FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, dsnew2.Tables(0).Rows(k)(j), strRowNo)
                                        Next
                                    Next
                                End If
                            End If
                        Next
                    End If
                    ' Non-realised grid rows are dropped from ds so its rows line up with dsnew.
                    For i = dsn.Tables(0).Rows.Count - 1 To 0 Step -1
                        ' Walking from the end keeps the indexes of rows not yet visited valid.
                        ' Row i of ds mirrors row i of dsn because ds holds a copy of the same
                        ' table.
                        If dsn.Tables(0).Rows(i)("Instrstat") <> "Realised" Then
                            ds.Tables(0).Rows.RemoveAt(i)
                        End If
                    Next
                    Dim BlnExe As Boolean
                    Dim BlnCancelDet As Boolean = False
                    Dim BlnAllPosted As Boolean = False
                    blnPoolExists = False
                    StrXMLPost = ""
                    StrFASPost = ""
                    ' Each instrument is committed on its own inside the loop. A later failure
                    ' therefore rolls back only the instrument in progress, and earlier ones stay
                    ' posted.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ' One IGRP number serves the whole run. Every instrument's ITEMDET carries it
                    ' as FASTxnID.
                    strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)

                    ' If the grid had hdnaccdet but no realised row, dsnew has no table, so this
                    ' lookup raises and the Catch returns status "0".
                    For j = 0 To dsnew.Tables(0).Rows.Count - 1
                        IntHdrCnt = j
                        ' Clearing the result lets the exit block tell whether this instrument
                        ' reached the posting call.
                        StrRtnILP = Nothing

                        ' Row j of ds and row j of dsnew describe the same instrument because of
                        ' the pruning above.
                        dblCommChrg = ds.Tables(0).Rows(j)("CommAmt")
                        ' These two values are overwritten only when the column exists and is not
                        ' null. Otherwise they stay cleared for this instrument.
                        strOBChrgDetYN = "" : dblOBChrg = 0
                        If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(j)("WaiveOthBnkChrg")) Then
                                strOBChrgDetYN = ds.Tables(0).Rows(j)("WaiveOthBnkChrg")
                            End If
                        End If
                        If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(j)("OthBnkChrg")) Then
                                dblOBChrg = ds.Tables(0).Rows(j)("OthBnkChrg")
                            End If
                        End If
                        StrHdrXML = ""
                        StrOppXML = ""
                        StrXMLPost = "" : StrFASPost = ""
                        Dim StrComm As String
                        StrComm = ""
                        Dim StrAcctID As String,
                        strDefault As String
                        StrAcctID = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                        StrPrin = ds.Tables(0).Rows(j)("BRDID")
                        InstrNo = ds.Tables(0).Rows(j)("InstrNo")
                        StrTxnDtlID = dsnew.Tables(0).Rows(j)("OprtnId")
                        IntBRDID = ds.Tables(0).Rows(j)("BRDID")
                        ' Both variables read the same cell, so the equality test below holds for
                        ' every instrument.
                        IntBRDID1 = ds.Tables(0).Rows(j)("BRDID")
                        dblAcctRealzAmt = dsnew.Tables(0).Rows(j)("AcctRealzAmt")
                        '******* Commission Vald Chk:
                        If dblCommChrg > 0 Then
                            ' The commission comes off the realised amount before the closure
                            ' check and FnGetODAmt. For example, 10000 realised with 150
                            ' commission gives 9850.
                            dblAcctRealzAmt = dblAcctRealzAmt - dblCommChrg
                            If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                                ' The closure check runs only when commission is charged. A "0"
                                ' result rolls back just this instrument and returns at once,
                                ' while the Finally still closes the connection.
                                StrChkRet = objdal1.FnBRS_sBillsStat_Chk_Closure(strunqid, StrTxnDtlID, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), StrAcctID, strBusnDt, strBusnDt, dsnew.Tables(0).Rows(j)("OprType"), dblAcctRealzAmt, strMnuID)
                                If StrChkRet(0) = "0" Then
                                    StrLclRet(0) = "0"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V082", "VALIDATION", objthedll.FNReadResource("V082", "en-US", "MSG"), "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    Return StrLclRet
                                End If
                            End If
                        End If
                        ' This keeps the gross realised amount, for example 10000. The closure
                        ' branch below may overwrite it with the remainder.
                        dblAcctRealzAmt1 = dsnew.Tables(0).Rows(j)("AcctRealzAmt")

                        BlnExe = True
                        Dim strOBChrgRecptID As String
                        '======== Output XML:
                        If IntBRDID = IntBRDID1 Then
                            ' The transaction ID series is chosen by the row's PrdType followed by
                            ' "TXN", and the header ledger is then formed into dsxml.
                            FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j)("PrdType") & "TXN")
                            If Not FnFormHeaderLdgr(dsxml) Then
                                GoTo ExitFunction
                            End If
                            ' Fetches the "BCHK" charges for this instrument's account link,
                            ' product and account as of the business date. The returned XML has
                            ' one row per charge.
                            StrChrgerrcd = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, StrTxnDtlID, "BCHK", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("AcctID"), strBusnDt)
                            ' An empty result means no charges, and dsChrgs is emptied.
                            If Not StrChrgerrcd = "" Then
                                dsChrgs = objthedll.FnXMLToDS(StrChrgerrcd, "")
                            Else
                                ProcClearDS(dsChrgs)
                            End If
                            If dsChrgs.Tables.Count > 0 Then
                                If dsChrgs.Tables(0).Rows.Count > 0 Then
                                    For intChrg = 0 To dsChrgs.Tables(0).Rows.Count - 1
                                        dsChrg = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j)("PrdID"), dsChrgs.Tables(0).Rows(intChrg)("PrdChrgID"), dsChrgs.Tables(0).Rows(intChrg)("Amt"), dsChrgs.Tables(0).Rows(intChrg)("Yrs"), dsChrgs.Tables(0).Rows(intChrg)("Mnths"), dsChrgs.Tables(0).Rows(intChrg)("Days"), dsChrgs.Tables(0).Rows(intChrg)("CalcDays"))
                                        ' The first charge is folded into the appropriation XML
                                        ' that FnGetODAmt returns for the net amount. Each later
                                        ' charge is passed the previous dsrefund as XML, so the
                                        ' charges accumulate.
                                        If intChrg = 0 Then
                                            StrXMLAppr = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt, dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(j)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                                            dsrefund = FnAppendAdjChrgs(strunqid, dsChrgs, intChrg, dsnew.Tables(0).Rows(j)("PrdID"), StrXMLAppr)
                                        Else
                                            dsrefund = FnAppendAdjChrgs(strunqid, dsChrgs, intChrg, dsnew.Tables(0).Rows(j)("PrdID"), dsrefund.GetXml)
                                        End If
                                        ProcClearDS(dsChrg)
                                    Next
                                    For intChrg3 = 0 To dsrefund.Tables(0).Rows.Count - 1
                                        ' The option types are compared as the strings "15" and
                                        ' "186". The first such row with a positive OverDueAmt
                                        ' sets blnPoolExists, keeps that amount in dblPreClose and
                                        ' ends the scan.
                                        If dsrefund.Tables(0).Rows(intChrg3)("OptnTypeID") = "15" Or dsrefund.Tables(0).Rows(intChrg3)("OptnTypeID") = "186" Then
                                            drrefund = dsrefund.Tables(0).Rows(intChrg3)
                                            dblPreClose = drrefund("OverDueAmt")
                                            If dblPreClose > 0 Then
                                                blnPoolExists = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                                        ' dblChange sums OptnAmt over every row whose type is not
                                        ' "1". It starts at zero for each instrument because it is
                                        ' reset after each one is formed.
                                        For i = 0 To dsrefund.Tables(0).Rows.Count - 1
                                            If dsrefund.Tables(0).Rows(i)("OptnTypeID") <> "1" Then
                                                dr = dsrefund.Tables(0).Rows(i)
                                                dblChange = dblChange + CDbl(dr("OptnAmt"))
                                            End If
                                        Next
                                        ' The third row receives the remainder, so at least three
                                        ' rows must exist. For example, a net 9850 less 1200 in
                                        ' other rows gives 8650, which is written to OptnAmt,
                                        ' OverDueAmt, CDAmt, PendAmt and dblAcctRealzAmt1.
                                        dsrefund.Tables(0).Rows(2)("OptnAmt") = dblAcctRealzAmt - dblChange
                                        dsrefund.Tables(0).Rows(2)("OverDueAmt") = dsrefund.Tables(0).Rows(2)("OptnAmt")
                                        dsrefund.Tables(0).Rows(2)("CDAmt") = dsrefund.Tables(0).Rows(2)("OptnAmt")
                                        dsrefund.Tables(0).Rows(2)("PendAmt") = dsrefund.Tables(0).Rows(2)("OptnAmt")
                                        dblAcctRealzAmt1 = dsrefund.Tables(0).Rows(2)("OptnAmt")
                                    End If
                                    dsrefund.DataSetName = "Apprptn"
                                    dsrefund.Tables(0).TableName = "ApprRec"
                                    ' The dataset and table names set above become the element
                                    ' names of this attribute-format XML, which is embedded in the
                                    ' ledger.
                                    StrXMLAppr = objthedll.FnXMLInAttrFrmt(dsrefund)
                                End If
                                ' This clear runs whenever the charge XML produced a table, even a
                                ' table with zero rows.
                                ProcClearDS(dsrefund)
                            End If
                            ' With no charges, StrXMLAppr is empty from the previous instrument's
                            ' reset, or not yet set for the first instrument, so the detail ledger
                            ' is formed without appropriation rows.
                            If Not FnFormDetailLdgr(dsxml, StrXMLAppr) Then
                                GoTo ExitFunction
                            End If

                            'MIG 2.0
                            Dim Strdetxml As String
                            Strdetxml = objthedll.FnXMLInAttrFrmt(dsxml)
                            ' The appropriation XML sits inside the same Ledger element as the
                            ' detail ledger it belongs to.
                            StrHdrXML = StrHdrXML & "<Ledger>" & Strdetxml & StrXMLAppr & "</Ledger>"

                            If Not FnGetFASXml(dsfas) Then
                                GoTo ExitFunction
                            End If
                            ' The opposite side's category comes from the TxnPrdID of the first
                            ' DetailLdgr row. Only status "-1" continues, and slot 2 then holds
                            ' the product type.
                            StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"))
                            If StrRet(0) = "-1" Then
                                strPrdType = StrRet(2)
                                ' The opposite side gets a fresh transaction ID, which replaces
                                ' the header's value in strTxnID.
                                FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                                If Not FnFormOppHeaderLdgr(dsOppxml) Then
                                    GoTo ExitFunction
                                End If
                                If Not FnFormOppDetailLedger(dsOppxml) Then
                                    GoTo ExitFunction
                                End If


                                'MIG 2.0
                                Strdetxml = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                StrOppXML = StrOppXML & "<Ledger>" & Strdetxml & "</Ledger>"

                                If Not FnGetFASOppXml(dsfas) Then
                                    GoTo ExitFunction
                                End If
                            Else
                                ' The instrument is recorded as failed here. StrRtnILP is still
                                ' Nothing, so the exit block does not record it a second time.
                                ProcFailedInstrNo(InstrNo)
                                GoTo ExitFunction
                            End If
                            ' Attribute values are wrapped in Chr(34) quotes. One ITEMDET element
                            ' is written per instrument, and the result is later wrapped in
                            ' NewDataSet.
                            StrComm = StrComm & "<ITEMDET BrID=" & Chr(34) & StrOprBrId & Chr(34) & " BusnDt=" & Chr(34) & strBusnDt & Chr(34) & " CrtdBy=" & Chr(34) & strUsrID & Chr(34) & " CrtdDt=" & Chr(34) & strCrtdDt & Chr(34) & " FASTxnID=" & Chr(34) & strInsGrpID & Chr(34) & " />"
                            ' These resets make the next instrument's closure sum and pool scan
                            ' start from zero.
                            dblAcctRealzAmt = 0 : dblPreClose = 0 : dblChange = 0
                            blnPoolExists = False
                            StrXMLAppr = ""
                            strAcctBRID = ""
                            ' StrCompAdj starts as the opposite detail amount. In VB string
                            ' comparison, Nothing equals "", so the later blocks replace it only
                            ' when it holds text.
                            StrCompAdj = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                        End If
                        '================= Commission Formation:
                        If dblCommChrg > 0 Then
                            If Not FnFormCommLdgr(dsxml) Then
                                GoTo ExitFunction
                            End If
                            If Not FnFormOppCommLdgr(dsOppxml) Then
                                GoTo ExitFunction
                            End If
                            If Not FnFormCommRecpt(dsfas) Then
                                GoTo ExitFunction
                            End If
                            If StrCompAdj <> vbNullString Then StrCompAdj = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                            'MIG 2.0
                            StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                            StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                        End If
                        ' Both the "Y" flag and a positive amount are required. A missing column
                        ' leaves the flag empty, so the block is skipped.
                        If (strOBChrgDetYN = "Y") And (dblOBChrg > 0) Then
                            If Not FnFormOBChrgLdgr(dsxml) Then
                                GoTo ExitFunction
                            End If
                            If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                                GoTo ExitFunction
                            End If
                            If Not FnFormOBRecpt(dsfas) Then
                                GoTo ExitFunction
                            End If
                            ' When commission and the other-bank charge are both posted,
                            ' StrCompAdj ends up holding the other-bank charge's opposite amount.
                            If StrCompAdj <> vbNullString Then StrCompAdj = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                            'MIG 2.0
                            StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                            StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                        End If

                        ' All header-side ledgers come before all opposite-side ledgers in the
                        ' posting XML.
                        StrXMLPost = StrHdrXML & StrOppXML
                        StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                        StrComm = "<NewDataSet>" & StrComm & "</NewDataSet>"
                        ' Slot 0 of the result is "-1" on success, and slot 1 supplies the message
                        ' parameter used at exit.
                        StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, StrComm, "MT", strlang, StrErrMsg, True, strMnuID, StrCompAdj)

                        If Not StrRtnILP(0) = "-1" Then
                            GoTo ExitFunction
                        End If
                        objDATxn.FuncCommitTransaction(strunqid)
                        ' No transaction is opened after the last instrument, so a fully posted
                        ' run ends with nothing left open.
                        If j < dsnew.Tables(0).Rows.Count - 1 Then objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                        ProcClearDS(dsfas)
                        ProcClearDS(dsfas2)
                        StrXMLPost = "" : StrFASPost = ""
                        StrHdrXML = "" : StrOppXML = "" : StrComm = ""
                    Next j
                    ' This is reached only after every instrument has been committed.
                    BlnAllPosted = True
ExitFunction:
                    ' An instrument left unposted sets status "0" and rolls the transaction back. A
                    ' refused posting also records the instrument as failed (a failed forming step
                    ' has recorded it already), and an empty status keeps its message.
                    If Not BlnAllPosted Then
                        If StrRtnILP IsNot Nothing Then
                            ' An empty status takes slot 1 of the posting result as the error
                            ' message.
                            If StrRtnILP(0) = vbNullString Then StrErrMsg = StrRtnILP(1)
                            ProcFailedInstrNo(InstrNo)
                        End If
                        StrLclRet(0) = "0"
                        objDATxn.FuncRollbackTransaction(strunqid)
                    ElseIf StrRtnILP(0) = "-1" Then
                        Dim ProcessMsg As String
                        StrLclRet(0) = StrRtnILP(0)
                        ProcessMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", ProcessMsg, "")
                    End If
                    ' P037 is added when a failed instrument was recorded and an instrument was left
                    ' unposted. Otherwise the entry fields and grid are blanked so the screen
                    ' resets.
                    If StrInstrNo <> "" And Not BlnAllPosted Then
                        StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                        Dim Process1 As String
                        Process1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", Process1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        ' The Else branch also runs after a failure when StrInstrNo is empty, so
                        ' the fields are blanked in that case too.
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = "" ' Setting Null Value to datagrid1 tag.
                    End If
                    ' Slot 1 is always rebuilt here from dsobj with all accumulated messages.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Catch ex As Exception
                    ' Only the transaction of the instrument in progress is rolled back, and
                    ' earlier commits remain. The message carries an empty code and the exception
                    ' text.
                    objDATxn.FuncRollbackTransaction(strunqid)
                    StrLclRet(0) = "0"
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", ex.Message, "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                End Try
            Finally
                ' The Finally runs after the return value is set. Clearing ds and dsnew leaves
                ' them empty for the next call.
                objDATxn.FuncCloseConnection(strunqid)
                ProcClearDS(dsxml)
                ProcClearDS(dsOppxml)
                ProcClearDS(dsfas)
                ProcClearDS(ds)
                ProcClearDS(dsnew)
                StrXMLPost = "" : StrFASPost = ""
            End Try
        End Function
        ''' <summary>
        ''' Computes one charge and folds it into the appropriation rows. Only row 0 of the charge
        ''' result is read. StrApprXML is read but never reassigned. An exception is passed on to
        ''' the caller.
        ''' </summary>
        Private Function FnAppendAdjChrgs(StrUnqID As String, DsChrg As DataSet, intChrg As Integer, StrPrdID As String, ByRef StrApprXML As String) As DataSet
            Try
                Dim dsChrgRo, dsAppr, ds As DataSet
                Dim intapprchrg As Integer
                Dim strAppr, str As String
                dsChrgRo = New DataSet
                dsAppr = New DataSet
                Dim view1 As DataView
                ds = New DataSet
                strAppr = StrApprXML
                ' The charge for row intChrg is computed here. Only its row 0 is read, for ChrgAmt
                ' and OptnTypeID.
                dsChrgRo = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))
                dsAppr = objthedll.FnXMLToDS(strAppr, "")
                For intapprchrg = 0 To dsAppr.Tables(0).Rows.Count - 1
                    view1 = New DataView(dsAppr.Tables(0))
                    ' The filter matches rows with this row's account, branch and product whose
                    ' OverDueAmt and OptnTypeID equal the charge's. Every value is written in
                    ' quotes.
                    str = "AcctID=" & "'" & dsAppr.Tables(0).Rows(intapprchrg)("AcctID") & "'" & " and BrID=" & "'" & dsAppr.Tables(0).Rows(intapprchrg)("BrID") & "'" & " And PrdID=" & "'" & dsAppr.Tables(0).Rows(intapprchrg)("PrdID") & "'" & " AND OverDueAmt=" & "'" & CDbl(dsChrgRo.Tables(0).Rows(0)("ChrgAmt")) & "'" & " AND OptnTypeID=" & "'" & dsChrgRo.Tables(0).Rows(0)("OptnTypeID") & "'"
                    ' The filter is set on the table's DefaultView rather than on view1, and it
                    ' stays set on the returned table. It hides rows from the view but does not
                    ' remove them from the table.
                    view1.Table.DefaultView.RowFilter = str
                    ' The charge is added only when no matching row already shows it as overdue.
                    ' For example, a type "7" row at 200/200 with a 50 charge of type "7" has no
                    ' OverDueAmt 50 match, so it becomes 250/250 with PendAmt 0.
                    If view1.Table.DefaultView.Count = 0 Then
                        If dsChrgRo.Tables(0).Rows(0)("OptnTypeID") = dsAppr.Tables(0).Rows(intapprchrg)("OptnTypeID") Then
                            dsAppr.Tables(0).Rows(intapprchrg)("OptnAmt") = CDbl(dsAppr.Tables(0).Rows(intapprchrg)("OptnAmt")) + CDbl(dsChrgRo.Tables(0).Rows(0)("ChrgAmt"))
                            dsAppr.Tables(0).Rows(intapprchrg)("OverDueAmt") = CDbl(dsAppr.Tables(0).Rows(intapprchrg)("OverDueAmt")) + CDbl(dsChrgRo.Tables(0).Rows(0)("ChrgAmt"))
                            dsAppr.Tables(0).Rows(intapprchrg)("PendAmt") = 0
                        End If
                    End If
                Next
                ' The caller renames the returned dataset's tables before converting it to XML.
                Return dsAppr
            Catch ex As Exception
                ' Rethrowing keeps the stack trace, and the caller's Catch then rolls back the
                ' current instrument.
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Empties the dataset in place and keeps the same object, so every reference to it sees it
        ''' empty. A Nothing argument raises.
        ''' </summary>
        Private Sub ProcClearDS(ByRef DS As DataSet)
            DS.Tables.Clear()
            DS.Clear()
        End Sub
    End Class
End Namespace
