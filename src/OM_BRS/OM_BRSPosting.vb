' Posts the instruments chosen on a screen to the ledgers, with one database transaction for the
' whole batch. FnCallFrmUIEvent turns the chosen list into grid XML in which each grid row carries
' its own account rows in hdnaccdet. FnSetToDB, in mode E, unpacks that grid into ds (instruments)
' and dsnew (account rows). For the account rows of each instrument it builds a debit ledger with
' appropriation and pre-close rows, an opposite ledger, FAS vouchers and any commission and
' other-bank charge entries, then validates and inserts them and updates the instrument status.
' The builder functions take no row arguments: they read the class-level counters i, j and
' IntHdrCnt, the shared datasets dsxml, dsOppxml and dsfas and the amount fields, so they depend
' on being called in FnSetToDB's order, with ProcClearDS emptying those datasets between account
' rows. A builder that fails adds the instrument number to StrInstrNo through ProcFailedInstrNo,
' and that list is reported as message P037.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Math
Imports System.DateTime
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess
Imports WELNONO.BL_BRS
Imports WELNONO.DAL_LOANS
Imports WELNONO.DAL_WELNONO.clsWELNONO

#End Region
Namespace OM_BRS
Partial Public Class OM_BRSPosting


#Region "Variable Declaration"
    ''' <summary>
    ''' Message XML that FuncAppendMessage adds to and FuncSetXMLString puts into the screens sent
    ''' back; it starts as an empty ERRMSG element. FnSetToDB replaces its whole content with the
    ''' validator's message or the insert's message on those paths, so messages gathered before are
    ''' dropped there.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Holds the P037 resource text, which FnAssgnMsgParam then fills with the comma-separated
    ''' failed numbers before it is appended to StrErrMsg.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema set through the ScrXmlSchema property; it goes to FuncGetXMLString when
    ''' requests are parsed, to objbl before the status check and to the business-rule validator
    ''' before each insert.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String

    ''' <summary>
    ''' strunqid is user ID, menu ID and request time stamp joined with no separator, e.g. U1,
    ''' BRSMPost and T1 give "U1BRSMPostT1". objDATxn keeps the connection and transaction under
    ''' this key, and the class passes it to its data calls.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Shared result array: element 0 is a status code and element 1 usually XML. FnFetchFrmDB,
    ''' FnCallFrmUIEvent, FnRtnTxnID, the opposite-detail builders and the product-category lookup
    ''' in FnSetToDB all overwrite it, so a value left in it by one of them does not survive a call
    ''' to another.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    ''' <summary>
    ''' StrLclRet is what FnSetToDB returns: element 0 the outcome, element 1 the screen XML with
    ''' messages. It also carries the status check in FnFetchFrmDB and the list query result in
    ''' FnCallFrmUIEvent.
    ''' </summary>
    Dim StrLclRet(2) As String, strchanges As String
    ''' <summary>
    ''' strmode comes from evOprtnTag: FnFetchFrmDB acts on "N" and FnSetToDB on "E", and other
    ''' values pass through both with no work. strCrtdDt is evDateTime, written as created and
    ''' approved date in every ledger header.
    ''' </summary>
    Dim strmode, strCrtdDt As String
    ''' <summary>
    ''' strScrMVal is the lookup key for unauthorised records, built as
    ''' BrID|BRSPrdId|BRSAcctID|InstrDepDt from the screen's first table, e.g. "B1|P1|A9|D1";
    ''' FnCallFrmUIEvent sets it to a single Brdid instead.
    ''' </summary>
    Dim strScrChangXML, strScrMVal, strScrID, strUsrID, strPKID As String
    ''' <summary>
    ''' StrOprBrId is the operator branch from evBrId; transaction IDs and the per-instrument group
    ''' number are issued under it, and every ITEMDET row carries it as BrID.
    ''' </summary>
    Dim strTblName As String, StrOprBrId As String
    Dim strlang As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    ''' <summary>
    ''' colnEntVar holds the environment values parsed from each request (evBrId, evUsrId and the
    ''' like); FnRtnEntColValue reads them by name, and FuncSetXMLString gets them back when replies
    ''' are built.
    ''' </summary>
    Dim colnEntVar(), colparam, colParamName, colln As Collection
    ''' <summary>
    ''' Each name gets its own DataSet once per instance, reused across calls. ds holds one row per
    ''' selected instrument and dsnew the account rows of all of them; dsxml, dsOppxml and dsfas
    ''' hold the debit ledger, opposite ledger and FAS vouchers of the account row being posted.
    ''' ProcClearDS empties them between rows and in FnSetToDB's Finally.
    ''' </summary>
    Dim objds, dsnew, dsobj, ds, dsxml, dsOppxml, dsfas, dsfas2 As New DataSet
    ''' <summary>
    ''' Replies of FnFrameBRSComm, kept between the builder that fetches them and the two builders
    ''' that read row 1 and table 2 from them; they are not cleared, so each new charge replaces the
    ''' reference.
    ''' </summary>
    Dim dsComm, dsOBChrg As DataSet
    Dim blnTxnFlag As Boolean
    ''' <summary>
    ''' Class-level loop counters. FnSetToDB's loops run on i (instruments) and j (account rows),
    ''' and the builders read ds row i and dsnew row j through them, so a builder reads whatever
    ''' rows the counters last pointed to. FnCallFrmUIEvent declares its own i, j and k.
    ''' </summary>
    Dim i, k, j As Integer
    ''' <summary>
    ''' strInputDate is the screen's InstrDepDt and becomes the value date of every voucher;
    ''' strTxnPrdID, strTxnAcctID and strTxnBrID are the screen's product, account and branch, which
    ''' the opposite ledger posts to. strTxnID is the ID last issued by FnRtnTxnID and strInsGrpID
    ''' the group number of the instrument in progress.
    ''' </summary>
    Dim strBusnDt, strInputDate, strTxnPrdID, strTxnAcctID, strPrdType, InstrNo, strTxnBrID, strTxnID, strInsGrpID As String
    ''' <summary>
    ''' Result of FnInsertInstLdgrEntry: element 0 "-1" marks an accepted posting, and elements 1
    ''' and 2 are the parameters of messages P023 and P042.
    ''' </summary>
    Dim StrRtnILP(4) As String
    ''' <summary>
    ''' Comma-separated numbers of failed instruments for the P037 message. FnSetToDB clears it
    ''' when it starts.
    ''' </summary>
    Private StrInstrNo As String = ""
    ''' <summary>
    ''' Copy of the instrument counter i, set at the start of each instrument; the detail,
    ''' commission and other-bank builders index ds with it while the header, opposite and pre-close
    ''' builders use i, and both point at the same row.
    ''' </summary>
    Dim IntHdrCnt As Long
    ''' <summary>
    ''' Raised by FnFormDetailLdgr and FnFormOppDetailLedger and never set back to zero in this
    ''' class, so a debit detail and its opposite take consecutive numbers across the instance's
    ''' life: 1 and 2 for the first account row, 3 and 4 for the next.
    ''' </summary>
    Dim InsGrpSlNo As Long
    ''' <summary>
    ''' dblCommChrg and dblOBChrg are the instrument's commission and other-bank charge from the
    ''' grid, zeroed once posted; dblAcctRealzAmt is the current account row's realised amount;
    ''' dblPreClose is the amount of the pre-close row when one is posted, otherwise 0.
    ''' </summary>
    Dim dblCommChrg, dblOBChrg, dblPreClose, dblAcctRealzAmt As Double
    ''' <summary>
    ''' Holds the text of the grid's WaiveOthBnkChrg column; the other-bank charge is posted when it
    ''' equals "Y".
    ''' </summary>
    Dim blnWaiveOBChrg As String
    ''' <summary>
    ''' StrHdrXML and StrOppXML gather the debit and opposite Ledger elements of one account row,
    ''' StrXMLPost joins them and StrFASPost holds the vouchers. SetlmntID and SetlmntOptnName are
    ''' set by FnFormDetailLdgr and reused by FnFormPreCloseChrgDet for the pre-close row.
    ''' </summary>
    Dim StrXMLPost, StrFASPost, StrHdrXML, StrOppXML, SetlmntID, SetlmntOptnName As String

#End Region

#Region "Objects"
    ''' <summary>
    ''' Data calls of this class: FnGetODAmt, FnGetGLHeadDetl, FnSAM_sGetPrdCatgy, FnFrameBRSComm,
    ''' FnBRS_sUpdInstrStatus and FnBRS_sBillsRecevdpost_Sel.
    ''' </summary>
    Private objdal As New DAL_BRSPosting
    Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Holds connections and transactions by strunqid; each connection opened in this class is
    ''' closed in a Finally block of the method that opened it.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' objthedll and objTdll are two StrManip instances used alike, for XML-to-DataSet conversion,
    ''' attribute-format XML and resource text.
    ''' </summary>
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objbl As New BL_BRSPosting
    Private objBnkSys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Writes the ledger, FAS and ITEMDET XML of one account row in FnSetToDB.
    ''' </summary>
    Private objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Sequence source for the per-instrument group number in FnSetAutoNum.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Charge calculator; FnSetToDB and FnAppendAdjChrgs both call FnChrgRoutine for the same
    ''' charge row.
    ''' </summary>
    Private ObjChrgCal As New clsDmdChrgCalc
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-rule check run on each account row's Ledger XML before it is inserted.
    ''' </summary>
    Private objBRVld As New BRValidation.ClsBRValidation
#End Region
#Region "Function FnFetchFrmDB"
    ''' <summary>
    ''' Returns status and screen XML for a load request. Only mode "N" does work: it checks the
    ''' screen's status through objbl, then looks for an unauthorised record under strScrMVal and
    ''' returns that record's screen when one exists.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsobjresult, dsscreenresult, dsXMLDet, dsresult As New DataSet
            Dim strAcctID, strStatus As String
            Dim dtt As DataTable
            Dim i1 As Integer, TotalRows As Integer
            ' Runs first because it replaces dsobj and sets strmode, strunqid, strScrMVal and the
            ' other request fields the rest of the method reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            strconn = objBConfg.GetCnStr
            ' The connection is opened before the mode test, so Finally closes it on every path,
            ' including the early Return and a rethrown exception.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Other modes skip the block and return StrRet as the last method that used it left
            ' it.
            Select Case strmode
                Case Is = "N"
                    Dim dsCRules, dsDefVal As New DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' The screen XML handed to FnchkStat is rebuilt from the parsed request
                    ' together with the current messages.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)


                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    ' Any status other than "1" stops the load: V002 is appended with the returned
                    ' code after the word CODE, and the array goes back with element 0 forced to
                    ' "1" and element 1 the request's screen.
                    If Not (StrLclRet(0) = "1") Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002") & "CODE" & StrLclRet(1))
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim dsmn As New DataSet

                    ' Looks up a pending record for this menu under the screen key and the
                    ' operator branch.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                    ' Status "6" appends P010 read in en-US rather than strlang; element 0 stays
                    ' "6" and the request's screen goes back.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ElseIf Not (StrRet(0) = "0") Then
                        ' The reply's first cell is itself screen XML, so it is parsed a second
                        ' time to reach the stored screen.
                        dsscreenresult = objthedll.FnXMLToDS(StrRet(1))
                        dsXMLDet = objthedll.FnXMLToDS(dsscreenresult.Tables(0).Rows(0).Item(0))

                        ' A stored screen with rows is returned instead of the request's; with no
                        ' rows StrRet keeps the lookup's status and raw reply.
                        If dsXMLDet.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsXMLDet, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' Status "0" means the lookup found nothing: the request's screen goes
                        ' back with status "-1".
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
            End Select

            Return StrRet

        Catch ex As Exception
            ' Rethrows with the original stack trace; no message is added.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
#End Region
#Region "Function FnSetToDB"
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

    End Function
    ''' <summary>
    ''' Posts the grid's instruments in mode E. Element 0 of the result is "-1" after a commit, "0"
    ''' after a rollback, or the validator's status when a row fails validation; element 1 is the
    ''' screen XML with the messages.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsGrdXml, dsdet As New DataSet
            Dim strsign As String = "-1"
            Dim dsChrgDet, dsAcctPrecXml As New DataSet
            Dim dtpostsel As DataTable
            Dim precnt As Integer
            Dim StrChrgs, strchng, lclId, strMsg As String
            Dim blnChng, blnPreClose As Boolean
            Dim dcCol As DataColumnCollection
            Dim IntBrdP_BRS_tBillsReceivDet As Integer
            Dim drow As DataRow
            Dim dsPrecloseChrg As DataSet
            Dim intBrdPID_BRS_tBillsReceivDet, intRow As Integer
            Dim str, strAccdet, accdet, strOpMsgVal, strOprType, strAcctXml As String
            Dim strODAmt, strDpFASTxnID As String
            Dim dtr As DataRow
            Dim strBRID_BRS_tInstrAcctLink, strBRDID_BRS_tBillsReceivDet As String
            Dim strBRLdgr, strOpMsgVal1 As String

            ' Parsing comes first; it sets strmode, strunqid, the business date and the user and
            ' branch fields that the builders write into every ledger.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' For the BRSMPost menu the table name is overridden here, after FnAssgnEvToStr has
            ' already built strScrMVal from the first table.
            If strMnuID = "BRSMPost" Then strTblName = "BRS_tBillsReceivDet"
            ' These screen values hold for the whole batch; a DBNull in any of them raises on the
            ' conversion to String.
            strInputDate = dsobj.Tables(0).Rows(0).Item("InstrDepDt")
            strTxnPrdID = dsobj.Tables(0).Rows(0).Item("BRSPrdID")
            strTxnAcctID = dsobj.Tables(0).Rows(0).Item("BRSAcctID")
            strTxnBrID = dsobj.Tables(0).Rows(0).Item("BrID")

            strconn = objBConfg.GetCnStr
            ' Opened before the mode test, so Finally closes it even when strmode is not "E".
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The insert result and the failed list of an earlier call on this object are not
            ' this call's.
            ReDim StrRtnILP(4)
            StrInstrNo = ""

            ' Any mode other than E goes straight to the message step below with an empty failed
            ' list, and so blanks the screen fields.
            Select Case strmode
                Case "E"
                    Dim strRtnMessage(2) As String

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' Grid XML written by FnCallFrmUIEvent: one row per chosen instrument, whose
                    ' hdnaccdet column holds that instrument's account rows as ITEMDET XML.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml")
                    dsGrdXml = objthedll.FnXMLToDS(strxml)
                    ' A copy is taken because a DataTable that belongs to dsGrdXml cannot be added
                    ' to ds; Tables.Add would raise.
                    dtpostsel = dsGrdXml.Tables(0).Copy

                    ' Everything below reads the instruments as ds.Tables(0), which is this copy
                    ' when ds starts empty, as the previous call's Finally leaves it.
                    ds.Tables.Add(dtpostsel)

                    'UIX code to store all the intrest list with the ITEMDET table
                    If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                        ' The column is removed from ds's copy only; dsGrdXml keeps it for the
                        ' reads in the loop.
                        ds.Tables(0).Columns.Remove("hdnaccdet")

                        For i = 0 To dsGrdXml.Tables(0).Rows.Count - 1
                            strAccdet = dsGrdXml.Tables(0).Rows(i).Item("hdnaccdet")
                            dsdet = objthedll.FnXMLToDS(strAccdet)
                            If i = 0 Then
                                ' The first instrument's account set becomes dsnew whole, with its
                                ' columns and table name.
                                dsnew = dsdet.Copy
                            Else
                                For k = 0 To dsdet.Tables(0).Rows.Count - 1
                                    ' str is the index the appended row will have, e.g. 2 when the
                                    ' first instrument brought two rows. Since it is above 0,
                                    ' FnAssignToDS1 adds no columns, and value j of the later set
                                    ' is written under dsnew's column j, so the account XML of all
                                    ' instruments must list its columns in the same order.
                                    str = dsnew.Tables(0).Rows.Count
                                    Dim row As DataRow = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(row)
                                    For j = 0 To dsdet.Tables(0).Columns.Count - 1
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, dsdet.Tables(0).Rows(k).Item(j), str)
                                    Next
                                Next
                            End If

                        Next
                    End If

                    blnChng = False
                    blnPreClose = False
                    StrXMLPost = ""
                    StrFASPost = ""

                    ' One ReadCommitted transaction covers the whole batch; the step after both
                    ' loops commits or rolls back all of it.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    For i = 0 To ds.Tables(0).Rows.Count - 1

                        ' Builders index ds by IntHdrCnt as well as by i; both name this
                        ' instrument.
                        IntHdrCnt = i
                        ' One group number per instrument, written as FASTxnID and InsGrpID on its
                        ' ledgers and ITEMDET rows. FnSetAutoNum yields Nothing when the sequence
                        ' gives no row.
                        strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)


                        ' Unlike the two charges below, CommAmt is read with no null check: a
                        ' DBNull raises, and the Catch rolls back the batch and rethrows.
                        dblCommChrg = ds.Tables(0).Rows(i)("CommAmt")

                        ' These two fields are reset per row and stay empty or zero when the column
                        ' is absent or null.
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

                        StrHdrXML = ""
                        StrOppXML = ""
                        StrXMLPost = ""
                        StrFASPost = ""
                        accdet = ""
                        ' A builder that failed for the previous instrument left its account
                        ' loop before the resets at the end of the row. They are done here, so
                        ' this instrument starts with empty ledger and voucher sets and with no
                        ' pre-close or appropriation left over.
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                        ProcClearDS(dsfas)
                        dblPreClose = 0
                        blnPreClose = False
                        strODAmt = ""

                        ' The inner loop walks the account rows of all instruments, not only this
                        ' one's; the BRDID test below picks the rows that belong here.
                        For j = 0 To dsnew.Tables(0).Rows.Count - 1
                            strBRID_BRS_tInstrAcctLink = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                            strBRDID_BRS_tBillsReceivDet = ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet")
                            ' InstrNo is set before any builder runs, so a failing builder records
                            ' this instrument's number.
                            InstrNo = ds.Tables(0).Rows(i).Item("InstrNo")
                            strOprType = dsnew.Tables(0).Rows(j).Item("OprtnId")
                            intBrdPID_BRS_tBillsReceivDet = ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet")
                            IntBrdP_BRS_tBillsReceivDet = dsnew.Tables(0).Rows(j).Item("BRDID")
                            ' A DBNull in BRDID or AcctRealzAmt of any account row raises here,
                            ' even on rows of other instruments, and ends the batch in the Catch.
                            dblAcctRealzAmt = dsnew.Tables(0).Rows(j).Item("AcctRealzAmt")
                            ' True only for the current instrument's account rows. ProcFailedInstrNo
                            ' clears it, and the posting block below runs only while it stays True.
                            blnTxnFlag = (intBrdPID_BRS_tBillsReceivDet = IntBrdP_BRS_tBillsReceivDet)
                            ' Only account rows whose BRDID equals this instrument's are built;
                            ' e.g. instrument 7 with dsnew rows for 7, 9 and 7 builds rows 0 and
                            ' 2.
                            If intBrdPID_BRS_tBillsReceivDet = IntBrdP_BRS_tBillsReceivDet Then

                                ' Issues the debit side's transaction ID under the purpose PrdType
                                ' followed by TXN, e.g. PrdType X gives XTXN. If either sequence
                                ' call returns another status, strTxnID keeps its earlier value.
                                FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN")
                                '' To form the Debit Ledger
                                '''''''''''''''''''''''''

                                If FnFormHeaderLdgr(dsxml) = False Then Exit For
                                ' Charges for this account row under operation type BCHK. An empty
                                ' reply leaves dsChrgDet empty.
                                StrChrgs = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprType, "BCHK", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("AcctID"), strBusnDt)
                                ' A non-empty reply is parsed as charge rows with PrdChrgID, Amt
                                ' and period columns.
                                If Not (StrChrgs = "") Then
                                    dsChrgDet = objTdll.FnXMLToDS(StrChrgs)
                                Else
                                    dsChrgDet = New DataSet
                                End If

                                ' With no charge rows dblPreClose stays 0, strODAmt stays empty
                                ' and the Ledger element below carries no appropriation XML.
                                If dsChrgDet.Tables.Count > 0 Then
                                    If dsChrgDet.Tables(0).Rows.Count > 0 Then
                                        For precnt = 0 To dsChrgDet.Tables(0).Rows.Count - 1
                                            ' Each charge is computed here and again inside
                                            ' FnAppendAdjChrgs. dblPreClose takes the current
                                            ' charge's amount until the option '15' scan below
                                            ' replaces it.
                                            dsPrecloseChrg = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j).Item("PrdID"), _
                                                dsChrgDet.Tables(0).Rows(precnt).Item("PrdChrgID"), _
                                                dsChrgDet.Tables(0).Rows(precnt).Item("Amt"), _
                                                dsChrgDet.Tables(0).Rows(precnt).Item("Yrs"), _
                                                dsChrgDet.Tables(0).Rows(precnt).Item("Mnths"), _
                                                dsChrgDet.Tables(0).Rows(precnt).Item("Days"), _
                                                dsChrgDet.Tables(0).Rows(precnt).Item("CalcDays"))
                                            dblPreClose = dsPrecloseChrg.Tables(0).Rows(0).Item("ChrgAmt")

                                            ' The appropriation is requested once, on the realised
                                            ' amount less the first charge, e.g. 10,000 − 250 =
                                            ' 9,750; FnAppendAdjChrgs then adds each charge into
                                            ' the matching option row of strODAmt, passed ByRef.
                                            If precnt = 0 Then strODAmt = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), (dblAcctRealzAmt - dblPreClose), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(i).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                                            'XML Format Conversion of RecOpr with AcctLink for Integration Purpose
                                            dsAcctPrecXml = FnAppendAdjChrgs(strunqid, dsChrgDet, precnt, dsnew.Tables(0).Rows(j).Item("PrdID"), strODAmt)
                                            ' Only the calculation's result is cleared;
                                            ' dsAcctPrecXml is replaced by the next
                                            ' FnAppendAdjChrgs call.
                                            ProcClearDS(dsPrecloseChrg)
                                        Next
                                        ' Renamed so the XML built from it has root Apprptn and
                                        ' rows ApprRec; this is the appropriation XML placed in
                                        ' the Ledger element.
                                        dsAcctPrecXml.DataSetName = "Apprptn"
                                        dsAcctPrecXml.Tables(0).TableName = "ApprRec"
                                        strODAmt = objthedll.FnXMLInAttrFrmt(dsAcctPrecXml)
                                        For intRow = 0 To dsAcctPrecXml.Tables(0).Rows.Count - 1
                                            ' The first option-15 row with a positive OverDueAmt
                                            ' becomes the pre-close row, and dtr keeps it for
                                            ' FnFormPreCloseChrgDet; e.g. OverDueAmt 250 sets
                                            ' dblPreClose to 250. A 15 row with 0 is passed over
                                            ' and the scan goes on.
                                            If dsAcctPrecXml.Tables(0).Rows(intRow).Item("OptnTypeID") = "15" Then
                                                dtr = dsAcctPrecXml.Tables(0).Rows(intRow)
                                                dblPreClose = dtr.Item("OverDueAmt")
                                                If dblPreClose > 0 Then
                                                    blnPreClose = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        ' With no such row no pre-close row is posted, so no charge is
                                        ' held back from the realised amount or its vouchers.
                                        If blnPreClose = False Then dblPreClose = 0
                                        ' The table is only detached from the dataset, so dtr
                                        ' keeps its row and values for FnFormPreCloseChrgDet.
                                        ProcClearDS(dsAcctPrecXml)
                                    End If
                                End If

                                ' FnFormDetailLdgr asks for the appropriation again on the
                                ' realised amount less dblPreClose, so dblPreClose has to be final
                                ' before it runs.
                                If FnFormDetailLdgr(dsxml) = False Then Exit For
                                If blnPreClose = True Then
                                    ' The pre-close row is appended after the option rows;
                                    ' FnGetFASXml and FnGetPreCloseFASXml rely on it being last.
                                    If FnFormPreCloseChrgDet(dsxml, dtr) = False Then Exit For
                                End If

                                strAcctXml = objthedll.FnXMLInAttrFrmt(dsxml)
                                ' Each Ledger element carries the debit header and detail XML
                                ' followed by the appropriation XML of the same account row.
                                StrHdrXML = StrHdrXML + "<Ledger>" & strAcctXml & strODAmt & "</Ledger>"


                                '' To form FAS Corresponding to the Debit Ledger
                                '''''''''''''''''''''''''''''''''''''''''''''''
                                If FnGetFASXml(dsfas) = False Then Exit For

                                If blnPreClose = True Then
                                    If FnGetPreCloseFASXml(dsfas) = False Then Exit For
                                End If

                                '' To form the Opposite Transaction
                                ''''''''''''''''''''''''''''''''''''

                                StrRet = objdal.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
                                If StrRet(0) = "-1" Then
                                    strPrdType = StrRet(2)
                                    ' A second transaction ID for the opposite side under category
                                    ' & TXN; strTxnID is overwritten, but the debit ledger already
                                    ' holds the first.
                                    FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")

                                    ' The opposite header and detail read dsxml's DetailLdgr, so
                                    ' they run before dsxml is cleared.
                                    If FnFormOppHeaderLdgr(dsOppxml) = False Then Exit For
                                    If FnFormOppDetailLedger(dsOppxml) = False Then Exit For

                                    strAcctXml = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                    StrOppXML = StrOppXML + "<Ledger>" & strAcctXml & "</Ledger>"

                                    If FnGetFASOppXml(dsfas) = False Then Exit For
                                Else
                                    ' Any other status records the instrument as failed and leaves
                                    ' the account loop with no opposite side.
                                    ProcFailedInstrNo(InstrNo)
                                    Exit For
                                End If

                                ' One ITEMDET per built account row, carrying the instrument's
                                ' group number as FASTxnID.
                                accdet = accdet & "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"

                                dblAcctRealzAmt = 0
                                dblPreClose = 0
                                blnPreClose = False
                                strODAmt = ""
                                ' strDpFASTxnID takes the opposite side's Amount, e.g. 10,000,
                                ' read before dsOppxml is cleared; it goes to the insert as its
                                ' last argument.
                                strDpFASTxnID = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                ' dsxml and dsOppxml are emptied so the charge builders can add
                                ' their own HeaderLdgr and DetailLdgr; dsfas is kept so charge
                                ' vouchers join the account's.
                                ProcClearDS(dsxml)
                                ProcClearDS(dsOppxml)
                            End If

                            If blnTxnFlag = True Then
                                ' dblCommChrg is zeroed once the first account row has posted it,
                                ' so later account rows of the instrument skip this block.
                                If dblCommChrg > 0 Then
                                    If FnFormCommLdgr(dsxml) = False Then Exit For
                                    If FnFormOppCommLdgr(dsOppxml) = False Then Exit For
                                    If FnFormCommRecpt(dsfas) = False Then Exit For
                                    ' In VB a String equals Nothing when it is empty, so the
                                    ' Amount is taken only when strDpFASTxnID already has a value;
                                    ' it then holds the commission's opposite Amount, which is
                                    ' dblCommChrg.
                                    If Not (strDpFASTxnID = Nothing) Then
                                        strDpFASTxnID = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                    End If

                                    ' The charge's Ledger elements follow the account's, e.g.
                                    ' StrHdrXML becomes account then commission.
                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                    ProcClearDS(dsxml)
                                    ProcClearDS(dsOppxml)
                                    ' The commission is the instrument's: it posts with its first
                                    ' account row only, not again with the others.
                                    dblCommChrg = 0
                                End If

                                ' Other-bank charges are posted only when the flag is Y and the
                                ' amount is positive, once per instrument like the commission.
                                ' As with commission, FnFormOBChrgLdgr fills dsOBChrg for the two
                                ' builders after it.
                                If blnWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                                    If FnFormOBChrgLdgr(dsxml) = False Then Exit For
                                    If FnFormOppOBChrgLdgr(dsOppxml) = False Then Exit For
                                    If FnFormOBRecpt(dsfas) = False Then Exit For
                                    If Not (strDpFASTxnID = Nothing) Then
                                        strDpFASTxnID = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                    End If
                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                    dblOBChrg = 0
                                End If

                                ' Debit Ledger elements come first, then opposite ones: for a
                                ' first account row with commission the order is debit account,
                                ' debit commission, opposite account, opposite commission.
                                StrXMLPost = StrHdrXML & StrOppXML
                                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                                ' The ITEMDET rows get a NewDataSet root here; accdet is reset
                                ' after each account row, so it holds one ITEMDET.
                                accdet = "<NewDataSet>" & accdet & "</NewDataSet>"

                                strBRLdgr = "<BRLedger>" & StrXMLPost & "</BRLedger>"
                                ' The validator sees the debit and opposite Ledger elements under
                                ' a BRLedger root, with "A", "BO", AllowOverride and the operator
                                ' branch passed as given.
                                StrLclRet = objBRVld.FnBrValidation(strMnuID, strBRLdgr, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                                ' Any status other than "-1" returns at once with the validator's
                                ' message as StrErrMsg; later rows and instruments are not
                                ' processed, and Finally closes the connection.
                                If Not (StrLclRet(0) = "-1") Then
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                ' Inserts the account row's ledgers, vouchers and ITEMDET rows
                                ' with "MT" and True as given, an empty second XML and
                                ' strDpFASTxnID last.
                                StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, accdet, "MT", strlang, StrErrMsg, True, strMnuID, strDpFASTxnID)


                                ' A refused posting leaves both loops at once, so StrRtnILP keeps
                                ' the failed result and the whole batch is rolled back after them.
                                If Not (StrRtnILP(0) = "-1") Then
                                    GoTo LdgrRefused
                                End If
                                ' Each posted instrument's status is updated inside the batch
                                ' transaction.
                                objdal.FnBRS_sUpdInstrStatus(strunqid, strBRID_BRS_tInstrAcctLink, strBRDID_BRS_tBillsReceivDet)
                            End If

                            ' Runs after every account row, built or not, so the next row's
                            ' builders can add tables with the same names; Tables.Add raises on a
                            ' duplicate name.
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                            ProcClearDS(dsfas)
                            ProcClearDS(dsfas2)
                            StrXMLPost = ""
                            StrFASPost = ""
                            StrHdrXML = ""
                            StrOppXML = ""
                            accdet = ""
                        Next
                    Next
' Reached when both loops end or when an insert is refused.
LdgrRefused:
                    ' The outcome is decided by the last insert attempted: "-1" commits every
                    ' accepted row of the batch, while instruments recorded as failed still go
                    ' into P037 below.
                    If StrRtnILP(0) = "-1" Then
                        StrLclRet(0) = StrRtnILP(0)

                        ' P023 is its resource text filled with the insert's element 1, added
                        ' after a plain P020.
                        strOpMsgVal = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objTdll.FNReadResource("P023", strlang))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strlang))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strOpMsgVal)

                        ' P042 is added only when element 2 is not "0".
                        If Not (StrRtnILP(2) = "0") Then
                            strOpMsgVal1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(2).ToString, objTdll.FNReadResource("P042", strlang))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strOpMsgVal1)
                        End If

                        objDATxn.FuncCommitTransaction(strunqid)
                    Else
                        ' On failure the insert's message replaces StrErrMsg. The rollback
                        ' leaves no instrument of the batch posted, so all are listed as failed.
                        StrErrMsg = StrRtnILP(1)
                        ' This branch also runs when no insert was attempted, for an empty grid or
                        ' when every instrument failed in a builder, because StrRtnILP(0) is still
                        ' Nothing after the ReDim; StrErrMsg then takes Nothing.
                        StrLclRet(0) = "0"
                        StrInstrNo = ""
                        For Each drInstr As DataRow In ds.Tables(0).Rows
                            ProcFailedInstrNo(drInstr("InstrNo"))
                        Next

                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If

            End Select

            ' Any recorded failure adds P037 with the list, e.g. "101,205", and the screen keeps
            ' its values.
            If Not (StrInstrNo = "") Then
                StrErrMsg1 = objTdll.FNReadResource("P037", strlang)
                strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strMsg)
            Else
                ' With no failures the product, account, deposit date and grid are blanked in the
                ' returned screen. This also happens in modes other than E, where nothing was
                ' recorded.
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") = ""
            End If

            ' Element 1 gets the screen with all messages; element 0 is whatever the commit,
            ' rollback or earlier use left.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet

        Catch ex As Exception
            ' After the rollback the exception goes on to the caller; Finally still closes the
            ' connection.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw

        Finally
            objDATxn.FuncCloseConnection(strunqid)
            ' Finally empties the shared datasets and strings so the next call on this instance
            ' starts with them empty, whether this call returned or threw.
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
    ''' Appends the number with a comma after the first, e.g. "101" then "205" gives "101,205"; a
    ''' number recorded twice appears twice. Clearing blnTxnFlag keeps the posting block from
    ''' running for the current account row.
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
    ''' Adds one charge into the appropriation rows of StrApprXML and writes them back to it.
    ''' A row whose option type equals the charge's gets OptnAmt and OverDueAmt raised by the charge
    ''' and PendAmt set to 0. Example: 500 and 500 with a charge of 250 become 750 and 750. If any
    ''' row already shows this charge as its OverDueAmt for the same account, branch, product and
    ''' option type, nothing is added.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        ' Recomputes the charge at index intChrg; its ChrgAmt and OptnTypeID drive the search and
        ' the update.
        Try
            Dim dsAdhChrg As New DataSet
            Dim dsAppr As New DataSet
            Dim dsMisc As New DataSet
            Dim dvAppr As DataView
            Dim i, intChrgsCount As Integer
            Dim StrChrgCalAPKID, strfilter As String


            StrChrgCalAPKID = StrApprXML
            dsAdhChrg = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
            dsAppr = objTdll.FnXMLToDS(StrChrgCalAPKID)


            For i = 0 To dsAppr.Tables(0).Rows.Count - 1


                ' The filter is set on the table's DefaultView, not on dvAppr itself, so Count
                ' covers the whole appropriation table.
                dvAppr = New DataView(dsAppr.Tables(0))

                ' The filter takes row i's account, branch and product plus the charge amount and
                ' option type; the amount is written as CDbl text, e.g. '250', and matched in that
                ' form.
                strfilter = "AcctID='" & dsAppr.Tables(0).Rows(i).Item("AcctID") & "' and BrID='" & dsAppr.Tables(0).Rows(i).Item("BrID") & "' And PrdID='" & dsAppr.Tables(0).Rows(i).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsAdhChrg.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsAdhChrg.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                dvAppr.Table.DefaultView.RowFilter = strfilter

                If dvAppr.Table.DefaultView.Count = 0 Then
                    ' Rows of another option type are left as they are even when no matching row
                    ' was found.
                    If dsAdhChrg.Tables(0).Rows(0).Item("OptnTypeID") = dsAppr.Tables(0).Rows(i).Item("OptnTypeID") Then
                        dsAppr.Tables(0).Rows(i).Item("OptnAmt") = CDbl(dsAppr.Tables(0).Rows(i).Item("OptnAmt")) + CDbl(dsAdhChrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsAppr.Tables(0).Rows(i).Item("OverDueAmt") = CDbl(dsAppr.Tables(0).Rows(i).Item("OverDueAmt")) + CDbl(dsAdhChrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsAppr.Tables(0).Rows(i).Item("PendAmt") = 0


                    End If
                End If
            Next
            ' Writes the updated rows back through the ByRef argument, so the next charge in
            ' FnSetToDB's loop builds on them.
            StrApprXML = objTdll.FnXMLInAttrFrmt(dsAppr)
            Return dsAppr
        Catch ex As Exception
        End Try


    End Function
    ''' <summary>
    ''' Removing the tables, not only their rows, is what lets the builders add HeaderLdgr,
    ''' DetailLdgr and TransactionDetails again; Tables.Add raises when a table of that name is
    ''' still present.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub

    'Form Debit Ledger
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        ' Adds one HeaderLdgr row for the current account row; FnAssignToDS2 writes to table 0, so
        ' dsxml has to be empty when this runs.
        Try
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            dsxml.Tables.Add("HeaderLdgr")
            drow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(drow)

            dcCol = dsxml.Tables("HeaderLdgr").Columns
            With dcCol
                ' Values come from dsnew row j and ds row i, the class counters set by FnSetToDB's
                ' loops.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                ' A DBNull JVNo or other null field fails the String conversion in FnAssignToDS2
                ' and raises, which the Catch below turns into a failed instrument.
                FnAssignToDS2(dsxml, "JVNo", ds.Tables(0).Rows(i).Item("JVNo"), 0)
                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                ' CyFK is written as the literal "INR" in every header builder; the vouchers of
                ' the account and opposite sides copy it from CyFK.
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' The debit header has HdrUnqID 1 and Approve "Y"; the opposite header is written
                ' with HdrUnqID 2.
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 0)
                FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "RVersion", "", 0)
                FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsxml, "SunReversed", "", 0)
            End With
            Return True
        Catch ex As Exception
            ' Any exception while building records the instrument and returns False; the partly
            ' built table stays until ProcClearDS.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet) As Boolean
        ' Builds the debit detail rows: one per appropriation option with a positive amount, on
        ' the realised amount less any pre-close charge.
        Try
            Dim intTxnIDSubSlNo As Integer
            Dim adblDebitAcctRealzAmt As Double
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            Dim dsOprs, dsChrgAmt As New DataSet
            Dim strOptnID, strOptnName, strContraOprtnID As String
            Dim dblAmt As Double
            Dim strOptnType, strOptnTypeID, ODAcAmt As String
            Dim StrRet(2) As String
            Dim strTxnType As String
            Dim Scntr As Integer

            ' Raised once per call, even when the call fails later.
            InsGrpSlNo = InsGrpSlNo + 1

            ' E.g. a realised 8,000 with a pre-close of 300 gives 7,700; without pre-close the
            ' full amount is used.
            adblDebitAcctRealzAmt = dblAcctRealzAmt - dblPreClose

            ' The GL-head lookup uses the account's operation, "BCHK" and product; its first row's
            ' settlement option goes on every detail row and stays in SetlmntID for the pre-close
            ' row.
            StrRet = objdal.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), _
                                           "BCHK", _
                                           dsnew.Tables(0).Rows(j).Item("PrdID"))

            If StrRet(0) = "-1" Then

                dsOprs = objTdll.FnXMLToDS(StrRet(1))

                SetlmntID = dsOprs.Tables(0).Rows(0).Item("SetlmntOptnID")
                SetlmntOptnName = dsOprs.Tables(0).Rows(0).Item("SetlmntOptnName")
                ' DetailLdgr becomes table 1, after HeaderLdgr, matching the index 1 passed to
                ' FnAssignToDS3.
                dsxml.Tables.Add("DetailLdgr")

                ' This is a second FnGetODAmt call, on the reduced amount; FnSetToDB's earlier one
                ' fed the Ledger's appropriation XML instead. The instrument fields come from ds
                ' row IntHdrCnt.
                ODAcAmt = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), (adblDebitAcctRealzAmt), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))

                dsChrgAmt = objTdll.FnXMLToDS(ODAcAmt)

                For Scntr = 0 To dsChrgAmt.Tables(0).Rows.Count - 1


                    dblAmt = dsChrgAmt.Tables(0).Rows(Scntr).Item("OptnAmt")

                    ' Options with zero or negative OptnAmt get no detail row.
                    If dblAmt > 0 Then
                        strOptnTypeID = dsChrgAmt.Tables(0).Rows(Scntr).Item("OptnTypeID")
                        strOptnType = dsChrgAmt.Tables(0).Rows(Scntr).Item("OptnType")
                        strOptnName = dsChrgAmt.Tables(0).Rows(Scntr).Item("GLHeadName")
                        strOptnID = dsChrgAmt.Tables(0).Rows(Scntr).Item("GLHeadID")
                        strTxnType = dsChrgAmt.Tables(0).Rows(Scntr).Item("GLHeadIDCD")
                        strContraOprtnID = dsnew.Tables(0).Rows(j).Item("OprtnId")

                        drow = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(drow)

                        dcCol = dsxml.Tables("DetailLdgr").Columns
                        With dcCol
                            ' TxnIDSubSlNo is the row count after the add, so rows are numbered 1,
                            ' 2, 3; columns are added only while intTxnIDSubSlNo is 0, on the
                            ' first positive option.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count(), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "OptnName", strOptnName, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "OptnID", strOptnID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "SetlmntID", dsOprs.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", dsOprs.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "Amount", dblAmt, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt).Item("JVNo"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intTxnIDSubSlNo)
                            ' ValueDt is the instrument's status date here, while AvailDt is the
                            ' screen's deposit date.
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, intTxnIDSubSlNo)
                            FnAssignToDS3(dsxml, "TxnType", strTxnType, 1, intTxnIDSubSlNo)
                        End With
                        intTxnIDSubSlNo = intTxnIDSubSlNo + 1
                    End If
                Next


                ' No positive option, like a GL-head lookup not returning "-1", records the
                ' instrument and returns False.
                If intTxnIDSubSlNo > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If

            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        ' Builds the commission's debit header and detail from an FnFrameBRSComm reply of type
        ' BRSComm. The reply stays in dsComm: row 0 of tables 0 and 1 is used here, row 1 by
        ' FnFormOppCommLdgr and table 2 by FnFormCommRecpt, so this runs first.
        Try
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection
            Dim StrRet(2) As String
            Dim StrBrId, strPrdID, strXMLType As String

            ' The header table is added before the reply is checked; on failure it stays in dsxml
            ' until ProcClearDS.
            dsxml.Tables.Add("HeaderLdgr")
            drow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(drow)

            dcCol = dsxml.Tables("HeaderLdgr").Columns

            ' The branch comes from the current account row in dsnew.
            StrBrId = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strXMLType = "BRSComm"
            ' The framing call gets the account row's branch, the screen product, the commission
            ' amount, the business date, the user and the instrument's group number.
            strxml = objdal.FnFrameBRSComm(strunqid, StrBrId, strPrdID, dblCommChrg, strBusnDt, strUsrID, strXMLType, strInsGrpID)

            dsComm = objTdll.FnXMLToDS(strxml)

            If dsComm.Tables.Count > 0 Then
                ' At least two header rows are needed, since the opposite side reads row 1; a
                ' reply with one row records the instrument as failed. Tables 1 and 2 are not
                ' checked here, so a short table raises in a later builder and is caught there.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    drow = dsComm.Tables(0).Rows(0)
                    With dcCol

                        FnAssignToDS2(dsxml, "BrID", drow("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drow("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drow("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drow("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drow("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drow("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drow("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "JVNo", "", 0)
                        FnAssignToDS2(dsxml, "OprType", drow("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", drow("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' Approve is written as "0" in the charge headers, where the account-row
                        ' headers write "Y".
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drow("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drow("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drow("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    dsxml.Tables.Add("DetailLdgr")
                    drow = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(drow)

                    dcCol = dsxml.Tables("DetailLdgr").Columns


                    drow = dsComm.Tables(1).Rows(0)
                    With dcCol

                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drow("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drow("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", drow("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drow("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drow("SetlmntOptnName"), 1, 0)
                        ' The Amount is dblCommChrg, not a value from the reply.
                        FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drow("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drow("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drow("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drow("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drow("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drow("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", drow("TxnJVNo"), 1, 0)
                        ' Instrument fields come from ds row IntHdrCnt; value and available dates
                        ' are both the deposit date.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drow("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drow("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drow("Ldgr"), 1, 0)
                        ' BRDID ties the commission detail to the instrument; the account-row
                        ' debit detail has no such column.
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID_BRS_tBillsReceivDet"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drow("TxnType"), 1, 0)

                    End With
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        ' Same steps as FnFormCommLdgr for the BRSOthBnkCom reply type, kept in dsOBChrg; the
        ' detail Amount is dblOBChrg and the detail carries no BRDID.
        Try
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection
            Dim StrRet(2) As String
            Dim StrBrId, strPrdID, strXMLType As String

            dsxml.Tables.Add("HeaderLdgr")
            drow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(drow)

            dcCol = dsxml.Tables("HeaderLdgr").Columns

            StrBrId = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strXMLType = "BRSOthBnkCom"
            strxml = objdal.FnFrameBRSComm(strunqid, StrBrId, strPrdID, dblCommChrg, strBusnDt, strUsrID, strXMLType, strInsGrpID)

            dsOBChrg = objTdll.FnXMLToDS(strxml)

            If dsOBChrg.Tables.Count > 0 Then
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    drow = dsOBChrg.Tables(0).Rows(0)
                    With dcCol

                        FnAssignToDS2(dsxml, "BrID", drow("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drow("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drow("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drow("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drow("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drow("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drow("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "JVNo", "", 0)
                        FnAssignToDS2(dsxml, "OprType", drow("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", drow("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drow("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drow("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drow("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    dsxml.Tables.Add("DetailLdgr")
                    drow = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(drow)

                    dcCol = dsxml.Tables("DetailLdgr").Columns


                    drow = dsOBChrg.Tables(1).Rows(0)
                    With dcCol

                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drow("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drow("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", drow("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drow("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drow("SetlmntOptnName"), 1, 0)
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drow("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drow("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drow("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drow("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drow("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drow("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", drow("TxnJVNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drow("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drow("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drow("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drow("TxnType"), 1, 0)

                    End With
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    'Form Opposite Ledger


    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        ' Builds the opposite header on the screen's product and account; it reads dsxml's
        ' DetailLdgr, so it runs before dsxml is cleared.
        Try
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection

            dsOppxml.Tables.Add("HeaderLdgr")
            drow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drow)

            dcCol = dsOppxml.Tables("HeaderLdgr").Columns
            With dcCol

                ' BrID is the debit detail's TxnBrID, which FnFormDetailLdgr set from strTxnBrID.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                ' TxnID is the second ID, issued under the product category.
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "JVNo", ds.Tables(0).Rows(i).Item("JVNo"), 0)
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' HdrUnqID is 2 and MnLdgrInsGrpID the group number here, where the debit header
                ' has 1 and 0.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", "M", 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        ' Builds a single opposite detail row for the full realised amount from the first GL-head
        ' option.
        Try
            Dim intOptnCnt As Integer
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection
            Dim dsOptns As New DataSet

            dsOppxml.Tables.Add("DetailLdgr")
            drow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drow)

            dcCol = dsOppxml.Tables("DetailLdgr").Columns

            ' The lookup uses the opposite header's OprID with "BCHK" and the screen product, and
            ' overwrites the class-level StrRet.
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), _
                                           "BCHK", _
                                           strTxnPrdID)

            If StrRet(0) = "-1" Then

                dsOptns = objTdll.FnXMLToDS(StrRet(1))

                If dsOptns.Tables(0).Rows.Count > 0 Then
                    InsGrpSlNo = InsGrpSlNo + 1

                    With dcCol
                        ' TxnIDSubSlNo is the number of debit detail rows, e.g. 3 option rows plus
                        ' a pre-close row give 4.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        ' intOptnCnt is 0 throughout, so the first option row supplies type, GL
                        ' head and settlement.
                        FnAssignToDS2(dsOppxml, "OptnType", dsOptns.Tables(0).Rows(intOptnCnt).Item("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsOptns.Tables(0).Rows(intOptnCnt).Item("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsOptns.Tables(0).Rows(intOptnCnt).Item("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsOptns.Tables(0).Rows(intOptnCnt).Item("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsOptns.Tables(0).Rows(intOptnCnt).Item("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsOptns.Tables(0).Rows(intOptnCnt).Item("SetlmntOptnName"), 1)
                        ' The Amount is the whole realised amount, e.g. 8,000, while the debit
                        ' option rows were asked for on 7,700 and the pre-close row carries 300.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        ' The detail has HdrUnqID 1 under a header with 2, the reverse of the
                        ' debit side.
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        FnAssignToDS2(dsOppxml, "TxnType", dsOptns.Tables(0).Rows(intOptnCnt).Item("GlHeadIdCD"), 1)
                    End With

                    Return True
                Else
                    ' An empty option table records the instrument as failed.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If

            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        ' Builds the commission's opposite header and detail from row 1 of dsComm's tables 0 and
        ' 1; a reply with fewer detail rows raises and is caught as a failed instrument.
        Try
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection
            Dim StrRet(2) As String
            Dim StrBrId, strPrdID, strXMLType As String

            dsOppxml.Tables.Add("HeaderLdgr")
            drow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drow)

            dcCol = dsOppxml.Tables("HeaderLdgr").Columns

            drow = dsComm.Tables(0).Rows(1)
            With dcCol

                FnAssignToDS2(dsOppxml, "BrID", drow("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drow("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drow("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drow("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drow("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drow("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drow("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", drow("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drow("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drow("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drow("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drow("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")
            drow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drow)

            dcCol = dsOppxml.Tables("DetailLdgr").Columns

            drow = dsComm.Tables(1).Rows(1)

            With dcCol

                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drow("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drow("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drow("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drow("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drow("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drow("SetlmntOptnName"), 1, 0)
                ' The Amount is dblCommChrg, the same as the debit commission detail.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drow("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drow("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drow("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drow("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drow("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drow("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", drow("TxnJVNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drow("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drow("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drow("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID_BRS_tBillsReceivDet"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drow("TxnType"), 1, 0)

            End With
            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        ' Mirror of FnFormOppCommLdgr on dsOBChrg, with dblOBChrg as the amount and no BRDID
        ' column.
        Try
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection
            Dim StrRet(2) As String
            Dim StrBrId, strPrdID, strXMLType As String

            dsOppxml.Tables.Add("HeaderLdgr")
            drow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drow)

            dcCol = dsOppxml.Tables("HeaderLdgr").Columns

            drow = dsOBChrg.Tables(0).Rows(1)
            With dcCol

                FnAssignToDS2(dsOppxml, "BrID", drow("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drow("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drow("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drow("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drow("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drow("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drow("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", drow("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drow("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drow("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drow("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drow("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")
            drow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drow)

            dcCol = dsOppxml.Tables("DetailLdgr").Columns

            drow = dsOBChrg.Tables(1).Rows(1)

            With dcCol

                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drow("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drow("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drow("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drow("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drow("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drow("SetlmntOptnName"), 1, 0)
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drow("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drow("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drow("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drow("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drow("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drow("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", drow("TxnJVNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drow("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drow("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drow("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drow("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drow("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drow("TxnType"), 1, 0)

            End With
            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    'PreClose Charges
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        ' Appends the pre-close row to the debit DetailLdgr from the option-15 appropriation row
        ' drPC.
        Try
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            Dim dsOpr As DataSet
            Dim intLen As Integer

            ' intLen is the index of the new row and at least 1, since FnFormDetailLdgr returned
            ' True only with a row; so FnAssignToDS3 adds no columns, and every column written
            ' below was already added by FnFormDetailLdgr.
            intLen = dsxml.Tables("DetailLdgr").Rows.Count

            drow = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(drow)

            dcCol = dsxml.Tables("DetailLdgr").Columns

            With dcCol

                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, intLen)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, intLen)
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, intLen)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, intLen)
                ' TxnIDSubSlNo is empty, InsGrpSlNo is 1 and Ldgr is "LON" for this row, unlike
                ' the option rows.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, intLen)
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, intLen)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, intLen)
                ' The Amount is the row's OverDueAmt, the same value FnSetToDB put in dblPreClose.
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intLen)
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intLen)
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intLen)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intLen)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1, intLen)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intLen)
                ' Both dates are the deposit date, where option rows use the status date as
                ' ValueDt.
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, intLen)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intLen)
                FnAssignToDS3(dsxml, "Narration", " ", 1, intLen)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1, intLen)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1, intLen)
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, intLen)
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, intLen)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, intLen)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intLen)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, intLen)
            End With
            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    'FAS
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        ' Writes one FAS voucher per debit detail row, leaving out the pre-close row, which
        ' FnGetPreCloseFASXml writes.
        Try
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            Dim intRows, intRecCnt As Integer
            Dim i As Integer

            ' E.g. 3 option rows and a pre-close row give intRows 2, covering indexes 0 to 2;
            ' without pre-close, 3 rows also give 0 to 2.
            If dblPreClose > 0 Then
                intRows = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                intRows = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For i = 0 To intRows
                ' TransactionDetails is created on the first pass; dsfas cannot hold it yet, which
                ' the clearing after each account row provides for.
                If (i = 0) Then
                    dsfas.Tables.Add("TransactionDetails")
                End If
                intRecCnt = dsfas.Tables("TransactionDetails").Rows.Count
                drow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(drow)

                dcCol = dsfas.Tables("TransactionDetails").Columns

                With dcCol
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i).Item("OptnID"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType"), 0, intRecCnt)
                    ' TxnType "D" puts the amount in DrAmt; any other value puts it in CrAmt.
                    If dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i).Item("Amount"), 0, intRecCnt)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i).Item("Amount"), 0, intRecCnt)
                    End If

                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "Narration", "", 0, intRecCnt)
                    ' The last detail row is marked INT while the instrument's commission is still
                    ' unposted; with a pre-close row the loop stops before the last row, so this
                    ' case does not arise then.
                    If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, intRecCnt)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, intRecCnt)
                    End If

                End With
                intRecCnt = intRecCnt + 1
            Next

            Return True


        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    'FAS
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        ' Writes the pre-close voucher from the last detail row with dblPreClose as its amount; if
        ' TransactionDetails is missing, the access raises and the instrument is recorded as
        ' failed.
        Try
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            Dim i As Integer
            Dim intRecCnt As Integer


            intRecCnt = dsfas.Tables("TransactionDetails").Rows.Count

            i = dsxml.Tables("DetailLdgr").Rows.Count - 1

            drow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drow)

            dcCol = dsfas.Tables("TransactionDetails").Columns

            With dcCol
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchNo", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i).Item("OptnID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType"), 0, intRecCnt)
                ' Same direction rule as FnGetFASXml: "D" debits, any other value credits.
                If dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, intRecCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "Narration", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, intRecCnt)

            End With
            Return True


        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function



    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        ' Adds the opposite side's voucher from its single detail row, with that row's Amount in
        ' DrAmt for "D" and in CrAmt otherwise.
        Try
            'FAS Posting
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            Dim intRecCnt As Integer
            intRecCnt = dsfas.Tables("TransactionDetails").Rows.Count

            drow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drow)

            dcCol = dsfas.Tables("TransactionDetails").Columns
            With dcCol
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchNo", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, intRecCnt)
                If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, intRecCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "Narration", " ", 0, intRecCnt)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, intRecCnt)
            End With

            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try
    End Function

    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        ' Adds the commission's two vouchers from dsComm table 2, rows 0 and 1, both for
        ' dblCommChrg.
        Try
            Dim dcCol As DataColumnCollection
            Dim drowSub, drow As DataRow
            Dim intRecCnt As Integer

            ' dsfas's first table is TransactionDetails, so its row count is the new row's index.
            intRecCnt = dsfas.Tables(0).Rows.Count

            drowSub = dsComm.Tables(2).Rows(0)

            drow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drow)

            dcCol = dsfas.Tables("TransactionDetails").Columns

            With dcCol
                FnAssignToDS3(dsfas, "OprtngBrID", drowSub("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchType", drowSub("VchType"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchNo", drowSub("VchNo"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "PrdID", drowSub("PrdID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drowSub("GLHeadID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctID", drowSub("AcctID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drowSub("AcctBrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "TxnType", drowSub("TxnType"), 0, intRecCnt)

                ' Here the test is on "C": "C" credits and any other type debits, the reverse test
                ' from the ledger vouchers.
                If drowSub("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, intRecCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", drowSub("CyID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "Narration", drowSub("Narration"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "InitFrom", drowSub("InitFrom"), 0, intRecCnt)
            End With

            ' Recounted after the first add, so the second voucher gets the next index.
            intRecCnt = dsfas.Tables(0).Rows.Count

            drow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drow)

            dcCol = dsfas.Tables("TransactionDetails").Columns

            drowSub = dsComm.Tables(2).Rows(1)

            With dcCol
                FnAssignToDS3(dsfas, "OprtngBrID", drowSub("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchType", drowSub("VchType"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchNo", drowSub("VchNo"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "PrdID", drowSub("PrdID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drowSub("GLHeadID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctID", drowSub("AcctID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drowSub("AcctBrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "TxnType", drowSub("TxnType"), 0, intRecCnt)

                If drowSub("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, intRecCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                End If

                FnAssignToDS3(dsfas, "CyID", drowSub("CyID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "Narration", drowSub("Narration"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "InitFrom", drowSub("InitFrom"), 0, intRecCnt)
            End With
            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        ' Same as FnFormCommRecpt on dsOBChrg table 2, with dblOBChrg as the amount.
        Try
            Dim dcCol As DataColumnCollection
            Dim drow, drowSub As DataRow
            Dim intRecCnt As Integer

            intRecCnt = dsfas.Tables(0).Rows.Count

            drow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drow)

            dcCol = dsfas.Tables("TransactionDetails").Columns

            drowSub = dsOBChrg.Tables(2).Rows(0)

            With dcCol
                FnAssignToDS3(dsfas, "OprtngBrID", drowSub("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchType", drowSub("VchType"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchNo", drowSub("VchNo"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "PrdID", drowSub("PrdID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drowSub("GLHeadID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctID", drowSub("AcctID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drowSub("AcctBrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "TxnType", drowSub("TxnType"), 0, intRecCnt)

                If drowSub("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, intRecCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", drowSub("CyID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "Narration", drowSub("Narration"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "InitFrom", drowSub("InitFrom"), 0, intRecCnt)
            End With

            intRecCnt = dsfas.Tables(0).Rows.Count

            drow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drow)

            dcCol = dsfas.Tables("TransactionDetails").Columns

            drowSub = dsOBChrg.Tables(2).Rows(1)

            With dcCol
                FnAssignToDS3(dsfas, "OprtngBrID", drowSub("BrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchType", drowSub("VchType"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "VchNo", drowSub("VchNo"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "PrdID", drowSub("PrdID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drowSub("GLHeadID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctID", drowSub("AcctID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drowSub("AcctBrID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intRecCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intRecCnt)
                FnAssignToDS3(dsfas, "TxnType", drowSub("TxnType"), 0, intRecCnt)

                If drowSub("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, intRecCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, intRecCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intRecCnt)
                End If

                FnAssignToDS3(dsfas, "CyID", drowSub("CyID"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "Narration", drowSub("Narration"), 0, intRecCnt)
                FnAssignToDS3(dsfas, "InitFrom", drowSub("InitFrom"), 0, intRecCnt)
            End With
            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
#End Region


#Region "Function FnInitPage"
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        ' Prepares the empty screen: parses the request into a DETAIL dataset and writes
        ' environment branch values into the control table and the bills table.
        Try
            Dim ds1 As New DataSet
            Dim StrRet(2) As String
            ds1.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds1, StrErrMsg, _ScrXmlSchema)
            ds1.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The two fields are filled by separate reads, under evBrId and evBrID.
            ds1.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            ' Status "-1" is set with no check.
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds1, StrErrMsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Function FnCallFrmUIEvent"
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean) As Object
        ' Handles the grid's list event: turns the Multiselect value into the grid XML that
        ' FnSetToDB later reads, with each instrument's account rows nested in hdnaccdet.
        Try
            Dim dsChkInsDet As New DataSet
            Dim dsXMLINSTR As New DataSet
            Dim dsrst As New DataSet
            Dim dtXMLINSTR, dtinstrfees, dtintinstr As New DataTable
            Dim i, k, j, intCol As Integer
            Dim strXMLINSTR, drXmlINSTR, strquery, strListid, strxmlins As String
            Dim dsCust As New DataSet
            Dim dsdet As New DataSet
            Dim dvOutBack As DataView
            Dim dsxxml As DataSet
            Dim drRow, drDetRow As DataRow

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' Builds the same strunqid format as FnAssgnEvToStr, since this method parses the
            ' request itself.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' An empty Multiselect sends the screen back unchanged.
            strListid = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
            If Not (strListid = "") Then
                ' On status "1" the reply is read as instrument, account-row and instrument-ID
                ' tables; any other status treats Multiselect as XML of Brdid rows.
                StrLclRet = objdal.FnBRS_sBillsRecevdpost_Sel(strunqid, strListid)
                If StrLclRet(0) = "1" Then
                    dsXMLINSTR = objthedll.FnXMLToDS(StrLclRet(1))
                    dtXMLINSTR = dsXMLINSTR.Tables(0).Copy
                    ' Table1 and Table2 are copied out and removed, leaving the instruments as
                    ' table 0; if either is absent, an empty DataTable takes its place.
                    If dsXMLINSTR.Tables.Contains("Table1") Then
                        dtinstrfees = dsXMLINSTR.Tables("Table1").Copy
                        dsXMLINSTR.Tables.Remove("Table1")
                    End If
                    If dsXMLINSTR.Tables.Contains("Table2") Then
                        dtintinstr = dsXMLINSTR.Tables("Table2").Copy
                        dsXMLINSTR.Tables.Remove("Table2")
                    End If
                    ' hdnaccdet is added empty and filled below; the table is renamed ITEMDET so
                    ' the grid XML carries that row name.
                    dsXMLINSTR.Tables(0).Columns.Add("hdnaccdet")
                    dsXMLINSTR.Tables(0).TableName = "ITEMDET"
                    dsrst.Tables.Add(dtinstrfees)
                    dsrst.Tables(0).TableName = "ITEMDET"
                    strXMLINSTR = objthedll.FnXMLInAttrFrmt(dsrst)
                    ' Added to the class-level ds, which this method does not clear; the loop
                    ' below reads it as ds.Tables(0).
                    ds.Tables.Add(dtintinstr)

                    For i = 0 To dsXMLINSTR.Tables(0).Rows.Count - 1
                        For j = 0 To ds.Tables(0).Rows.Count - 1
                            dvOutBack = New DataView(dsrst.Tables(0))
                            ' The filter is set on dsrst's DefaultView by row j's BRDID, so the
                            ' view lists that instrument's account rows.
                            dvOutBack.Table.DefaultView.RowFilter = "BRDID='" & ds.Tables(0).Rows(j).Item("BRDID") & "'"
                            ' When instrument i matches row j, its account rows are copied into a
                            ' new ITEMDET set; FnAssignToDS1 adds the columns while k is 0.
                            If dsXMLINSTR.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet") = ds.Tables(0).Rows(j).Item("BRDID") Then
                                dsxxml = New DataSet
                                dsxxml.Tables.Add("ITEMDET")
                                For k = 0 To dvOutBack.Table.DefaultView.Count - 1
                                    drRow = dsxxml.Tables("ITEMDET").NewRow
                                    dsxxml.Tables("ITEMDET").Rows.Add(drRow)
                                    For intCol = 0 To dvOutBack.Table.Columns.Count - 1
                                        FnAssignToDS1(dsxxml, dvOutBack.Table.Columns(intCol).ColumnName, dvOutBack.Table.DefaultView(k)(intCol), k)
                                    Next
                                Next
                                strxmlins = objthedll.FnXMLInAttrFrmt(dsxxml)
                                ' hdnaccdet holds the XML of that instrument's account rows, which
                                ' FnSetToDB merges into dsnew; an instrument with no matching ID
                                ' row gets no hdnaccdet value.
                                dsXMLINSTR.Tables(0).Rows(i).Item("hdnaccdet") = strxmlins
                            End If
                        Next
                    Next

                    strListid = objthedll.FnXMLInAttrFrmt(dsXMLINSTR)
                    ' The grid XML goes into GrdStatUpd_GrdXml, where FnSetToDB reads it.
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") = strListid
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    ' Here Multiselect is parsed as XML with a Brdid per row; each ID becomes the
                    ' unauthorised-record key.
                    dsCust = objthedll.FnXMLToDS(strListid)
                    For k = 0 To dsCust.Tables(0).Rows.Count - 1
                        strScrMVal = dsCust.Tables(0).Rows(k).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            ' dsChkInsDet is reassigned to each successful reply before its screen
                            ' is parsed.
                            dsChkInsDet = objthedll.FnXMLToDS(StrLclRet(1))
                            ' The stored screen's XML sits in the reply's first cell, so it is
                            ' parsed again and replaces dsobj.
                            dsobj = objthedll.FnXMLToDS(dsChkInsDet.Tables(0).Rows(0).Item(0))
                            If k = 0 Then
                                ' For the first ID, dsChkInsDet becomes a copy of its screen.
                                dsChkInsDet = dsobj.Copy
                            Else
                                drXmlINSTR = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml")
                                dsnew = objthedll.FnXMLToDS(drXmlINSTR)
                                strquery = dsChkInsDet.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml")
                                dsdet = objthedll.FnXMLToDS(strquery)
                                drDetRow = dsdet.Tables("ITEMDET").NewRow
                                dsdet.Tables("ITEMDET").Rows.Add(drDetRow)
                                For intCol = 0 To dsnew.Tables(0).Columns.Count - 1
                                    ' For later IDs, the first grid row of the fetched screen is
                                    ' written into row 1 of the grid read from dsChkInsDet's
                                    ' TBLCONTROL, which is then stored back there.
                                    FnAssignToDS1(dsdet, dsnew.Tables(0).Columns(intCol).ColumnName, dsnew.Tables(0).Rows(0).Item(intCol), 1)
                                Next
                                strquery = objthedll.FnDSToXML(dsdet)
                                dsChkInsDet.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") = strquery
                            End If
                        End If
                    Next
                    ' If no fetch succeeded, dsChkInsDet still has no tables and dsobj is sent
                    ' back instead.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, If(dsChkInsDet.Tables.Count = 0, dsobj, dsChkInsDet), StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If
            Else
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection opened above on every path.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#Region "Function FnRtnListItem"
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Returns the list items for strPurpose as XML; it uses the strunqid left by the last
        ' request on this instance.
        Try
            Dim dsListItems As New DataSet
            objsys.FuncInitComp()
            dsListItems = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsListItems)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Function ScrXmlCaption"
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
#End Region

#Region "Functions & Procedures"

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        ' Adds a String column to table 0 and writes ItmVal to every row, skipping the write for
        ' an empty value; a column of that name already present raises.
        Try
            Dim i As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try

    End Function

    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)

        ' The column is added only with RowID 0, so row 0 has to be written first for each name
        ' and later rows reuse the column; RowID has to be an existing row.
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw

        End Try

    End Function

    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        ' Adds the column on every call and writes row 0 of table TableRow, so each name can be
        ' written once per table; a second write raises DuplicateNameException. ItmVal is a
        ' String, so numbers arrive as text, e.g. HdrUnqID 1 is stored as "1", and a DBNull
        ' argument raises on the conversion.
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        ' Like FnAssignToDS1 with a table index: the column is added only when RowNo is 0, so the
        ' first row of a table fixes its columns and later rows can write only those.
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        ' Fetches the next ID for strPurp and sets it with FuncSetTxnID; strTxnID changes only
        ' when both calls return "-1", otherwise it keeps its earlier value. Both replies go
        ' through the class-level StrRet.
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1)
                End If
            End If

        Catch
            Throw
        End Try
    End Function
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Reads the next value for the purpose and branch, then sets it; when the set reply's
        ' Changed is not "0", its Value replaces the one read.
        Try
            Dim dsValue As DataSet = New DataSet
            Dim dsSetVal As DataSet = New DataSet
            Dim strVal As String

            With objseq
                dsValue = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                ' An empty read reply skips both steps, and the function ends with no Return,
                ' yielding Nothing.
                If dsValue.Tables.Count > 0 Then
                    If dsValue.Tables(0).Rows.Count > 0 Then
                        strVal = dsValue.Tables(0).Rows(0).Item("Value")
                        dsSetVal = objTdll.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID))
                        If dsSetVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strVal = dsSetVal.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strVal
                    End If
                End If
            End With

        Catch
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "Function ScrXmlSchema"
    ''' <summary>
    ''' FnInitPage, FnCallFrmUIEvent and FnAssgnEvToStr pass this value to FuncGetXMLString when
    ''' parsing requests.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
