' Posts a batch of deposited bill instruments to the ledgers inside one database transaction.
' FnPostSetToDB reads the screen XML and joins the instrument grid with the account-link grid. For
' each instrument and each matching account link, it builds the header, detail, pre-close,
' opposite, commission and other-bank charge ledgers and their FAS XML, then validates and posts
' them. FnAppendAdjChrgs folds each recalculated charge into the appropriation XML, which the
' caller passes ByRef. Class-level datasets and strings (ds, dsnew, dsxml, dsOppxml, dsfas and the
' ledger strings) hold the working state across these steps, and ProcClearDS empties them. A
' refused posting rolls back the whole batch; otherwise it commits.
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_BL
Imports WELNONO.DAL_BRS
Imports TT.DataTypeConversion
Imports TT.BLTransaction
Imports TT.InstLedger
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports WELNONO.BRValidation

#Region "binding class"
#Region "Filte and update Class"
Namespace BRS_OM
    Partial Public Class OM_BillsDepDetls
#Region "Global Declaration"

#End Region

#Region "Bills Deposit Posting"

        '--------------------------------------------------------------------------------------------------
        ' Input Parameters      :   xmlStr in dataset Format
        '--------------------------------------------------------------------------------------------------
        Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()


            Dim dsInstrLink As DataSet
            Dim dsChrg As DataSet
            Dim dsApr As DataSet
            Dim dsAdjApr As DataSet
            Dim dsGrid As DataSet
            Dim dsChrgCalc As DataSet
            Dim objds As DataSet
            Dim chrgRow As DataRow
            Dim odAmount, dsChrgAmt As String
            Dim dsNewOpp As DataSet
            Dim blChrg, blPreClosChrg, blOBChrg As Boolean
            Dim strOBChrg, strMBTxnIDOB As String
            Dim dtFASInstTbl As DataTable
            Dim dtInstTbl As DataTable
            Dim tempBRDID, currentBRDID As Integer
            Dim intPostDatedChrgsCnt As Long
            Dim StrTmp() As String
            Dim AcctStatDt As String
            Dim ActBrID As String
            Dim AcctID As String
            Dim AutoNumXML As String
            Dim strSplitedString() As String
            Dim strSplitedChrgIDStr, strAcctStatus, strAcctTxnID As String
            Dim StrOverDueAmt As String
            Dim strOvrDueAmt As String
            Dim strEntType, strOprType, strAprPrdType, strBrID, strOutChrgsXML As String

            ' Parsing happens before the transaction begins at the BeginTransaction call, so a
            ' malformed grid fails without touching the ledgers; the Catch still issues a rollback
            ' for it.
            Try
                odAmount = "-1"
                dsChrg = New DataSet
                dsApr = New DataSet
                dsAdjApr = New DataSet
                dsNewOpp = New DataSet
                dsInstrLink = New DataSet
                dsGrid = New DataSet
                objds = New DataSet
                ' dsobj is read right after this call, and its first table's first row supplies
                ' the deposit date, product, account and branch.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strTblName = "BRS_tBillsReceivDet"
                strInputDate = dsobj.Tables(0).Rows(0).Item("InstrDepDt")
                strTxnPrdID = dsobj.Tables(0).Rows(0).Item("BRSPrdID")
                strTxnAcctID = dsobj.Tables(0).Rows(0).Item("BRSAcctID")
                strTxnBrID = dsobj.Tables(0).Rows(0).Item("BrID")

                ' Every DAL call, builder and the transaction below use the connection registered
                ' under strunqid, which Finally closes.
                strconn = objconfig.GetCnStr
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ReDim StrTmp(2)

                objbl.ScrXmlSchema = _ScrXmlSchema

                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                strSplitedChrgIDStr = (dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))

                ' Holds the literal text "&hdnaccdet&" between two quote characters; at 108 the
                ' placeholder is swapped for the escaped account XML, so those quotes become the
                ' attribute delimiters at 112.
                strOvrDueAmt = """&hdnaccdet&"""
                StrOverDueAmt = (dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml"))
                ' The account-link grid is parsed here; only its first row supplies the BRID and
                ' BRDID used to fetch the operation details.
                dsInstrLink = objthedll.FnXMLToDS((dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")), "")
                dtInstTbl = dsInstrLink.Tables(0).Copy
                ds2.Tables.Add(dtInstTbl)
                strAcctStatus = ds2.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink")
                strAcctTxnID = ds2.Tables(0).Rows(0).Item("BRDID_BRS_tInstrAcctLink")

                ' Element 0 of the result is "-1" on success, and element 1 then holds the XML
                ' that becomes dsApr; OprType, PrdType and OprtngBrID are read from its first row.
                strSplitedString = objdal.FnFetchIDS(strunqid, strAcctStatus, strAcctTxnID)
                If strSplitedString(0) = "-1" Then
                    dsApr = objthedll.FnXMLToDS(strSplitedString(1), "")
                End If
                strOprType = dsApr.Tables(0).Rows(0).Item("OprType")
                strAprPrdType = dsApr.Tables(0).Rows(0).Item("PrdType")
                strBrID = dsApr.Tables(0).Rows(0).Item("OprtngBrID")

                ' Replace touches every "/>", so each self-closing row of the account XML gets all
                ' three attributes in this order, e.g. <ITEMDET A="1"/> becomes <ITEMDET A="1"
                ' OprType ="x"  PrdType ="y"  OprtngBrID ="z" />.
                StrOverDueAmt = Replace(StrOverDueAmt, "/>", " OprType =" & Chr(34) & strOprType & Chr(34) & " />")
                StrOverDueAmt = Replace(StrOverDueAmt, "/>", " PrdType =" & Chr(34) & strAprPrdType & Chr(34) & " />")
                StrOverDueAmt = Replace(StrOverDueAmt, "/>", " OprtngBrID =" & Chr(34) & strBrID & Chr(34) & " />")

                ' Quotes become "&amp;quot;" so that, once the outer XML is parsed, the attribute
                ' value holds "&quot;". The loop below turns that back into quotes before the
                ' inner XML is parsed.
                StrOverDueAmt = Replace(StrOverDueAmt, Chr(34), "&amp;quot;")
                StrOverDueAmt = Replace(strOvrDueAmt, "&hdnaccdet&", StrOverDueAmt)

                ' With < and > escaped too, the whole account XML can sit inside one attribute
                ' value of the grid XML without breaking its parse.
                StrOverDueAmt = Replace(StrOverDueAmt, "<", "&lt;")
                StrOverDueAmt = Replace(StrOverDueAmt, ">", "&gt;")
                ' Only the sequence "/></NewDataSet>" is replaced, so hdnaccdet is attached to the
                ' row element that closes just before </NewDataSet>; the next line restores the
                ' closing tags after the new attribute.
                strSplitedChrgIDStr = Replace(strSplitedChrgIDStr, "/></NewDataSet>", "hdnaccdet=" & StrOverDueAmt)
                strSplitedChrgIDStr = strSplitedChrgIDStr & " " & "/></NewDataSet>"
                dsGrid = objthedll.FnXMLToDS(strSplitedChrgIDStr, "")
                dtFASInstTbl = dsGrid.Tables(0).Copy
                ds.Tables.Add(dtFASInstTbl)
                ' The account XML column is dropped from the instrument copy in ds, while dsGrid
                ' keeps it so the loop below can still read it.
                If (ds.Tables(0).Columns.Contains("hdnaccdet")) Then
                    ds.Tables(0).Columns.Remove("hdnaccdet")
                    For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                        AcctStatDt = dsGrid.Tables(0).Rows(i).Item("hdnaccdet")
                        AcctStatDt = Replace(AcctStatDt, "&quot;", Chr(34))
                        objds = objthedll.FnXMLToDS(AcctStatDt, "")
                        ' The first parsed account XML becomes dsnew; later ones are appended as
                        ' new ITEMDET rows.
                        If i = 0 Then
                            dsnew = objds.Copy
                        Else
                            For k = 0 To objds.Tables(0).Rows.Count - 1
                                ' The row count before the add is the index of the row added next,
                                ' e.g. 3 existing rows put the new one at index 3.
                                tempBRDID = dsnew.Tables(0).Rows.Count
                                Dim NewRow As DataRow
                                NewRow = dsnew.Tables("ITEMDET").NewRow()
                                dsnew.Tables("ITEMDET").Rows.Add(NewRow)
                                For j = 0 To objds.Tables(0).Columns.Count - 1
                                    ' Values are matched by position: column j of dsnew takes item
                                    ' j of the parsed row, so every parsed account XML must list
                                    ' its columns in the same order.
                                    FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, objds.Tables(0).Rows(k).Item(j), tempBRDID)
                                Next
                            Next
                        End If
                    Next
                End If

                blChrg = False
                blPreClosChrg = False
                StrXMLPost = ""
                StrFASPost = ""
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    intPostDatedChrgsCnt = i
                    ' The ledger builders read the instrument from row IntHdrCnt of ds.
                    IntHdrCnt = i
                    ' One group number per instrument, stamped as FASTxnID on each AutoNumXML row
                    ' built for it.
                    strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                    dblCommChrg = ds.Tables(0).Rows(i).Item("CommAmt")
                    ' strOBChrg and dblOBChrg are reset for each row and stay empty or zero when
                    ' the column is absent or null.
                    strOBChrg = "" : dblOBChrg = 0
                    If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                        If Not IsDBNull(ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")) Then
                            strOBChrg = ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")
                        End If
                    End If

                    If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                        If Not IsDBNull(ds.Tables(0).Rows(i).Item("OthBnkChrg")) Then
                            dblOBChrg = ds.Tables(0).Rows(i).Item("OthBnkChrg")
                        End If
                    End If

                    StrHdrXML = ""
                    StrOppXML = ""
                    StrXMLPost = ""
                    StrFASPost = ""
                    AutoNumXML = ""
                    ' A builder that failed for the previous instrument left the account loop
                    ' before the resets at the end of its pair; its charge values are cleared here.
                    dblPreClose = 0
                    blPreClosChrg = False
                    dsChrgAmt = ""

                    ' Each account-link row is visited, but only rows whose
                    ' BRDID_BRS_tInstrAcctLink equals this instrument's BRDID are posted; other
                    ' rows only reach the clears at the loop's end.
                    For j = 0 To dsnew.Tables(0).Rows.Count - 1
                        ActBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                        AcctID = ds.Tables(0).Rows(i).Item("BRDID")
                        InstrNo = ds.Tables(0).Rows(i).Item("InstrNo")

                        strEntType = dsnew.Tables(0).Rows(j).Item("OprtnId")
                        currentBRDID = ds.Tables(0).Rows(i).Item("BRDID")
                        tempBRDID = dsnew.Tables(0).Rows(j).Item("BRDID_BRS_tInstrAcctLink")

                        dblAcctRealzAmt = dsnew.Tables(0).Rows(j).Item("AcctRealzAmt")
                        ' blOBChrg is the same match, so the commission, other-bank charge,
                        ' validation and posting below run only for the matching link.
                        blOBChrg = (currentBRDID = tempBRDID)
                        If currentBRDID = tempBRDID Then

                            ' The transaction ID is requested with the link's PrdType followed by
                            ' TXN as its key, before the header ledger is formed.
                            FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN")
                            If Not FnFormHeaderLdgr(dsxml) Then
                                Exit For
                            End If

                            ' Charges are requested for the BCHK operation with the link's branch,
                            ' product and account at the business date.
                            strOutChrgsXML = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strEntType, "BCHK", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("AcctID"), strBusnDt)

                            ' An empty charge XML leaves dsChrg empty.
                            If Not (strOutChrgsXML = "") Then
                                dsChrg = objthedll.FnXMLToDS(strOutChrgsXML, "")
                            Else
                                dsChrg = New DataSet
                            End If

                            If dsChrg.Tables.Count > 0 Then
                                If dsChrg.Tables(0).Rows.Count > 0 Then
                                    Dim intcnt As Integer
                                    For intcnt = 0 To dsChrg.Tables(0).Rows.Count - 1
                                        dsChrgCalc = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j).Item("PrdID"), dsChrg.Tables(0).Rows(intcnt).Item("PrdChrgID"), dsChrg.Tables(0).Rows(intcnt).Item("Amt"), dsChrg.Tables(0).Rows(intcnt).Item("Yrs"), dsChrg.Tables(0).Rows(intcnt).Item("Mnths"), dsChrg.Tables(0).Rows(intcnt).Item("Days"), dsChrg.Tables(0).Rows(intcnt).Item("CalcDays"))
                                        dblPreClose = dsChrgCalc.Tables(0).Rows(0).Item("ChrgAmt")
                                        ' The overdue amount is requested once, on the realisable
                                        ' amount net of the first charge, e.g. 10000 realisable and
                                        ' a 250 charge gives 9750; dsChrgAmt is passed ByRef and
                                        ' each charge is added to the appropriation built so far.
                                        If intcnt = 0 Then dsChrgAmt = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), (dblAcctRealzAmt - dblPreClose), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(i).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                                        dsAdjApr = FnAppendAdjChrgs(strunqid, dsChrg, intcnt, dsnew.Tables(0).Rows(j).Item("PrdID"), dsChrgAmt)
                                        ProcClearDS(dsChrgCalc)
                                    Next
                                    ' Renaming gives the serialized XML an Apprptn root with
                                    ' ApprRec rows; that text replaces dsChrgAmt and is passed to
                                    ' the detail ledger and appended at 248.
                                    dsAdjApr.DataSetName = "Apprptn"
                                    dsAdjApr.Tables(0).TableName = "ApprRec"
                                    dsChrgAmt = objthedll.FnXMLInAttrFrmt(dsAdjApr)
                                    Dim intOPCnt As Integer
                                    ' The first appropriation row with OptnTypeID 15 and a
                                    ' positive OverDueAmt becomes chrgRow and turns on the
                                    ' pre-close entries; when none qualifies, blPreClosChrg stays
                                    ' False and dblPreClose keeps whatever value it last took.
                                    For intOPCnt = 0 To dsAdjApr.Tables(0).Rows.Count - 1
                                        If dsAdjApr.Tables(0).Rows(intOPCnt).Item("OptnTypeID") = "15" Then
                                            chrgRow = dsAdjApr.Tables(0).Rows(intOPCnt)
                                            dblPreClose = chrgRow.Item("OverDueAmt")
                                            If dblPreClose > 0 Then
                                                blPreClosChrg = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                ProcClearDS(dsAdjApr)
                            End If

                            ' With no charges dsChrgAmt is still empty here, so the detail ledger
                            ' is formed without appropriation XML.
                            If Not FnFormDetailLdgr(dsxml, dsChrgAmt) Then
                                Exit For
                            End If

                            If blPreClosChrg Then
                                If Not FnFormPreCloseChrgDet(dsxml, chrgRow) Then
                                    Exit For
                                End If
                            End If

                            Dim StrTmpHdr As String
                            StrTmpHdr = objthedll.FnXMLInAttrFrmt(dsxml)

                            ' The header ledger XML and the appropriation XML share one Ledger
                            ' element.
                            StrHdrXML = StrHdrXML & "<Ledger>" & StrTmpHdr & dsChrgAmt & "</Ledger>"

                            If Not FnGetFASXml(dsfas) Then
                                Exit For
                            End If

                            If blPreClosChrg Then
                                If Not FnGetPreCloseFASXml(dsfas) Then
                                    Exit For
                                End If
                            End If

                            ' The product category is looked up from the first DetailLdgr row's
                            ' TxnPrdID; on "-1", element 2 gives the product type used for the
                            ' opposite entries' transaction ID.
                            StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
                            If StrRet(0) = "-1" Then
                                strPrdType = StrRet(2)
                                FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                                If Not FnFormOppHeaderLdgr(dsOppxml) Then
                                    Exit For
                                End If
                                If Not FnFormOppDetailLedger(dsOppxml) Then
                                    Exit For
                                End If
                                StrTmpHdr = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                StrOppXML = StrOppXML & "<Ledger>" & StrTmpHdr & "</Ledger>"
                                If Not FnGetFASOppXml(dsfas) Then
                                    Exit For
                                End If
                            Else
                                ' Without a category the instrument is recorded as failed and the
                                ' account loop is left, so none of its entries are posted while
                                ' later instruments still run.
                                ProcFailedInstrNo(InstrNo)
                                Exit For
                            End If


                            ' One ITEMDET row per posted link carries branch, business date,
                            ' creator, creation date and the instrument's group number.
                            AutoNumXML = AutoNumXML & "<ITEMDET " & "BrID=" & Chr(34) & StrOprBrId & Chr(34) & " " & _
                                                        "BusnDt=" & Chr(34) & strBusnDt & Chr(34) & " " & _
                                                        "CrtdBy=" & Chr(34) & strUsrID & Chr(34) & " " & _
                                                        "CrtdDt=" & Chr(34) & strCrtdDt & Chr(34) & " " & _
                                                        "FASTxnID=" & Chr(34) & strInsGrpID & Chr(34) & " " & _
                                                        "/>"

                            dblAcctRealzAmt = 0
                            dblPreClose = 0
                            blPreClosChrg = False
                            dsChrgAmt = ""
                            ' strMBTxnIDOB takes the Amount of the first opposite DetailLdgr row
                            ' before dsOppxml is cleared.
                            strMBTxnIDOB = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")

                            ProcClearDS(dsxml)

                            ProcClearDS(dsOppxml)
                        End If

                        If blOBChrg Then
                            ' Commission entries are built only when the instrument's CommAmt is
                            ' above zero.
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
                                ' In VB a String compared with Nothing by = treats Nothing as
                                ' empty, so strMBTxnIDOB is overwritten only when it already holds
                                ' a non-empty value.
                                If Not (strMBTxnIDOB = Nothing) Then
                                    strMBTxnIDOB = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                End If
                                StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                ProcClearDS(dsxml)
                                ProcClearDS(dsOppxml)
                            End If

                            ' Other-bank charge entries need both WaiveOthBnkChrg equal to "Y" and
                            ' OthBnkChrg above zero; a missing column leaves the reset values, so
                            ' none are built.
                            If strOBChrg = "Y" And dblOBChrg > 0 Then
                                If Not FnFormOBChrgLdgr(dsxml) Then
                                    Exit For
                                End If
                                If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                                    Exit For
                                End If
                                If Not FnFormOBRecpt(dsfas) Then
                                    Exit For
                                End If
                                If Not (strMBTxnIDOB = Nothing) Then
                                    strMBTxnIDOB = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                End If
                                StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                            End If

                            ' All header-side ledgers come first, then all opposite ledgers, in
                            ' the order they were appended.
                            StrXMLPost = StrHdrXML & StrOppXML
                            StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)

                            AutoNumXML = "<NewDataSet>" & AutoNumXML & "</NewDataSet>"

                            Dim StrBRXML As String

                            StrBRXML = "<BRLedger>" & StrXMLPost & "</BRLedger>"

                            ' Validation runs on the combined ledgers wrapped in BRLedger, with
                            ' mode "A" and the caller's AllowOverride.
                            StrLclRet = objBRVld.FnBrValidation(strMnuID, StrBRXML, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)

                            ' A validation failure returns at once with its message merged into
                            ' the screen XML; Finally still closes the connection.
                            If StrLclRet(0) <> "-1" Then
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            Else
                                ' The ledger XML, FAS XML, group rows and strMBTxnIDOB are posted
                                ' together for this link; "-1" in element 0 means accepted.
                                StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, AutoNumXML, "MT", strlang, StrErrMsg, True, strMnuID, strMBTxnIDOB)

                                ' A refused posting leaves both loops at once, so no later
                                ' instrument can overwrite StrRtnILP and the batch is rolled back.
                                If StrRtnILP(0) <> "-1" Then
                                    GoTo LdgrRefused
                                End If
                                ' The instrument status update runs on the same connection and
                                ' transaction, so a later rollback also undoes it.
                                objdal1.FnBRS_sUpdInstrStatus(strunqid, ActBrID, AcctID)
                            End If
                        End If

                        ' These clears run for every link, posted or not, so no entries or XML
                        ' from one link leak into the next.
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                        ProcClearDS(dsfas)
                        ProcClearDS(dsfas2)
                        StrXMLPost = ""
                        StrFASPost = ""
                        StrHdrXML = ""
                        StrOppXML = ""
                        AutoNumXML = ""

                    Next
                Next
