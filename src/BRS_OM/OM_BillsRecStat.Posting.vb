Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports System.IO
Imports System.Object
Imports Microsoft.VisualBasic
Imports TTDataAccess.FRW.TTDataAccess
Imports FA_BK_BL
Imports FA_INT_BL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW
Imports CBS_SAM.OM_SAM
Imports WELNONO.DAL_BRS
Imports WELNONO.DAL_LOANS
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BRS_BL


Namespace BRS_OM
Partial Public Class OM_BillsRecStat

#Region "Fields"

    'Error Handling Variables

    'XML file

#End Region


#Region "Public Functions"

    ''' <summary>
    ''' Parses the screen XML, then builds and posts ledger entries for each realised instrument. It
    ''' returns StrLclRet: element 0 is the status ("-1" on success, "0" on a failure) and element
    ''' 1 is the screen XML carrying the messages. If an exception is caught, the transaction is
    ''' rolled back, element 0 is "0" and the exception's message is added.
    ''' </summary>
    Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strOppAmt As String
        Dim strWaiveOBChrg As String
        Dim dblTotChrg As Double
        Dim StrApprXML As String
        Dim blnPreClose As Boolean
        Dim blnPosted As Boolean
        Dim blnSuccess As Boolean
        Dim intBRDID1 As Integer
        Dim drChrg As DataRow
        Dim drPreClose As DataRow
        Dim dsGrid As DataSet
        Dim dsChrg As DataSet
        Dim dsAccDet As DataSet
        Dim dsAppr As DataSet
        Dim dsChrgDef As DataSet
        Dim dtGrid As DataTable
        Dim intBRDID As Integer
        Dim intChrg As Integer
        Dim intAppr As Integer
        Dim StrRetVal() As String
        Dim strBRDID As String
        Dim strChrgXML As String
        Dim strAcctBrID As String
        Dim strRowCnt As String
        Dim strAccDet As String
        Dim strItemDet As String
        Dim strMsg As String
        Dim strOprtnId As String
        Dim strMsg1 As String
        Dim strRetFlag As String
        Dim strLdgrXML As String
        Dim drNew As DataRow
        Dim StrChkRet() As String

        Try
            dsGrid = New DataSet
            dsAccDet = New DataSet
            strRetFlag = "-1"
            dsChrg = New DataSet
            dsAppr = New DataSet

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strTblName = "BRS_tBillsReceivDet"
            strInputDate = CStr(dsobj.Tables(0).Rows(0)("InstrDepDt"))
            strTxnPrdID = CStr(dsobj.Tables(0).Rows(0)("BRSPrdID"))
            strTxnAcctID = CStr(dsobj.Tables(0).Rows(0)("BRSAcctID"))
            strTxnBrID = CStr(dsobj.Tables(0).Rows(0)("BrID"))
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            StrRetVal = New String(2) {}
            objbl.ScrXmlSchema = _ScrXmlSchema
            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1"))
            dsGrid = objthedll.FnXMLToDS(strxml, "")
            dtGrid = dsGrid.Tables(0).Copy()
            ' Row j of ds (the grid copy) is read alongside row j of dsnew in the posting loop, so
            ' both must describe the same instrument.
            ds.Tables.Add(dtGrid)

            ' The column is removed only from the copy in ds. The loop below still reads hdnaccdet
            ' from dsGrid.
            If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                ds.Tables(0).Columns.Remove("hdnaccdet")
                dsnew = New DataSet
                For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                    If dsGrid.Tables(0).Rows(i)("Instrstat") = "Realised" Then
                        strAccDet = CStr(dsGrid.Tables(0).Rows(i)("hdnaccdet"))
                        dsAccDet = objthedll.FnXMLToDS(strAccDet, "")
                        ' The first realised row's account-detail dataset becomes the base of
                        ' dsnew. Later realised rows are appended to it.
                        If dsnew.Tables.Count = 0 Then
                            dsnew = dsAccDet.Copy()
                        Else
                            ' The count is read before the new row is added, so it is the index of
                            ' that new row. For example, with 2 existing rows the values go into
                            ' row 2.
                            strRowCnt = CStr(dsnew.Tables(0).Rows.Count)
                            drNew = dsnew.Tables("ITEMDET").NewRow()
                            dsnew.Tables("ITEMDET").Rows.Add(drNew)
                            For k = 0 To dsAccDet.Tables(0).Rows.Count - 1
                                For j = 0 To dsAccDet.Tables(0).Columns.Count - 1
                                    ' Columns are matched by position: the column name comes from
                                    ' dsnew and the value from the same ordinal in dsAccDet. Both
                                    ' layouts must keep the same column order.
                                    FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, CStr(dsAccDet.Tables(0).Rows(k)(j)), CInt(strRowCnt))
                                Next
                            Next
                        End If
                    End If
                Next
                For i = dsGrid.Tables(0).Rows.Count - 1 To 0 Step -1
                    If Not (dsGrid.Tables(0).Rows(i)("Instrstat") = "Realised") Then ds.Tables(0).Rows.RemoveAt(i)
                Next
            End If

            blnPosted = False
            blnPreClose = False
            StrXMLPost = ""
            StrFASPost = ""

            ' The first transaction and one instrument group ID are created before the loop, and a
            ' new transaction is begun after each commit while instruments remain. Every
            ' ITEMDET written below carries this same strInsGrpID as FASTxnID.
            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
            strInsGrpID = CStr(FnSetAutoNum(strunqid, "IGRP", StrOprBrId))

            For j = 0 To dsnew.Tables(0).Rows.Count - 1
                IntHdrCnt = j
                blnPosted = False
                StrRtnILP = Nothing
                dblCommChrg = CDbl(ds.Tables(0).Rows(j)("CommAmt"))
                ' strWaiveOBChrg and dblOBChrg are reset for each instrument and stay empty or
                ' zero when the column is absent or null.
                strWaiveOBChrg = ""
                dblOBChrg = 0
                If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                    If Not IsDBNull(ds.Tables(0).Rows(j)("WaiveOthBnkChrg")) Then strWaiveOBChrg = CStr(ds.Tables(0).Rows(j)("WaiveOthBnkChrg"))
                End If
                If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                    If Not IsDBNull(ds.Tables(0).Rows(j)("OthBnkChrg")) Then dblOBChrg = CDbl(ds.Tables(0).Rows(j)("OthBnkChrg"))
                End If

                StrHdrXML = ""
                StrOppXML = ""
                StrXMLPost = ""
                StrFASPost = ""
                strItemDet = ""

                strAcctBrID = CStr(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"))
                strBRDID = CStr(ds.Tables(0).Rows(j)("BRDID"))
                InstrNo = CStr(ds.Tables(0).Rows(j)("InstrNo"))
                strOprtnId = CStr(dsnew.Tables(0).Rows(j)("OprtnId"))
                intBRDID = CInt(ds.Tables(0).Rows(j)("BRDID"))
                intBRDID1 = CInt(ds.Tables(0).Rows(j)("BRDID"))
                dblAcctRealzAmt = CDbl(dsnew.Tables(0).Rows(j)("AcctRealzAmt"))

                ' Commission is deducted before the closure check. For example, a realised amount
                ' of 10,000 with commission of 150 is checked as 9,850.
                If dblCommChrg > 0 Then
                    dblAcctRealzAmt = dblAcctRealzAmt - dblCommChrg
                    If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                        StrChkRet = objdal1.FnBRS_sBillsStat_Chk_Closure(strunqid, strOprtnId, CStr(dsnew.Tables(0).Rows(j)("AcctID")), CStr(dsnew.Tables(0).Rows(j)("PrdID")), strAcctBrID, strBusnDt, strBusnDt, CStr(dsnew.Tables(0).Rows(j)("OprType")), dblAcctRealzAmt, strMnuID)
                        ' A "0" from the closure check ends the whole run immediately with
                        ' validation message V082. No further instruments are processed.
                        If StrChkRet(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V082", "VALIDATION", objthedll.FNReadResource("V082", "en-US", "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            objDATxn.FuncRollbackTransaction(strunqid)
                            Return StrLclRet
                        End If
                    End If
                End If

                ' This reloads the realised amount without the commission deduction. For a closure
                ' it is replaced below by the remainder after charges.
                dblAcctRealzAmt1 = CDbl(dsnew.Tables(0).Rows(j)("AcctRealzAmt"))
                blnSuccess = True

                If intBRDID = intBRDID1 Then
                    FnRtnTxnID(strTxnID, strunqid, CStr(dsnew.Tables(0).Rows(j)("PrdType") & "TXN"))
                    ' Any failed build step leaves the loop. Whether the last instrument was
                    ' committed then decides which messages are produced after the loop.
                    If Not FnFormHeaderLdgr(dsxml) Then Exit For

                    strChrgXML = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprtnId, "BCHK", CStr(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")), CStr(dsnew.Tables(0).Rows(j)("PrdID")), CStr(dsnew.Tables(0).Rows(j)("AcctID")), strBusnDt)
                    ' dsChrg is replaced when charge XML is returned. Otherwise it is set to an
                    ' empty dataset.
                    If strChrgXML <> "" Then dsChrg = objthedll.FnXMLToDS(strChrgXML, "") Else dsChrg = New DataSet

                    If dsChrg.Tables.Count > 0 Then
                        If dsChrg.Tables(0).Rows.Count > 0 Then
                            For intChrg = 0 To dsChrg.Tables(0).Rows.Count - 1
                                dsChrgDef = ObjChrgCal.FnChrgRoutine(strunqid, CStr(dsnew.Tables(0).Rows(j)("PrdID")), CStr(dsChrg.Tables(0).Rows(intChrg)("PrdChrgID")), CDbl(dsChrg.Tables(0).Rows(intChrg)("Amt")), CInt(dsChrg.Tables(0).Rows(intChrg)("Yrs")), CInt(dsChrg.Tables(0).Rows(intChrg)("Mnths")), CInt(dsChrg.Tables(0).Rows(intChrg)("Days")), CInt(dsChrg.Tables(0).Rows(intChrg)("CalcDays")))
                                If intChrg = 0 Then
                                    ' The first charge starts from the overdue appropriation
                                    ' computed on the commission-deducted amount. Each later
                                    ' charge is applied to the XML produced for the previous
                                    ' charge, so the charges accumulate.
                                    StrApprXML = objdal1.FnGetODAmt(strunqid, CStr(dsnew.Tables(0).Rows(j)("AcctID")), CStr(dsnew.Tables(0).Rows(j)("PrdID")), CStr(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")), CStr(dblAcctRealzAmt), CStr(dsnew.Tables(0).Rows(j)("OprtnId")), strBusnDt, CStr(ds.Tables(0).Rows(j)("InstrStatDt")), CStr(dsnew.Tables(0).Rows(j)("OprType")))
                                    dsAppr = FnAppendAdjChrgs(strunqid, dsChrg, intChrg, CStr(dsnew.Tables(0).Rows(j)("PrdID")), StrApprXML)
                                Else
                                    dsAppr = FnAppendAdjChrgs(strunqid, dsChrg, intChrg, CStr(dsnew.Tables(0).Rows(j)("PrdID")), dsAppr.GetXml())
                                End If
                                ProcClearDS(dsChrgDef)
                            Next

                            For intAppr = 0 To dsAppr.Tables(0).Rows.Count - 1
                                If dsAppr.Tables(0).Rows(intAppr)("OptnTypeID") = "15" Or dsAppr.Tables(0).Rows(intAppr)("OptnTypeID") = "186" Then
                                    drPreClose = dsAppr.Tables(0).Rows(intAppr)
                                    dblPreClose = CDbl(drPreClose("OverDueAmt"))
                                    If dblPreClose > 0 Then
                                        blnPreClose = True
                                        Exit For
                                    End If
                                End If
                            Next

                            ' For a closure, every appropriation row except OptnTypeID "1" counts
                            ' as a charge. The remainder goes into row 2, which must exist. For
                            ' example, 9,850 realised minus 300 of charges puts 9,550 into that
                            ' row.
                            If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                                For i = 0 To dsAppr.Tables(0).Rows.Count - 1
                                    If dsAppr.Tables(0).Rows(i)("OptnTypeID") <> "1" Then
                                        drChrg = dsAppr.Tables(0).Rows(i)
                                        dblTotChrg += CDbl(drChrg("OptnAmt"))
                                    End If
                                Next
                                dsAppr.Tables(0).Rows(2)("OptnAmt") = dblAcctRealzAmt - dblTotChrg
                                dsAppr.Tables(0).Rows(2)("OverDueAmt") = dsAppr.Tables(0).Rows(2)("OptnAmt")
                                dsAppr.Tables(0).Rows(2)("CDAmt") = dsAppr.Tables(0).Rows(2)("OptnAmt")
                                dsAppr.Tables(0).Rows(2)("PendAmt") = dsAppr.Tables(0).Rows(2)("OptnAmt")
                                dblAcctRealzAmt1 = CDbl(dsAppr.Tables(0).Rows(2)("OptnAmt"))
                            End If

                            ' These names set the element names in the attribute-format XML that
                            ' is embedded in the Ledger element.
                            dsAppr.DataSetName = "Apprptn"
                            dsAppr.Tables(0).TableName = "ApprRec"
                            StrApprXML = objthedll.FnXMLInAttrFrmt(dsAppr)
                        End If
                        ProcClearDS(dsAppr)
                    End If

                    If Not FnFormDetailLdgr(dsxml, StrApprXML) Then Exit For
                    strLdgrXML = objthedll.FnXMLInAttrFrmt(dsxml)
                    ' The header ledger and its appropriation XML are wrapped together in a single
                    ' Ledger element.
                    StrHdrXML = StrHdrXML & "<Ledger>" & strLdgrXML & StrApprXML & "</Ledger>"
                    If Not FnGetFASXml(dsfas) Then Exit For

                    StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, CStr(dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID")))
                    ' "-1" means the product category was found. StrRet(2) holds the product type
                    ' used for the opposite entry's transaction ID. Any other result marks the
                    ' instrument as failed and stops the loop.
                    If StrRet(0) = "-1" Then
                        strPrdType = StrRet(2)
                        FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                        If Not FnFormOppHeaderLdgr(dsOppxml) Then Exit For
                        If Not FnFormOppDetailLedger(dsOppxml) Then Exit For
                        strLdgrXML = objthedll.FnXMLInAttrFrmt(dsOppxml)
                        StrOppXML = StrOppXML & "<Ledger>" & strLdgrXML & "</Ledger>"
                        If Not FnGetFASOppXml(dsfas) Then Exit For
                    Else
                        ProcFailedInstrNo(InstrNo)
                        Exit For
                    End If

                    strItemDet = strItemDet & "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"

                    dblAcctRealzAmt = 0
                    dblPreClose = 0
                    ' The per-instrument totals are reset here. Without this, the closure charge
                    ' sum would carry over into the next instrument.
                    dblTotChrg = 0
                    blnPreClose = False
                    StrApprXML = ""
                    strAccDet = ""
                    ' The opposite amount is captured before dsOppxml is cleared, and is passed to
                    ' the posting call.
                    strOppAmt = CStr(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"))
                    ProcClearDS(dsxml)
                    ProcClearDS(dsOppxml)
                End If

                If dblCommChrg > 0 Then
                    If Not FnFormCommLdgr(dsxml) Then Exit For
                    If Not FnFormOppCommLdgr(dsOppxml) Then Exit For
                    If Not FnFormCommRecpt(dsfas) Then Exit For
                    ' strOppAmt is only refreshed when an earlier entry already set it.
                    If strOppAmt <> Nothing Then strOppAmt = CStr(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"))
                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                    ProcClearDS(dsxml)
                    ProcClearDS(dsOppxml)
                End If

                ' Other-bank charge entries are built only when the waive flag is "Y" and the
                ' charge is positive.
                If strWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                    If Not FnFormOBChrgLdgr(dsxml) Then Exit For
                    If Not FnFormOppOBChrgLdgr(dsOppxml) Then Exit For
                    If Not FnFormOBRecpt(dsfas) Then Exit For
                    If strOppAmt <> Nothing Then strOppAmt = CStr(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"))
                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                End If

                StrXMLPost = StrHdrXML & StrOppXML
                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                strItemDet = "<NewDataSet>" & strItemDet & "</NewDataSet>"

                StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strItemDet, "MT", strlang, StrErrMsg, True, strMnuID, strOppAmt)
                ' "-1" from the ledger posting means success. Any other value stops the loop
                ' before the commit.
                If StrRtnILP(0) <> "-1" Then Exit For

                ' The commit happens once per instrument, after its ledger and FAS entries are
                ' inserted.
                objDATxn.FuncCommitTransaction(strunqid)
                blnPosted = True
                If j < dsnew.Tables(0).Rows.Count - 1 Then objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ProcClearDS(dsxml)
                ProcClearDS(dsOppxml)
                ProcClearDS(dsfas)
                ProcClearDS(dsfas2)
                StrXMLPost = ""
                StrFASPost = ""
                StrHdrXML = ""
                StrOppXML = ""
                strItemDet = ""
            Next

            ' If the last instrument was not committed, the status is "0" and the open transaction
            ' is rolled back; a refused posting also lists the instrument as failed (a failed build
            ' step has listed it already), and a Nothing posting status keeps its message. "-1"
            ' adds the success messages, with P023 carrying the returned value.
            If Not blnPosted Then
                If StrRtnILP IsNot Nothing Then
                    If StrRtnILP(0) = Nothing Then StrErrMsg = StrRtnILP(1)
                    ProcFailedInstrNo(InstrNo)
                End If
                StrLclRet(0) = "0"
                objDATxn.FuncRollbackTransaction(strunqid)
            ElseIf StrRtnILP(0) = "-1" Then
                StrLclRet(0) = StrRtnILP(0)
                strMsg = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString(), objthedll.FNReadResource("P023", strlang, "MSG"))
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsg, "")
            End If

            ' If any instrument was listed as failed and the last instrument was not committed, P037
            ' reports the failed instrument numbers. Otherwise the account, product, date and grid
            ' fields are blanked so the screen starts empty.
            If StrInstrNo <> "" And Not blnPosted Then
                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                strMsg1 = clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strMsg1, "")
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Else
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
            End If

            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            objDATxn.FuncRollbackTransaction(strunqid)
            StrLclRet(0) = "0"
            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", ex.Message, "")
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Finally
            objDATxn.FuncCloseConnection(strunqid)
            ProcClearDS(dsxml)
            ProcClearDS(dsOppxml)
            ProcClearDS(dsfas)
            ProcClearDS(ds)
            ProcClearDS(dsnew)
            StrXMLPost = ""
            StrFASPost = ""
        End Try
    End Function

#End Region


#Region "Private Functions"

    ''' <summary>
    ''' Adds one product charge to the matching rows of the pending appropriation XML and returns
    ''' the result as a dataset. Any exception is passed on to the caller.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Try
            Dim ObjDsChrgDef As New DataSet
            Dim ObjDsDmdRecp As New DataSet
            Dim ObjDsPending As New DataSet
            Dim objDv As DataView
            Dim strFilterExp As String
            Dim i As Integer
            Dim StrTempApprXML As String

            StrTempApprXML = StrApprXML

            'parms are setup for both the acctlevel and prdlevel for perticular charge
            ObjDsChrgDef = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))

            ObjDsPending = objthedll.FnXMLToDS(StrTempApprXML, "")

            For i = 0 To ObjDsPending.Tables(0).Rows.Count - 1
                objDv = New DataView(ObjDsPending.Tables(0))

                ' A row with the same account, branch, product and option type whose OverDueAmt
                ' already equals this charge amount means the charge is already present. In that
                ' case no row is changed.
                strFilterExp = "AcctID='" & ObjDsPending.Tables(0).Rows(i)("AcctID") & "' and BrID='" & ObjDsPending.Tables(0).Rows(i)("BrID") & "' And PrdID='" & ObjDsPending.Tables(0).Rows(i)("PrdID") & "' AND OverDueAmt='" & CDbl(ObjDsChrgDef.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & ObjDsChrgDef.Tables(0).Rows(0)("OptnTypeID") & "'"

                'Suppose while debit, if for the same charge i had a line by ,user by that time the amt will up dated in the txn table. while process on the top of that same charge record wil be there in the txndet table as we had uptd as amt when we do process again on the top of that same charge record wil be there in the txndet table as we had uptd as amt 
                'Below code will ignore while procesing thee same record again
                objDv.Table.DefaultView.RowFilter = strFilterExp
                ' For example, with a pending OptnAmt of 500 and a charge of 100 of the same
                ' option type, OptnAmt becomes 600 and OverDueAmt rises by 100. PendAmt is set to
                ' 0.
                If objDv.Table.DefaultView.Count = 0 Then
                    'if the subsequent charge is having some amount of ll also same type of charge then there will be two lines one is subseting the other is adding
                    If ObjDsChrgDef.Tables(0).Rows(0)("OptnTypeID") = ObjDsPending.Tables(0).Rows(i)("OptnTypeID") Then
                        ObjDsPending.Tables(0).Rows(i)("OptnAmt") = CDbl(ObjDsPending.Tables(0).Rows(i)("OptnAmt")) + CDbl(ObjDsChrgDef.Tables(0).Rows(0)("ChrgAmt"))
                        ObjDsPending.Tables(0).Rows(i)("OverDueAmt") = CDbl(ObjDsPending.Tables(0).Rows(i)("OverDueAmt")) + CDbl(ObjDsChrgDef.Tables(0).Rows(0)("ChrgAmt"))
                        ObjDsPending.Tables(0).Rows(i)("PendAmt") = 0
                    End If
                End If

            Next

            FnAppendAdjChrgs = ObjDsPending
        Catch ex As Exception
            Throw
        End Try
    End Function


    'used to clear trash value
    Private Sub ProcClearDS(ByRef DS As DataSet)
        ' Both the tables and their data are removed. Datasets passed here must not be Nothing.
        DS.Tables.Clear()
        DS.Clear()
    End Sub

#End Region

End Class
End Namespace
