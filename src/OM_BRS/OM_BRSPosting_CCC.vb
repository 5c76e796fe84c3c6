' Realises deposited cheques into customer and contra ledgers and into FAS voucher rows, then
' posts them in one database transaction. FnCallFrmUIEvent fills the screen grid with the selected
' cheques, and each cheque carries its account-link rows as XML in an hdnaccdet cell. FnSetToDB
' later reads that grid back, and the private builders turn one cheque and one account row at a
' time into HeaderLdgr, DetailLdgr and TransactionDetails tables. The builders take no row
' arguments: they read the class fields ds, dsnew, i, j, IntHdrCnt, strTxnID and strInsGrpID, so
' those must be set before each call. FnFetchFrmDB, FnSetToDB and FnCallFrmUIEvent first run
' FnAssgnEvToStr, which sets strunqid, the key under which the connection and transaction are
' opened and closed.
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.VisualBasic
Imports WELNONOFRW
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW
Imports WELNONO.OM_BRS
Imports WELNONO.DAL_LNS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW
Imports WELNONO.BL_BRS

Namespace OM_BRS
    Partial Public Class OM_BRSPosting_CCC
        ''' <summary>
        ''' Message XML passed to FuncSetXMLString with every reply. FuncAppendMessage returns it
        ''' with one more message added, and FnSetToDB replaces it outright with the posting error
        ''' text when a batch is refused.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
        ''' <summary>
        ''' Holds the P037 resource text that FnSetToDB fills with the comma list of failed cheque
        ''' numbers before appending it as a message.
        ''' </summary>
        Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
        Dim _ScrXmlSchema As String
        Dim _ScrXmlCaption As String
        Dim strscreenxml As String
        Dim strconn As String
        ''' <summary>
        ''' Key of the connection and transaction. FnAssgnEvToStr and FnCallFrmUIEvent build it as
        ''' user ID, menu ID and event date-time joined with no separator. Every data-access call
        ''' passes it, so they all run on the connection that FuncCreateConnection opened under it
        ''' and inside any transaction begun on that key.
        ''' </summary>
        Dim strunqid As String
        ''' <summary>
        ''' Shared result array reused by FnFetchFrmDB, FnRtnTxnID, FnFormOppDetailLedger and the
        ''' product-category lookup in FnSetToDB, among others. Each call overwrites it, so its
        ''' contents only mean something right after the call that filled it. Element 0 is the
        ''' status, and most callers test it against "-1".
        ''' </summary>
        Dim StrRet(2) As String
        Dim strdraft As String
        Dim strstatus As String
        ''' <summary>
        ''' Result handed back by FnSetToDB. Element 0 is the status: "-1" after a committed batch,
        ''' "0" after a refused posting, or the validation reply's status. Element 1 is the screen
        ''' XML rebuilt with the messages. FnFetchFrmDB also uses it for the status-check reply.
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim strchanges As String
        ''' <summary>
        ''' Operation tag from evOprtnTag. FnFetchFrmDB acts only on "N" and FnSetToDB only on "E";
        ''' for any other value both skip their work.
        ''' </summary>
        Dim strmode As String
        Dim strCrtdDt As String
        Dim strScrChangXML As String
        ''' <summary>
        ''' Key of the unauthorised record. FnAssgnEvToStr forms it as
        ''' BrID|BRSPrdId|BRSAcctID|InstrDepDt from the screen's first table, so values B1, P2, A3
        ''' and D4 give "B1|P2|A3|D4". FnFetchFrmDB looks up pending entries with it.
        ''' </summary>
        Dim strScrMVal As String
        Dim strScrID As String
        Dim strUsrID As String
        Dim strPKID As String
        Dim strTblName As String
        Dim StrOprBrId As String
        Dim strlang As String
        Dim strMsgID As String
        Dim strlinkid As String
        Dim strtxnflag As String
        Dim strMnuID As String
        Dim strxml As String
        ''' <summary>
        ''' Event-variable collections. FuncGetXMLString fills them when a request is parsed, and
        ''' they are handed back to FuncSetXMLString when the reply is built, so the reply carries
        ''' the same session values as the request.
        ''' </summary>
        Dim colnEntVar() As Collection
        Dim colparam As Collection
        Dim colParamName As Collection
        Dim colln As Collection
        Dim objds As New DataSet
        ''' <summary>
        ''' All account-link rows of all cheques in the batch, merged from each grid row's hdnaccdet
        ''' into one ITEMDET table. Row j is the account row the builders read. FnSetToDB empties it
        ''' in its Finally block.
        ''' </summary>
        Dim dsnew As New DataSet
        ''' <summary>
        ''' Screen dataset that FnAssgnEvToStr parses from the request. It is replaced on every
        ''' parse and serialised again into the reply.
        ''' </summary>
        Dim dsobj As New DataSet
        ''' <summary>
        ''' Copy of the grid's cheque table without the hdnaccdet column. Row i, also reached as
        ''' IntHdrCnt, is the cheque being posted. FnSetToDB adds it as table 0 and clears it in
        ''' Finally, so the next call again finds its own grid at index 0.
        ''' </summary>
        Dim ds As New DataSet
        ''' <summary>
        ''' Customer-side ledger set. FnFormHeaderLdgr or a charge builder adds HeaderLdgr as table
        ''' 0, and the detail builders then add DetailLdgr as table 1. FnAssignToDS2 and
        ''' FnAssignToDS3 address these tables by index, so the header must be added first.
        ''' </summary>
        Dim dsxml As New DataSet
        ''' <summary>
        ''' Contra-side ledger set with the same table order as dsxml: HeaderLdgr at index 0 and
        ''' DetailLdgr at index 1.
        ''' </summary>
        Dim dsOppxml As New DataSet
        ''' <summary>
        ''' FAS voucher rows for the current account row, held in a single TransactionDetails table.
        ''' The customer, pre-close, contra, commission and other-bank charge builders all write to
        ''' it, and FnSetToDB empties it after each account row.
        ''' </summary>
        Dim dsfas As New DataSet
        Dim dsfas2 As New DataSet
        ''' <summary>
        ''' Commission reply from FnFrameBRSComm, parsed by FnFormCommLdgr. Table 0 row 0 feeds the
        ''' customer header and row 1 the contra header; table 1 rows 0 and 1 feed the matching
        ''' detail rows; table 2 rows 0 and 1 feed the two voucher rows. FnFormOppCommLdgr and
        ''' FnFormCommRecpt must therefore run after FnFormCommLdgr.
        ''' </summary>
        Dim dsComm As DataSet
        ''' <summary>
        ''' Other-bank charge reply with the same three-table layout as dsComm. FnFormOBChrgLdgr
        ''' fills it, and FnFormOppOBChrgLdgr and FnFormOBRecpt read it.
        ''' </summary>
        Dim dsOBChrg As DataSet
        ''' <summary>
        ''' True while the current account row belongs to the current cheque and no builder has
        ''' failed. FnSetToDB sets it per account row and ProcFailedInstrNo clears it, which skips
        ''' the charge, validation and posting step for that pass.
        ''' </summary>
        Dim blnTxnFlag As Boolean
        ''' <summary>
        ''' Loop indices shared with the builders: i indexes ds (the cheque) and j indexes dsnew
        ''' (the account row). The builders read them directly, so nothing else may move them while
        ''' a cheque is being built. FnSetToDB also uses i, j and k for the hdnaccdet merge, which
        ''' finishes before building starts.
        ''' </summary>
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        ''' <summary>
        ''' Business date from the EVBUSNSDT event value. It is stamped on headers as BusnsDt and
        ''' passed to the charge, transaction-ID and appropriation calls.
        ''' </summary>
        Dim strBusnDt As String
        Dim strInputDate As String
        Dim strTxnPrdID As String
        Dim strTxnAcctID As String
        Dim strPrdType As String
        ''' <summary>
        ''' Number of the cheque being built; the builders pass it to ProcFailedInstrNo when they
        ''' fail.
        ''' </summary>
        Dim InstrNo As String
        Dim strTxnBrID As String
        Dim strTxnID As String
        ''' <summary>
        ''' Instrument group ID, drawn once per cheque from the "IGRP" sequence. Every ledger and
        ''' voucher of that cheque carries it as FASTxnID, InsGrpID or MnLdgrInsGrpID, and the
        ''' commission and other-bank replies are requested with it.
        ''' </summary>
        Dim strInsGrpID As String
        ''' <summary>
        ''' Reply of FnInsertInstLdgrEntry, with element 0 as the status and "-1" meaning posted. On
        ''' success, element 1 fills the P023 message and a non-"0" element 2 adds a P042 message.
        ''' On failure, element 1 is the error XML that replaces StrErrMsg.
        ''' </summary>
        Dim StrRtnILP(4) As String
        ''' <summary>
        ''' Comma-separated numbers of failed cheques, built by ProcFailedInstrNo. A non-empty list
        ''' adds a P037 message and keeps the screen fields as entered.
        ''' </summary>
        Dim StrInstrNo As String = ""
        ''' <summary>
        ''' Copy of i set at the start of each cheque; the detail and charge builders read the
        ''' cheque row through it.
        ''' </summary>
        Dim IntHdrCnt As Long
        ''' <summary>
        ''' Running serial stamped as InsGrpSlNo. FnFormDetailLdgr and FnFormOppDetailLedger each
        ''' add 1 per call, and FnSetToDB does not reset it, so it keeps counting across cheques and
        ''' across calls on the same instance.
        ''' </summary>
        Dim InsGrpSlNo As Long
        ''' <summary>
        ''' Commission of the current cheque, read from CommAmt. It also decides whether FnGetFASXml
        ''' marks the last voucher row "INT". FnSetToDB sets it to 0 once the commission ledgers are
        ''' formed.
        ''' </summary>
        Dim dblCommChrg As Double
        ''' <summary>
        ''' Other-bank charge of the current cheque, read from OthBnkChrg. The charge is formed only
        ''' when blnWaiveOBChrg is "Y" and this value is above 0, and it is then set to 0.
        ''' </summary>
        Dim dblOBChrg As Double
        Dim dblPreClose As Double
        ''' <summary>
        ''' Realised amount of the current account row. The customer detail rows appropriate it net
        ''' of dblPreClose, and the contra detail row carries it whole. FnSetToDB zeroes it after
        ''' the row.
        ''' </summary>
        Dim dblAcctRealzAmt As Double
        ''' <summary>
        ''' Flag from WaiveOthBnkChrg, kept as text and compared with "Y".
        ''' </summary>
        Dim blnWaiveOBChrg As String
        ''' <summary>
        ''' The header ledgers followed by the contra ledgers of one posting. This is what the BR
        ''' validation and FnInsertInstLdgrEntry receive; StrFASPost is the matching voucher XML.
        ''' </summary>
        Dim StrXMLPost As String
        Dim StrFASPost As String
        ''' <summary>
        ''' Customer-side Ledger elements of the current cheque, appended per account row and per
        ''' charge. StrOppXML collects the contra-side elements the same way.
        ''' </summary>
        Dim StrHdrXML As String
        Dim StrOppXML As String
        ''' <summary>
        ''' Settlement option of the GL head that FnFormDetailLdgr finds. FnFormPreCloseChrgDet
        ''' copies it and SetlmntOptnName onto the pre-close row, so it must run after
        ''' FnFormDetailLdgr for the same row.
        ''' </summary>
        Dim SetlmntID As String
        Dim SetlmntOptnName As String
        Dim objdal As New DAL_BRS.DAL_BRSPosting_CCC
        Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
        Dim objsys As New DAL_WELNONO.clsWELNONO
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objtheysdll As New FRW.TTDeveloper.StrManip
        Dim objdraft As New FRW.TTDraft.DAL_Draft
        Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized()
        ''' <summary>
        ''' Opens, commits, rolls back and closes the connection and transaction registered under
        ''' strunqid.
        ''' </summary>
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objthedll As New FRW.TTDeveloper.StrManip
        Dim objbl As New BL_BRS.BL_BRSPosting_CCC
        Dim objBnkSys As New DAL_WELNONO.clsWELNONO
        Dim objILP As New clsInstLdgrPosting
        ''' <summary>
        ''' Sequence source for FnSetAutoNum: GetNextValue proposes the next number and SetNextValue
        ''' records it.
        ''' </summary>
        Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim objTdll As New FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Computes a charge amount from a product charge definition; FnSetToDB and
        ''' FnAppendAdjChrgs both call it for the same charge.
        ''' </summary>
        Dim ObjChrgCal As New clsDmdChrgCalc
        Dim objBConfg As New FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Runs the BR validation over the assembled BRLedger XML before anything is posted.
        ''' </summary>
        Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation

        ''' <summary>
        ''' Loads the screen for mode "N". It opens a connection, checks the record status with
        ''' FnchkStat, and then looks for a pending unauthorised entry keyed by strScrMVal. A stored
        ''' entry replaces the screen data in the reply; when none is found, the screen is echoed
        ''' with status "-1". The connection is closed in Finally on every path.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
            Try
                Dim strXMLPost As String
                Dim strFASPost As String
                Dim dsPost As New DataSet
                Dim dsPostFas As New DataSet
                Dim dsFas As New DataSet
                Dim dsLedg As New DataSet
                Dim RtnRow As Data.DataRow
                Dim StrRetPost(2) As String
                Dim StrRetFas(2) As String

                Dim Outdata As String

                Dim strFilterExpr As String
                Dim strBuffer As String
                Dim strCustNoteExt As String
                ' FnAssgnEvToStr must run first: it rebuilds dsobj and sets strmode, strunqid and
                ' strScrMVal, which the rest of this function reads.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strconn = objBConfg.GetCnStr
                Call objDATxn.FuncCreateConnection(strunqid, strconn)
                Select Case strmode
                    Case "N"
                        Dim dsResult As New DataSet
                        Dim dsdesc As New DataSet
                        ' The business layer receives the screen schema before it is asked to
                        ' check the record.
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        ' The screen is serialised again from dsobj, with the current messages, as
                        ' the XML that FnchkStat checks.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Only a reply of "1" lets the lookup go ahead. Any other reply is
                        ' reported as V002 with element 1 appended as a code, and the screen goes
                        ' back at once.
                        StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                        If StrLclRet(0) <> "1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & "CODE" & StrLclRet(1), "")
                            ' Status "1" marks this validation-message reply to the caller.
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        Dim dtUnath As New DataSet
                        ' The reply status picks the path: "6" adds a P010 message, "0" echoes the
                        ' screen, and any other value means a stored entry came back.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then
                            ' The stored entry is nested XML: the first cell of the reply's first
                            ' table holds the screen XML itself, so it is parsed twice. When the
                            ' inner set's first table has no rows, the reply from FnFetchFrmUnAuth
                            ' is returned unchanged.
                            dsResult = objthedll.FnXMLToDS(StrRet(1), "")
                            dsFas = objthedll.FnXMLToDS(dsResult.Tables(0).Rows(0)(0), "")
                            If dsFas.Tables(0).Rows.Count > 0 Then
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsFas, StrErrMsg)
                                Return StrRet
                            End If
                        Else
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            ' "-1" tells the caller that no pending entry exists and the screen
                            ' comes back as sent.
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        End If
                        Return StrRet
                    Case Else
                        ' Modes other than "N" return StrRet as it stands, holding whatever an
                        ' earlier call on this instance left in it.
                        Return StrRet
                End Select
            Catch ex As Exception
                Throw
            Finally
                ' The connection under strunqid is closed on every exit, including the Returns
                ' inside Try and a rethrown exception.
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
        Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
        End Function
        ''' <summary>
        ''' Posts the selected cheques, in mode "E" only. Each grid row of GrdStatUpd_GrdXml is one
        ''' cheque, and its hdnaccdet column carries the account rows the cheque is realised into.
        ''' For each matching account row this builds customer-side and opposite-side ledger XML and
        ''' FAS voucher rows, adds the cheque's commission and other-bank charge entries to the first
        ''' of them, runs BR validation and posts through FnInsertInstLdgrEntry. All of this happens
        ''' inside one ReadCommitted transaction opened on strunqid. Failed cheques are collected in
        ''' StrInstrNo.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim dsPost As New DataSet
                Dim dsAccDet As New DataSet
                Dim strFlag As String = "-1"
                Dim dsChrg As New DataSet
                Dim dsFasBuf As New DataSet
                Dim StrRetPost() As String
                Dim strODAmtXML As String
                Dim strAmount As String
                Dim drPreClose As Data.DataRow
                Dim strBrdID As String
                Dim strBRSID As String
                Dim g As Integer
                Dim strDtls As String
                Dim strParam As String
                Dim blnPreClose As Boolean
                Dim strBDID As Integer
                Dim intBRDID As Integer
                Dim dsChrgAmt As DataSet
                Dim drCnt As Integer
                Dim strOpFlag As String
                Dim strselchkamt As String
                Dim strDesc As String
                Dim strDesc1 As String
                Dim strOpr As String
                Dim strXMLBufPost As String

                ' Rebuilds dsobj from the request and resets strmode, strunqid, strBusnDt and the
                ' other session fields; everything below depends on them.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                ' For menu BRSMPost, the table name is fixed here instead of the first table's
                ' name that FnAssgnEvToStr stored.
                If strMnuID = "BRSMPost" Then strTblName = "BRS_tBillsReceivDet"
                ' Deposit date, BRS product, BRS account and branch of the screen header. They end
                ' up as AvailDt, TxnPrdID, TxnACNo and TxnBrID on the customer detail rows, and as
                ' product and account of the contra header.
                strInputDate = dsobj.Tables(0).Rows(0)("InstrDepDt")
                strTxnPrdID = dsobj.Tables(0).Rows(0)("BRSPrdID")
                strTxnAcctID = dsobj.Tables(0).Rows(0)("BRSAcctID")
                strTxnBrID = dsobj.Tables(0).Rows(0)("BrID")
                strconn = objBConfg.GetCnStr
                ' The connection is opened before the transaction is begun on it; Finally closes
                ' it however the function ends.
                Call objDATxn.FuncCreateConnection(strunqid, strconn)
                ' The insert result and the failed list of an earlier call on this instance are
                ' not this call's.
                ReDim StrRtnILP(4)
                StrInstrNo = ""

                Select Case strmode
                    Case "E"

                        ReDim StrRetPost(2)

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)


                        ' The grid arrives as XML text in a TBLCONTROL cell, with one row per
                        ' selected cheque.
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml")

                        dsPost = objthedll.FnXMLToDS(strxml, "")

                        ' The table is copied so it can join ds, because a DataTable can belong to
                        ' only one DataSet.
                        Dim dtgrd As DataTable = dsPost.Tables(0).Copy
                        ds.Tables.Add(dtgrd)

                        'multiple

                        If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                            ' hdnaccdet is dropped from ds because its rows are merged into dsnew
                            ' below.
                            ds.Tables(0).Columns.Remove("hdnaccdet")
                            ' The merge uses the i, j and k fields, and it ends before the cheque
                            ' loop reuses i and j.
                            For i = 0 To dsPost.Tables(0).Rows.Count - 1
                                ' Each cheque's hdnaccdet is ITEMDET XML of its account-link rows,
                                ' as FnCallFrmUIEvent wrote it.
                                strselchkamt = dsPost.Tables(0).Rows(i)("hdnaccdet")
                                dsAccDet = objthedll.FnXMLToDS(strselchkamt, "")

                                If i = 0 Then
                                    ' The first cheque's set becomes dsnew as a whole, which gives
                                    ' dsnew the ITEMDET table and all its columns.
                                    dsnew = dsAccDet.Copy()
                                Else
                                    For k = 0 To dsAccDet.Tables(0).Rows.Count - 1
                                        ' The row count before the add is the new row's index:
                                        ' with 3 rows already in ITEMDET, the new row is index 3.
                                        ' Because that index is not 0, FnAssignToDS1 adds no
                                        ' columns and only writes values into the empty row.
                                        strOpFlag = dsnew.Tables(0).Rows.Count
                                        Dim NewRow As Data.DataRow
                                        NewRow = dsnew.Tables("ITEMDET").NewRow
                                        dsnew.Tables("ITEMDET").Rows.Add(NewRow)

                                        For j = 0 To dsAccDet.Tables(0).Columns.Count - 1
                                            ' Column j of dsnew receives value j of the cheque's
                                            ' row, so every hdnaccdet set must list its columns in
                                            ' the same order as the first one.
                                            FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, dsAccDet.Tables(0).Rows(k).Item(j), CInt(strOpFlag))
                                        Next
                                    Next

                                End If

                            Next
                        End If

                        Dim TxnFlag As Boolean = False
                        blnPreClose = False

                        StrXMLPost = ""
                        StrFASPost = ""

                        ' A single ReadCommitted transaction covers every cheque of the batch. It
                        ' is committed or rolled back only after the cheque loop ends.
                        Call objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


                        'Multi Row

                        For i = 0 To ds.Tables(0).Rows.Count - 1
                            ' IntHdrCnt mirrors i for the builders that read the cheque row
                            ' through it.
                            IntHdrCnt = i
                            ' A new group ID per cheque ties together every ledger and voucher of
                            ' that cheque.
                            strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                            ' CommAmt is read without a null check, so a null value or a missing
                            ' column raises an exception, and the Catch rolls back the batch.
                            dblCommChrg = ds.Tables(0).Rows(i)("CommAmt")

                            ' When the column is absent or null, blnWaiveOBChrg and dblOBChrg stay
                            ' empty or zero for this cheque.
                            blnWaiveOBChrg = "" : dblOBChrg = 0
                            If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                                If Not IsDBNull(ds.Tables(0).Rows(i)("WaiveOthBnkChrg")) Then
                                    blnWaiveOBChrg = ds.Tables(0).Rows(i)("WaiveOthBnkChrg")
                                End If
                            End If
                            If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                                If Not IsDBNull(ds.Tables(0).Rows(i)("OthBnkChrg")) Then
                                    dblOBChrg = ds.Tables(0).Rows(i)("OthBnkChrg")
                                End If
                            End If

                            ' The per-cheque ledger and voucher buffers start empty.
                            StrHdrXML = ""
                            StrOppXML = ""
                            StrXMLPost = ""
                            StrFASPost = ""
                            Dim strDOppLdgr As String = ""
                            ' GoTo RollBack skips the resets at the end of the account row. They are
                            ' done here, so this cheque starts with empty ledger and voucher sets
                            ' and with no pre-close or appropriation left from a failed one.
                            Call ProcClearDS(dsxml)
                            Call ProcClearDS(dsOppxml)
                            Call ProcClearDS(dsfas)
                            dblPreClose = 0
                            blnPreClose = False
                            strODAmtXML = ""
                            ' dsnew holds the account rows of every cheque, so this loop visits
                            ' them all, and the BRDID test below picks out the current cheque's
                            ' rows.
                            For j = 0 To dsnew.Tables(0).Rows.Count - 1
                                ' strBRSID and strBrdID are later passed to FnBRS_sUpdInstrStatus
                                ' for the posted cheque.
                                strBRSID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                                strBrdID = ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet")
                                ' InstrNo is refreshed on each account row and is the number the
                                ' builders record when they fail.
                                InstrNo = ds.Tables(0).Rows(i).Item("InstrNo")
                                strOpr = dsnew.Tables(0).Rows(j).Item("OprtnId")


                                ' Both values are held as integers, so the cheque's BRDID and the
                                ' link row's BRDID compare numerically: 42 matches 42 and nothing
                                ' else.
                                strBDID = ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet")
                                intBRDID = dsnew.Tables(0).Rows(j).Item("BRDID")
                                dblAcctRealzAmt = dsnew.Tables(0).Rows(j).Item("AcctRealzAmt")
                                ' This is set only for the cheque's own account rows. Only
                                ' ProcFailedInstrNo clears it, and every failing builder calls that
                                ' before returning False.
                                blnTxnFlag = (strBDID = intBRDID)
                                If strBDID = intBRDID Then
                                    ' Transaction ID for the customer side, drawn from a sequence
                                    ' named after the account row's PrdType with "TXN" appended.
                                    ' If either sequence call fails, strTxnID keeps its previous
                                    ' value.
                                    Call FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN")
                                    ' The header must come first so that HeaderLdgr is table 0 and
                                    ' DetailLdgr becomes table 1.
                                    If Not FnFormHeaderLdgr(dsxml) Then
                                        GoTo RollBack
                                    End If
                                    ' Charge definitions for operation code "BCHK" on the linked
                                    ' account. An empty reply leaves dsChrg empty.
                                    strDtls = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOpr, "BCHK", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("AcctID"), strBusnDt)
                                    If strDtls <> "" Then
                                        dsChrg = objTdll.FnXMLToDS(strDtls, "")
                                    Else
                                        dsChrg = New DataSet
                                    End If
                                    ' With no charge definitions, the appropriation is left to
                                    ' FnFormDetailLdgr, and strODAmtXML stays empty in the Ledger
                                    ' element.
                                    If dsChrg.Tables.Count > 0 Then
                                        If dsChrg.Tables(0).Rows.Count > 0 Then
                                            For g = 0 To dsChrg.Tables(0).Rows.Count - 1
                                                ' For each charge: compute its amount, ask for the
                                                ' overdue appropriation (once, of the realised amount
                                                ' net of the first charge), then fold the charge into
                                                ' the matching appropriation row. Example: AcctRealzAmt
                                                ' 10000 and ChrgAmt 150 request the split of 9850.
                                                dsChrgAmt = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j).Item("PrdID"), dsChrg.Tables(0).Rows(g).Item("PrdChrgID"), dsChrg.Tables(0).Rows(g).Item("Amt"), dsChrg.Tables(0).Rows(g).Item("Yrs"), dsChrg.Tables(0).Rows(g).Item("Mnths"), dsChrg.Tables(0).Rows(g).Item("Days"), dsChrg.Tables(0).Rows(g).Item("CalcDays"))
                                                ' dblPreClose holds this charge here; the OverDueAmt
                                                ' scan below replaces it with the pre-close amount,
                                                ' or 0. FnFormDetailLdgr subtracts it from the
                                                ' realised amount, and FnGetFASXml tests it.
                                                dblPreClose = dsChrgAmt.Tables(0).Rows(0)("ChrgAmt")
                                                ' strODAmtXML is passed ByRef to FnAppendAdjChrgs,
                                                ' which writes the adjusted set back into it. Each
                                                ' later charge is therefore folded into the set that
                                                ' the earlier charges already changed.
                                                If g = 0 Then strODAmtXML = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), (dblAcctRealzAmt - dblPreClose), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(i).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                                                ' dsFasBuf keeps only the last charge's result,
                                                ' which already holds every earlier adjustment
                                                ' because the set travels through strODAmtXML.
                                                dsFasBuf = FnAppendAdjChrgs(strunqid, dsChrg, g, dsnew.Tables(0).Rows(j).Item("PrdID"), strODAmtXML)
                                                Call ProcClearDS(dsChrgAmt)
                                            Next
                                            ' The set is renamed so the appropriation XML appended
                                            ' to the Ledger element has an Apprptn root with
                                            ' ApprRec rows.
                                            dsFasBuf.DataSetName = "Apprptn"
                                            dsFasBuf.Tables(0).TableName = "ApprRec"
                                            strODAmtXML = objthedll.FnXMLInAttrFrmt(dsFasBuf)
                                            ' Only the first row of OptnTypeID "15" with a
                                            ' positive OverDueAmt is taken; a row of that type
                                            ' with 0 lets the scan continue.
                                            For drCnt = 0 To dsFasBuf.Tables(0).Rows.Count - 1
                                                If dsFasBuf.Tables(0).Rows(drCnt).Item("OptnTypeID") = "15" Then
                                                    drPreClose = dsFasBuf.Tables(0).Rows(drCnt)
                                                    dblPreClose = drPreClose.Item("OverDueAmt")
                                                    If dblPreClose > 0.0 Then
                                                        blnPreClose = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            ' With no such row no pre-close row is posted, so no
                                            ' charge is held back from the realised amount.
                                            If blnPreClose = False Then dblPreClose = 0
                                            Call ProcClearDS(dsFasBuf)
                                        End If
                                    End If
                                    ' FnFormDetailLdgr appropriates dblAcctRealzAmt less
                                    ' dblPreClose: with 10000 and a pre-close amount of 300, it
                                    ' requests the split of 9700.
                                    If Not FnFormDetailLdgr(dsxml) Then
                                        GoTo RollBack
                                    End If
                                    ' The pre-close row is appended after the appropriation rows,
                                    ' so it is the last DetailLdgr row. FnGetFASXml leaves that
                                    ' last row out, and FnGetPreCloseFASXml books it.
                                    If blnPreClose = True Then
                                        If Not FnFormPreCloseChrgDet(dsxml, drPreClose) Then
                                            GoTo RollBack
                                        End If
                                    End If
                                    'Get Header & Detail Ldgr element
                                    strXMLBufPost = objthedll.FnXMLInAttrFrmt(dsxml)
                                    ' Each account row gets one Ledger element: the header and
                                    ' detail tables in attribute form, followed by the
                                    ' appropriation XML when charges were found.
                                    StrHdrXML = StrHdrXML & "<Ledger>" & strXMLBufPost & strODAmtXML & "</Ledger>"
                                    'FAS Parse
                                    If Not FnGetFASXml(dsfas) Then
                                        GoTo RollBack
                                    End If
                                    If blnPreClose = True Then
                                        If Not FnGetPreCloseFASXml(dsfas) Then
                                            GoTo RollBack
                                        End If
                                    End If
                                    'added on 20070823 to get prdtype from dsxml
                                    StrRet = objdal.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
                                    ' Any status other than "-1" ends the cheque here, because no
                                    ' contra ledger can be formed without a category.
                                    If StrRet(0) = "-1" Then
                                        strPrdType = StrRet(2)
                                        ' strTxnID is overwritten here. The customer ledgers
                                        ' already hold the earlier ID, and the contra header and
                                        ' detail take this one.
                                        Call FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                                        ' The contra header reads the first customer detail row
                                        ' for its branch, so it must follow FnFormDetailLdgr.
                                        If Not FnFormOppHeaderLdgr(dsOppxml) Then
                                            GoTo RollBack
                                        End If
                                        'Opp Detail Ledger
                                        If Not FnFormOppDetailLedger(dsOppxml) Then
                                            GoTo RollBack
                                        End If
                                        strXMLBufPost = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                        ' The contra Ledger element holds only the contra sets;
                                        ' the appropriation XML goes with the customer element.
                                        StrOppXML = StrOppXML & "<Ledger>" & strXMLBufPost & "</Ledger>"
                                        'FAS for OPP transaction
                                        If Not FnGetFASOppXml(dsfas) Then
                                            GoTo RollBack
                                        End If
                                    Else
                                        ' No builder records a failed category lookup, so the
                                        ' cheque is listed here and blnTxnFlag is cleared.
                                        Call ProcFailedInstrNo(InstrNo)
                                        GoTo RollBack
                                    End If

                                    ' One ITEMDET element per matched account row. It is wrapped
                                    ' in NewDataSet before posting and passed to
                                    ' FnInsertInstLdgrEntry as the contra ledger list.
                                    strDOppLdgr = strDOppLdgr + "<ITEMDET " & "BrID=""" & StrOprBrId & """ " & "BusnDt=""" & strBusnDt & """ " & "CrtdBy=""" & strUsrID & """ " & "CrtdDt=""" & strCrtdDt & """ " & "FASTxnID=""" & strInsGrpID & """ " & "/>"


                                    ' The per-row amounts are reset so that the charge ledgers
                                    ' below and the next account row see none of this row's
                                    ' values.
                                    dblAcctRealzAmt = 0
                                    dblPreClose = 0
                                    blnPreClose = False
                                    strODAmtXML = ""
                                    ' The contra detail Amount is the full realised amount of this
                                    ' row, for example 10000. It is passed to
                                    ' FnInsertInstLdgrEntry unless a charge below replaces it.
                                    strAmount = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")

                                    ' Both sets are emptied so the charge builders can add
                                    ' HeaderLdgr again, because adding a table name that already
                                    ' exists raises an exception. dsfas is kept, so the charge
                                    ' vouchers join the same voucher table.
                                    Call ProcClearDS(dsxml)
                                    Call ProcClearDS(dsOppxml)
                                End If



                                ' Commission and other-bank charges are formed on the cheque's
                                ' first pass that still has blnTxnFlag set; each such pass's
                                ' ledgers are then validated and posted.
                                If blnTxnFlag = True Then
                                    'Form Commission XML if Comm is enabled
                                    If dblCommChrg > 0 Then
                                        ' The commission reply is fetched here and stored in
                                        ' dsComm for the two builders that follow.
                                        If Not FnFormCommLdgr(dsxml) Then
                                            GoTo RollBack
                                        End If
                                        ' The contra commission uses row 1 of the reply just
                                        ' stored in dsComm.
                                        If Not FnFormOppCommLdgr(dsOppxml) Then
                                            GoTo RollBack
                                        End If
                                        'Opp FAS Commission
                                        If Not FnFormCommRecpt(dsfas) Then
                                            GoTo RollBack
                                        End If
                                        ' In this comparison Nothing stands for the empty string,
                                        ' so a strAmount set above is replaced by the contra
                                        ' commission amount, for example 10000 becoming 150.
                                        If strAmount <> Nothing Then
                                            strAmount = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                        End If

                                        ' The commission ledgers are appended as separate Ledger
                                        ' elements after the account row's own.
                                        StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                        StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                        Call ProcClearDS(dsxml)
                                        Call ProcClearDS(dsOppxml)
                                        'FAS for both dr and cr is present in one DS
                                        ' The commission is the cheque's: it posts with its first
                                        ' account row only, not again with the others.
                                        dblCommChrg = 0
                                    End If
                                    'Form Other Bank Chrg, once per cheque like the commission
                                    If blnWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                                        ' Built from the other-bank reply in dsOBChrg; its detail
                                        ' amount is dblOBChrg.
                                        If Not FnFormOBChrgLdgr(dsxml) Then
                                            GoTo RollBack
                                        End If
                                        If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                                            GoTo RollBack
                                        End If
                                        If Not FnFormOBRecpt(dsfas) Then
                                            GoTo RollBack
                                        End If

                                        If strAmount <> Nothing Then
                                            strAmount = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                        End If

                                        ' Unlike in the commission step, the sets are not cleared
                                        ' here; that happens after posting, with the rest of the
                                        ' row's buffers.
                                        StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                        StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                        dblOBChrg = 0
                                    End If

                                    ' The customer Ledger elements precede the contra ones in the
                                    ' posted XML.
                                    StrXMLPost = StrHdrXML & StrOppXML
                                    ' The voucher table holds this row's customer, pre-close,
                                    ' contra and charge vouchers together.
                                    StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)

                                    ' The ITEMDET list gets its root here, and after the resets
                                    ' below it starts again for the next account row.
                                    strDOppLdgr = "<NewDataSet>" & strDOppLdgr & "</NewDataSet>"

                                    Dim StrBRLdgr As String
                                    ' BRLedger is the root element that the BR validation
                                    ' receives.
                                    StrBRLdgr = "<BRLedger>" & StrXMLPost & "</BRLedger>"

                                    'br validation process
                                    StrLclRet = objBRVld.FnBrValidation(strMnuID, StrBRLdgr, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                                    ' A validation reply other than "-1" returns its message at
                                    ' once. The commit or rollback after the loops is not reached
                                    ' on this path, and Finally closes the connection.
                                    If StrLclRet(0) <> "-1" Then
                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If
                                    ''Get Header & Detail Ldgr element and post them into Ldgr tables
                                    StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strDOppLdgr, "MT", strlang, StrErrMsg, True, strMnuID, strAmount)

                                    ' Any result other than "-1" leaves both loops. StrRtnILP
                                    ' keeps this result, and the whole batch is rolled back after
                                    ' them.
                                    If StrRtnILP(0) <> "-1" Then
                                        GoTo LdgrRefused
                                    End If
                                    ' Each posted cheque's status is updated inside the batch
                                    ' transaction.
                                    Call objdal.FnBRS_sUpdInstrStatus(strunqid, strBRSID, strBrdID)
                                End If
                                ' These resets run after every account row, matched or not, so
                                ' each row begins with empty sets and strings.
                                Call ProcClearDS(dsxml)
                                Call ProcClearDS(dsOppxml)
                                Call ProcClearDS(dsfas)
                                Call ProcClearDS(dsfas2)

                                StrXMLPost = ""
                                StrFASPost = ""

                                StrHdrXML = ""
                                StrOppXML = ""
                                strDOppLdgr = ""
                            Next


' RollBack marks the end of the cheque loop. Jumping here skips the rest of the current cheque and
' goes on with the next one; nothing is undone at this point.
RollBack:               Next
' LdgrRefused sits after both loops, so a refused posting stops the whole batch.
LdgrRefused:
                        ' The batch is committed only when the last posting call returned "-1".
                        ' Otherwise the whole batch is rolled back, including earlier cheques that
                        ' posted, and every cheque of it is listed as failed.
                        If StrRtnILP(0) = "-1" Then
                            ' The posting status becomes the reply status.
                            StrLclRet(0) = StrRtnILP(0)
                            ' Element 1 of the posting reply fills the parameter of the P023 text,
                            ' and P020 is added before it as a fixed message.
                            strDesc = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objTdll.FNReadResource("P023", strlang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strlang, "MSG"), "")
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strDesc, "")
                            ' A P042 message is added only when element 2 of the posting reply is
                            ' not "0".
                            If StrRtnILP(2) <> "0" Then
                                strDesc1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(2).ToString, objTdll.FNReadResource("P042", strlang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strDesc1, "")
                            End If
                            ' The commit is the last step of the success path; Finally then closes
                            ' the connection.
                            Call objDATxn.FuncCommitTransaction(strunqid)
                        Else
                            ' This branch also runs when no cheque reached the posting call. In
                            ' that case StrRtnILP(0) is still Nothing after the ReDim, and it
                            ' compares unequal to "-1".
                            StrErrMsg = StrRtnILP(1)
                            StrLclRet(0) = "0"
                            ' The list is rebuilt from scratch so that each grid row's cheque
                            ' number appears once, replacing the entries the builders added.
                            StrInstrNo = ""
                            For Each drInstr As Data.DataRow In ds.Tables(0).Rows
                                Call ProcFailedInstrNo(drInstr("InstrNo"))
                            Next
                            ' The rollback undoes every cheque posted earlier in this batch, along
                            ' with the status updates.
                            Call objDATxn.FuncRollbackTransaction(strunqid)
                        End If

                    Case Else
                        ''No case available
                End Select

                ' The P037 message lists the failed cheques, and the screen fields are then left
                ' as entered.
                If StrInstrNo <> "" Then
                    StrErrMsg1 = objTdll.FNReadResource("P037", strlang, "MSG")
                    strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strParam, "")
                Else
                    'if aal completed successfully then setting the empty values to fields
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = ""
                End If

                ' The reply carries the screen, cleared or not, with all messages gathered during
                ' the call.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Return StrLclRet
            Catch exp As Exception
                ' Any exception in the posting rolls back the transaction opened on strunqid and
                ' goes on to the caller.
                Call objDATxn.FuncRollbackTransaction(strunqid)
                Throw
            Finally
                ' Finally closes the connection and empties the field datasets, so the next call
                ' on this instance starts with no tables in ds and dsnew.
                objDATxn.FuncCloseConnection(strunqid)
                Call ProcClearDS(dsxml)
                Call ProcClearDS(dsOppxml)
                Call ProcClearDS(dsfas)
                Call ProcClearDS(ds)
                Call ProcClearDS(dsnew)
                StrXMLPost = ""
                StrFASPost = ""
            End Try
        End Function

        ''' <summary>
        ''' Adds a cheque number to StrInstrNo, comma-separated after the first: "" becomes "101",
        ''' then "101,205". It does not check for duplicates. Clearing blnTxnFlag skips the charge
        ''' and posting step for the current pass.
        ''' </summary>
        Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
            If StrInstrNo = "" Then
                StrInstrNo = StrInstrNo & InstrNo
            Else
                StrInstrNo = StrInstrNo & "," & InstrNo
            End If
            blnTxnFlag = False
        End Sub

        ''' <summary>
        ''' Recomputes charge intChrg of DsChrg and adds it into the appropriation rows from
        ''' StrApprXML that share the charge's OptnTypeID. Returns the adjusted set and writes it
        ''' back to StrApprXML. An exception is swallowed and Nothing is returned.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, _
                                              ByVal DsChrg As DataSet, _
                                              ByVal intChrg As Integer, _
                                              ByVal StrPrdID As String, _
                                              ByRef StrApprXML As String) As DataSet
            Try
                Dim dsBuf, dsFas, dsFas2 As DataSet
                Dim intCnt As Integer
                Dim strBuf As String
                Dim dvFas As DataView
                Dim strFilterExp As String

                dsBuf = New DataSet
                dsFas = New DataSet
                dsFas2 = New DataSet

                strBuf = StrApprXML
                ' The charge is recomputed, and row 0 of the reply gives its ChrgAmt and
                ' OptnTypeID.
                dsBuf = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), _
                                                 DsChrg.Tables(0).Rows(intChrg).Item("Amt"), _
                                                 DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), _
                                                 DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), _
                                                 DsChrg.Tables(0).Rows(intChrg).Item("Days"), _
                                                 DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
                dsFas2 = objTdll.FnXMLToDS(strBuf, "")
                ' For each appropriation row, the filter looks across the whole table for a row
                ' with that row's account, branch and product whose OverDueAmt already equals the
                ' charge and whose OptnTypeID is the charge's. The charge is added only when no
                ' such row exists: OptnAmt 500 and OverDueAmt 500 with a charge of 150 become 650
                ' and 650.
                For intCnt = 0 To dsFas2.Tables(0).Rows.Count - 1
                    dvFas = New DataView(dsFas2.Tables(0))
                    strFilterExp = "AcctID='" & dsFas2.Tables(0).Rows(intCnt).Item("AcctID") & _
                                    "' and BrID='" & dsFas2.Tables(0).Rows(intCnt).Item("BrID") & _
                                    "' And PrdID='" & dsFas2.Tables(0).Rows(intCnt).Item("PrdID") & _
                                    "' AND OverDueAmt='" & CDbl(dsBuf.Tables(0).Rows(0).Item("ChrgAmt")) & _
                                    "' AND OptnTypeID='" & dsBuf.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                    dvFas.Table.DefaultView.RowFilter = strFilterExp
                    If dvFas.Table.DefaultView.Count = 0 Then
                        ' The OptnTypeID test limits the addition to rows of the charge's own
                        ' type, and PendAmt is set to 0 on each row that takes a charge.
                        If dsBuf.Tables(0).Rows(0).Item("OptnTypeID") = dsFas2.Tables(0).Rows(intCnt).Item("OptnTypeID") Then
                            dsFas2.Tables(0).Rows(intCnt).Item("OptnAmt") = CDbl(dsFas2.Tables(0).Rows(intCnt).Item("OptnAmt")) + CDbl(dsBuf.Tables(0).Rows(0).Item("ChrgAmt"))
                            dsFas2.Tables(0).Rows(intCnt).Item("OverDueAmt") = CDbl(dsFas2.Tables(0).Rows(intCnt).Item("OverDueAmt")) + CDbl(dsBuf.Tables(0).Rows(0).Item("ChrgAmt"))
                            dsFas2.Tables(0).Rows(intCnt).Item("PendAmt") = 0
                        End If
                    End If
                Next
                ' The adjusted set goes back to the caller through the ByRef argument as well as
                ' through the return value.
                StrApprXML = objTdll.FnXMLInAttrFrmt(dsFas2)
                Return dsFas2
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Drops every table and then the data, so the builders can add HeaderLdgr and DetailLdgr
        ''' afresh at indexes 0 and 1.
        ''' </summary>
        Private Sub ProcClearDS(ByRef DS As DataSet)
            DS.Tables.Clear()
            DS.Clear()
        End Sub

        ''' <summary>
        ''' Adds a one-row HeaderLdgr to dsxml for account row j of cheque i. Branch, product,
        ''' account and operation come from the account row, JVNo comes from the cheque, and TxnID
        ''' and the group IDs come from strTxnID and strInsGrpID. The set must not hold a HeaderLdgr
        ''' yet. Any exception, including a duplicate table or column, lists the cheque as failed
        ''' and returns False.
        ''' </summary>
        Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                'InstrStat
                Dim RowsLdgr As Data.DataRow
                Dim ColnsLdgr As Data.DataColumnCollection
                dsxml.Tables.Add("HeaderLdgr")
                RowsLdgr = dsxml.Tables("HeaderLdgr").NewRow
                dsxml.Tables("HeaderLdgr").Rows.Add(RowsLdgr)
                ColnsLdgr = dsxml.Tables("HeaderLdgr").Columns

                With ColnsLdgr
                    ' TableRow 0 is the table index, so each value goes into HeaderLdgr row 0 as a
                    ' new column.
                    Call FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                    Call FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                    Call FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                    Call FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                    Call FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                    Call FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                    Call FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                    Call FnAssignToDS2(dsxml, "JVNo", ds.Tables(0).Rows(i).Item("JVNo"), 0)
                    Call FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                    Call FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                    Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                    Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                    ' The currency is fixed here, and FnGetFASXml copies it from CyFK into every
                    ' voucher row as CyID.
                    Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                    Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsxml, "Approve", "Y", 0)
                    Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                    Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                    Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                    Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                    Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                    Call FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                    ' The ledger code is the account row's PrdType, which FnGetFASXml also uses as
                    ' InitFrom.
                    Call FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 0)
                    Call FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                    Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                    Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                    Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                    Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                    Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds the customer DetailLdgr for account row j from the appropriation of the realised
        ''' amount net of dblPreClose. It takes the settlement option from the GL head of the
        ''' account row's operation, asks FnGetODAmt how the net amount splits, and writes one
        ''' detail row per part with an OptnAmt above 0. It fails, and lists the cheque, when the GL
        ''' head lookup is not "-1", when no part is above 0, or on any exception.
        ''' </summary>
        Private Function FnFormDetailLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                Dim RowsLdgr As Data.DataRow
                Dim ColnsLdgr As Data.DataColumnCollection
                Dim intLoop As Integer
                Dim dblODAmt As Double
                Dim dsGLHead As New DataSet
                Dim dsfas As New DataSet
                Dim strGLHdID As String
                Dim strGLHdName As String
                Dim strOptnTypeID As String
                Dim strOptnType As String
                Dim dblOptnAmt As Double
                Dim strODAmtXML As String
                Dim strTxnType As String
                Dim StrDetRows As Integer
                ' The local array hides the StrRet field, so this lookup leaves the shared result
                ' untouched.
                Dim StrRet(2) As String
                Dim strContraOprID As String

                ' Incremented once per call, however many rows follow.
                InsGrpSlNo = InsGrpSlNo + 1
                ' For AcctRealzAmt 10000 and dblPreClose 300, dblODAmt is 9700.
                dblODAmt = (dblAcctRealzAmt - dblPreClose)
                StrRet = objdal.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
                If StrRet(0) = "-1" Then
                    dsGLHead = objTdll.FnXMLToDS(StrRet(1), "")
                    ' Kept in fields for FnFormPreCloseChrgDet, which stamps the same settlement
                    ' on the pre-close row.
                    SetlmntID = dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnID")
                    SetlmntOptnName = dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnName")
                    dsxml.Tables.Add("DetailLdgr")
                    ' Unlike the call in FnSetToDB, this request uses the net amount, and its
                    ' reply is parsed here into the rows to post.
                    strODAmtXML = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblODAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))

                    dsfas = objTdll.FnXMLToDS(strODAmtXML, "")

                    For intLoop = 0 To dsfas.Tables(0).Rows.Count - 1
                        dblOptnAmt = dsfas.Tables(0).Rows(intLoop).Item("OptnAmt")
                        ' Parts with an OptnAmt of 0 or less get no detail row.
                        If dblOptnAmt > 0 Then

                            strOptnTypeID = dsfas.Tables(0).Rows(intLoop).Item("OptnTypeID")
                            strOptnType = dsfas.Tables(0).Rows(intLoop).Item("OptnType")
                            strGLHdName = dsfas.Tables(0).Rows(intLoop).Item("GLHeadName")
                            strGLHdID = dsfas.Tables(0).Rows(intLoop).Item("GLHeadID")
                            strTxnType = dsfas.Tables(0).Rows(intLoop).Item("GLHeadIDCD")
                            strContraOprID = dsnew.Tables(0).Rows(j).Item("OprtnId")

                            RowsLdgr = dsxml.Tables("DetailLdgr").NewRow
                            dsxml.Tables("DetailLdgr").Rows.Add(RowsLdgr)
                            ColnsLdgr = dsxml.Tables("DetailLdgr").Columns
                            With ColnsLdgr
                                ' TxnIDSubSlNo is the row count after the add, so the first row is
                                ' 1. StrDetRows counts the rows written, and FnAssignToDS3 adds
                                ' the columns only while it is 0.
                                Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "OptnName", strGLHdName, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "OptnID", strGLHdID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "SetlmntID", dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, StrDetRows)
                                ' Each row posts its own part: parts of 9000 and 700 give two rows
                                ' of 9000 and 700.
                                Call FnAssignToDS3(dsxml, "Amount", dblOptnAmt, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt).Item("JVNo"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "Narration", " ", 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, StrDetRows)
                                Call FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, StrDetRows)
                                ' TxnType comes from GLHeadIDCD; FnGetFASXml posts the amount as a
                                ' debit when it is "D" and as a credit otherwise.
                                Call FnAssignToDS3(dsxml, "TxnType", strTxnType, 1, StrDetRows)
                            End With
                            StrDetRows = StrDetRows + 1
                        End If
                    Next
                    ' When every part was 0, no row was written and the cheque fails.
                    If StrDetRows > 0 Then
                        Return True
                    Else
                        Call ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds the customer commission ledger from FnFrameBRSComm, asked for option "BRSComm" on
        ''' the account row's branch and the screen product, with amount dblCommChrg and group
        ''' strInsGrpID. The reply is kept in dsComm, and its table 0 must hold at least two rows.
        ''' Row 0 and table 1 row 0 give the header and the single detail row. Otherwise, or on any
        ''' exception, the cheque is listed as failed and False is returned.
        ''' </summary>
        Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                Dim RowsLdgr As Data.DataRow
                Dim ColnsLdgr As Data.DataColumnCollection
                dsxml.Tables.Add("HeaderLdgr")
                RowsLdgr = dsxml.Tables("HeaderLdgr").NewRow
                dsxml.Tables("HeaderLdgr").Rows.Add(RowsLdgr)
                ColnsLdgr = dsxml.Tables("HeaderLdgr").Columns

                Dim StrRet(2) As String
                Dim strBrID As String
                Dim strPrdID As String
                Dim strOptnID As String

                ' The branch comes from the current account row, row j.
                strBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                strPrdID = strTxnPrdID
                strOptnID = "BRSComm"
                ' The reply XML overwrites the strxml field, which held the grid XML up to this
                ' point.
                strxml = objdal.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strOptnID, strInsGrpID)
                dsComm = objTdll.FnXMLToDS(strxml, "")
                If dsComm.Tables.Count > 0 Then
                    ' Two rows are required because FnFormOppCommLdgr reads row 1.
                    If dsComm.Tables(0).Rows.Count > 1 Then
                        Dim dr As Data.DataRow = dsComm.Tables(0).Rows(0)
                        With ColnsLdgr
                            Call FnAssignToDS2(dsxml, "BrID", dr.Item("BrID"), 0)
                            Call FnAssignToDS2(dsxml, "PrdID", dr.Item("PrdID"), 0)
                            Call FnAssignToDS2(dsxml, "AcctID", dr.Item("AcctID"), 0)
                            Call FnAssignToDS2(dsxml, "OprBrID", dr.Item("OprBrID"), 0)
                            Call FnAssignToDS2(dsxml, "TxnID", dr.Item("TxnID"), 0)
                            Call FnAssignToDS2(dsxml, "FASTxnID", dr.Item("FASTxnID"), 0)
                            Call FnAssignToDS2(dsxml, "InsGrpID", dr.Item("InsGrpID"), 0)
                            Call FnAssignToDS2(dsxml, "JVNo", "", 0)
                            Call FnAssignToDS2(dsxml, "OprType", dr.Item("OprType"), 0)
                            Call FnAssignToDS2(dsxml, "OprID", dr.Item("OprID"), 0)
                            Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                            Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                            ' The charge headers carry Approve "0", while FnFormHeaderLdgr and
                            ' FnFormOppHeaderLdgr carry "Y".
                            Call FnAssignToDS2(dsxml, "Approve", "0", 0)
                            Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                            Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                            Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                            Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 0)
                            Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 0)
                            Call FnAssignToDS2(dsxml, "FrmIDH", dr.Item("FrmIDH"), 0)
                            Call FnAssignToDS2(dsxml, "Ldgr", dr.Item("Ldgr"), 0)
                            Call FnAssignToDS2(dsxml, "TxnSrc", dr.Item("TxnSrc"), 0)
                            Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                            Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                            Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                            Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                            Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                            Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                            Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
                        End With
                        dsxml.Tables.Add("DetailLdgr")
                        RowsLdgr = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(RowsLdgr)
                        ColnsLdgr = dsxml.Tables("DetailLdgr").Columns
                        dr = dsComm.Tables(1).Rows(0)
                        With ColnsLdgr
                            ' Detail row 0 is written with RowNo 0, so each call adds its column.
                            Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnType", dr.Item("OptnType"), 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnTypeID", dr.Item("OptnTypeID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnID", dr.Item("GLHeadID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "SetlmntID", dr.Item("SetlmntID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "SetlmntOptnName", dr.Item("SetlmntOptnName"), 1, 0)
                            ' The amount is dblCommChrg, not a value taken from the reply.
                            Call FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnID", dr.Item("TxnID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "FASTxnID", dr.Item("FASTxnID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "ContraOprtnID", dr.Item("ContraOprtnID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnBrID", dr.Item("TxnBrID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnPrdID", dr.Item("TxnPrdID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnACNo", dr.Item("TxnACNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnJVNo", dr.Item("TxnJVNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            ' ValueDt is the deposit date here, while FnFormDetailLdgr stamps
                            ' InstrStatDt.
                            Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            Call FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                            Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                            Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            Call FnAssignToDS3(dsxml, "HdrUnqID", dr.Item("HdrUnqID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "InsGrpSlNo", dr.Item("InsGrpSlNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "Ldgr", dr.Item("Ldgr"), 1, 0)
                            ' BRDID ties the row to the cheque's record; the other-bank charge
                            ' detail rows carry no such column.
                            Call FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID_BRS_tBillsReceivDet"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnType", dr.Item("TxnType"), 1, 0)
                        End With
                        FnFormCommLdgr = True
                    Else
                        Call ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Works like FnFormCommLdgr, for option "BRSOthBnkCom". The reply is kept in dsOBChrg, and
        ''' its table 0 needs at least two rows. Row 0 and table 1 row 0 give the customer header
        ''' and its single detail row, whose amount is dblOBChrg. A short reply or any exception
        ''' lists the cheque as failed and returns False.
        ''' </summary>
        Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                Dim RowsLdgr As Data.DataRow
                Dim ColnsLdgr As Data.DataColumnCollection
                dsxml.Tables.Add("HeaderLdgr")
                RowsLdgr = dsxml.Tables("HeaderLdgr").NewRow
                dsxml.Tables("HeaderLdgr").Rows.Add(RowsLdgr)
                ColnsLdgr = dsxml.Tables("HeaderLdgr").Columns

                Dim StrRet(2) As String
                Dim strBrID As String
                Dim strPrdID As String
                Dim strOptnID As String

                strBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                strPrdID = strTxnPrdID
                strOptnID = "BRSOthBnkCom"
                strxml = objdal.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strOptnID, strInsGrpID)
                dsOBChrg = objTdll.FnXMLToDS(strxml, "")
                If dsOBChrg.Tables.Count > 0 Then
                    If dsOBChrg.Tables(0).Rows.Count > 1 Then
                        Dim dr As Data.DataRow = dsOBChrg.Tables(0).Rows(0)
                        With ColnsLdgr
                            Call FnAssignToDS2(dsxml, "BrID", dr.Item("BrID"), 0)
                            Call FnAssignToDS2(dsxml, "PrdID", dr.Item("PrdID"), 0)
                            Call FnAssignToDS2(dsxml, "AcctID", dr.Item("AcctID"), 0)
                            Call FnAssignToDS2(dsxml, "OprBrID", dr.Item("OprBrID"), 0)
                            Call FnAssignToDS2(dsxml, "TxnID", dr.Item("TxnID"), 0)
                            Call FnAssignToDS2(dsxml, "FASTxnID", dr.Item("FASTxnID"), 0)
                            Call FnAssignToDS2(dsxml, "InsGrpID", dr.Item("InsGrpID"), 0)
                            Call FnAssignToDS2(dsxml, "JVNo", "", 0)
                            Call FnAssignToDS2(dsxml, "OprType", dr.Item("OprType"), 0)
                            Call FnAssignToDS2(dsxml, "OprID", dr.Item("OprID"), 0)
                            Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                            Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                            Call FnAssignToDS2(dsxml, "Approve", "0", 0)
                            Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                            Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                            Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                            Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 0)
                            Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 0)
                            Call FnAssignToDS2(dsxml, "FrmIDH", dr.Item("FrmIDH"), 0)
                            Call FnAssignToDS2(dsxml, "Ldgr", dr.Item("Ldgr"), 0)
                            Call FnAssignToDS2(dsxml, "TxnSrc", dr.Item("TxnSrc"), 0)
                            Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                            Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                            Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                            Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                            Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                            Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                            Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
                        End With
                        dsxml.Tables.Add("DetailLdgr")
                        RowsLdgr = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(RowsLdgr)
                        ColnsLdgr = dsxml.Tables("DetailLdgr").Columns
                        dr = dsOBChrg.Tables(1).Rows(0)
                        With ColnsLdgr
                            Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnType", dr.Item("OptnType"), 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnTypeID", dr.Item("OptnTypeID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            Call FnAssignToDS3(dsxml, "OptnID", dr.Item("GLHeadID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "SetlmntID", dr.Item("SetlmntID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "SetlmntOptnName", dr.Item("SetlmntOptnName"), 1, 0)
                            Call FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnID", dr.Item("TxnID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "FASTxnID", dr.Item("FASTxnID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "ContraOprtnID", dr.Item("ContraOprtnID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnBrID", dr.Item("TxnBrID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnPrdID", dr.Item("TxnPrdID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnACNo", dr.Item("TxnACNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnJVNo", dr.Item("TxnJVNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            Call FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                            Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                            Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            Call FnAssignToDS3(dsxml, "HdrUnqID", dr.Item("HdrUnqID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "InsGrpSlNo", dr.Item("InsGrpSlNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 1, 0)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                            Call FnAssignToDS3(dsxml, "Ldgr", dr.Item("Ldgr"), 1, 0)
                            Call FnAssignToDS3(dsxml, "TxnType", dr.Item("TxnType"), 1, 0)
                        End With
                        FnFormOBChrgLdgr = True
                    Else
                        Call ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds the contra HeaderLdgr. Its branch is TxnBrID of the first customer detail row, its
        ''' product and account are the screen's BRS product and account, and its TxnID is the one
        ''' FnSetToDB drew just before. It carries Ldgr "BRS", HdrUnqID 2 and MnLdgrInsGrpID set to
        ''' the group ID. Any exception lists the cheque as failed.
        ''' </summary>
        Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
            Try
                Dim RowsOppHdrLdgr As Data.DataRow
                Dim ColnsOppHdrLdgr As Data.DataColumnCollection
                dsOppxml.Tables.Add("HeaderLdgr")
                RowsOppHdrLdgr = dsOppxml.Tables("HeaderLdgr").NewRow
                dsOppxml.Tables("HeaderLdgr").Rows.Add(RowsOppHdrLdgr)
                ColnsOppHdrLdgr = dsOppxml.Tables("HeaderLdgr").Columns
                With ColnsOppHdrLdgr
                    ' dsxml must already hold DetailLdgr, or this read throws and the cheque
                    ' fails.
                    Call FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                    Call FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                    Call FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                    Call FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                    Call FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                    Call FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                    Call FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                    Call FnAssignToDS2(dsOppxml, "JVNo", ds.Tables(0).Rows(i).Item("JVNo"), 0)
                    Call FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                    Call FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                    Call FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    Call FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    Call FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                    Call FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                    Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                    Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
                    Call FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 0)
                    Call FnAssignToDS2(dsOppxml, "TxnSrc", "M", 0)
                    Call FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds one contra detail row for the full realised amount of account row j. The settlement
        ''' and GL head come from a lookup on the contra header's OprID with operation "BCHK" and
        ''' the screen product. A status other than "-1", an empty reply or an exception lists the
        ''' cheque as failed.
        ''' </summary>
        Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
            Try
                Dim dsOppGLHead As New DataSet
                Dim RowsOppDetLdgr As Data.DataRow
                Dim ColnsOppDetLdgr As Data.DataColumnCollection
                Dim g As Integer

                ' The table and its row are added before the lookup, so a failed lookup still
                ' leaves a column-less DetailLdgr row in dsOppxml until the next cheque clears the
                ' set.
                dsOppxml.Tables.Add("DetailLdgr")
                RowsOppDetLdgr = dsOppxml.Tables("DetailLdgr").NewRow
                dsOppxml.Tables("DetailLdgr").Rows.Add(RowsOppDetLdgr)
                ColnsOppDetLdgr = dsOppxml.Tables("DetailLdgr").Columns
                StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK", strTxnPrdID)
                If StrRet(0) = "-1" Then
                    dsOppGLHead = objTdll.FnXMLToDS(StrRet(1), "")
                    ' g is never assigned, so the first GL head row is the one used.
                    If dsOppGLHead.Tables(0).Rows.Count > 0 Then
                        'To populate main head of Operation
                        InsGrpSlNo = InsGrpSlNo + 1
                        With ColnsOppDetLdgr
                            ' TxnIDSubSlNo follows the customer detail row count, so after three
                            ' customer rows this row is numbered 3.
                            Call FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                            Call FnAssignToDS2(dsOppxml, "OptnType", dsOppGLHead.Tables(0).Rows(g).Item("OptnType"), 1)
                            Call FnAssignToDS2(dsOppxml, "OptnTypeID", dsOppGLHead.Tables(0).Rows(g).Item("OptnTypeID"), 1)
                            Call FnAssignToDS2(dsOppxml, "OptnName", dsOppGLHead.Tables(0).Rows(g).Item("GlHeadName"), 1)
                            Call FnAssignToDS2(dsOppxml, "OptnID", dsOppGLHead.Tables(0).Rows(g).Item("GLHeadId"), 1)
                            Call FnAssignToDS2(dsOppxml, "SetlmntID", dsOppGLHead.Tables(0).Rows(g).Item("SetlmntOptnID"), 1)
                            Call FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsOppGLHead.Tables(0).Rows(g).Item("SetlmntOptnName"), 1)
                            ' The contra side carries dblAcctRealzAmt whole, for example 10000,
                            ' while the customer rows split it net of dblPreClose.
                            Call FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                            Call FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                            Call FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                            Call FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                            Call FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                            Call FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                            Call FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                            Call FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                            Call FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                            Call FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                            Call FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                            Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                            Call FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                            Call FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                            Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                            Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                            Call FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                            ' GlHeadIdCD decides whether FnGetFASOppXml posts this amount as a
                            ' debit ("D") or as a credit.
                            Call FnAssignToDS2(dsOppxml, "TxnType", dsOppGLHead.Tables(0).Rows(g).Item("GlHeadIdCD"), 1)
                        End With
                        FnFormOppDetailLedger = True
                    End If
                    ' The function name holds the result, and it is True only when a GL head row
                    ' was written.
                    If FnFormOppDetailLedger = True Then
                        Return True
                    Else
                        Call ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds the contra commission ledger from the second rows of dsComm: table 0 row 1 for
        ''' the header and table 1 row 1 for the single detail row, with amount dblCommChrg. It
        ''' depends on FnFormCommLdgr having filled dsComm for the same cheque. A missing row raises
        ''' an exception, which lists the cheque as failed and returns False.
        ''' </summary>
        Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
            Try
                Dim RowsOppHdrLdgr As Data.DataRow
                Dim ColnsOppHdrLdgr As Data.DataColumnCollection
                dsOppxml.Tables.Add("HeaderLdgr")
                RowsOppHdrLdgr = dsOppxml.Tables("HeaderLdgr").NewRow
                dsOppxml.Tables("HeaderLdgr").Rows.Add(RowsOppHdrLdgr)
                ColnsOppHdrLdgr = dsOppxml.Tables("HeaderLdgr").Columns
                Dim dr As Data.DataRow = dsComm.Tables(0).Rows(1)
                With ColnsOppHdrLdgr
                    Call FnAssignToDS2(dsOppxml, "BrID", dr.Item("BrID"), 0)
                    Call FnAssignToDS2(dsOppxml, "PrdID", dr.Item("PrdID"), 0)
                    Call FnAssignToDS2(dsOppxml, "AcctID", dr.Item("AcctID"), 0)
                    Call FnAssignToDS2(dsOppxml, "OprBrID", dr.Item("OprBrID"), 0)
                    Call FnAssignToDS2(dsOppxml, "TxnID", dr.Item("TxnID"), 0)
                    Call FnAssignToDS2(dsOppxml, "FASTxnID", dr.Item("FASTxnID"), 0)
                    Call FnAssignToDS2(dsOppxml, "InsGrpID", dr.Item("InsGrpID"), 0)
                    Call FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                    Call FnAssignToDS2(dsOppxml, "OprType", dr.Item("OprType"), 0)
                    Call FnAssignToDS2(dsOppxml, "OprID", dr.Item("OprID"), 0)
                    Call FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    Call FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    Call FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                    Call FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                    Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 0)
                    Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 0)
                    Call FnAssignToDS2(dsOppxml, "FrmIDH", dr.Item("FrmIDH"), 0)
                    Call FnAssignToDS2(dsOppxml, "Ldgr", dr.Item("Ldgr"), 0)
                    Call FnAssignToDS2(dsOppxml, "TxnSrc", dr.Item("TxnSrc"), 0)
                    Call FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
                End With
                dsOppxml.Tables.Add("DetailLdgr")
                RowsOppHdrLdgr = dsOppxml.Tables("DetailLdgr").NewRow
                dsOppxml.Tables("DetailLdgr").Rows.Add(RowsOppHdrLdgr)
                ColnsOppHdrLdgr = dsOppxml.Tables("DetailLdgr").Columns
                dr = dsComm.Tables(1).Rows(1)
                With ColnsOppHdrLdgr
                    Call FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnType", dr.Item("OptnType"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnTypeID", dr.Item("OptnTypeID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnName", dr.Item("GLHeadName"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnID", dr.Item("GLHeadID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "SetlmntID", dr.Item("SetlmntID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "SetlmntOptnName", dr.Item("SetlmntOptnName"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnID", dr.Item("TxnID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "FASTxnID", dr.Item("FASTxnID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "ContraOprtnID", dr.Item("ContraOprtnID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnBrID", dr.Item("TxnBrID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnPrdID", dr.Item("TxnPrdID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnACNo", dr.Item("TxnACNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnJVNo", dr.Item("TxnJVNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                    Call FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                    Call FnAssignToDS3(dsOppxml, "HdrUnqID", dr.Item("HdrUnqID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "InsGrpSlNo", dr.Item("InsGrpSlNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Ldgr", dr.Item("Ldgr"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID_BRS_tBillsReceivDet"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnType", dr.Item("TxnType"), 1, 0)
                End With
                FnFormOppCommLdgr = True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Works like FnFormOppCommLdgr for the other-bank charge: it reads table 0 row 1 and table
        ''' 1 row 1 of dsOBChrg, with amount dblOBChrg. It must follow FnFormOBChrgLdgr for the same
        ''' cheque.
        ''' </summary>
        Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
            Try
                Dim RowsOppHdrLdgr As Data.DataRow
                Dim ColnsOppHdrLdgr As Data.DataColumnCollection
                dsOppxml.Tables.Add("HeaderLdgr")
                RowsOppHdrLdgr = dsOppxml.Tables("HeaderLdgr").NewRow
                dsOppxml.Tables("HeaderLdgr").Rows.Add(RowsOppHdrLdgr)
                ColnsOppHdrLdgr = dsOppxml.Tables("HeaderLdgr").Columns
                Dim dr As Data.DataRow = dsOBChrg.Tables(0).Rows(1)
                With ColnsOppHdrLdgr
                    Call FnAssignToDS2(dsOppxml, "BrID", dr.Item("BrID"), 0)
                    Call FnAssignToDS2(dsOppxml, "PrdID", dr.Item("PrdID"), 0)
                    Call FnAssignToDS2(dsOppxml, "AcctID", dr.Item("AcctID"), 0)
                    Call FnAssignToDS2(dsOppxml, "OprBrID", dr.Item("OprBrID"), 0)
                    Call FnAssignToDS2(dsOppxml, "TxnID", dr.Item("TxnID"), 0)
                    Call FnAssignToDS2(dsOppxml, "FASTxnID", dr.Item("FASTxnID"), 0)
                    Call FnAssignToDS2(dsOppxml, "InsGrpID", dr.Item("InsGrpID"), 0)
                    Call FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                    Call FnAssignToDS2(dsOppxml, "OprType", dr.Item("OprType"), 0)
                    Call FnAssignToDS2(dsOppxml, "OprID", dr.Item("OprID"), 0)
                    Call FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    Call FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    Call FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                    Call FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    Call FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                    Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 0)
                    Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 0)
                    Call FnAssignToDS2(dsOppxml, "FrmIDH", dr.Item("FrmIDH"), 0)
                    Call FnAssignToDS2(dsOppxml, "Ldgr", dr.Item("Ldgr"), 0)
                    Call FnAssignToDS2(dsOppxml, "TxnSrc", dr.Item("TxnSrc"), 0)
                    Call FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                    Call FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                    Call FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    Call FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
                End With
                dsOppxml.Tables.Add("DetailLdgr")
                RowsOppHdrLdgr = dsOppxml.Tables("DetailLdgr").NewRow
                dsOppxml.Tables("DetailLdgr").Rows.Add(RowsOppHdrLdgr)
                ColnsOppHdrLdgr = dsOppxml.Tables("DetailLdgr").Columns
                dr = dsOBChrg.Tables(1).Rows(1)
                With ColnsOppHdrLdgr
                    Call FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnType", dr.Item("OptnType"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnTypeID", dr.Item("OptnTypeID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnName", dr.Item("GLHeadName"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "OptnID", dr.Item("GLHeadID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "SetlmntID", dr.Item("SetlmntID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "SetlmntOptnName", dr.Item("SetlmntOptnName"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnID", dr.Item("TxnID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "FASTxnID", dr.Item("FASTxnID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "ContraOprtnID", dr.Item("ContraOprtnID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnBrID", dr.Item("TxnBrID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnPrdID", dr.Item("TxnPrdID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnACNo", dr.Item("TxnACNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnJVNo", dr.Item("TxnJVNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                    Call FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                    Call FnAssignToDS3(dsOppxml, "HdrUnqID", dr.Item("HdrUnqID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "InsGrpSlNo", dr.Item("InsGrpSlNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", dr.Item("MnLdgrInsGrpID"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", dr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "Ldgr", dr.Item("Ldgr"), 1, 0)
                    Call FnAssignToDS3(dsOppxml, "TxnType", dr.Item("TxnType"), 1, 0)
                End With
                FnFormOppOBChrgLdgr = True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends one detail row for the pre-close amount to the customer DetailLdgr, from the
        ''' appropriation row drPC that FnSetToDB selected. The row takes drPC's option, GL head and
        ''' OverDueAmt, the settlement fields that FnFormDetailLdgr stored, and the cheque and
        ''' account details of rows i and j.
        ''' </summary>
        Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As Data.DataRow) As Boolean
            Try
                Dim RowsLdgr As Data.DataRow
                Dim ColnsLdgr As Data.DataColumnCollection
                Dim StrDetRows As Integer
                ' The new row's index is the current row count. It is not 0 here because
                ' FnFormDetailLdgr wrote at least one row, so FnAssignToDS3 writes into existing
                ' columns and adds none.
                StrDetRows = dsxml.Tables("DetailLdgr").Rows.Count
                RowsLdgr = dsxml.Tables("DetailLdgr").NewRow
                dsxml.Tables("DetailLdgr").Rows.Add(RowsLdgr)
                ColnsLdgr = dsxml.Tables("DetailLdgr").Columns
                With ColnsLdgr
                    Call FnAssignToDS3(dsxml, "OptnType", drPC.Item("OptnType"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "OptnTypeID", drPC.Item("OptnTypeID"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "OptnName", drPC.Item("GlHeadName"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "OptnID", drPC.Item("GLHeadId"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnType", drPC.Item("GLHeadIDCD"), 1, StrDetRows)
                    ' The sub-serial is left empty, unlike the appropriation rows, which number
                    ' from 1.
                    Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "Amount", drPC.Item("OverDueAmt"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "Narration", " ", 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, StrDetRows)
                    Call FnAssignToDS3(dsxml, "Ldgr", "LON", 1, StrDetRows)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Turns the customer DetailLdgr into FAS voucher rows, one per detail row, with branch,
        ''' product, account and currency taken from HeaderLdgr. When dblPreClose is above 0, the
        ''' last detail row is the pre-close row and is left out here: with three detail rows, the
        ''' loop covers rows 0 and 1. Each row posts its Amount as DrAmt when TxnType is "D" and as
        ''' CrAmt otherwise, with "0" on the other side.
        ''' </summary>
        Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
            Try
                Dim RowsFASPost As Data.DataRow
                Dim ColnsFASPost As Data.DataColumnCollection
                Dim intCnt As Integer
                Dim intTotRows As Integer
                Dim strFNewTxn As Integer
                If dblPreClose > 0.0 Then
                    intTotRows = dsxml.Tables("DetailLdgr").Rows.Count - 2
                Else
                    intTotRows = dsxml.Tables("DetailLdgr").Rows.Count - 1
                End If
                For intCnt = 0 To intTotRows
                    If intCnt = 0 Then
                        ' TransactionDetails is created on the first pass. FnFormDetailLdgr
                        ' guarantees at least one appropriation row, so after a successful call
                        ' FnGetPreCloseFASXml and FnGetFASOppXml find the table.
                        dsfas.Tables.Add("TransactionDetails")
                    End If
                    ' The row count before the add is the new row's index, and FnAssignToDS3 adds
                    ' columns only for index 0.
                    strFNewTxn = dsfas.Tables("TransactionDetails").Rows.Count
                    RowsFASPost = dsfas.Tables("TransactionDetails").NewRow
                    dsfas.Tables("TransactionDetails").Rows.Add(RowsFASPost)
                    ColnsFASPost = dsfas.Tables("TransactionDetails").Columns
                    With ColnsFASPost
                        Call FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "VchType", "JV", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "VchNo", "", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(intCnt).Item("OptnID"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(intCnt).Item("TxnType"), 0, strFNewTxn)
                        If dsxml.Tables("DetailLdgr").Rows(intCnt).Item("TxnType") = "D" Then
                            Call FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(intCnt).Item("Amount"), 0, strFNewTxn)
                            Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                        Else
                            Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                            Call FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(intCnt).Item("Amount"), 0, strFNewTxn)
                        End If
                        Call FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "Narration", "", 0, strFNewTxn)
                        ' While a commission is pending, the voucher for the last detail row is
                        ' marked InitFrom "INT", and all others take the header's Ldgr. When a
                        ' pre-close row exists, the loop stops before the last detail row, so no
                        ' voucher gets "INT".
                        If dblCommChrg > 0.0 And intCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                            Call FnAssignToDS3(dsfas, "InitFrom", "INT", 0, strFNewTxn)
                        Else
                            Call FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, strFNewTxn)
                        End If
                    End With
                    strFNewTxn = strFNewTxn + 1
                Next
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds the voucher row for the pre-close detail row, which is the last DetailLdgr row. Its
        ''' amount is dblPreClose, booked as debit or credit by that row's TxnType, and it goes into
        ''' the TransactionDetails table that FnGetFASXml created.
        ''' </summary>
        Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
            Try
                Dim RowsFASPost As Data.DataRow
                Dim ColnsFASPost As Data.DataColumnCollection
                Dim intTotRows As Integer
                Dim strFNewTxn As Integer
                strFNewTxn = dsfas.Tables("TransactionDetails").Rows.Count
                intTotRows = dsxml.Tables("DetailLdgr").Rows.Count - 1
                RowsFASPost = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(RowsFASPost)
                ColnsFASPost = dsfas.Tables("TransactionDetails").Columns
                With ColnsFASPost
                    Call FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchType", "JV", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchNo", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(intTotRows).Item("OptnID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(intTotRows).Item("TxnType"), 0, strFNewTxn)
                    If dsxml.Tables("DetailLdgr").Rows(intTotRows).Item("TxnType") = "D" Then
                        Call FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                    Else
                        Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, strFNewTxn)
                    End If
                    Call FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "Narration", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, strFNewTxn)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds one voucher row for contra detail row 0. Branch, product, account and currency come
        ''' from the contra header, and the row's TxnType picks the side.
        ''' </summary>
        Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
            Try
                Dim RowsFASPost As Data.DataRow
                Dim ColnsFASPost As Data.DataColumnCollection
                Dim strFNewTxn As Integer
                strFNewTxn = dsfas.Tables("TransactionDetails").Rows.Count
                RowsFASPost = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(RowsFASPost)
                ColnsFASPost = dsfas.Tables("TransactionDetails").Columns
                With ColnsFASPost
                    Call FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchType", "JV", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchNo", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, strFNewTxn)
                    If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                        Call FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                    Else
                        Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, strFNewTxn)
                    End If
                    Call FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "Narration", " ", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, strFNewTxn)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds the two commission voucher rows from table 2 rows 0 and 1 of dsComm. Each row's
        ''' TxnType picks the side: "C" posts dblCommChrg as a credit and any other value as a
        ''' debit. A reply typed "D" and "C" therefore gives 150 debit and 150 credit for a
        ''' commission of 150.
        ''' </summary>
        Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
            Try
                Dim RowsFASRec As Data.DataRow
                Dim ColnsFASRec As Data.DataColumnCollection
                'Tranx for debit

                Dim strFNewTxn As Integer
                ' Tables(0) is TransactionDetails, the only table in the set, so its count is the
                ' new row's index.
                strFNewTxn = dsfas.Tables(0).Rows.Count
                Dim dr As Data.DataRow = dsComm.Tables(2).Rows(0)
                RowsFASRec = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(RowsFASRec)
                ColnsFASRec = dsfas.Tables("TransactionDetails").Columns
                With ColnsFASRec
                    Call FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, strFNewTxn)
                    If dr.Item("TxnType") = "C" Then
                        Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, strFNewTxn)
                    Else
                        Call FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                    End If
                    Call FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, strFNewTxn)
                End With
                'Credit Txn
                strFNewTxn = dsfas.Tables(0).Rows.Count
                RowsFASRec = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(RowsFASRec)
                ColnsFASRec = dsfas.Tables("TransactionDetails").Columns
                dr = dsComm.Tables(2).Rows(1)
                With ColnsFASRec
                    Call FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, strFNewTxn)
                    If dr.Item("TxnType") = "C" Then
                        Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, strFNewTxn)
                    Else
                        Call FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                    End If
                    Call FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, strFNewTxn)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Works like FnFormCommRecpt for the other-bank charge, reading table 2 of dsOBChrg and
        ''' posting dblOBChrg.
        ''' </summary>
        Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
            Try
                Dim RowsFASRec As Data.DataRow
                Dim ColnsFASRec As Data.DataColumnCollection
                'Tranx for debit

                Dim strFNewTxn As Integer
                strFNewTxn = dsfas.Tables(0).Rows.Count
                RowsFASRec = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(RowsFASRec)
                ColnsFASRec = dsfas.Tables("TransactionDetails").Columns
                Dim dr As Data.DataRow = dsOBChrg.Tables(2).Rows(0)
                With ColnsFASRec
                    Call FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, strFNewTxn)
                    If dr.Item("TxnType") = "C" Then
                        Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, strFNewTxn)
                    Else
                        Call FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                    End If
                    Call FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, strFNewTxn)
                End With
                'Credit Txn
                strFNewTxn = dsfas.Tables(0).Rows.Count
                RowsFASRec = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(RowsFASRec)
                ColnsFASRec = dsfas.Tables("TransactionDetails").Columns
                dr = dsOBChrg.Tables(2).Rows(1)
                With ColnsFASRec
                    Call FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "AvalDt", "", 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, strFNewTxn)
                    If dr.Item("TxnType") = "C" Then
                        Call FnAssignToDS3(dsfas, "DrAmt", "0", 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, strFNewTxn)
                    Else
                        Call FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, strFNewTxn)
                        Call FnAssignToDS3(dsfas, "CrAmt", "0", 0, strFNewTxn)
                    End If
                    Call FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, strFNewTxn)
                    Call FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, strFNewTxn)
                End With
                Return True
            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Prepares a new screen. It parses the request with the schema, sets both the control
        ''' branch and the header branch from the user's branch event value, and returns status "-1"
        ''' with the rebuilt screen XML. No connection is opened.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()

            Try
                Dim dsExchng As New DataSet
                Dim StrRetRates(2) As String
                dsExchng.DataSetName = "DETAIL"
                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsExchng, StrErrMsg, _ScrXmlSchema)
                dsExchng.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                'start:added for BRD only
                dsExchng.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
                'end:added for BRD only
                StrRetRates(0) = "-1"
                StrRetRates(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsExchng, StrErrMsg)
                Return StrRetRates
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''Function for fetching list items from DB
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)

            ' Loads the cheques for the posting grid. When Multiselect is set and
            ' FnBRS_sBillsRecevdpost_Sel replies "1", each returned cheque gets an hdnaccdet cell
            ' holding its account-link rows as ITEMDET XML, and the grid XML goes into TBLCONTROL.
            ' Any other reply treats Multiselect as a list of record IDs, whose pending entries
            ' are fetched one by one and merged into one screen. The connection opened under
            ' strunqid is closed in Finally.
            Try
                Dim dsinstrupdate As New DataSet
                Dim dsinstrxml(2) As DataSet
                Dim dsuna1 As New DataSet()
                Dim dschange1 As New DataSet
                Dim dsFinalGrd As New DataSet
                Dim dtuana As New DataTable
                Dim dtusetis As New DataTable
                Dim dtbrd As New DataTable
                Dim dsFas As New DataSet
                Dim dsItemDet As DataSet
                Dim dsTDUnAuth As New DataSet

                Dim intcntr As Integer
                Dim drcurr As DataRow
                Dim curr_prdaccbrid As DataRow
                Dim strchangegrd As String
                Dim currprd As String
                Dim strCurrBrAccPrd As String
                Dim strCurrBrAccBr As String
                Dim strCurrBrAccAcct As String
                Dim stramtdtl() As String
                Dim strInstrAcLink1 As String
                Dim intcntrhdrxml As Integer
                Dim strOpEqAmt As String
                Dim intMultiRepCount As Integer
                Dim intcntr1 As Integer
                Dim intRowCnt As Integer
                Dim BRDchq As String
                Dim rowcurr As DataRow
                Dim DOccuvalue As String
                Dim strSGrpData As String
                Dim strXML As String
                Dim StrBrsXml As String
                Dim strcurrErrBrdID As String

                Dim strStatus As String
                Dim rowdetl As DataRow
                Dim row As DataRow()
                Dim strCustBnk As String
                Dim StrRet(2) As String

                StrRet(0) = "-1"

                FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)

                ' These repeat, from the event collection, what FnAssgnEvToStr read, so strunqid
                ' is built the same way before the connection opens.
                strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                'Assign to the global variables
                strunqid = strUsrID & strMnuID & strCrtdDt
                strconn = objBConfg.GetCnStr
                Call objDATxn.FuncCreateConnection(strunqid, strconn)
                ' Multiselect carries either the selection for the query or, when the query does
                ' not reply "1", an XML list of Brdid values.
                Dim BrsId As String = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")

                If BrsId <> "" Then

                    StrLclRet = objdal.FnBRS_sBillsRecevdpost_Sel(strunqid, BrsId)

                    If StrLclRet(0) = "1" Then

                        ' The reply's first table lists the cheques; Table1 holds the account-link
                        ' rows and Table2 the BRDID values matched below. Both are removed from
                        ' the set so that only the cheque table is serialised as the grid.
                        dsFas = objthedll.FnXMLToDS(StrLclRet(1), "")
                        dtbrd = dsFas.Tables(0).Copy
                        If dsFas.Tables.Contains("Table1") Then
                            dtuana = dsFas.Tables("Table1").Copy
                            dsFas.Tables.Remove("Table1")
                        End If
                        If dsFas.Tables.Contains("Table2") Then
                            dtusetis = dsFas.Tables("Table2").Copy
                            dsFas.Tables.Remove("Table2")
                        End If
                        ' The empty hdnaccdet column is filled per cheque below, and the table is
                        ' renamed ITEMDET to match the grid.
                        dsFas.Tables(0).Columns.Add("hdnaccdet")
                        dsFas.Tables(0).TableName = "ITEMDET"
                        dsuna1.Tables.Add(dtuana)
                        dsuna1.Tables(0).TableName = "ITEMDET"
                        Dim strg As String = objthedll.FnXMLInAttrFrmt(dsuna1)
                        ' Table2's rows drive the matching: each BRDID in it is compared with
                        ' every cheque.
                        dsinstrupdate.Tables.Add(dtusetis)
                        'tdldgr in grd unath
                        For intcntr = 0 To dsFas.Tables(0).Rows.Count - 1
                            For intcntr1 = 0 To dsinstrupdate.Tables(0).Rows.Count - 1
                                ' The filter keeps the account rows of this BRDID. It is applied
                                ' to the table's default view, which the copy loop below reads.
                                Dim strFilterExpr As String = "BRDID='" & dsinstrupdate.Tables(0).Rows(intcntr1)("BRDID") & "'"
                                Dim dvGrd As New DataView(dsuna1.Tables(0))
                                dvGrd.Table.DefaultView.RowFilter = strFilterExpr
                                ' Only the cheque whose BRDID equals this ID gets the rows: a
                                ' cheque of BRDID 42 with two link rows ends up with a two-row
                                ' ITEMDET in its hdnaccdet.
                                If (dsFas.Tables(0).Rows(intcntr)("BRDID_BRS_tBillsReceivDet") = dsinstrupdate.Tables(0).Rows(intcntr1)("BRDID")) Then
                                    dsItemDet = New DataSet()
                                    dsItemDet.Tables.Add("ITEMDET")
                                    For intRowCnt = 0 To dvGrd.Table.DefaultView.Count - 1
                                        Dim NewRow As DataRow
                                        NewRow = dsItemDet.Tables("ITEMDET").NewRow
                                        dsItemDet.Tables("ITEMDET").Rows.Add(NewRow)
                                        For intColName As Integer = 0 To dvGrd.Table.Columns.Count - 1
                                            ' Row index 0 adds each column on the first copied
                                            ' row, and later rows only write values.
                                            Call FnAssignToDS1(dsItemDet, dvGrd.Table.Columns(intColName).ColumnName, dvGrd.Table.DefaultView(intRowCnt)(intColName), intRowCnt)
                                        Next
                                    Next
                                    ' The cheque's account rows become attribute-form XML in its
                                    ' hdnaccdet cell, which FnSetToDB parses back into dsnew.
                                    StrBrsXml = objthedll.FnXMLInAttrFrmt(dsItemDet)
                                    dsFas.Tables(0).Rows(intcntr)("hdnaccdet") = StrBrsXml

                                End If
                            Next

                        Next

                        ' The whole cheque table, with hdnaccdet filled, is serialised as the grid
                        ' XML.
                        strXML = objthedll.FnXMLInAttrFrmt(dsFas)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strXML
                        xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = xmlstr

                    Else
                        ' Multiselect is parsed as XML here, and each of its rows names one Brdid.
                        dtusetis = objthedll.FnXMLToDS(BrsId, "").Tables(0)
                        For intcntr = 0 To dtusetis.Rows.Count - 1

                            strcurrErrBrdID = dtusetis.Rows(intcntr)("Brdid")


                            ' The pending entry is looked up by the Brdid alone. Only a "-1" reply
                            ' is merged; other replies are skipped.
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strcurrErrBrdID, StrOprBrId)


                            If StrLclRet(0) = "-1" Then

                                dsTDUnAuth = objthedll.FnXMLToDS(StrLclRet(1), "")
                                ' The stored entry is nested XML, so the first cell of the reply
                                ' is parsed again, into dsobj.
                                dsobj = objthedll.FnXMLToDS(dsTDUnAuth.Tables(0).Rows(0)(0), "")

                                If intcntr = 0 Then
                                    ' When the first ID's entry is found, dsTDUnAuth becomes a
                                    ' copy of its whole record.
                                    dsTDUnAuth = dsobj.Copy


                                Else
                                    ' For later IDs, row 0 of the fetched record's grid is written
                                    ' into a new row of the ITEMDET grid read from dsTDUnAuth's
                                    ' TBLCONTROL. Row index 1 is used, so FnAssignToDS1 adds no
                                    ' columns, and the grid must already have every fetched column
                                    ' name.
                                    strchangegrd = dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                                    dschange1 = objthedll.FnXMLToDS(strchangegrd, "")
                                    strSGrpData = dsTDUnAuth.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                                    dsFinalGrd = objthedll.FnXMLToDS(strSGrpData, "")
                                    rowcurr = dsFinalGrd.Tables("ITEMDET").NewRow
                                    dsFinalGrd.Tables("ITEMDET").Rows.Add(rowcurr)
                                    For intColName As Integer = 0 To dschange1.Tables(0).Columns.Count - 1
                                        Call FnAssignToDS1(dsFinalGrd, dschange1.Tables(0).Columns(intColName).ColumnName, dschange1.Tables(0).Rows(0)(intColName), 1)

                                    Next

                                    strSGrpData = objthedll.FnDSToXML(dsFinalGrd)

                                    dsTDUnAuth.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strSGrpData

                                End If
                            End If

                        Next

                        ' When no reply was "-1", dsTDUnAuth still has no tables and the reply
                        ' falls back to dsobj.
                        xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, If(dsTDUnAuth.Tables.Count = 0, dsobj, dsTDUnAuth), StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = xmlstr

                    End If

                Else
                    ' Without Multiselect, the screen is returned as received, with status "-1".
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr

                End If

                Return StrRet
            Catch Exp As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

        ''' <summary>
        ''' Returns the list items for strPurpose as XML after FuncInitComp. The lookup runs under
        ''' strunqid as an earlier call on this instance set it.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim dsResult As New DataSet
                objsys.FuncInitComp()
                dsResult = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
                Return objthedll.FnDSToXML(dsResult)

            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

        ''' <summary>
        ''' Adds a string column to table 0 and writes the value into every row. An empty value
        ''' leaves the new column null in all rows.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                For intcnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(intcnt).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one value into table 0 at RowID, adding the column only when RowID is 0. Row 0
        ''' must therefore be filled first with every column, because a later row naming a new
        ''' column raises an exception. The value parameter is a String, so a DBNull item raises
        ''' InvalidCastException when it is passed in.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
            Try
                If RowID = 0 Then
                    DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
            Catch exp As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' TableRow is a table index, not a row: the value goes into row 0 of that table as a new
        ''' string column. Each name can be used only once per table, because adding an existing
        ''' column name raises DuplicateNameException.
        ''' </summary>
        Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
            Try
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch exp As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes into table TableRow at row RowNo, adding the column only when RowNo is 0. Callers
        ''' fill row 0 first and pass the row's index for later rows.
        ''' </summary>
        Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
            Try
                If RowNo = 0 Then
                    DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
            Catch exp As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Sets strTxnID to the next transaction ID for strPurp at the user's branch and business
        ''' date. FuncGetTxnID proposes a value, and FuncSetTxnID records it and returns the ID to
        ''' use. If either reply is not "-1", strTxnID keeps its old value. Both replies land in the
        ''' StrRet field.
        ''' </summary>
        Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
            Try
                StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
                If StrRet(0) = "-1" Then
                    StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                    If StrRet(0) = "-1" Then
                        strTxnID = StrRet(1)
                    End If
                End If
            Catch exp As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Returns the next sequence value for strPurpose and the branch. GetNextValue proposes a
        ''' Value and SetNextValue records it. When SetNextValue reports Changed other than "0", its
        ''' own Value is returned instead, so a proposed 105 with Changed "1" and Value 106 yields
        ''' 106. When the first reply has no table or row, the function returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim dsTemp As New DataSet
            Dim dsTempSet As DataSet
            Try
                dsTemp = New DataSet
                dsTempSet = New DataSet
                Dim AutoNumGen As String
                With objseq
                    dsTemp = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    'Set new value for Txn
                    If dsTemp.Tables.Count > 0 Then
                        If dsTemp.Tables(0).Rows.Count > 0 Then
                            AutoNumGen = dsTemp.Tables(0).Rows(0).Item("Value")
                            dsTempSet = objTdll.FnXMLToDS(.SetNextValue(strUnqID, AutoNumGen, strPurpose, "", strBrID), "")
                            If dsTempSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                AutoNumGen = dsTempSet.Tables(0).Rows(0).Item("Value")
                            End If
                            Return AutoNumGen
                        End If
                    End If
                    Return Nothing
                End With
            Catch exp As Exception
                Throw
            Finally

            End Try
        End Function

        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property

        'Fn to assign caption value and gl id 
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            ' Parses the request into a new dataset for the caller and into the event table, then
            ' fills the session fields: screen, user, mode, menu, timestamp, business date,
            ' language and branch. strunqid is built from user, menu and timestamp, so calls with
            ' the same three values share one connection key. strScrMVal and strPKID come from the
            ' screen's first table and from TBLCONTROLDEF, which must each have a row.
            Dim dsevent As New DataSet
            ' DS is ByRef, so the caller's dataset is replaced rather than filled.
            DS = New DataSet
            Call objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' The same request is parsed again to get its event table, whose row 0 supplies the
            ' IDs below.
            Call objxmlmsg.FuncGetXMLString(strXML, dsevent, DS, StrErrMsg)
            strScrID = CStr(dsevent.Tables(0).Rows(0).Item("evScrId"))
            strUsrID = CStr(dsevent.Tables(0).Rows(0).Item("evUsrId"))
            strmode = CStr(dsevent.Tables(0).Rows(0).Item("evOprtnTag"))
            strMnuID = CStr(dsevent.Tables(0).Rows(0).Item("evMnuId"))
            strCrtdDt = CStr(dsevent.Tables(0).Rows(0).Item("evDateTime"))
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The first table's name is kept as strTblName and used to read the key fields for
            ' strScrMVal.
            strTblName = DS.Tables(0).TableName
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objBConfg.GetCnStr
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables(strTblName).Rows(0).Item("InstrDepDt")
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        End Function
        ''' <summary>
        ''' Adds a DetailLdgr holding one row for the operation's main head, taken from
        ''' Fn_SAM_sSelOprsOptions for the header's OprID and "BCHK", with the account row's full
        ''' realised amount. Each row flagged MainHead "Y" is written through FnAssignToDS2, which
        ''' adds its columns, so a second such row raises an exception and the Catch returns False.
        ''' A lookup other than "-1", or no main head, returns False without listing the cheque.
        ''' </summary>
        Private Function FnFormDetailLdgr2(ByRef dsxml As DataSet) As Boolean
            Try
                Dim Rows As Data.DataRow
                Dim Colns As Data.DataColumnCollection
                Dim intLoop As Integer
                dsxml.Tables.Add("DetailLdgr")
                Rows = dsxml.Tables("DetailLdgr").NewRow
                dsxml.Tables("DetailLdgr").Rows.Add((Rows))
                Colns = dsxml.Tables("DetailLdgr").Columns
                Dim dsGLHead As New DataSet
                StrRet = objBnkSys.Fn_SAM_sSelOprsOptions(strunqid, dsxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK")
                If StrRet(0) = "-1" Then
                    dsGLHead = objTdll.FnXMLToDS(StrRet(1), "")
                    For intLoop = 0 To dsGLHead.Tables(0).Rows.Count - 1
                        If dsGLHead.Tables(0).Rows(intLoop).Item("MainHead") = "Y" Then
                            With Colns

                                Call FnAssignToDS2(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                                Call FnAssignToDS2(dsxml, "OptnType", dsGLHead.Tables(0).Rows(intLoop).Item("OptnType"), 1)
                                Call FnAssignToDS2(dsxml, "OptnTypeID", dsGLHead.Tables(0).Rows(intLoop).Item("OptnTypeID"), 1)
                                Call FnAssignToDS2(dsxml, "OptnName", dsGLHead.Tables(0).Rows(intLoop).Item("GlHeadName"), 1)
                                Call FnAssignToDS2(dsxml, "OptnID", dsGLHead.Tables(0).Rows(intLoop).Item("GLHeadId"), 1)
                                Call FnAssignToDS2(dsxml, "SetlmntID", dsGLHead.Tables(0).Rows(intLoop).Item("SetlmntOptnID"), 1)
                                Call FnAssignToDS2(dsxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(intLoop).Item("SetlmntOptnName"), 1)

                                Call FnAssignToDS2(dsxml, "Amount", dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), 1)
                                Call FnAssignToDS2(dsxml, "TxnID", strTxnID, 1)
                                Call FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 1)
                                Call FnAssignToDS2(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                                Call FnAssignToDS2(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                                Call FnAssignToDS2(dsxml, "TxnPrdID", strTxnPrdID, 1)
                                Call FnAssignToDS2(dsxml, "TxnACNo", strTxnPrdID, 1)
                                Call FnAssignToDS2(dsxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1)
                                Call FnAssignToDS2(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                                Call FnAssignToDS2(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1)
                                Call FnAssignToDS2(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                                Call FnAssignToDS2(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                                Call FnAssignToDS2(dsxml, "TxnInFavourof", " ", 1)
                                Call FnAssignToDS2(dsxml, "ValueDt", strInputDate, 1)
                                Call FnAssignToDS2(dsxml, "AvailDt", strInputDate, 1)
                                Call FnAssignToDS2(dsxml, "Narration", " ", 1)
                                Call FnAssignToDS2(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                                Call FnAssignToDS2(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                                Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 1)
                                Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 1)
                                Call FnAssignToDS2(dsxml, "InsGrpSlNo", 1, 1)
                                Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 1)
                                Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 1)
                                'Changed 20060717 to make it dyn instead of Sav Acct
                                Call FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1)
                                Call FnAssignToDS2(dsxml, "TxnType", dsGLHead.Tables(0).Rows(intLoop).Item("GlHeadIdCD"), 1)
                            End With
                            FnFormDetailLdgr2 = True
                        End If
                    Next
                    If FnFormDetailLdgr2 = True Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Builds contra detail rows from the appropriation of the account row's full realised
        ''' amount. The GL head comes from the first customer detail row's contra operation,
        ''' settlement and product, and each part above 0 becomes one row with InsGrpSlNo j and Ldgr
        ''' strPrdType. A lookup other than "-1" leaves the If without a Return, so the function
        ''' yields False, the Boolean default, and lists nothing.
        ''' </summary>
        Private Function FnFormOppDetailLedger2(ByRef dsOppxml As DataSet) As Boolean
            Try
                Dim dsOppGLHead As New DataSet
                Dim dsODAmt As New DataSet
                Dim RowsOppDetLdgr As Data.DataRow
                Dim ColnsOppDetLdgr As Data.DataColumnCollection
                Dim g As Integer
                Dim intRows As Integer
                Dim strGLHeadName As String
                Dim strGLHeadID As String
                Dim strODAmtXML As String
                Dim strContraOprID As String
                Dim dblODAmt As Double
                Dim strOptnTypeID As String
                Dim strOptnType As String
                Dim StrRet(2) As String

                StrRet = objdal.FnGetGLHeadDetl(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("ContraOprtnID"), dsxml.Tables("DetailLdgr").Rows(0).Item("SetlmntID"), dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
                If StrRet(0) = "-1" Then
                    dsOppGLHead = objTdll.FnXMLToDS(StrRet(1), "")
                    dsOppxml.Tables.Add("DetailLdgr")

                    strODAmtXML = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))

                    dsODAmt = objTdll.FnXMLToDS(strODAmtXML, "")

                    For g = 0 To dsODAmt.Tables(0).Rows.Count - 1

                        dblODAmt = dsODAmt.Tables(0).Rows(g).Item("OptnAmt")


                        If dblODAmt > 0 Then
                            'To populate main head of Operation
                            strOptnTypeID = dsODAmt.Tables(0).Rows(g).Item("OptnTypeID")
                            strOptnType = dsODAmt.Tables(0).Rows(g).Item("OptnType")
                            strGLHeadName = dsODAmt.Tables(0).Rows(g).Item("GLHeadName")
                            strGLHeadID = dsODAmt.Tables(0).Rows(g).Item("GLHeadID")
                            strContraOprID = dsnew.Tables(0).Rows(j).Item("OprtnId")
                            RowsOppDetLdgr = dsOppxml.Tables("DetailLdgr").NewRow
                            dsOppxml.Tables("DetailLdgr").Rows.Add(RowsOppDetLdgr)
                            ColnsOppDetLdgr = dsOppxml.Tables("DetailLdgr").Columns
                            With ColnsOppDetLdgr
                                ' TxnIDSubSlNo is the row count after the add, so rows number from
                                ' 1. intRows starts at 0, so the first row adds the columns.
                                Call FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", dsOppxml.Tables("DetailLdgr").Rows.Count, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "OptnType", strOptnType, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "OptnTypeID", strOptnTypeID, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "OptnName", strGLHeadName, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "OptnID", strGLHeadID, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "SetlmntID", dsOppGLHead.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "SetlmntOptnName", dsOppGLHead.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "Amount", dblODAmt, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnID", strTxnID, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "FASTxnID", strInsGrpID, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt).Item("JVNo"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, intRows)

                                Call FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "Narration", " ", 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "HdrUnqID", 2, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "InsGrpSlNo", j, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1, intRows)
                                Call FnAssignToDS3(dsOppxml, "Ldgr", strPrdType, 1, intRows)

                                Call FnAssignToDS3(dsOppxml, "TxnType", dsOppGLHead.Tables(0).Rows(0).Item("GlHeadIdCD"), 1, intRows)
                            End With
                            intRows = intRows + 1
                        End If

                    Next
                    If intRows > 0 Then
                        Return True
                    Else
                        Call ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                End If

            Catch exp As Exception
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
    End Class
End Namespace
