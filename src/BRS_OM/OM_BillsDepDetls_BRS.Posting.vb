' Posts a batch of instruments from one screen submission as ledger and FAS entries inside a
' single database transaction. FnPostSetToDB unpacks the screen XML into dsobj, merges the
' instrument grid with its account-link grid, and then works through each instrument and each
' account row linked to it. For each of those pairs it builds the header, detail and opposite
' ledgers, plus any charge, commission and other-bank-charge ledgers, through builder methods that
' share the class-level datasets dsxml, dsOppxml and dsfas. It then validates the pair and inserts
' it. FnAppendAdjChrgs folds each computed charge into the appropriation XML, and ProcClearDS
' empties the shared datasets between entries. The last insert result decides whether the batch is
' committed or rolled back.
Imports System.Runtime.CompilerServices
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW.CBS_Connection
Imports WELNONOFRW.FRW
Imports WELNONO.BRS_DAL
Imports WELNONO.TransactionProcessing
Imports WELNONO.DAL_Reports
Imports WELNONO.DAL_LOANS
Imports WELNONO.BRS_BL


Namespace BRS_OM
    Partial Public Class OM_BillsDepDetls_BRS

        ''' <summary>
        ''' Returns StrLclRet. Element 0 is "-1" after a commit, "0" after a rollback, or the
        ''' validation code when validation stops the post. Element 1 is the screen XML rebuilt from
        ''' dsobj with the messages added. AllowOverride is only passed on to the business-rule
        ''' validation.
        ''' </summary>
        Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim strTxnType, strAcctID, PrvOppacct, strChargeID, strChargeDesc, strTempGrpID, stroverdue As String
            Dim blnchargeChk, blnMain, blnOverDue As Boolean, DRow As DataRow, strOvrdue As String, strAuto1 As String
            Dim DCol As DataColumnCollection, intCheckPayAmt As Int64, DRow1 As DataRow, ds1 As DataSet, ds3 As DataSet, ds31 As DataSet, dtChrgID, dtChrgDesc As String
            Dim ds5 As DataSet, dt As DataTable, ds4 As DataSet, dt1 As DataTable, dsgrid As DataSet, dsChrgCalc As DataSet
            Dim NewSchdRow, CurSchdRow, intChrgRow, intApprRow As Integer, SchdRow As Int64, strSchdRow, StrActDetchkQuery, strHdnAccDet As String
            Dim strBrIDIDS, strBrDIDIDS, strOprt, Strprodt, strBR, strOprtnID, strLdgrXML As String
            Dim strRowCount As String, strColValue As String
            Dim Arr() As String, dsDraweeCustomer As DataSet, strBrid, StrBrdID As String
            Try
                ds3 = New DataSet : dsgrid = New DataSet
                ds1 = New DataSet : ds31 = New DataSet
                dsDraweeCustomer = New DataSet
                stroverdue = "-1"
                ds4 = New DataSet
                ds5 = New DataSet
                ' The call fills dsobj from XMLStr, and every screen value used below is read from
                ' dsobj.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strTblName = "BRS_tBillsReceivDet"

                Dim strPR As String
                strInputDate = CStr(dsobj.Tables(0).Rows(0).Item("InstrDepDt"))
                strTxnPrdID = CStr(dsobj.Tables(0).Rows(0).Item("BRSPrdID"))
                strTxnAcctID = CStr(dsobj.Tables(0).Rows(0).Item("BRSAcctID"))
                strTxnBrID = CStr(dsobj.Tables(0).Rows(0).Item("BrID"))
                strconn = objconfig.GetCnStr
                ' The connection is keyed by strunqid. The transaction and every data-access call
                ' below use that same key, and the Finally block closes it.
                objDATxn.FuncCreateConnection(strunqid, strconn)

                Dim Arr1(2) As String
                objbl.ScrXmlSchema = _ScrXmlSchema
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                strOvrdue = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                strHdnAccDet = """&hdnaccdet&"""
                StrActDetchkQuery = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml"))
                ' The first table of the account-details grid is copied before it goes into ds2,
                ' because a DataTable that already belongs to one DataSet cannot be added to
                ' another.
                dsgrid = objthedll.FnXMLToDS(CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")), "")
                dt1 = dsgrid.Tables(0).Copy
                ds2.Tables.Add(dt1)
                strBrid = CStr(ds2.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink"))
                StrBrdID = CStr(ds2.Tables(0).Rows(0).Item("BRDID_BRS_tInstrAcctLink"))
                ' IDs are fetched for the first account row only. When Arr(0) is "-1", Arr(1) is
                ' parsed into ds1, and the three values below come from its first row.
                Arr = objdal.FnFetchIDS(strunqid, strBrid, StrBrdID)
                If Arr(0) = "-1" Then ds1 = objthedll.FnXMLToDS(Arr(1), "")
                strOprt = CStr(ds1.Tables(0).Rows(0).Item("OprType"))
                Strprodt = CStr(ds1.Tables(0).Rows(0).Item("PrdType"))
                strBR = CStr(ds1.Tables(0).Rows(0).Item("OprtngBrID"))
                ' Each Replace acts on every "/>" in the grid XML, so every account element gets
                ' all three attributes from the first row, in this order, e.g. <R a="1" /> becomes
                ' <R a="1"  OprType ="O"  PrdType ="P"  OprtngBrID ="B" />.
                StrActDetchkQuery = Replace(StrActDetchkQuery, "/>", " OprType =""" & strOprt & """ />")
                StrActDetchkQuery = Replace(StrActDetchkQuery, "/>", " PrdType =""" & Strprodt & """ />")
                StrActDetchkQuery = Replace(StrActDetchkQuery, "/>", " OprtngBrID =""" & strBR & """ />")

                ' The account XML is escaped so it can sit inside one attribute. Quotes become
                ' &amp;quot;, the template adds the surrounding quotes, and < and > become &lt;
                ' and &gt;. After parsing, the value holds the original XML with &quot; text,
                ' which is turned back into quotes further down.
                StrActDetchkQuery = Replace(StrActDetchkQuery, """", "&amp;quot;")
                StrActDetchkQuery = Replace(strHdnAccDet, "&hdnaccdet&", StrActDetchkQuery)
                StrActDetchkQuery = Replace(StrActDetchkQuery, "<", "&lt;")
                StrActDetchkQuery = Replace(StrActDetchkQuery, ">", "&gt;")
                ' Only the last element of the instrument grid ends with "/></NewDataSet>", so the
                ' account XML is attached to that row as its hdnaccdet attribute, and the closing
                ' tags are added again.
                strOvrdue = Replace(strOvrdue, "/></NewDataSet>", "hdnaccdet=" & StrActDetchkQuery)
                strOvrdue = strOvrdue & " />" & "</NewDataSet>"
                ds3 = objthedll.FnXMLToDS(strOvrdue, "")
                dt = ds3.Tables(0).Copy
                ' ds keeps only the instrument columns, because hdnaccdet is removed from it. ds3
                ' still holds that column and is read in the loop below.
                ds.Tables.Add(dt)
                If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                    ds.Tables(0).Columns.Remove("hdnaccdet")
                    For i = 0 To ds3.Tables(0).Rows.Count - 1
                        strColValue = CStr(ds3.Tables(0).Rows(i).Item("hdnaccdet"))
                        strColValue = Replace(strColValue, "&quot;", """")
                        ds31 = objthedll.FnXMLToDS(strColValue, "")
                        ' The first account set is copied as dsnew. Each later set is appended to
                        ' it one row at a time.
                        If i = 0 Then
                            dsnew = ds31.Copy
                        Else
                            For k = 0 To ds31.Tables(0).Rows.Count - 1
                                ' The row count taken before the add equals the index of the new
                                ' row, which FnAssignToDS1 fills column by column.
                                strRowCount = CStr(dsnew.Tables(0).Rows.Count)
                                Dim ddrow As DataRow : ddrow = dsnew.Tables("ITEMDET").NewRow
                                dsnew.Tables("ITEMDET").Rows.Add(ddrow)
                                For j = 0 To ds31.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, CStr(ds31.Tables(0).Rows(k).Item(j)), CInt(strRowCount))
                                Next
                            Next
                        End If
                    Next
                End If

                blnMain = False : blnOverDue = False
                StrXMLPost = ""
                StrFASPost = ""

                ' Every instrument in the batch is posted inside this one ReadCommitted
                ' transaction, and it is committed or rolled back only after both loops end.
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    intCheckPayAmt = CInt(i)
                    ' The ledger builders read the instrument from row IntHdrCnt of ds.
                    IntHdrCnt = i
                    ' One group number is issued per instrument and written as FASTxnID into every
                    ' ITEMDET schedule row of that instrument.
                    strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                    ' CommAmt has no null check, unlike the two other-bank charge columns below,
                    ' so it must hold a number in every row.
                    dblCommChrg = CDbl(ds.Tables(0).Rows(i).Item("CommAmt"))

                    ' strAuto1 and dblOBChrg are reset per row, so a row with no value or a null
                    ' value has no other-bank charge.
                    strAuto1 = "" : dblOBChrg = 0
                    If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                        If Not IsDBNull(ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")) Then
                            strAuto1 = CStr(ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg"))
                        End If
                    End If

                    If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                        If Not IsDBNull(ds.Tables(0).Rows(i).Item("OthBnkChrg")) Then
                            dblOBChrg = CDbl(ds.Tables(0).Rows(i).Item("OthBnkChrg"))
                        End If
                    End If

                    ' The ledger and schedule strings are cleared per instrument, so nothing built
                    ' for one instrument reaches the next.
                    StrHdrXML = ""
                    StrOppXML = ""
                    StrXMLPost = ""
                    StrFASPost = ""
                    strSchdRow = ""
                    ' A builder that failed for the previous instrument left the account loop
                    ' before the resets at the end of its pair; its charge values are cleared here.
                    dblPreClose = 0 : blnOverDue = False : strAcctID = ""
                    ' Every instrument scans all merged account rows and posts only those whose
                    ' link BRDID equals its own BRDID.
                    For j = 0 To dsnew.Tables(0).Rows.Count - 1
                        strBrIDIDS = CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"))
                        strBrDIDIDS = CStr(ds.Tables(0).Rows(i).Item("BRDID"))
                        InstrNo = CStr(ds.Tables(0).Rows(i).Item("InstrNo"))
                        strOprtnID = CStr(dsnew.Tables(0).Rows(j).Item("OprtnId"))
                        NewSchdRow = CInt(ds.Tables(0).Rows(i).Item("BRDID"))
                        CurSchdRow = CInt(dsnew.Tables(0).Rows(j).Item("BRDID_BRS_tInstrAcctLink"))
                        dblAcctRealzAmt = CDbl(dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"))
                        ' This flag repeats the match test below, so the commission and other-bank
                        ' charge ledgers are formed for every matched account row.
                        blnchargeChk = (NewSchdRow = CurSchdRow)

                        ' Only the account rows of the current instrument are posted in its pass.
                        If NewSchdRow = CurSchdRow Then
                            ' The transaction ID is taken from the account row's product type with
                            ' "TXN" appended.
                            FnRtnTxnID(strTxnID, strunqid, CStr(dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN"))
                            ' When a builder fails, Exit For leaves only the account loop. The
                            ' outer loop goes on to the next instrument.
                            If Not FnFormHeaderLdgr(dsxml) Then Exit For

                            ' Charges for the account are fetched with the "BCHK" code. An empty
                            ' result means the account has no charges.
                            strPR = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprtnID, "BCHK", CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")), CStr(dsnew.Tables(0).Rows(j).Item("PrdID")), CStr(dsnew.Tables(0).Rows(j).Item("AcctID")), strBusnDt)
                            ' ds4 is replaced when charges are returned; otherwise it is set to an
                            ' empty dataset.
                            If strPR <> "" Then ds4 = objthedll.FnXMLToDS(strPR, "") Else ds4 = New DataSet
                            If ds4.Tables.Count > 0 Then
                                If ds4.Tables(0).Rows.Count > 0 Then
                                    For intChrgRow = 0 To ds4.Tables(0).Rows.Count - 1
                                        dsChrgCalc = ObjChrgCal.FnChrgRoutine(strunqid, CStr(dsnew.Tables(0).Rows(j).Item("PrdID")), CStr(ds4.Tables(0).Rows(intChrgRow).Item("PrdChrgID")), CDbl(ds4.Tables(0).Rows(intChrgRow).Item("Amt")), CInt(ds4.Tables(0).Rows(intChrgRow).Item("Yrs")), CInt(ds4.Tables(0).Rows(intChrgRow).Item("Mnths")), CInt(ds4.Tables(0).Rows(intChrgRow).Item("Days")), CInt(ds4.Tables(0).Rows(intChrgRow).Item("CalcDays")))
                                        ' dblPreClose holds the latest computed charge until the
                                        ' overdue scan below overwrites it.
                                        dblPreClose = CDbl(dsChrgCalc.Tables(0).Rows(0).Item("ChrgAmt"))
                                        ' The amount passed is the realised amount less the first
                                        ' charge, e.g. 10000 - 250 = 9750. The XML returned is the
                                        ' account appropriation, reused below.
                                        If intChrgRow = 0 Then strAcctID = objdal1.FnGetODAmt(strunqid, CStr(dsnew.Tables(0).Rows(j).Item("AcctID")), CStr(dsnew.Tables(0).Rows(j).Item("PrdID")), CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")), CStr(dblAcctRealzAmt - dblPreClose), CStr(dsnew.Tables(0).Rows(j).Item("OprtnId")), strBusnDt, CStr(ds.Tables(0).Rows(i).Item("InstrStatDt")), CStr(dsnew.Tables(0).Rows(j).Item("OprType")))

                                        ' strAcctID is passed ByRef, so each charge is added to
                                        ' the appropriation left by the one before it. ds5 holds
                                        ' the result of the last charge.
                                        ds5 = FnAppendAdjChrgs(strunqid, ds4, intChrgRow, CStr(dsnew.Tables(0).Rows(j).Item("PrdID")), strAcctID)
                                        ProcClearDS(dsChrgCalc)
                                    Next
                                    ' With these names the serialized appropriation has an Apprptn
                                    ' root and ApprRec rows, ready to be placed inside the Ledger
                                    ' element.
                                    ds5.DataSetName = "Apprptn"
                                    ds5.Tables(0).TableName = "ApprRec"
                                    strAcctID = objthedll.FnXMLInAttrFrmt(ds5)
                                    ' The first OptnTypeID "15" row with an OverDueAmt above zero
                                    ' marks the account overdue. DRow keeps that row for
                                    ' FnFormPreCloseChrgDet. A "15" row with zero resets
                                    ' dblPreClose, and the scan goes on.
                                    For intApprRow = 0 To ds5.Tables(0).Rows.Count - 1
                                        If ds5.Tables(0).Rows(intApprRow).Item("OptnTypeID") = "15" Then
                                            DRow = ds5.Tables(0).Rows(intApprRow)
                                            dblPreClose = CDbl(DRow("OverDueAmt"))
                                            If dblPreClose > 0 Then
                                                blnOverDue = True : Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                ' ds5 is cleared only when the charge lookup returned a table.
                                ' strAcctID keeps the serialized appropriation.
                                ProcClearDS(ds5)
                            End If
                            If Not FnFormDetailLdgr(dsxml, strAcctID) Then Exit For
                            If blnOverDue Then
                                If Not FnFormPreCloseChrgDet(dsxml, DRow) Then Exit For
                            End If
                            strLdgrXML = objthedll.FnXMLInAttrFrmt(dsxml)
                            ' Each Ledger element holds the header and detail attributes followed
                            ' by the appropriation XML. That XML is empty when the account had no
                            ' charges.
                            StrHdrXML = StrHdrXML + "<Ledger>" + strLdgrXML + strAcctID + "</Ledger>"
                            If Not FnGetFASXml(dsfas) Then Exit For
                            If blnOverDue Then
                                If Not FnGetPreCloseFASXml(dsfas) Then Exit For
                            End If
                            ' The category of the detail ledger's product is looked up. Its third
                            ' element gives the product type used for the opposite-side
                            ' transaction ID.
                            StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, CStr(dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID")))
                            If StrRet(0) = "-1" Then
                                strPrdType = StrRet(2)
                                FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                                If Not FnFormOppHeaderLdgr(dsOppxml) Then Exit For
                                If Not FnFormOppDetailLedger(dsOppxml) Then Exit For
                                strLdgrXML = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                StrOppXML = StrOppXML + "<Ledger>" + strLdgrXML + "</Ledger>"
                                If Not FnGetFASOppXml(dsfas) Then Exit For
                            Else
                                ' The instrument is recorded as failed and the account loop is
                                ' left. StrRtnILP keeps whatever value it had before.
                                ProcFailedInstrNo(InstrNo) : Exit For
                            End If

                            ' Chr(34) adds the attribute quotes. The schedule row carries the
                            ' branch, the business date, the creator and the instrument's group
                            ' number.
                            strSchdRow = strSchdRow & "<ITEMDET BrID=" & Chr(34) & StrOprBrId & Chr(34) & " BusnDt=" & Chr(34) & strBusnDt & Chr(34) & " CrtdBy=" & Chr(34) & strUsrID & Chr(34) & " CrtdDt=" & Chr(34) & strCrtdDt & Chr(34) & " FASTxnID=" & Chr(34) & strInsGrpID & Chr(34) & " />"
                            ' PrvOppacct takes the opposite ledger's amount and is passed to the
                            ' ledger insert further down.
                            dblAcctRealzAmt = 0 : dblPreClose = 0 : blnOverDue = False : strAcctID = "" : PrvOppacct = CStr(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"))
                            ProcClearDS(dsxml) : ProcClearDS(dsOppxml)
                        End If
                        If blnchargeChk = True Then
                            If dblCommChrg > 0 Then
                                If Not FnFormCommLdgr(dsxml) Then Exit For
                                If Not FnFormOppCommLdgr(dsOppxml) Then Exit For
                                If Not FnFormCommRecpt(dsfas) Then Exit For
                                ' In a VB string comparison Nothing equals "", so a non-empty
                                ' PrvOppacct is replaced by the commission's opposite amount.
                                If PrvOppacct <> Nothing Then PrvOppacct = CStr(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"))
                                StrHdrXML = StrHdrXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsxml) + "</Ledger>"
                                StrOppXML = StrOppXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsOppxml) + "</Ledger>"
                                ProcClearDS(dsxml)
                                ProcClearDS(dsOppxml)
                            End If
                            ' The other-bank charge ledgers are formed only when the row's flag is
                            ' "Y" and its amount is above zero. Both values were reset for this
                            ' row at the top of the loop.
                            If strAuto1 = "Y" And dblOBChrg > 0 Then
                                If Not FnFormOBChrgLdgr(dsxml) Then Exit For
                                If Not FnFormOppOBChrgLdgr(dsOppxml) Then Exit For
                                If Not FnFormOBRecpt(dsfas) Then Exit For
                                If PrvOppacct <> Nothing Then PrvOppacct = CStr(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"))
                                StrHdrXML = StrHdrXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsxml) + "</Ledger>"
                                StrOppXML = StrOppXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsOppxml) + "</Ledger>"
                            End If

                            ' All header-side ledgers come first, then all opposite-side ledgers,
                            ' inside the BRLedger root that is checked below.
                            StrXMLPost = StrHdrXML + StrOppXML
                            StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                            strSchdRow = "<NewDataSet>" + strSchdRow + "</NewDataSet>"
                            Dim strBRLedger As String
                            strBRLedger = "<BRLedger>" & StrXMLPost & "</BRLedger>"
                            'Validate the XML
                            StrLclRet = objBRVld.FnBrValidation(strMnuID, strBRLedger, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                            ' Any result other than "-1" ends the whole batch at once. The screen
                            ' XML is returned with the validation message, and the Finally block
                            ' still closes the connection.
                            If Not StrLclRet(0) = "-1" Then
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                FnPostSetToDB = StrLclRet
                                Exit Function
                            End If

                            ' The ledgers, the FAS XML and the ITEMDET schedule rows are inserted
                            ' together in one call.
                            StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strSchdRow, "MT", strlang, StrErrMsg, True, strMnuID, PrvOppacct)
                            ' A failed insert leaves both loops at once, so no later instrument
                            ' can overwrite StrRtnILP and the batch is rolled back.
                            If StrRtnILP(0) <> "-1" Then GoTo LdgrRefused
                            ' The instrument status is updated only after its ledger insert
                            ' returned "-1".
                            objdal1.FnBRS_sUpdInstrStatus(strunqid, strBrIDIDS, strBrDIDIDS)
                        End If

                        ' These clears run after every account row, matched or not, so the next
                        ' row starts from empty shared datasets and strings.
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                        ProcClearDS(dsfas)
                        ProcClearDS(dsfas2)
                        StrXMLPost = ""
                        StrFASPost = ""
                        StrHdrXML = ""
                        StrOppXML = ""
                        strSchdRow = ""
                    Next
                Next
LdgrRefused:
                ' Only the last StrRtnILP value decides commit or rollback for the whole batch.
                If StrRtnILP(0) = "-1" Then
                    StrLclRet(0) = StrRtnILP(0)
                    Dim strPrdParam1 As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString(), objthedll.FNReadResource("P023", strlang, "MSG"))
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strPrdParam1, "")
                    objDATxn.FuncCommitTransaction(strunqid)
                Else
                    StrErrMsg = StrRtnILP(1)
                    StrLclRet(0) = "0"
                    ' The rollback leaves no instrument posted, so every one is listed as failed.
                    StrInstrNo = ""
                    For Each drInstr As DataRow In ds.Tables(0).Rows
                        ProcFailedInstrNo(CStr(drInstr.Item("InstrNo")))
                    Next
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If

                ' When StrInstrNo is not empty, message P037 lists the failed instruments. When it
                ' is empty, the header fields and the grid are blanked so the screen comes back
                ' clear.
                If StrInstrNo <> "" Then
                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                    Dim strPrdParam1 As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strPrdParam1, "")
                Else
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                End If

                ' The returned screen XML carries dsobj's current values with every message added
                ' above.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                FnPostSetToDB = StrLclRet
            Catch ex As Exception
                ' After the rollback the exception goes on to the caller.
                objDATxn.FuncRollbackTransaction(strunqid)
                Throw
            Finally
                ' The Finally block runs on every path, including the early return after
                ' validation, and closes the connection and empties the shared datasets.
                objDATxn.FuncCloseConnection(strunqid)
                ProcClearDS(dsxml) : ProcClearDS(dsOppxml) : ProcClearDS(dsfas) : ProcClearDS(ds)
                ProcClearDS(dsnew)
                StrXMLPost = ""
                StrFASPost = ""
            End Try
        End Function
        ''' <summary>
        ''' The charge is computed again and added to OptnAmt and OverDueAmt of appropriation rows
        ''' of the same OptnTypeID; PendAmt is set to zero. E.g. OptnAmt 500 with a charge of 250
        ''' gives 750. The rows are also written back to StrApprXML.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
            Dim dsFntag As DataSet, DsAppr As DataSet, ds As DataSet, k As Integer, strApprTmp As String, strDVFilter As String, DvChrg As DataView
            ' On any exception the function returns Nothing and leaves StrApprXML unchanged.
            Try
                dsFntag = New DataSet : DsAppr = New DataSet
                ds = New DataSet
                strApprTmp = StrApprXML
                ' The charge is computed again from the same charge row the caller used, which
                ' gives its ChrgAmt and its OptnTypeID.
                dsFntag = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, CStr(DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID")), CDbl(DsChrg.Tables(0).Rows(intChrg).Item("Amt")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("Yrs")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("Mnths")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("Days")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("CalcDays")))
                DsAppr = objthedll.FnXMLToDS(strApprTmp, "")
                For k = 0 To DsAppr.Tables(0).Rows.Count - 1
                    DvChrg = New DataView(DsAppr.Tables(0))
                    ' The filter looks for a row of the same account, branch and product whose
                    ' OverDueAmt already equals the charge and whose option type matches. If such
                    ' a row exists, nothing is added, so the same charge is not added twice. E.g.
                    ' with a charge of 250, a matching row whose OverDueAmt is 250 blocks the add.
                    strDVFilter = "AcctID='" & DsAppr.Tables(0).Rows(k).Item("AcctID") & "' and BrID='" & DsAppr.Tables(0).Rows(k).Item("BrID") & "' And PrdID='" & DsAppr.Tables(0).Rows(k).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsFntag.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsFntag.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                    ' The filter is set on the table's DefaultView, and the count below is read
                    ' from that same view.
                    DvChrg.Table.DefaultView.RowFilter = strDVFilter
                    If DvChrg.Table.DefaultView.Count = 0 Then
                        If dsFntag.Tables(0).Rows(0).Item("OptnTypeID") = DsAppr.Tables(0).Rows(k).Item("OptnTypeID") Then
                            DsAppr.Tables(0).Rows(k).Item("OptnAmt") = CDbl(DsAppr.Tables(0).Rows(k).Item("OptnAmt")) + CDbl(dsFntag.Tables(0).Rows(0).Item("ChrgAmt"))
                            DsAppr.Tables(0).Rows(k).Item("OverDueAmt") = CDbl(DsAppr.Tables(0).Rows(k).Item("OverDueAmt")) + CDbl(dsFntag.Tables(0).Rows(0).Item("ChrgAmt"))
                            DsAppr.Tables(0).Rows(k).Item("PendAmt") = 0
                        End If
                    End If
                Next
                ' The adjusted rows are written back through the ByRef argument, so the next call
                ' starts from these totals.
                StrApprXML = objthedll.FnXMLInAttrFrmt(DsAppr)
                Return DsAppr
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Removing the tables lets the same shared dataset be filled again by the ledger builders.
        ''' A Nothing argument raises a NullReferenceException.
        ''' </summary>
        Private Sub ProcClearDS(ByRef DS As DataSet)
            DS.Tables.Clear() : DS.Clear()
        End Sub
    End Class
End Namespace