' Reached when both loops finish or on a refused posting; StrRtnILP then holds the result of the
' last posting attempted.
LdgrRefused:

                If StrRtnILP(0) = "-1" Then
                    StrLclRet(0) = StrRtnILP(0)
                    ' The P023 message text takes element 1 of the posting result as its
                    ' parameter.
                    Dim strTmpMsg As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")


                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strTmpMsg, "")

                    ' One commit covers every instrument posted in this call.
                    objDATxn.FuncCommitTransaction(strunqid)
                Else
                    StrErrMsg = StrRtnILP(1)
                    StrLclRet(0) = "0"
                    ' The rollback leaves no instrument posted, so every one is listed as failed.
                    StrInstrNo = ""
                    For Each drInstr As DataRow In ds.Tables(0).Rows
                        ProcFailedInstrNo(drInstr.Item("InstrNo"))
                    Next
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If

                ' When any instrument number was recorded as failed, the P037 message lists them;
                ' otherwise the product, account, date and grid fields are blanked, so the
                ' returned screen comes back empty.
                If StrInstrNo <> "" Then
                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                    Dim strTempMsg As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strTempMsg, "")
                Else
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                End If

                ' Element 0 carries the status ("-1" committed, "0" rolled back) and element 1 the
                ' screen XML with the accumulated messages.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Return StrLclRet
            Catch ex As Exception
                ' After the rollback the exception goes on to the caller.
                objDATxn.FuncRollbackTransaction(strunqid)
                Throw
            Finally
                ' Runs on every exit, including the early return after failed validation, and
                ' empties the shared datasets so the next call starts with empty ds and dsnew.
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

        ''' <summary>
        ''' Merges a recalculated charge into the appropriation rows of StrApprXML, writes them back
        ''' to StrApprXML and returns them. Any exception is swallowed so that Nothing is returned.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
            Try
                Dim dsChrgApr As DataSet 'Chrgs
                Dim dsChrgAppr As DataSet
                Dim dsAppr As DataSet
                Dim StrChrgXML, StrFltr As String
                Dim intcnt As Integer
                Dim dvchrg As DataView
                dsChrgApr = New DataSet
                dsChrgAppr = New DataSet
                dsAppr = New DataSet
                StrChrgXML = StrApprXML
                ' The charge is computed again from the same charge row the caller used, and only
                ' the first row of the result, its ChrgAmt and OptnTypeID, is used.
                dsChrgApr = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), _
                DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
                dsAppr = objthedll.FnXMLToDS(StrChrgXML, "")
                For intcnt = 0 To dsAppr.Tables(0).Rows.Count - 1
                    dvchrg = New DataView(dsAppr.Tables(0))
                    ' The filter looks for a row of the same account, branch and product whose
                    ' OverDueAmt already equals this charge with the charge's OptnTypeID; finding
                    ' one means the charge is treated as already merged for that group.
                    StrFltr = ("AcctID='" & dsAppr.Tables(0).Rows(intcnt).Item("AcctID") & "' and BrID='" & dsAppr.Tables(0).Rows(intcnt).Item("BrID") & "' And PrdID='" & dsAppr.Tables(0).Rows(intcnt).Item("PrdID") & _
                    "' AND OverDueAmt='" & CDbl(dsChrgApr.Tables(0).Rows(0).Item("ChrgAmt")) & _
                    "' AND OptnTypeID='" & dsChrgApr.Tables(0).Rows(0).Item("OptnTypeID") & "'")
                    ' The filter is set on the table's DefaultView, not on dvchrg itself, and is
                    ' replaced for each row.
                    dvchrg.Table.DefaultView.RowFilter = StrFltr
                    If dvchrg.Table.DefaultView.Count = 0 Then
                        ' Only rows of the charge's own OptnTypeID take the amount, e.g. a row
                        ' with OptnAmt 100 and OverDueAmt 100 and a charge of 250 becomes 350 and
                        ' 350 with PendAmt 0.
                        If dsChrgApr.Tables(0).Rows(0).Item("OptnTypeID") = dsAppr.Tables(0).Rows(intcnt).Item("OptnTypeID") Then
                            dsAppr.Tables(0).Rows(intcnt).Item("OptnAmt") = CDbl(dsAppr.Tables(0).Rows(intcnt).Item("OptnAmt")) + CDbl(dsChrgApr.Tables(0).Rows(0).Item("ChrgAmt"))
                            dsAppr.Tables(0).Rows(intcnt).Item("OverDueAmt") = CDbl(dsAppr.Tables(0).Rows(intcnt).Item("OverDueAmt")) + CDbl(dsChrgApr.Tables(0).Rows(0).Item("ChrgAmt"))
                            dsAppr.Tables(0).Rows(intcnt).Item("PendAmt") = 0
                        End If
                    End If
                Next
                ' The merged rows are written back through the ByRef argument, so the next charge
                ' in the caller's loop starts from this result.
                StrApprXML = objthedll.FnXMLInAttrFrmt(dsAppr)
                Return dsAppr
            Catch ex As Exception
            End Try
        End Function

        '------------------------------------------------------------------------------------------
        ' Purpose               :   used to clear the dataset
        '------------------------------------------------------------------------------------------
        Private Sub ProcClearDS(ByRef DS As DataSet)
            ' The tables are removed before Clear runs, so Clear has nothing left to empty and the
            ' removed tables keep their rows; a DataRow taken earlier, such as chrgRow, can still
            ' be read afterwards.
            DS.Tables.Clear()
            DS.Clear()
        End Sub
#End Region
    End Class
#End Region
#End Region
End Namespace