#End Region

#Region "Function FnAssgnEvToStr"
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        ' DS is ByRef, so the caller's dataset is replaced by a new one before parsing.
        DS = New DataSet
        Dim ds1 As New DataSet


        ' The first parse fills the environment collection and DS using the schema; the second
        ' fills ds1, whose first table holds the ev values read below.
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)

        strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
        strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
        strmode = ds1.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = ds1.Tables(0).Rows(0).Item("evDateTime")
        ' The business date is read from Coln and the others from colnEntVar; the callers pass
        ' colnEntVar as Coln, so both are the same collection.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

        strTblName = DS.Tables(0).TableName
        ' Same key format that FnCallFrmUIEvent builds.
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objBConfg.GetCnStr
        ' The screen's first table has to hold BrID, BRSPrdId, BRSAcctID and InstrDepDt; the key
        ' joins them with "|".
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables(strTblName).Rows(0).Item("InstrDepDt")

        strscreenxml = objthedll.FnDSToXML(DS)
        ' strPKID comes from TBLCONTROLDEF, which the request has to contain or the lookup raises.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
    End Function
#End Region


    Private Function FnFormDetailLdgr2(ByRef dsxml As DataSet) As Boolean
        ' Builds a one-row debit detail from the operation's options flagged MainHead "Y", using
        ' the full realised amount of account row j.
        Try
            Dim blnMainHead As Boolean
            Dim dcCol As DataColumnCollection
            Dim drow As DataRow
            Dim dsOprs As New DataSet
            Dim intOptnCnt As Integer
            dsxml.Tables.Add("DetailLdgr")
            drow = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(drow)

            dcCol = dsxml.Tables("DetailLdgr").Columns
            StrRet = objBnkSys.Fn_SAM_sSelOprsOptions(strunqid, dsxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK")

            If StrRet(0) = "-1" Then

                dsOprs = objTdll.FnXMLToDS(StrRet(1))

                For intOptnCnt = 0 To dsOprs.Tables(0).Rows.Count - 1
                    ' FnAssignToDS2 adds its columns on each call, so a second MainHead "Y" option
                    ' raises on the repeated columns and is caught as a failed instrument; exactly
                    ' one gives True.
                    If dsOprs.Tables(0).Rows(intOptnCnt).Item("MainHead") = "Y" Then
                        With dcCol
                            FnAssignToDS2(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count(), 1)
                            FnAssignToDS2(dsxml, "OptnType", dsOprs.Tables(0).Rows(intOptnCnt).Item("OptnType"), 1)
                            FnAssignToDS2(dsxml, "OptnTypeID", dsOprs.Tables(0).Rows(intOptnCnt).Item("OptnTypeID"), 1)
                            FnAssignToDS2(dsxml, "OptnName", dsOprs.Tables(0).Rows(intOptnCnt).Item("GlHeadName"), 1)
                            FnAssignToDS2(dsxml, "OptnID", dsOprs.Tables(0).Rows(intOptnCnt).Item("GLHeadId"), 1)
                            FnAssignToDS2(dsxml, "SetlmntID", dsOprs.Tables(0).Rows(intOptnCnt).Item("SetlmntOptnID"), 1)
                            FnAssignToDS2(dsxml, "SetlmntOptnName", dsOprs.Tables(0).Rows(intOptnCnt).Item("SetlmntOptnName"), 1)
                            FnAssignToDS2(dsxml, "Amount", dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), 1)
                            FnAssignToDS2(dsxml, "TxnID", strTxnID, 1)
                            FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 1)
                            FnAssignToDS2(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                            FnAssignToDS2(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                            FnAssignToDS2(dsxml, "TxnPrdID", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnACNo", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1)
                            FnAssignToDS2(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                            FnAssignToDS2(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                            FnAssignToDS2(dsxml, "TxnInFavourof", " ", 1)
                            FnAssignToDS2(dsxml, "ValueDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "Narration", " ", 1)
                            FnAssignToDS2(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                            FnAssignToDS2(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 1)
                            FnAssignToDS2(dsxml, "HdrUnqID", 1, 1)
                            FnAssignToDS2(dsxml, "InsGrpSlNo", 1, 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 1)
                            FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1)
                            FnAssignToDS2(dsxml, "TxnType", dsOprs.Tables(0).Rows(intOptnCnt).Item("GlHeadIdCD"), 1)

                        End With
                        blnMainHead = True
                    End If
                Next
                ' No MainHead option, like a lookup not returning "-1", returns False without
                ' recording the instrument, unlike the Catch.
                If blnMainHead Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    Private Function FnFormOppDetailLedger2(ByRef dsOppxml As DataSet) As Boolean
        ' Builds opposite detail rows, one per appropriation option with a positive amount, on the
        ' full realised amount of account row j.
        Try
            Dim drow As DataRow
            Dim dcCol As DataColumnCollection
            Dim dsOptns, dsODAmts As New DataSet
            Dim StrRet(2), strOdAmt As String
            Dim strOptnType, strOptnTypeID, strOptnName, strOptnID As String
            Dim strContraOprtnID As String
            Dim intOpts, intOptnCnts As Integer

            Dim dblAmt As Double

            ' The GL-head lookup takes the debit detail's contra operation, settlement ID and
            ' product from dsxml's first detail row.
            StrRet = objdal.FnGetGLHeadDetl(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("ContraOprtnID"), dsxml.Tables("DetailLdgr").Rows(0).Item("SetlmntID"), dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))


            'OD Head Posting
            If StrRet(0) = "-1" Then

                dsOptns = objTdll.FnXMLToDS(StrRet(1))
                dsOppxml.Tables.Add("DetailLdgr")

                strOdAmt = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                dsODAmts = objTdll.FnXMLToDS(strOdAmt)
                For intOpts = 0 To dsODAmts.Tables(0).Rows.Count - 1
                    dblAmt = dsODAmts.Tables(0).Rows(intOpts).Item("OptnAmt")
                    If dblAmt > 0 Then
                        strOptnTypeID = dsODAmts.Tables(0).Rows(intOpts).Item("OptnTypeID")
                        strOptnType = dsODAmts.Tables(0).Rows(intOpts).Item("OptnType")
                        strOptnName = dsODAmts.Tables(0).Rows(intOpts).Item("GLHeadName")
                        strOptnID = dsODAmts.Tables(0).Rows(intOpts).Item("GLHeadID")
                        strContraOprtnID = dsnew.Tables(0).Rows(j).Item("OprtnId")
                        drow = dsOppxml.Tables("DetailLdgr").NewRow
                        dsOppxml.Tables("DetailLdgr").Rows.Add(drow)

                        dcCol = dsOppxml.Tables("DetailLdgr").Columns

                        With dcCol
                            ' TxnIDSubSlNo is the row count after the add, 1, 2, 3; InsGrpSlNo
                            ' below is the account counter j.
                            FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", dsOppxml.Tables("DetailLdgr").Rows.Count, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "OptnType", strOptnType, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "OptnTypeID", strOptnTypeID, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "OptnName", strOptnName, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "OptnID", strOptnID, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "SetlmntID", dsOptns.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "SetlmntOptnName", dsOptns.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "Amount", dblAmt, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnID", strTxnID, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "FASTxnID", strInsGrpID, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt).Item("JVNo"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "Narration", " ", 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "HdrUnqID", 2, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "InsGrpSlNo", j, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1, intOptnCnts)
                            ' Ldgr is strPrdType, the category from FnSetToDB's lookup.
                            FnAssignToDS3(dsOppxml, "Ldgr", strPrdType, 1, intOptnCnts)
                            FnAssignToDS3(dsOppxml, "TxnType", dsOptns.Tables(0).Rows(0).Item("GlHeadIdCD"), 1, intOptnCnts)
                        End With
                        intOptnCnts = intOptnCnts + 1

                    End If

                Next
                ' No positive option records the instrument and returns False. When the lookup
                ' does not return "-1", the If is skipped and the function ends with no Return,
                ' yielding False without recording the instrument.
                If intOptnCnts > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If

            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try
    End Function

End Class
End Namespace
