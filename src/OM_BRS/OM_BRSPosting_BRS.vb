' Posts instruments from a screen grid to the ledger inside one database transaction.
' FnCallFrmUIEvent builds the grid XML and stores each instrument's account-link rows as ITEMDET
' XML in its hdnaccdet cell. FnSetToDB in mode "E" reads that grid back and, for each link row of
' each instrument, builds the main and opposite ledger datasets and their voucher rows. It adds
' charge, commission and other-bank entries, then validates and inserts them. The builders share
' class fields, such as the loop counters i and j and the datasets dsxml, dsOppxml and dsfas, so
' they must run in FnSetToDB's order.
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator


Namespace OM_BRS

Partial Public Class OM_BRSPosting_BRS
    ''' <summary>
    ''' Message XML that the methods append process and validation messages to with
    ''' FuncAppendMessage. It goes with the screen dataset into FuncSetXMLString to form each reply,
    ''' and as a field it is shared by every call on the instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Holds the P037 message text that FnSetToDB fills with the list of failed instruments.
    ''' </summary>
    Private StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema, _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid names the connection and transaction inside objDATxn and is passed to every data
    ''' call. FnAssgnEvToStr and FnCallFrmUIEvent build it by joining user ID, menu ID and event
    ''' time with no separator.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' StrRet and StrLclRet are shared result arrays. Many calls here put "-1" in element 0 for
    ''' success and the payload XML in element 1, but FnchkStat and FnBRS_sBillsRecevdpost_Sel are
    ''' tested against "1". FnRtnTxnID overwrites StrRet, so any value needed from StrRet has to be
    ''' read before that call.
    ''' </summary>
    Private StrRet(2), strdraft, strstatus, StrLclRet(2) As String
    Private strchanges, strmode, strCrtdDt As String
    ''' <summary>
    ''' strScrMVal is the key passed to FnFetchFrmUnAuth. FnAssgnEvToStr joins BrID, BRSPrdId,
    ''' BRSAcctID and InstrDepDt with "|", and FnCallFrmUIEvent replaces it with each selected
    ''' Brdid.
    ''' </summary>
    Private strScrChangXML, strScrMVal As String
    Private strScrID, strUsrID As String
    Private strPKID, strTblName As String
    Private StrOprBrId As String
    Private strlang As String
    Private strMsgID, strlinkid As String
    ''' <summary>
    ''' strMnuID picks the table name in FnSetToDB and is passed on to the charge, validation and
    ''' insert calls.
    ''' </summary>
    Private strtxnflag, strMnuID As String
    Private strxml As String
    ''' <summary>
    ''' Entity values parsed from the request. FnRtnEntColValue reads keys such as evBrId and
    ''' EVBUSNSDT from it, and FuncSetXMLString takes it again when a reply is built.
    ''' </summary>
    Private colnEntVar() As Collection
    Private colparam, colParamName, colln As Collection
    Private objds As New DataSet
    ''' <summary>
    ''' dsnew holds, in table 0, the account-link rows of every instrument in the grid, one row per
    ''' link. FnSetToDB matches these rows to instruments by BRDID, and FnCallFrmUIEvent also
    ''' overwrites this field.
    ''' </summary>
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    ''' <summary>
    ''' During FnSetToDB, table 0 of ds is the instrument grid: one row per instrument, with
    ''' BRDID_BRS_tBillsReceivDet, InstrNo, JVNo, CommAmt and the status dates. The builders read it
    ''' at row i or at row IntHdrCnt, which hold the same value there.
    ''' </summary>
    Private ds As New DataSet
    ''' <summary>
    ''' dsxml is the main-side ledger being built, with HeaderLdgr as table 0 and DetailLdgr as
    ''' table 1. The builders add those tables by name, so dsxml must be emptied with ProcClearDS
    ''' before each new ledger.
    ''' </summary>
    Private dsxml As New DataSet
    ''' <summary>
    ''' dsOppxml is the opposite-side ledger, laid out like dsxml: HeaderLdgr at index 0 and
    ''' DetailLdgr at index 1.
    ''' </summary>
    Private dsOppxml As New DataSet
    ''' <summary>
    ''' dsfas collects voucher rows in a single TransactionDetails table. That table must be table
    ''' 0, because FnFormCommRecpt and FnFormOBRecpt count its rows through Tables(0).
    ''' </summary>
    Private dsfas As New DataSet
    Private dsfas2 As New DataSet
    ''' <summary>
    ''' dsComm and dsOBChrg keep the FnFrameBRSComm result between the header builder that loads it
    ''' and the opposite builder and receipt builder that read row 1 and table 2 from it.
    ''' </summary>
    Private dsComm, dsOBChrg As DataSet

    Private blnTxnFlag As Boolean
    ''' <summary>
    ''' i, j and k are the loop counters of FnSetToDB, and the ledger builders read them directly: i
    ''' is the instrument row in ds and j is the link row in dsnew. A builder called outside that
    ''' loop reads whatever rows the counters last pointed at. FnCallFrmUIEvent declares its own
    ''' locals with these names.
    ''' </summary>
    Private i, k, j As Integer
    ''' <summary>
    ''' Business date taken from EVBUSNSDT. It keys the transaction IDs and the charge lookups, and
    ''' it fills every header's BusnsDt.
    ''' </summary>
    Private strBusnDt As String
    ''' <summary>
    ''' strInputDate is the screen's InstrDepDt and becomes the value and available dates on most
    ''' detail rows and vouchers.
    ''' </summary>
    Private strInputDate As String
    ''' <summary>
    ''' strTxnPrdID, strTxnAcctID and strTxnBrID are the screen's BRS product, account and branch.
    ''' They are written as the Txn fields of the main detail rows and as the opposite header's
    ''' product and account.
    ''' </summary>
    Private strTxnPrdID As String
    Private strTxnAcctID As String
    ''' <summary>
    ''' Read from FnSAM_sGetPrdCatgy; it names the purpose used for the opposite side's transaction
    ''' ID.
    ''' </summary>
    Private strPrdType As String
    ''' <summary>
    ''' Number of the instrument being posted. Every builder's failure path passes it to
    ''' ProcFailedInstrNo.
    ''' </summary>
    Private InstrNo As String
    Private strTxnBrID As String
    Private strTxnID, strInsGrpID As String
    ''' <summary>
    ''' StrRtnILP starts each FnSetToDB call as an array of Nothing, which the check after the
    ''' posting loop sends to the rollback branch. Otherwise it keeps the result of the most recent
    ''' insert of the call.
    ''' </summary>
    Private StrRtnILP(4) As String
    Private StrInstrNo As String = ""
    ''' <summary>
    ''' Copy of the outer loop index, so builders can read the current instrument as ds row
    ''' IntHdrCnt.
    ''' </summary>
    Private IntHdrCnt As Long
    ''' <summary>
    ''' FnFormDetailLdgr and FnFormOppDetailLedger each add one to this counter, and no method here
    ''' sets it back. It therefore keeps rising across instruments and across calls on the same
    ''' instance.
    ''' </summary>
    Private InsGrpSlNo As Long
    ''' <summary>
    ''' The grid's CommAmt for the current instrument. FnSetToDB sets it to 0 after posting the
    ''' commission, which also changes how FnGetFASXml sets InitFrom on later link rows.
    ''' </summary>
    Private dblCommChrg As Double
    Private dblOBChrg As Double
    ''' <summary>
    ''' First holds each computed charge, then the overdue amount found by the appropriation scan,
    ''' or 0. FnFormDetailLdgr, FnGetFASXml and FnGetPreCloseFASXml read it in that second meaning.
    ''' </summary>
    Private dblPreClose As Double
    ''' <summary>
    ''' Realised amount of the current link row; FnSetToDB zeroes it once the row's ledgers are
    ''' built.
    ''' </summary>
    Private dblAcctRealzAmt As Double
    ''' <summary>
    ''' Declared as a String; FnSetToDB compares it with "Y".
    ''' </summary>
    Private blnWaiveOBChrg As String

    ''' <summary>
    ''' Per-row XML buffers: StrHdrXML holds the main Ledger elements, StrOppXML the opposite ones,
    ''' StrXMLPost both together and StrFASPost the vouchers. They are emptied after every link row.
    ''' </summary>
    Private StrXMLPost As String
    Private StrFASPost As String
    Private StrHdrXML As String
    Private StrOppXML As String
    ''' <summary>
    ''' Settlement option ID and name from the GL head lookup in FnFormDetailLdgr.
    ''' FnFormPreCloseChrgDet copies them onto the overdue row, so it has to run after that lookup.
    ''' </summary>
    Private SetlmntID, SetlmntOptnName As String

    Private objdal As New DAL_BRSPosting
    Private objxmlmsg As New clsXMLMessage
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objbl As New BL_BRS.BL_BRSPosting_BRS
    Private objBnkSys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Writes the ledger, voucher and ITEMDET XML of each link row in FnSetToDB.
    ''' </summary>
    Private objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Supplies insert group numbers through FnSetAutoNum.
    ''' </summary>
    Private objseq As New DAComCon_SeqCreator
    Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Computes each charge amount from the charge row's amount, Yrs, Mnths, Days and CalcDays.
    ''' </summary>
    Private ObjChrgCal As New clsDmdChrgCalc
    ''' <summary>
    ''' Gives the connection string that FnFetchFrmDB, FnSetToDB and FnCallFrmUIEvent open their
    ''' connection with.
    ''' </summary>
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Checks the combined ledger XML of each link row before it is inserted.
    ''' </summary>
    Private objBRVld As New BRValidation.ClsBRValidation

    ''' <summary>
    ''' Loads the screen in mode "N". After FnchkStat passes, it looks up strScrMVal through
    ''' FnFetchFrmUnAuth. It returns the stored screen, the input screen with P010, or the input
    ''' screen with "-1". The connection opened here is closed in Finally whichever path returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsTemp As New DataSet
            Dim dsUnauth As New DataSet
            Dim dsInitData As New DataSet
            Dim dthdr, dtHeader, dtItem As DataTable
            Dim intloop1, intloop2 As Integer
            Dim StrRet2(2), StrRet1(2) As String
            Dim dsunauthforMvalCheck As DataSet
            Dim valcheck As String
            Dim strValStr, strValStr1 As String

            ' Parses the request into dsobj and the entity fields, including strmode, strunqid and
            ' strScrMVal, which the rest of the method depends on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            strconn = objBConfg.GetCnStr
            ' The connection is keyed by strunqid, so every later call that passes strunqid uses
            ' it.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Only mode "N" is handled; for any other mode the method returns StrRet as an earlier
            ' call on this instance left it.
            Select Case strmode
                Case "N"
                    Dim dsunauthforNonMValCheck As New DataSet
                    Dim dsunauthfornonM As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' FnchkStat receives the screen XML rebuilt from dsobj; any result other than
                    ' "1" stops the load.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    If StrLclRet(0) <> "1" Then
                        ' The V002 text is followed by "CODE" and the status result, so a result
                        ' of 3 shows as the text followed by CODE3.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & "CODE" & StrLclRet(1), "")
                        ' The reply still carries "1" in element 0, with the message attached to
                        ' the screen.
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim dsUnauthforMVal As New DataSet
                    ' Looks for a stored copy of this screen for menu strMnuID under the key
                    ' strScrMVal in the operating branch.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    ' "6" adds P010 to the screen as received.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' Any result other than "6" and "0" counts as found. Element 1 is XML
                        ' whose first cell holds the stored screen XML, and that cell is parsed
                        ' again into dsInitData.
                        dsunauthforNonMValCheck = objthedll.FnXMLToDS(StrRet(1), "")
                        dsInitData = objthedll.FnXMLToDS(CType(dsunauthforNonMValCheck.Tables(0).Rows(0).Item(0), String), "")
                        ' When the stored screen has no rows, the method falls through and returns
                        ' StrRet as FnFetchFrmUnAuth gave it.
                        If dsInitData.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInitData, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' Nothing stored: the input screen goes back with "-1".
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet
            End Select
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
    End Function

    ''' <summary>
    ''' Posts the grid's instruments in mode "E". It joins every instrument's link rows into dsnew
    ''' and opens one ReadCommitted transaction. For each instrument and each matching link row it
    ''' builds the main and opposite ledgers with their vouchers, adds any commission and other-bank
    ''' charge once per instrument, then validates and inserts. The batch is committed when the last
    ''' insert succeeded and rolled back otherwise; an exception also rolls back and is rethrown.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsOut As DataSet
            Dim dsData As New DataSet
            Dim dsAccDet As New DataSet
            Dim strRtnFlag As String = "-1"
            Dim dsInitData As New DataSet
            Dim dsChrgAppr As New DataSet
            Dim dtGrdInput As DataTable

            Dim intChrg As Integer
            Dim strChrgXml As String
            Dim intSlNo, intBRDID, intloop As Integer
            Dim strBRNo, strOprtnID As String

            Dim blnTxnFlg, blnOvdFlg As Boolean

            Dim dtrAcctDetail As DataRow
            Dim strdata As String
            Dim dr As DataRow
            Dim firstrow As String
            Dim strrowcount As String
            Dim strRowXML As String
            Dim strValStr, strValStr1, strBRLedger As String
            Dim colcheck As DataColumnCollection
            Dim BRDIDTemp As String
            Dim strArrRet() As String

            ' Fills dsobj and the entity fields; strmode, strBusnDt and strunqid come from here.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' FnAssgnEvToStr has already set strTblName to the name of table 0; only menu BRSMPost
            ' replaces it here.
            Select Case Me.strMnuID

                Case "BRSMPost"
                    Me.strTblName = "BRS_tBillsReceivDet"

            End Select
            ' These four values come from the first screen row and apply to every instrument in
            ' the batch. A DBNull in any of them throws on the conversion and ends in the Catch
            ' below.
            strInputDate = CType(dsobj.Tables(0).Rows(0)("InstrDepDt"), String)
            strTxnPrdID = CType(dsobj.Tables(0).Rows(0)("BRSPrdID"), String)
            strTxnAcctID = CType(dsobj.Tables(0).Rows(0)("BRSAcctID"), String)
            strTxnBrID = CType(dsobj.Tables(0).Rows(0)("BrID"), String)

            'Set connection string
            strconn = objBConfg.GetCnStr
            ' Opened under strunqid; the transaction below and every data call reach it through
            ' that key.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The insert result and the failed list of an earlier call on this instance are not
            ' this call's.
            ReDim StrRtnILP(4)
            StrInstrNo = ""

            ' Only mode "E" posts. For any other mode nothing is built and StrInstrNo stays empty,
            ' so the inputs are blanked below and StrLclRet is returned with element 0 as an
            ' earlier call left it.
            Select Case strmode
                Case "E"
                    strArrRet = New String(2) {}
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' The grid XML that FnCallFrmUIEvent wrote: one row per instrument, with that
                    ' instrument's link rows stored as XML in hdnaccdet.
                    strxml = CType(dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml"), String)
                    dsData = objthedll.FnXMLToDS(strxml, "")
                    dtGrdInput = dsData.Tables(0).Copy
                    ' The copy becomes table 0 of ds, so ds must hold no table before this Add.
                    ' FnCallFrmUIEvent also adds a table to ds and does not empty it.
                    ds.Tables.Add(dtGrdInput)
                    ' The column is removed from ds only; dsData keeps it for the loop below.
                    ' Without an hdnaccdet column dsnew is not filled here, and the j loop reads
                    ' dsnew as it stands.
                    If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                        ds.Tables(0).Columns.Remove("hdnaccdet")
                        ' This loop uses the class counter i, which the posting loop reuses
                        ' afterwards.
                        For i = 0 To dsData.Tables(0).Rows.Count - 1
                            strdata = CType(dsData.Tables(0).Rows(i)("hdnaccdet"), String)
                            dsAccDet = objthedll.FnXMLToDS(strdata, "")
                            If i = 0 Then
                                ' The first instrument's link XML fixes dsnew's table, its column
                                ' names and their order.
                                dsnew = dsAccDet.Copy
                            Else
                                For k = 0 To dsAccDet.Tables(0).Rows.Count - 1
                                    ' strrowcount is the index the next row will get. For example,
                                    ' after a first instrument with 2 link rows the next link row
                                    ' goes to index 2. Because that index is not 0, FnAssignToDS1
                                    ' writes into the existing columns and adds none.
                                    strrowcount = CType(dsnew.Tables(0).Rows.Count, String)
                                    ' ITEMDET must be table 0 of dsnew. One row is added for each
                                    ' row k of a later instrument's XML.
                                    dr = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(dr)
                                    For j = 0 To dsAccDet.Tables(0).Columns.Count - 1
                                        ' Values are copied by column position: column j of the
                                        ' later XML is stored under the name of dsnew's column j.
                                        ' Every instrument's link XML therefore has to list its
                                        ' columns in the same order, with no more columns than the
                                        ' first one has.
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, CType(dsAccDet.Tables(0).Rows(k)(j), String), CInt(strrowcount))
                                    Next
                                Next
                            End If
                        Next
                    End If

                    blnTxnFlg = False
                    blnOvdFlg = False
                    StrXMLPost = ""
                    StrFASPost = ""
                    ' Every insert and status update from here on belongs to this transaction. It
                    ' ends at the commit or rollback after the loops, or at the rollback in the
                    ' Catch.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        IntHdrCnt = i
                        ' A new insert group number per instrument, from FnSetAutoNum with purpose
                        ' "IGRP". It becomes FASTxnID and InsGrpID in the ledgers, MnLdgrInsGrpID
                        ' on the opposite side, and FASTxnID in the ITEMDET row XML.
                        strInsGrpID = CType(FnSetAutoNum(strunqid, "IGRP", StrOprBrId), String)
                        ' CommAmt has to be numeric. A DBNull or text value throws, rolls back the
                        ' whole batch in the Catch and is rethrown.
                        dblCommChrg = CType(ds.Tables(0).Rows(i)("CommAmt"), Double)
                        ' blnWaiveOBChrg and dblOBChrg are reset per instrument and only assigned
                        ' when the grid has a non-null value. A null cell leaves them empty or zero.
                        blnWaiveOBChrg = "" : dblOBChrg = 0
                        If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(i)("WaiveOthBnkChrg")) Then
                                blnWaiveOBChrg = CType(ds.Tables(0).Rows(i)("WaiveOthBnkChrg"), String)
                            End If
                        End If
                        If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(i)("OthBnkChrg")) Then
                                dblOBChrg = CType(ds.Tables(0).Rows(i)("OthBnkChrg"), Double)
                            End If
                        End If

                        StrHdrXML = ""
                        StrOppXML = ""
                        StrXMLPost = ""
                        StrFASPost = ""

                        strRowXML = ""
                        ' A builder that failed for the previous instrument left its j loop
                        ' before the resets at the end of the link row. They are done here, so
                        ' this instrument starts with empty ledger and voucher sets and with no
                        ' overdue entry or appropriation left over.
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                        ProcClearDS(dsfas)
                        dblPreClose = 0
                        blnOvdFlg = False
                        strValStr = ""

                        ' For each instrument, every link row of every instrument is visited. Rows
                        ' that belong to other instruments do nothing except the cleanup at the
                        ' end of the loop body.
                        For j = 0 To dsnew.Tables(0).Rows.Count - 1
                            strBRNo = CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String)
                            BRDIDTemp = CType(ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), String)
                            InstrNo = CType(ds.Tables(0).Rows(i)("InstrNo"), String)
                            strOprtnID = CType(dsnew.Tables(0).Rows(j)("OprtnId"), String)
                            ' Both BRDIDs are converted to Integer before they are compared, so a
                            ' non-numeric value throws and rolls back the whole batch.
                            intSlNo = CType(ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), Integer)
                            intBRDID = CType(dsnew.Tables(0).Rows(j)("BRDID"), Integer)
                            dblAcctRealzAmt = CType(dsnew.Tables(0).Rows(j)("AcctRealzAmt"), Double)
                            ' blnTxnFlag is set only for dsnew rows whose BRDID matches this
                            ' instrument, and ProcFailedInstrNo clears it. While it is True, the
                            ' commission, other-bank charge, validation and insert steps further
                            ' down run for the row.
                            blnTxnFlag = (intSlNo = intBRDID)
                            If intSlNo = intBRDID Then
                                ' The main side's transaction ID uses the link row's PrdType plus
                                ' "TXN" as its purpose; for example, PrdType X gives XTXN. If
                                ' FnRtnTxnID gets no "-1", strTxnID keeps its previous value.
                                FnRtnTxnID(strTxnID, strunqid, CType(dsnew.Tables(0).Rows(j)("PrdType") & "TXN", String))

                                ' Exit For leaves only the j loop. The builder has already listed
                                ' the instrument, and the outer loop moves on to the next
                                ' instrument inside the same transaction.
                                If FnFormHeaderLdgr(dsxml) = False Then Exit For

                                ' Looks up the charges defined for this operation, using the
                                ' literal "BCHK", the link row's branch, product and account, and
                                ' the business date. The result is charge-row XML or an empty
                                ' string.
                                strChrgXml = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprtnID, "BCHK", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsnew.Tables(0).Rows(j)("AcctID"), String), strBusnDt)
                                ' When the charge lookup returns an empty string, dsInitData is set
                                ' to an empty dataset.
                                If Not (strChrgXml = "") Then dsInitData = objTdll.FnXMLToDS(strChrgXml, "") Else dsInitData = New DataSet

                                ' With no charge rows, strValStr stays empty and dblPreClose stays
                                ' 0 from the resets, so no overdue row is built.
                                If dsInitData.Tables.Count > 0 Then
                                    If dsInitData.Tables(0).Rows.Count > 0 Then
                                        For intChrg = 0 To dsInitData.Tables(0).Rows.Count - 1
                                            dsOut = ObjChrgCal.FnChrgRoutine(strunqid, CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsInitData.Tables(0).Rows(intChrg)("PrdChrgID"), String), CType(dsInitData.Tables(0).Rows(intChrg)("Amt"), Double), CType(dsInitData.Tables(0).Rows(intChrg)("Yrs"), Integer), CType(dsInitData.Tables(0).Rows(intChrg)("Mnths"), Integer), CType(dsInitData.Tables(0).Rows(intChrg)("Days"), Integer), CType(dsInitData.Tables(0).Rows(intChrg)("CalcDays"), Integer))
                                            ' With several charges, dblPreClose ends as the last
                                            ' charge's amount, but only the first charge's amount
                                            ' reaches FnGetODAmt.
                                            dblPreClose = CType(dsOut.Tables(0).Rows(0)("ChrgAmt"), Double)
                                            ' dblPreClose holds this charge, and FnGetODAmt
                                            ' appropriates the realised amount less the first
                                            ' charge. Example: realised 10000 with a charge of 250
                                            ' appropriates 9750.
                                            If intChrg = 0 Then strValStr = objdal.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j)("AcctID"), String), CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dblAcctRealzAmt - dblPreClose, String), CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), strBusnDt, CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), CType(dsnew.Tables(0).Rows(j)("OprType"), String))
                                            ' strValStr is passed ByRef and written back, so each
                                            ' charge adds to the appropriation built so far.
                                            dsChrgAppr = FnAppendAdjChrgs(strunqid, dsInitData, intChrg, CType(dsnew.Tables(0).Rows(j)("PrdID"), String), strValStr)
                                            ' dsOut is emptied after each charge; FnAppendAdjChrgs
                                            ' computes its own copy of the charge.
                                            ProcClearDS(dsOut)
                                        Next
                                        ' The rename gives the XML an Apprptn root with ApprRec
                                        ' rows. strValStr then holds the adjusted appropriation,
                                        ' which goes into the main Ledger element below.
                                        dsChrgAppr.DataSetName = "Apprptn"
                                        dsChrgAppr.Tables(0).TableName = "ApprRec"
                                        strValStr = objthedll.FnXMLInAttrFrmt(dsChrgAppr)

                                        ' The first appropriation row with OptnTypeID "15" and a
                                        ' positive OverDueAmt turns on the overdue entry. dblPreClose
                                        ' takes that OverDueAmt, and dtrAcctDetail keeps the row for
                                        ' FnFormPreCloseChrgDet. If no such row is found, dblPreClose
                                        ' is 0: no overdue row is posted, so no charge is held back.
                                        For intloop = 0 To dsChrgAppr.Tables(0).Rows.Count - 1
                                            If dsChrgAppr.Tables(0).Rows(intloop).Item("OptnTypeID") = "15" Then
                                                dtrAcctDetail = dsChrgAppr.Tables(0).Rows(intloop)
                                                dblPreClose = CType(dtrAcctDetail("OverDueAmt"), Double)
                                                If dblPreClose > 0 Then
                                                    blnOvdFlg = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        If blnOvdFlg = False Then dblPreClose = 0
                                        ' ProcClearDS removes the table from dsChrgAppr before
                                        ' clearing rows, so the table, and the row that
                                        ' dtrAcctDetail points at, keep their values for
                                        ' FnFormPreCloseChrgDet.
                                        ProcClearDS(dsChrgAppr)
                                    End If
                                End If

                                ' FnFormDetailLdgr reads dblPreClose, so it must follow the
                                ' overdue scan: the detail lines are appropriated from the
                                ' realised amount less that overdue amount.
                                If FnFormDetailLdgr(dsxml) = False Then Exit For
                                If blnOvdFlg = True Then
                                    ' dtrAcctDetail is the appropriation row found by the scan.
                                    ' The overdue row is appended after the detail rows, so it
                                    ' becomes the last row of DetailLdgr.
                                    If FnFormPreCloseChrgDet(dsxml, dtrAcctDetail) = False Then Exit For
                                End If
                                strValStr1 = objthedll.FnXMLInAttrFrmt(dsxml)
                                ' Each Ledger element carries the header and detail tables of
                                ' dsxml, followed by the appropriation XML, or nothing when there
                                ' were no charges.
                                StrHdrXML = StrHdrXML & "<" & "Ledger" & ">" & strValStr1 & strValStr & "</" & "Ledger" & ">"
                                ' The voucher builders read dsxml, so they must run before dsxml
                                ' is cleared further down. FnGetFASXml leaves out the overdue row
                                ' when dblPreClose is positive, and FnGetPreCloseFASXml adds it.
                                If FnGetFASXml(dsfas) = False Then Exit For
                                If blnOvdFlg = True Then
                                    If FnGetPreCloseFASXml(dsfas) = False Then Exit For
                                End If

                                ' The category is looked up for the TxnPrdID of the first detail
                                ' row, which is the screen's BRS product.
                                StrRet = objdal.FnSAM_sGetPrdCatgy(strunqid, CType(dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"), String))
                                If StrRet(0) = "-1" Then
                                    ' strPrdType is taken before FnRtnTxnID overwrites StrRet. The
                                    ' opposite side then gets its own transaction ID for that
                                    ' category, while the main ledger keeps the first one.
                                    strPrdType = CType(StrRet(2), String)
                                    FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                                    ' FnFormOppHeaderLdgr reads dsxml's DetailLdgr, so the main
                                    ' ledger must still be in dsxml here.
                                    If FnFormOppHeaderLdgr(dsOppxml) = False Then Exit For
                                    If FnFormOppDetailLedger(dsOppxml) = False Then Exit For
                                    strValStr1 = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                    StrOppXML = StrOppXML & "<Ledger>" & strValStr1 & "</Ledger>"
                                    If FnGetFASOppXml(dsfas) = False Then Exit For
                                Else
                                    ' A failed category lookup lists the instrument and leaves the
                                    ' j loop, the same way a builder failure does.
                                    ProcFailedInstrNo(InstrNo)
                                    Exit For
                                End If
                                ' One ITEMDET element per posted link row. It carries the
                                ' operating branch, business date, user, event time and the insert
                                ' group number as FASTxnID, with the values placed into the
                                ' attributes as they are.
                                strRowXML = strRowXML & "<ITEMDET BrID=" & Chr(34) & StrOprBrId & Chr(34) & " BusnDt=" & Chr(34) & strBusnDt & Chr(34) & " CrtdBy=" & Chr(34) & strUsrID & Chr(34) & " CrtdDt=" & Chr(34) & strCrtdDt & Chr(34) & " FASTxnID=" & Chr(34) & strInsGrpID & Chr(34) & " />"

                                ' The amounts and the overdue flag are reset so that a later link
                                ' row of the same instrument starts from zero.
                                dblAcctRealzAmt = 0
                                dblPreClose = 0

                                blnOvdFlg = False
                                strValStr = ""
                                ' firstrow takes the opposite detail Amount, that is the realised
                                ' amount, before dsOppxml is cleared. It is not reset between link
                                ' rows or instruments.
                                firstrow = CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String)

                                ' dsxml is cleared only after the opposite ledger and every
                                ' voucher that reads it have been built.
                                ProcClearDS(dsxml)

                                ProcClearDS(dsOppxml)
                            End If
                            If blnTxnFlag = True Then
                                If dblCommChrg > 0 Then
                                    If FnFormCommLdgr(dsxml) = False Then Exit For
                                    If FnFormOppCommLdgr(dsOppxml) = False Then Exit For
                                    If FnFormCommRecpt(dsfas) = False Then Exit For
                                    ' Visual Basic compares a String with Nothing as if Nothing
                                    ' were an empty string, so this runs whenever firstrow is not
                                    ' empty. firstrow then becomes the commission amount; for
                                    ' example, a realised 10000 with a commission of 100 leaves
                                    ' firstrow as 100.
                                    If firstrow <> Nothing Then
                                        firstrow = CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String)
                                    End If
                                    ' The commission entries are appended as further Ledger
                                    ' elements on each side, after the main and opposite ledgers
                                    ' of this link row.
                                    StrHdrXML = StrHdrXML & "<" & "Ledger" & ">" & objthedll.FnXMLInAttrFrmt(dsxml) & "</" & "Ledger" & ">"
                                    StrOppXML = StrOppXML & "<" & "Ledger" & ">" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</" & "Ledger" & ">"
                                    ProcClearDS(dsxml)
                                    ProcClearDS(dsOppxml)
                                    ' The commission is the instrument's: it posts with its first
                                    ' link row only, not again with the others.
                                    dblCommChrg = 0
                                End If
                                ' The other-bank charge is posted only when WaiveOthBnkChrg is "Y"
                                ' and the amount is positive, once per instrument like the
                                ' commission. Its two builders and receipt read
                                ' dsOBChrg from FnFormOBChrgLdgr, so their order is fixed in the
                                ' same way.
                                If blnWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                                    If FnFormOBChrgLdgr(dsxml) = False Then Exit For
                                    If FnFormOppOBChrgLdgr(dsOppxml) = False Then Exit For
                                    If FnFormOBRecpt(dsfas) = False Then Exit For

                                    ' When an other-bank charge follows, firstrow ends as that
                                    ' charge's amount, for example 50 after a commission of 100.
                                    If firstrow <> Nothing Then
                                        firstrow = CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String)
                                    End If
                                    StrHdrXML = StrHdrXML & "<" & "Ledger" & ">" & objthedll.FnXMLInAttrFrmt(dsxml) & "</" & "Ledger" & ">"
                                    StrOppXML = StrOppXML & "<" & "Ledger" & ">" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</" & "Ledger" & ">"
                                    dblOBChrg = 0
                                End If

                                ' All main-side Ledger elements come before all opposite-side ones
                                ' in the posted XML.
                                StrXMLPost = StrHdrXML & StrOppXML
                                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                                ' strRowXML holds the single ITEMDET element of this link row,
                                ' wrapped as a NewDataSet document.
                                strRowXML = "<NewDataSet>" & strRowXML & "</NewDataSet>"
                                strBRLedger = "<BRLedger>" & StrXMLPost & "</BRLedger>"
                                ' Validation receives the combined ledger XML wrapped in BRLedger,
                                ' together with the literals "A" and "BO", the override flag and
                                ' the screen schema.
                                StrLclRet = objBRVld.FnBrValidation(strMnuID, strBRLedger, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                                ' On a validation failure the method returns from inside the open
                                ' transaction. Only the Finally block runs after this, closing the
                                ' connection and clearing the datasets.
                                If Not StrLclRet(0) = "-1" Then
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If
                                ' Ledger XML, FAS XML, ITEMDET row XML and firstrow go to the
                                ' insert in one call, and "-1" means success. Any other result
                                ' leaves both loops, and the whole batch is rolled back below.
                                StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strRowXML, "MT", strlang, StrErrMsg, True, strMnuID, firstrow)
                                If StrRtnILP(0) <> "-1" Then
                                    GoTo LdgrRefused
                                End If
                                ' Each posted instrument's status is updated inside the batch
                                ' transaction.
                                objdal.FnBRS_sUpdInstrStatus(strunqid, strBRNo, BRDIDTemp)
                            End If
                            ' This cleanup runs for every link row, matched or not, so each
                            ' matched link row is validated and inserted on its own.
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                            ProcClearDS(dsfas)
                            ProcClearDS(dsfas2)
                            StrXMLPost = ""
                            StrFASPost = ""
                            StrHdrXML = ""
                            StrOppXML = ""
                            strRowXML = ""
                        Next
                    Next
' Both the GoTo from a refused insert and the normal end of the loops arrive here. An instrument
' whose builder failed left its j loop before any insert, so the batch still commits when the last
' insert that ran succeeded, and that instrument is only listed in StrInstrNo.
LdgrRefused:
                    ' This test uses StrRtnILP as left by the last FnInsertInstLdgrEntry call.
                    If StrRtnILP(0) = "-1" Then
                        StrLclRet(0) = StrRtnILP(0)
                        ' FnAssgnMsgParam places StrRtnILP(1) into the P023 text; P020 and then
                        ' P023 are appended.
                        Dim strArrMsg As String = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objTdll.FNReadResource("P023", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strlang, "MSG"), "")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strArrMsg, "")
                        ' A third element other than "0" is reported through P042, carrying that
                        ' value.
                        If StrRtnILP(2) <> "0" Then
                            Dim strArrMsg1 As String = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(2).ToString, objTdll.FNReadResource("P042", strlang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strArrMsg1, "")
                        End If
                        ' The commit covers every insert and status update of the batch.
                        objDATxn.FuncCommitTransaction(strunqid)
                    Else
                        ' When no insert ran in this call, StrRtnILP(1) is Nothing after the
                        ' ReDim, and StrErrMsg becomes Nothing too.
                        StrErrMsg = StrRtnILP(1)
                        StrLclRet(0) = "0"
                        ' The rollback leaves no instrument of the batch posted, so all are listed.
                        StrInstrNo = ""
                        For Each drInstr As DataRow In ds.Tables(0).Rows
                            ProcFailedInstrNo(CType(drInstr("InstrNo"), String))
                        Next
                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If
            End Select

            ' StrInstrNo lists every failed instrument. When it is empty, the inputs below are
            ' blanked so the screen returns cleared; when it is not, the inputs are kept.
            ' FnSetToDB clears this field when it starts.
            If StrInstrNo <> "" Then
                ' FnAssgnMsgParam places the list, for example C1,C2, into the P037 text.
                StrErrMsg1 = objTdll.FNReadResource("P037", strlang, "MSG")
                Dim strArrMsg As String = clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strArrMsg, "")
            Else
                ' Blanking the product, account, date and grid XML makes the reply a cleared
                ' screen.
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = ""
            End If

            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' After the rollback the exception goes on to the caller.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            ' The shared datasets and post strings, ds and dsnew among them, are emptied here, so
            ' a later call on the same instance starts without this batch's rows.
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
    ''' Adds InstrNo to the comma-joined StrInstrNo list; for example, C1 then C2 gives C1,C2. It
    ''' also clears blnTxnFlag so the posting step for the current link row is skipped. Repeated
    ''' numbers are not checked.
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
    ''' The charge is computed again, and the result is added to the matching appropriation row.
    ''' Example: OptnAmt 1000, OverDueAmt 200 and a charge of 50 give OptnAmt 1050, OverDueAmt 250
    ''' and PendAmt 0. The rows are also written back to StrApprXML.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Dim DSOut, DSApprXML As DataSet
        Dim DVApprXML As DataView
        Dim IntGrid As Integer
        Dim StrApprXML1, StrSearch As String
        ' An exception anywhere in here is swallowed by the empty Catch: StrApprXML stays as it
        ' was passed, and the function returns Nothing.
        Try
            DSOut = New DataSet
            DSApprXML = New DataSet
            DSOut = New DataSet
            StrApprXML1 = StrApprXML
            ' The charge is computed again from the same charge row, so FnChrgRoutine runs twice
            ' per charge: once in FnSetToDB and once here.
            DSOut = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, CType(DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), String), CType(DsChrg.Tables(0).Rows(intChrg)("Amt"), Double), CType(DsChrg.Tables(0).Rows(intChrg)("Yrs"), Integer), CType(DsChrg.Tables(0).Rows(intChrg)("Mnths"), Integer), CType(DsChrg.Tables(0).Rows(intChrg)("Days"), Integer), CType(DsChrg.Tables(0).Rows(intChrg)("CalcDays"), Integer))
            ' StrApprXML holds the appropriation built so far; for the first charge it is the
            ' result of FnGetODAmt.
            DSApprXML = objTdll.FnXMLToDS(StrApprXML1, "")
            For IntGrid = 0 To DSApprXML.Tables(0).Rows.Count - 1
                DVApprXML = New DataView(DSApprXML.Tables(0))
                ' Filter example: AcctID A1, BrID B1, PrdID P1, a charge of 50 and OptnTypeID T
                ' give AcctID='A1' and BrID='B1' And PrdID='P1' AND OverDueAmt='50' AND
                ' OptnTypeID='T'.
                StrSearch = "AcctID=" & "'" & DSApprXML.Tables(0).Rows(IntGrid)("AcctID") & "'" & " and " & "BrID=" & "'" & DSApprXML.Tables(0).Rows(IntGrid)("BrID") & "'" & " And " & "PrdID=" & "'" & DSApprXML.Tables(0).Rows(IntGrid)("PrdID") & "'" & " AND " & "OverDueAmt=" & "'" & CType(DSOut.Tables(0).Rows(0)("ChrgAmt"), Double) & "'" & " AND " & "OptnTypeID=" & "'" & DSOut.Tables(0).Rows(0)("OptnTypeID") & "'"
                ' The filter is set on the table's DefaultView and Count is read from that same
                ' view; the row loop itself walks the unfiltered Rows.
                DVApprXML.Table.DefaultView.RowFilter = StrSearch
                ' A match means a row for this account, branch and product already carries the
                ' charge as its overdue amount, and the current row is then left unchanged.
                If DVApprXML.Table.DefaultView.Count = 0 Then
                    ' Only rows of the charge's option type take the charge; all other rows keep
                    ' their amounts.
                    If DSOut.Tables(0).Rows(0)("OptnTypeID") = DSApprXML.Tables(0).Rows(IntGrid)("OptnTypeID") Then
                        DSApprXML.Tables(0).Rows(IntGrid)("OptnAmt") = CType(DSApprXML.Tables(0).Rows(IntGrid)("OptnAmt"), Double) + CType(DSOut.Tables(0).Rows(0)("ChrgAmt"), Double)
                        DSApprXML.Tables(0).Rows(IntGrid)("OverDueAmt") = CType(DSApprXML.Tables(0).Rows(IntGrid)("OverDueAmt"), Double) + CType(DSOut.Tables(0).Rows(0)("ChrgAmt"), Double)
                        DSApprXML.Tables(0).Rows(IntGrid)("PendAmt") = 0
                    End If
                End If
            Next IntGrid
            ' Writing the adjusted XML back makes the next charge's pass start from these amounts.
            StrApprXML = objTdll.FnXMLInAttrFrmt(DSApprXML)
            Return DSApprXML
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Removes every table, not only the rows. The builders add HeaderLdgr, DetailLdgr and
    ''' TransactionDetails by name, and adding a name that is still present throws, which their
    ''' Catch turns into a failed instrument. The DataSet object itself is kept, so the fields that
    ''' refer to it stay usable.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub
    ''' <summary>
    ''' Builds the single HeaderLdgr row of the main ledger from dsnew row j, ds row i, strTxnID and
    ''' strInsGrpID, so FnRtnTxnID and FnSetAutoNum must run first. Any exception, such as a DBNull
    ''' cell or a leftover HeaderLdgr table, lists the instrument and returns False.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try

            ' dsxml must be empty here, because FnAssignToDS2 writes to table index 0 and this
            ' table has to be that one.
            dsxml.Tables.Add("HeaderLdgr")
            Dim drheader As DataRow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(drheader)
            Dim colheader As DataColumnCollection = dsxml.Tables("HeaderLdgr").Columns
            With colheader
                ' BrID and OprBrID both take the link row's branch.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j)("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j)("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "JVNo", ds.Tables(0).Rows(i)("JVNo"), 0)
                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' The main header carries HdrUnqID 1 and its detail rows carry 2; the opposite
                ' ledger uses 2 for its header and 1 for its detail row.
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                ' MnLdgrInsGrpID is 0 on the main header, while the opposite header carries the
                ' insert group number in it.
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 0)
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
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the main ledger's DetailLdgr table, with one row per appropriation line that has a
    ''' positive OptnAmt. The settlement option comes from the GL head lookup for the link row's
    ''' operation and product; the lines come from FnGetODAmt for the realised amount less
    ''' dblPreClose. No positive line, a lookup result other than "-1" or any exception lists the
    ''' instrument and returns False.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dsAcct, dsdetl As New DataSet
            Dim StrRet(2) As String
            Dim OptnAmt As Double
            Dim strGLHeadID, strGLheadName, strOptType, strOptnTypeID, strOprtnId, strSetlmntID As String
            Dim strRcvdTaxAmt As String
            Dim OverDueAmt As Double
            Dim rowno As Integer
            Dim rowcount As Integer

            ' The counter moves even when the lookups below fail.
            InsGrpSlNo = InsGrpSlNo + 1
            ' Example: a realised 10000 with an overdue amount of 300 in dblPreClose is
            ' appropriated as 9700; with dblPreClose at 0 the full 10000 is appropriated.
            OverDueAmt = dblAcctRealzAmt - dblPreClose
            StrRet = objdal.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j)("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j)("PrdID"))
            If StrRet(0) = "-1" Then
                dsdetl = objTdll.FnXMLToDS(StrRet(1), "")
                ' Only the first GL head row is used; these fields are also left for
                ' FnFormPreCloseChrgDet.
                SetlmntID = dsdetl.Tables(0).Rows(0)("SetlmntOptnID")
                SetlmntOptnName = dsdetl.Tables(0).Rows(0)("SetlmntOptnName")
                ' DetailLdgr is added after HeaderLdgr, so it is table index 1, the index
                ' FnAssignToDS3 receives below.
                dsxml.Tables.Add("DetailLdgr")
                ' The date passed is the instrument's InstrStatDt, read through IntHdrCnt.
                strSetlmntID = objdal.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j)("AcctID"), String), dsnew.Tables(0).Rows(j)("PrdID"), CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(OverDueAmt, String), CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), strBusnDt, CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), dsnew.Tables(0).Rows(j)("OprType"))
                dsAcct = objTdll.FnXMLToDS(strSetlmntID, "")
                For rowno = 0 To dsAcct.Tables(0).Rows.Count - 1
                    OptnAmt = dsAcct.Tables(0).Rows(rowno)("OptnAmt")
                    ' Lines with a zero or negative OptnAmt produce no row.
                    If OptnAmt > 0 Then
                        strOptnTypeID = dsAcct.Tables(0).Rows(rowno)("OptnTypeID")
                        strOptType = dsAcct.Tables(0).Rows(rowno)("OptnType")
                        strGLheadName = dsAcct.Tables(0).Rows(rowno)("GLHeadName")
                        strGLHeadID = dsAcct.Tables(0).Rows(rowno)("GLHeadID")

                        ' GLHeadIDCD becomes the row's TxnType; FnGetFASXml posts a debit for "D"
                        ' and a credit for anything else.
                        strRcvdTaxAmt = dsAcct.Tables(0).Rows(rowno)("GLHeadIDCD")
                        strOprtnId = dsnew.Tables(0).Rows(j)("OprtnId")
                        Dim dr As DataRow = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(dr)
                        Dim col As DataColumnCollection = dsxml.Tables("DetailLdgr").Columns
                        With col
                            ' rowcount counts the rows written, so the first row adds the columns
                            ' and TxnIDSubSlNo runs 1, 2, 3. Example: lines of 500, 0 and 200 give
                            ' two rows, numbered 1 and 2, with amounts 500 and 200.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(dsxml.Tables("DetailLdgr").Rows.Count, String), 1, rowcount)
                            FnAssignToDS3(dsxml, "OptnType", strOptType, 1, rowcount)
                            FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, rowcount)
                            FnAssignToDS3(dsxml, "OptnName", strGLheadName, 1, rowcount)
                            FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, rowcount)

                            FnAssignToDS3(dsxml, "SetlmntID", CType(dsdetl.Tables(0).Rows(0)("SetlmntOptnID"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", CType(dsdetl.Tables(0).Rows(0)("SetlmntOptnName"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "Amount", CType(OptnAmt, String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, rowcount)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, rowcount)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnJVNo", CType(ds.Tables(0).Rows(IntHdrCnt)("JVNo"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, rowcount)
                            FnAssignToDS3(dsxml, "ValueDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, rowcount)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, rowcount)
                            FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, rowcount)
                            FnAssignToDS3(dsxml, "HdrUnqID", CType(2, String), 1, rowcount)
                            ' All main detail rows built in one call share the same InsGrpSlNo
                            ' value.
                            FnAssignToDS3(dsxml, "InsGrpSlNo", CType(InsGrpSlNo, String), 1, rowcount)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(0, String), 1, rowcount)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, rowcount)
                            FnAssignToDS3(dsxml, "Ldgr", CType(dsnew.Tables(0).Rows(j)("PrdType"), String), 1, rowcount)
                            FnAssignToDS3(dsxml, "TxnType", CType(strRcvdTaxAmt, String), 1, rowcount)

                        End With

                        rowcount = rowcount + 1

                    End If


                Next rowno
                If rowcount > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' A GL head lookup other than "-1" fails the instrument without adding DetailLdgr.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the main side of the commission entry. FnFrameBRSComm receives the link row's branch,
    ''' the screen's BRS product, dblCommChrg and the insert group, and returns dsComm: table 0
    ''' holds header rows, table 1 detail rows and table 2 voucher rows. Row 0 of each serves this
    ''' side and row 1 the opposite side. dsComm is kept in a field because FnFormOppCommLdgr and
    ''' FnFormCommRecpt read it next.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr, drAcctdet As DataRow

        Dim StrRet(2) As String
        Dim strbrdid, strprdid, strcomm As String
        Try
            ' dsxml must have been cleared first, as FnSetToDB does, because HeaderLdgr is added
            ' again here.
            dsxml.Tables.Add("HeaderLdgr")
            dr = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)

            col = dsxml.Tables("HeaderLdgr").Columns

            ' The branch comes from dsnew row j, the current link row.
            strbrdid = CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String)
            strprdid = strTxnPrdID
            strcomm = "BRSComm"
            strxml = objdal.FnFrameBRSComm(strunqid, strbrdid, strprdid, dblCommChrg, strBusnDt, strUsrID, strcomm, strInsGrpID)

            dsComm = objTdll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                ' Fewer than two header rows fails the instrument, since the opposite builder
                ' needs row 1.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    drAcctdet = dsComm.Tables(0).Rows(0)

                    With col
                        FnAssignToDS2(dsxml, "BrID", CType(drAcctdet("BrID"), String), 0)
                        FnAssignToDS2(dsxml, "PrdID", CType(drAcctdet("PrdID"), String), 0)
                        FnAssignToDS2(dsxml, "AcctID", CType(drAcctdet("AcctID"), String), 0)
                        FnAssignToDS2(dsxml, "OprBrID", CType(drAcctdet("OprBrID"), String), 0)
                        FnAssignToDS2(dsxml, "TxnID", CType(drAcctdet("TxnID"), String), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", CType(drAcctdet("InsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "JVNo", "", 0)
                        FnAssignToDS2(dsxml, "OprType", CType(drAcctdet("OprType"), String), 0)
                        FnAssignToDS2(dsxml, "OprID", CType(drAcctdet("OprID"), String), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", CType(drAcctdet("FrmIDH"), String), 0)

                        FnAssignToDS2(dsxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", CType(drAcctdet("TxnSrc"), String), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    dsxml.Tables.Add("DetailLdgr")
                    dr = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(dr)

                    col = dsxml.Tables("DetailLdgr").Columns
                    ' The detail values come from row 0 of table 1; if table 1 has no rows this
                    ' throws and the Catch lists the instrument.
                    drAcctdet = dsComm.Tables(1).Rows(0)
                    With col
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", CType(drAcctdet("OptnType"), String), 1, 0)

                        FnAssignToDS3(dsxml, "OptnTypeID", CType(drAcctdet("OptnTypeID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", CType(drAcctdet("GLHeadID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", CType(drAcctdet("SetlmntID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", CType(drAcctdet("SetlmntOptnName"), String), 1, 0)
                        ' The amount is dblCommChrg itself, not a value from dsComm; cheque
                        ' number, dates and status come from instrument row IntHdrCnt.
                        FnAssignToDS3(dsxml, "Amount", CType(dblCommChrg, String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", CType(drAcctdet("TxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", CType(drAcctdet("ContraOprtnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", CType(drAcctdet("TxnBrID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", CType(drAcctdet("TxnPrdID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", CType(drAcctdet("TxnACNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", CType(drAcctdet("TxnJVNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", CType(drAcctdet("HdrUnqID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", CType(drAcctdet("InsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 1, 0)
                        ' Unlike the main detail rows, the commission detail row carries the
                        ' instrument's BRDID.
                        FnAssignToDS3(dsxml, "BRDID", CType(ds.Tables(0).Rows(IntHdrCnt)("BRDID_BRS_tBillsReceivDet"), String), 1, 0)

                        FnAssignToDS3(dsxml, "TxnType", CType(drAcctdet("TxnType"), String), 1, 0)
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
    ''' <summary>
    ''' Builds the main side of the other-bank charge in the same way as the commission, with the
    ''' literal "BRSOthBnkCom". The result is kept in dsOBChrg for FnFormOppOBChrgLdgr and
    ''' FnFormOBRecpt.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr, drAcctdet As DataRow

        Dim StrRet(2) As String
        Dim strbrdid, strprdid, strcomm As String
        Try
            dsxml.Tables.Add("HeaderLdgr")
            dr = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)

            col = dsxml.Tables("HeaderLdgr").Columns

            strbrdid = CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String)
            strprdid = strTxnPrdID
            strcomm = "BRSOthBnkCom"
            strxml = objdal.FnFrameBRSComm(strunqid, strbrdid, strprdid, dblCommChrg, strBusnDt, strUsrID, strcomm, strInsGrpID)

            dsOBChrg = objTdll.FnXMLToDS(strxml, "")
            If dsOBChrg.Tables.Count > 0 Then
                ' As with the commission, at least two header rows are needed, because the
                ' opposite builder reads row 1.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    drAcctdet = dsOBChrg.Tables(0).Rows(0)

                    With col
                        FnAssignToDS2(dsxml, "BrID", CType(drAcctdet("BrID"), String), 0)
                        FnAssignToDS2(dsxml, "PrdID", CType(drAcctdet("PrdID"), String), 0)
                        FnAssignToDS2(dsxml, "AcctID", CType(drAcctdet("AcctID"), String), 0)
                        FnAssignToDS2(dsxml, "OprBrID", CType(drAcctdet("OprBrID"), String), 0)
                        FnAssignToDS2(dsxml, "TxnID", CType(drAcctdet("TxnID"), String), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", CType(drAcctdet("InsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "JVNo", "", 0)
                        FnAssignToDS2(dsxml, "OprType", CType(drAcctdet("OprType"), String), 0)
                        FnAssignToDS2(dsxml, "OprID", CType(drAcctdet("OprID"), String), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", CType(drAcctdet("FrmIDH"), String), 0)

                        FnAssignToDS2(dsxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", CType(drAcctdet("TxnSrc"), String), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    dsxml.Tables.Add("DetailLdgr")
                    dr = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(dr)

                    col = dsxml.Tables("DetailLdgr").Columns
                    drAcctdet = dsOBChrg.Tables(1).Rows(0)
                    With col
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", CType(drAcctdet("OptnType"), String), 1, 0)

                        FnAssignToDS3(dsxml, "OptnTypeID", CType(drAcctdet("OptnTypeID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", CType(drAcctdet("GLHeadID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", CType(drAcctdet("SetlmntID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", CType(drAcctdet("SetlmntOptnName"), String), 1, 0)
                        ' The amount written is dblOBChrg.
                        FnAssignToDS3(dsxml, "Amount", CType(dblOBChrg, String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", CType(drAcctdet("TxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", CType(drAcctdet("ContraOprtnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", CType(drAcctdet("TxnBrID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", CType(drAcctdet("TxnPrdID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", CType(drAcctdet("TxnACNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", CType(drAcctdet("TxnJVNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", CType(drAcctdet("HdrUnqID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", CType(drAcctdet("InsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", CType(drAcctdet("TxnType"), String), 1, 0)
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
    ''' <summary>
    ''' Builds the opposite ledger's header on the screen's BRS product and account, with Ldgr
    ''' "BRS". It reads TxnBrID from dsxml's DetailLdgr row 0, so it must run while the main ledger
    ''' is still in dsxml. dsOppxml must be empty, because this table becomes its table 0.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            Dim drheader As DataRow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drheader)
            Dim colheader As DataColumnCollection = dsOppxml.Tables("HeaderLdgr").Columns
            With colheader
                FnAssignToDS2(dsOppxml, "BrID", CType(dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), String), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "JVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 0)
                FnAssignToDS2(dsOppxml, "OprType", CType(dsnew.Tables(0).Rows(j)("OprType"), String), 0)
                FnAssignToDS2(dsOppxml, "OprID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                ' The insert group number also goes into MnLdgrInsGrpID, where the main header has
                ' 0.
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
    ''' <summary>
    ''' Adds the single opposite detail row, for the full realised amount. The GL head and
    ''' settlement option come from the first row of FnGetGLHeadDetl, called with the opposite
    ''' header's operation, the literal "BCHK" and the screen's BRS product. FnFormOppHeaderLdgr
    ''' must run first, because the row goes to table index 1 and the lookup reads the header's
    ''' OprID.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Try

            Dim dsdetl As New DataSet
            Dim StrDrawBr, strValStr As String
            Dim OptnAmt As Double
            Dim strGLHeadID, strGLheadName, strOptType, strOptnTypeID, strOprtnId, strSetlmntID As String
            Dim Ldgr As Boolean
            Dim rowcount As Integer

            ' The row exists before the lookup, so a failed lookup leaves an empty DetailLdgr in
            ' dsOppxml until ProcClearDS runs.
            dsOppxml.Tables.Add("DetailLdgr")
            Dim dr As DataRow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)
            Dim col As DataColumnCollection = dsOppxml.Tables("DetailLdgr").Columns

            ' The result goes into the shared StrRet field.
            StrRet = FnGetGLHeadDetl(strunqid, CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), String), "BCHK", strTxnPrdID)
            If StrRet(0) = "-1" Then
                dsdetl = objTdll.FnXMLToDS(StrRet(1), "")
                If dsdetl.Tables(0).Rows.Count > 0 Then
                    ' Continues the main ledger's numbering: if FnFormDetailLdgr set the counter
                    ' to 5, the opposite row gets 6.
                    InsGrpSlNo = InsGrpSlNo + 1
                    With col
                        ' TxnIDSubSlNo is the number of main detail rows, overdue row included;
                        ' for example, two main lines give 2.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", CType(dsxml.Tables("DetailLdgr").Rows.Count, String), 1)
                        ' rowcount is never changed here, so row 0 of the lookup is the one used.
                        FnAssignToDS2(dsOppxml, "OptnType", CType(dsdetl.Tables(0).Rows(rowcount)("OptnType"), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", CType(dsdetl.Tables(0).Rows(rowcount)("OptnTypeID"), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", CType(dsdetl.Tables(0).Rows(rowcount)("GlHeadName"), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", CType(dsdetl.Tables(0).Rows(rowcount)("GLHeadId"), String), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", CType(dsdetl.Tables(0).Rows(rowcount)("SetlmntOptnID"), String), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", CType(dsdetl.Tables(0).Rows(rowcount)("SetlmntOptnName"), String), 1)
                        ' The full realised amount, for example 10000, even when the main side was
                        ' appropriated from 9700 and given an overdue row of 300.
                        FnAssignToDS2(dsOppxml, "Amount", CType(dblAcctRealzAmt, String), 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1)
                        FnAssignToDS2(dsOppxml, "BRDID", CType(ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnJVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(i)("InstrNo"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(i)("InstrDt"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(i)("DrawnBnk"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(i)("DrawnBr"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        FnAssignToDS2(dsOppxml, "ValueDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", CType(ds.Tables(0).Rows(i)("InstrStat"), String), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", CType(InsGrpSlNo, String), 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        ' The detail row's Ldgr and the header's Ldgr are both "BRS", which
                        ' FnGetFASOppXml copies into InitFrom.
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        FnAssignToDS2(dsOppxml, "TxnType", CType(dsdetl.Tables(0).Rows(rowcount)("GlHeadIdCD"), String), 1)
                    End With
                    Ldgr = True
                End If

                ' A lookup that returns no rows fails the instrument.
                If Ldgr = True Then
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
    ''' <summary>
    ''' Builds the opposite side of the commission from row 1 of dsComm tables 0 and 1, so
    ''' FnFormCommLdgr must have loaded dsComm for the same instrument first. A missing row 1
    ''' throws, and the Catch lists the instrument.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr, drAcctdet As DataRow

        Dim StrRet(2) As String
        Dim strbrdid, strprdid, strcomm As String
        Try
            ' dsOppxml must be empty here; FnSetToDB clears it after the opposite ledger is built.
            dsOppxml.Tables.Add("HeaderLdgr")
            dr = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)
            col = dsOppxml.Tables("HeaderLdgr").Columns
            drAcctdet = dsComm.Tables(0).Rows(1)

            With col
                FnAssignToDS2(dsOppxml, "BrID", CType(drAcctdet("BrID"), String), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CType(drAcctdet("PrdID"), String), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CType(drAcctdet("AcctID"), String), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CType(drAcctdet("OprBrID"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnID", CType(drAcctdet("TxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CType(drAcctdet("InsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", CType(drAcctdet("OprType"), String), 0)
                FnAssignToDS2(dsOppxml, "OprID", CType(drAcctdet("OprID"), String), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CType(drAcctdet("FrmIDH"), String), 0)

                FnAssignToDS2(dsOppxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CType(drAcctdet("TxnSrc"), String), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")
            dr = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)

            col = dsOppxml.Tables("DetailLdgr").Columns
            drAcctdet = dsComm.Tables(1).Rows(1)
            With col
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", CType(drAcctdet("OptnType"), String), 1, 0)

                FnAssignToDS3(dsOppxml, "OptnTypeID", CType(drAcctdet("OptnTypeID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", CType(drAcctdet("GLHeadName"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", CType(drAcctdet("GLHeadID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", CType(drAcctdet("SetlmntID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", CType(drAcctdet("SetlmntOptnName"), String), 1, 0)
                ' The amount is dblCommChrg, so it must still hold the commission. FnSetToDB
                ' zeroes it only after this builder and the receipt have run.
                FnAssignToDS3(dsOppxml, "Amount", CType(dblCommChrg, String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", CType(drAcctdet("TxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", CType(drAcctdet("ContraOprtnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", CType(drAcctdet("TxnBrID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", CType(drAcctdet("TxnPrdID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", CType(drAcctdet("TxnACNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", CType(drAcctdet("TxnJVNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", CType(drAcctdet("HdrUnqID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", CType(drAcctdet("InsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", CType(ds.Tables(0).Rows(IntHdrCnt)("BRDID_BRS_tBillsReceivDet"), String), 1, 0)

                FnAssignToDS3(dsOppxml, "TxnType", CType(drAcctdet("TxnType"), String), 1, 0)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the opposite side of the other-bank charge from row 1 of dsOBChrg tables 0 and 1, in
    ''' the same way FnFormOppCommLdgr uses dsComm, with dblOBChrg as the amount.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr, drAcctdet As DataRow

        Dim StrRet(2) As String
        Dim strbrdid, strprdid, strcomm As String
        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            dr = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)
            col = dsOppxml.Tables("HeaderLdgr").Columns
            drAcctdet = dsOBChrg.Tables(0).Rows(1)

            With col
                FnAssignToDS2(dsOppxml, "BrID", CType(drAcctdet("BrID"), String), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CType(drAcctdet("PrdID"), String), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CType(drAcctdet("AcctID"), String), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CType(drAcctdet("OprBrID"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnID", CType(drAcctdet("TxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CType(drAcctdet("InsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", CType(drAcctdet("OprType"), String), 0)
                FnAssignToDS2(dsOppxml, "OprID", CType(drAcctdet("OprID"), String), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CType(drAcctdet("FrmIDH"), String), 0)

                FnAssignToDS2(dsOppxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CType(drAcctdet("TxnSrc"), String), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")
            dr = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)

            col = dsOppxml.Tables("DetailLdgr").Columns
            drAcctdet = dsOBChrg.Tables(1).Rows(1)
            With col
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", CType(drAcctdet("OptnType"), String), 1, 0)

                FnAssignToDS3(dsOppxml, "OptnTypeID", CType(drAcctdet("OptnTypeID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", CType(drAcctdet("GLHeadName"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", CType(drAcctdet("GLHeadID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", CType(drAcctdet("SetlmntID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", CType(drAcctdet("SetlmntOptnName"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "Amount", CType(dblOBChrg, String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", CType(drAcctdet("TxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", CType(drAcctdet("FASTxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", CType(drAcctdet("ContraOprtnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", CType(drAcctdet("TxnBrID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", CType(drAcctdet("TxnPrdID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", CType(drAcctdet("TxnACNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", CType(drAcctdet("TxnJVNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", CType(drAcctdet("HdrUnqID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", CType(drAcctdet("InsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CType(drAcctdet("MnLdgrInsGrpID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CType(drAcctdet("MnLdgrInsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", CType(drAcctdet("Ldgr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", CType(drAcctdet("TxnType"), String), 1, 0)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends the overdue row to the main DetailLdgr. The option, GL head and TxnType come from
    ''' the appropriation row drPC, the amount from its OverDueAmt, and the settlement option from
    ''' the fields that FnFormDetailLdgr filled. It must follow FnFormDetailLdgr, whose columns it
    ''' reuses.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Try
            Dim dr As DataRow
            Dim col As DataColumnCollection
            Dim dsChrg As DataSet
            Dim rcount As Integer
            ' rcount is at least 1 once FnFormDetailLdgr has succeeded, so FnAssignToDS3 adds no
            ' columns. The new row is the last one, which FnGetPreCloseFASXml relies on.
            rcount = dsxml.Tables("DetailLdgr").Rows.Count
            dr = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(dr)

            col = dsxml.Tables("DetailLdgr").Columns
            With col
                FnAssignToDS3(dsxml, "OptnType", CType(drPC("OptnType"), String), 1, rcount)
                FnAssignToDS3(dsxml, "OptnTypeID", CType(drPC("OptnTypeID"), String), 1, rcount)
                FnAssignToDS3(dsxml, "OptnName", CType(drPC("GlHeadName"), String), 1, rcount)
                FnAssignToDS3(dsxml, "OptnID", CType(drPC("GLHeadId"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnType", CType(drPC("GLHeadIDCD"), String), 1, rcount)
                ' TxnIDSubSlNo is left empty on this row.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType("", String), 1, rcount)
                FnAssignToDS3(dsxml, "SetlmntID", CType(SetlmntID, String), 1, rcount)
                FnAssignToDS3(dsxml, "SetlmntOptnName", CType(SetlmntOptnName, String), 1, rcount)
                ' OverDueAmt is the value the scan put into dblPreClose, so the row and its
                ' voucher carry the same amount.
                FnAssignToDS3(dsxml, "Amount", CType(drPC("OverDueAmt"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, rcount)
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, rcount)
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, rcount)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, rcount)
                FnAssignToDS3(dsxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnPrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnACNo", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnJVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(i)("InstrNo"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(i)("InstrDt"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(i)("DrawnBnk"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(i)("DrawnBr"), String), 1, rcount)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, rcount)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, rcount)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, rcount)
                FnAssignToDS3(dsxml, "Narration", " ", 1, rcount)
                FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(i)("InstrStat"), String), 1, rcount)
                FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1, rcount)

                FnAssignToDS3(dsxml, "HdrUnqID", CType(1, String), 1, rcount)
                ' InsGrpSlNo is the fixed value 1 here, not the running counter.
                FnAssignToDS3(dsxml, "InsGrpSlNo", CType(1, String), 1, rcount)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, rcount)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, rcount)
                ' Ldgr is the literal "LON" on this row, where the other main detail rows take the
                ' link row's PrdType.
                FnAssignToDS3(dsxml, "Ldgr", CType("LON", String), 1, rcount)
            End With
            Return True

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one TransactionDetails voucher row per main detail row. Branch, product and account
    ''' come from the main header; GL head, side and amount come from the detail row.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr As DataRow
        Dim intRowMax, IntRowCntExc As Integer
        Dim rowno As Integer
        Try
            ' With an overdue amount, the last detail row, the one FnFormPreCloseChrgDet added, is
            ' left for FnGetPreCloseFASXml. Example: three detail rows with dblPreClose at 300
            ' give vouchers for rows 0 and 1 here.
            If dblPreClose > 0 Then
                intRowMax = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                intRowMax = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If
            For rowno = 0 To intRowMax
                ' The table is created on the first pass only. If the loop does not run, dsfas
                ' gets no table, and the next voucher builder then throws and fails the
                ' instrument.
                If rowno = 0 Then dsfas.Tables.Add("TransactionDetails")
                ' The current row count is the new row's index, so columns are added only for the
                ' first voucher row in dsfas.
                IntRowCntExc = dsfas.Tables("TransactionDetails").Rows.Count
                dr = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(dr)
                col = dsfas.Tables("TransactionDetails").Columns
                With col
                    FnAssignToDS3(dsfas, "OprtngBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "PrdID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), String), 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "GLHeadID", CType(dsxml.Tables("DetailLdgr").Rows(rowno)("OptnID"), String), 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "AcctID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), String), 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "AcctBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "TxnType", CType(dsxml.Tables("DetailLdgr").Rows(rowno)("TxnType"), String), 0, IntRowCntExc)
                    ' Example: TxnType D with Amount 500 gives DrAmt 500 and CrAmt 0; any other
                    ' TxnType gives the reverse.
                    If dsxml.Tables("DetailLdgr").Rows(rowno)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", CType(dsxml.Tables("DetailLdgr").Rows(rowno)("Amount"), String), 0, IntRowCntExc)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, IntRowCntExc)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, IntRowCntExc)
                        FnAssignToDS3(dsfas, "CrAmt", CType(dsxml.Tables("DetailLdgr").Rows(rowno)("Amount"), String), 0, IntRowCntExc)
                    End If
                    FnAssignToDS3(dsfas, "CyID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), String), 0, IntRowCntExc)
                    FnAssignToDS3(dsfas, "Narration", "", 0, IntRowCntExc)
                    ' While a commission is pending, the last detail row gets InitFrom "INT". When
                    ' dblPreClose is positive the loop ends before that row, so the marking does
                    ' not happen; on later link rows dblCommChrg is already 0.
                    If dblCommChrg > 0 And rowno = (dsxml.Tables("DetailLdgr").Rows.Count - 1) Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, IntRowCntExc)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", CType(dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), String), 0, IntRowCntExc)
                    End If

                End With
                IntRowCntExc = IntRowCntExc + 1
            Next rowno
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds the voucher for the overdue row, which is the last main detail row, using dblPreClose
    ''' as the amount on the side its TxnType gives. It needs FnGetFASXml to have created
    ''' TransactionDetails and its columns first.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr As DataRow
        Dim rowno, RowNo1 As Integer

        Try
            ' RowNo1 is at least 1 here, so the columns already exist.
            RowNo1 = dsfas.Tables("TransactionDetails").Rows.Count
            rowno = dsxml.Tables("DetailLdgr").Rows.Count - 1

            dr = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dr)

            col = dsfas.Tables("TransactionDetails").Columns
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, RowNo1)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, RowNo1)
                FnAssignToDS3(dsfas, "VchNo", "", 0, RowNo1)
                FnAssignToDS3(dsfas, "PrdID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), String), 0, RowNo1)
                FnAssignToDS3(dsfas, "GLHeadID", CType(dsxml.Tables("DetailLdgr").Rows(rowno)("OptnID"), String), 0, RowNo1)
                FnAssignToDS3(dsfas, "AcctID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), String), 0, RowNo1)
                FnAssignToDS3(dsfas, "AcctBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, RowNo1)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, RowNo1)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, RowNo1)
                FnAssignToDS3(dsfas, "TxnType", CType(dsxml.Tables("DetailLdgr").Rows(rowno)("TxnType"), String), 0, RowNo1)
                If dsxml.Tables("DetailLdgr").Rows(rowno)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblPreClose, String), 0, RowNo1)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, RowNo1)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, RowNo1)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblPreClose, String), 0, RowNo1)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), String), 0, RowNo1)
                FnAssignToDS3(dsfas, "Narration", "", 0, RowNo1)
                FnAssignToDS3(dsfas, "InitFrom", CType(dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), String), 0, RowNo1)

            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds one voucher for detail row 0 of the opposite ledger, using the opposite header's
    ''' branch, product, account and Ldgr. It must run while dsOppxml still holds that ledger.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim dr As DataRow
        Dim rowno As Integer

        Try
            ' Appended after the main vouchers, reusing the columns that FnGetFASXml created.
            rowno = dsfas.Tables("TransactionDetails").Rows.Count

            dr = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dr)

            col = dsfas.Tables("TransactionDetails").Columns
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, rowno)
                FnAssignToDS3(dsfas, "VchNo", "", 0, rowno)
                FnAssignToDS3(dsfas, "PrdID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "GLHeadID", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctBrID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, rowno)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, rowno)
                FnAssignToDS3(dsfas, "TxnType", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), String), 0, rowno)
                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String), 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, rowno)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String), 0, rowno)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), String), 0, rowno)
                FnAssignToDS3(dsfas, "Narration", " ", 0, rowno)
                FnAssignToDS3(dsfas, "InitFrom", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), String), 0, rowno)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds the commission's two voucher rows from dsComm table 2, rows 0 and 1, both for
    ''' dblCommChrg, each on the side its own TxnType gives. The new rows follow the ledger vouchers
    ''' already in TransactionDetails and reuse their columns.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim drAcctdet, dr As DataRow
        Dim rowno As Integer
        Try
            rowno = dsfas.Tables(0).Rows.Count
            drAcctdet = dsComm.Tables(2).Rows(0)
            dr = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dr)

            col = dsfas.Tables("TransactionDetails").Columns
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", CType(drAcctdet("BrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchType", CType(drAcctdet("VchType"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchNo", CType(drAcctdet("VchNo"), String), 0, rowno)
                FnAssignToDS3(dsfas, "PrdID", CType(drAcctdet("PrdID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "GLHeadID", CType(drAcctdet("GLHeadID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctID", CType(drAcctdet("AcctID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctBrID", CType(drAcctdet("AcctBrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, rowno)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, rowno)
                FnAssignToDS3(dsfas, "TxnType", CType(drAcctdet("TxnType"), String), 0, rowno)

                ' TxnType "C" gives a credit and anything else a debit: the opposite default to
                ' the ledger vouchers, which test for "D".
                If drAcctdet("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblCommChrg, String), 0, rowno)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblCommChrg, String), 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, rowno)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(drAcctdet("CyID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "Narration", CType(drAcctdet("Narration"), String), 0, rowno)
                FnAssignToDS3(dsfas, "InitFrom", CType(drAcctdet("InitFrom"), String), 0, rowno)
            End With

            ' The row count is read again, so the second row gets the next index.
            rowno = dsfas.Tables(0).Rows.Count
            dr = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dr)

            col = dsfas.Tables("TransactionDetails").Columns
            drAcctdet = dsComm.Tables(2).Rows(1)
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", CType(drAcctdet("BrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchType", CType(drAcctdet("VchType"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchNo", CType(drAcctdet("VchNo"), String), 0, rowno)
                FnAssignToDS3(dsfas, "PrdID", CType(drAcctdet("PrdID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "GLHeadID", CType(drAcctdet("GLHeadID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctID", CType(drAcctdet("AcctID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctBrID", CType(drAcctdet("AcctBrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, rowno)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, rowno)
                FnAssignToDS3(dsfas, "TxnType", CType(drAcctdet("TxnType"), String), 0, rowno)
                If drAcctdet("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblCommChrg, String), 0, rowno)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblCommChrg, String), 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, rowno)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(drAcctdet("CyID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "Narration", CType(drAcctdet("Narration"), String), 0, rowno)
                FnAssignToDS3(dsfas, "InitFrom", CType(drAcctdet("InitFrom"), String), 0, rowno)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds the other-bank charge's two voucher rows from dsOBChrg table 2, rows 0 and 1, with
    ''' dblOBChrg as the amount, in the same way FnFormCommRecpt does for the commission.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Dim col As DataColumnCollection
        Dim drAcctdet, dr As DataRow
        Dim rowno As Integer
        Try
            rowno = dsfas.Tables(0).Rows.Count

            dr = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dr)

            col = dsfas.Tables("TransactionDetails").Columns
            drAcctdet = dsOBChrg.Tables(2).Rows(0)
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", CType(drAcctdet("BrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchType", CType(drAcctdet("VchType"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchNo", CType(drAcctdet("VchNo"), String), 0, rowno)
                FnAssignToDS3(dsfas, "PrdID", CType(drAcctdet("PrdID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "GLHeadID", CType(drAcctdet("GLHeadID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctID", CType(drAcctdet("AcctID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctBrID", CType(drAcctdet("AcctBrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, rowno)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, rowno)
                FnAssignToDS3(dsfas, "TxnType", CType(drAcctdet("TxnType"), String), 0, rowno)

                If drAcctdet("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblOBChrg, String), 0, rowno)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblOBChrg, String), 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, rowno)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(drAcctdet("CyID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "Narration", CType(drAcctdet("Narration"), String), 0, rowno)
                FnAssignToDS3(dsfas, "InitFrom", CType(drAcctdet("InitFrom"), String), 0, rowno)
            End With

            rowno = dsfas.Tables(0).Rows.Count
            dr = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dr)

            col = dsfas.Tables("TransactionDetails").Columns
            drAcctdet = dsOBChrg.Tables(2).Rows(1)
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", CType(drAcctdet("BrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchType", CType(drAcctdet("VchType"), String), 0, rowno)
                FnAssignToDS3(dsfas, "VchNo", CType(drAcctdet("VchNo"), String), 0, rowno)
                FnAssignToDS3(dsfas, "PrdID", CType(drAcctdet("PrdID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "GLHeadID", CType(drAcctdet("GLHeadID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctID", CType(drAcctdet("AcctID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "AcctBrID", CType(drAcctdet("AcctBrID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, rowno)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, rowno)
                FnAssignToDS3(dsfas, "TxnType", CType(drAcctdet("TxnType"), String), 0, rowno)
                If drAcctdet("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblOBChrg, String), 0, rowno)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblOBChrg, String), 0, rowno)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, rowno)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(drAcctdet("CyID"), String), 0, rowno)
                FnAssignToDS3(dsfas, "Narration", CType(drAcctdet("Narration"), String), 0, rowno)
                FnAssignToDS3(dsfas, "InitFrom", CType(drAcctdet("InitFrom"), String), 0, rowno)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Prepares the empty screen. It parses the request with the screen schema, puts the user's
    ''' branch into TBLCONTROL's OprBrID and into the first bills row's BrID, and returns "-1" with
    ''' the screen XML. It opens no connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsInput As New DataSet
            Dim strValKey As String
            Dim strArr(2) As String


            dsInput.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInput, StrErrMsg, _ScrXmlSchema)


            dsInput.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInput.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")

            strArr(0) = "-1"
            strArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInput, StrErrMsg)

            Return strArr


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills the instrument grid for the selection in TBLCONTROL's Multiselect. If
    ''' FnBRS_sBillsRecevdpost_Sel answers "1", the grid is built from its instrument, link and
    ''' BRDID tables, and each instrument's link rows are stored as ITEMDET XML in its hdnaccdet
    ''' cell, the form FnSetToDB reads. Otherwise Multiselect is read as XML of Brdid values, and
    ''' the stored screens for them are merged. An empty Multiselect returns the screen unchanged.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean) As Object
        Try
            Dim dstemp, dsbrs, dsdyn As New DataSet
            Dim dtCIFID, dtPrd, dtldsocaip As New DataTable
            Dim dsacmst, dsGrd As New DataSet
            Dim i, j, j1, j2 As Integer
            Dim strPrevGrdXML, strGrdXML, strBrID As String
            Dim dr, dr2 As DataRow

            ' Parses straight into the field dsobj and the entity collection; the fields below are
            ' set here rather than through FnAssgnEvToStr.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' Same key layout as in FnAssgnEvToStr: user, menu and event time joined.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim tempAction As String

            ' Multiselect must not be DBNull, because assigning it to a String throws on a DBNull.
            tempAction = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
            If Not tempAction = "" Then
                StrLclRet = objdal.FnBRS_sBillsRecevdpost_Sel(strunqid, tempAction)
                If StrLclRet(0) = "1" Then
                    dsbrs = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dtldsocaip = dsbrs.Tables(0).Copy()
                    ' Table1 holds the link rows and Table2 the rows with a BRDID column. Both are
                    ' taken out, so dsbrs keeps only the instrument table.
                    If (dsbrs.Tables.Contains("Table1") = True) Then
                        dtCIFID = dsbrs.Tables("Table1").Copy()
                        dsbrs.Tables.Remove("Table1")
                    End If

                    If (dsbrs.Tables.Contains("Table2") = True) Then
                        dtPrd = dsbrs.Tables("Table2").Copy()
                        dsbrs.Tables.Remove("Table2")
                    End If


                    ' hdnaccdet is added empty and the table is renamed ITEMDET, the shape
                    ' FnSetToDB reads from GrdStatUpd_GrdXml.
                    dsbrs.Tables(0).Columns.Add("hdnaccdet")
                    dsbrs.Tables(0).TableName = "ITEMDET"
                    ' dsdyn holds the link rows, renamed ITEMDET, for the per-instrument filter
                    ' below.
                    dsdyn.Tables.Add(dtCIFID)
                    dsdyn.Tables(0).TableName = "ITEMDET"
                    strGrdXML = objthedll.FnXMLInAttrFrmt(dsdyn)

                    ' dtPrd goes into the field ds, whose table 0 is read below. ds must therefore
                    ' have no table here, and nothing in this method empties it afterwards.
                    ds.Tables.Add(dtPrd)
                    ' Each instrument is compared with every BRDID row; on a match, that
                    ' instrument's link rows are gathered.
                    For i = 0 To dsbrs.Tables(0).Rows.Count - 1
                        For j = 0 To ds.Tables(0).Rows.Count - 1
                            Dim dsrowfil1 As DataView
                            Dim dsnewfil1 As DataSet

                            dsrowfil1 = New DataView(dsdyn.Tables(0))
                            ' The filter goes on the link table's DefaultView and is read back
                            ' from it; for BRDID 12, only link rows with BRDID 12 remain.
                            dsrowfil1.Table.DefaultView.RowFilter = "BRDID='" & ds.Tables(0).Rows(j)("BRDID") & "'"

                            If ((dsbrs.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet")) = (ds.Tables(0).Rows(j)("BRDID"))) Then
                                dsnewfil1 = New DataSet
                                dsnewfil1.Tables.Add("ITEMDET")

                                For j1 = 0 To dsrowfil1.Table.DefaultView.Count - 1
                                    dr = dsnewfil1.Tables("ITEMDET").NewRow
                                    dsnewfil1.Tables("ITEMDET").Rows.Add(dr)
                                    For j2 = 0 To dsrowfil1.Table.Columns.Count - 1
                                        ' Row j1 = 0 adds the columns, so the per-instrument table
                                        ' gets the link table's columns in their order. CStr of a
                                        ' DBNull cell throws.
                                        FnAssignToDS1(dsnewfil1, dsrowfil1.Table.Columns(j2).ColumnName, CStr(dsrowfil1.Table.DefaultView.Item(j1).Item(j2)), j1)
                                    Next j2
                                Next j1

                                strBrID = objthedll.FnXMLInAttrFrmt(dsnewfil1)
                                ' The instrument's link rows are kept as XML in its hdnaccdet
                                ' cell, which FnSetToDB parses back into dsnew.
                                dsbrs.Tables(0).Rows(i)("hdnaccdet") = strBrID
                            End If
                        Next j
                    Next i
                    strGrdXML = objthedll.FnXMLInAttrFrmt(dsbrs)
                    ' The grid XML is stored in TBLCONTROL's GrdStatUpd_GrdXml, where FnSetToDB
                    ' reads it.
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strGrdXML
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr

                Else


                    ' In this branch Multiselect is XML whose first table has a Brdid column.
                    dsacmst = objthedll.FnXMLToDS(tempAction, "")
                    For j1 = 0 To dsacmst.Tables(0).Rows.Count - 1
                        strScrMVal = CType(dsacmst.Tables(0).Rows(j1)("Brdid"), String)
                        ' Each Brdid is looked up as a stored screen; a result other than "-1"
                        ' skips it.
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dstemp = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' dsobj is replaced by each stored screen found, so after the loop it
                            ' holds the last one.
                            dsobj = objthedll.FnXMLToDS(CType(dstemp.Tables(0).Rows(0).Item(0), String), "")

                            If j1 = 0 Then
                                ' The stored screen for the first Brdid becomes the base that
                                ' later screens are merged into.
                                dstemp = dsobj.Copy()
                            Else
                                strPrevGrdXML = CType(dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml"), String)

                                ' Overwrites the field dsnew, which FnSetToDB also uses.
                                dsnew = objthedll.FnXMLToDS(strPrevGrdXML, "")
                                strGrdXML = CType(dstemp.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml"), String)
                                dsGrd = objthedll.FnXMLToDS(strGrdXML, "")
                                dr2 = dsGrd.Tables("ITEMDET").NewRow
                                dsGrd.Tables("ITEMDET").Rows.Add(dr2)
                                For j2 = 0 To dsnew.Tables(0).Columns.Count - 1
                                    ' FnAssignToDS1 writes into dsGrd table 0 at row index 1 and
                                    ' adds no columns, since that index is not 0. Column names are
                                    ' taken by position from the stored grid's table 0.
                                    FnAssignToDS1(dsGrd, dsnew.Tables(0).Columns(j2).ColumnName, CStr(dsnew.Tables(0).Rows(0)(j2)), 1)
                                Next j2
                                strGrdXML = objthedll.FnDSToXML(dsGrd)
                                ' The merged grid replaces the base screen's grid XML.
                                dstemp.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strGrdXML

                            End If

                        End If
                    Next j1

                    ' When no base screen was built, dstemp still has no tables and the reply is
                    ' built from dsobj.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, If(dstemp.Tables.Count = 0, dsobj, dstemp), StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr


                End If
                Return StrRet
            Else

                ' Empty Multiselect: the screen goes back as received, with "-1".
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
                Return StrRet
            End If
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as dataset XML. It parses no request, so it uses
    ''' strunqid as an earlier call on this instance set it.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim objds As New DataSet
            objsys.FuncInitComp()
            objds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(objds)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Adds a String column ItmName to table 0 and writes ItmVal into every row; an empty ItmVal
    ''' leaves the new column DBNull in all rows. The column must not already exist, or Columns.Add
    ''' throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intRow As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intRow = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intRow).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Writes ItmVal into column ItmName of table 0 at row RowID, adding the column only when RowID
    ''' is 0. Callers therefore fill row 0 first; for any other index the column and the row must
    ''' already exist, or the exception is rethrown.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds column ItmName to table index TableRow and writes ItmVal into that table's row 0. Each
    ''' name can be written once per table, and a second call with the same name throws a
    ''' duplicate-column error. Callers pass numbers and cells, which Visual Basic converts to
    ''' String; a DBNull cell fails that conversion before the call.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try

            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like FnAssignToDS1 on table index TableRow: RowNo 0 adds the column, and later rows
    ''' only write. The ledger and voucher builders pass the row's own index, so the first row
    ''' written defines the columns.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gets a transaction ID for purpose strPurp from FuncGetTxnID for the operating branch and
    ''' business date, then passes it to FuncSetTxnID. Only when both return "-1" is strTxnID set,
    ''' to FuncSetTxnID's element 1; otherwise it keeps its earlier value. Both results pass through
    ''' the shared StrRet field.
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
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Takes the next sequence value for strPurpose and the branch. GetNextValue gives Value and
    ''' SetNextValue records it; when SetNextValue's Changed flag is not "0", the Value it returns
    ''' is used instead. Example: 101 proposed with Changed 0 gives 101, while Changed 1 with Value
    ''' 102 gives 102. When GetNextValue yields no row, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsInitData As New DataSet
            Dim dsOut As New DataSet
            Dim Value As String
            With objseq
                dsInitData = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If (dsInitData.Tables.Count > 0) Then
                    If (dsInitData.Tables(0).Rows.Count > 0) Then
                        Value = CType(dsInitData.Tables(0).Rows(0)("Value"), String)
                        dsOut = objTdll.FnXMLToDS(.SetNextValue(strUnqID, Value, strPurpose, "", strBrID), "")
                        If dsOut.Tables(0).Rows(0)("Changed") <> "0" Then
                            Value = dsOut.Tables(0).Rows(0)("Value")
                        End If
                        Return Value
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Screen XML schema read by each request parse here and passed on to objbl and to
    ''' FnBrValidation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses a request into a new dataset DS and sets the event fields from it. The request is
    ''' parsed twice: once with the schema, filling colnEntVar and DS, and once into dsTemp, whose
    ''' table 0 supplies screen, user, mode, menu and time. strunqid and strScrMVal are derived from
    ''' these values; FnFetchFrmDB and FnSetToDB call this first.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim dsTemp As New DataSet

        Call objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        Call objxmlmsg.FuncGetXMLString(strXML, dsTemp, DS, StrErrMsg)

        Me.strScrID = dsTemp.Tables(0).Rows(0)("evScrId")
        Me.strUsrID = dsTemp.Tables(0).Rows(0)("evUsrId")
        Me.strmode = dsTemp.Tables(0).Rows(0)("evOprtnTag")
        Me.strMnuID = dsTemp.Tables(0).Rows(0)("evMnuId")
        Me.strCrtdDt = dsTemp.Tables(0).Rows(0)("evDateTime")
        ' EVBUSNSDT is read through Coln, which both callers pass as colnEntVar, the collection
        ' the first parse filled.
        Me.strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        Me.strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        Me.StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        ' strTblName is the name of table 0, and the key below reads BrID, BRSPrdId, BRSAcctID and
        ' InstrDepDt from that table, so they must be present in table 0.
        Me.strTblName = DS.Tables(0).TableName
        Me.strunqid = Me.strUsrID & Me.strMnuID & Me.strCrtdDt
        Me.strconn = objBConfg.GetCnStr
        ' Example: BrID 001, product P1, account A9 and date D give 001|P1|A9|D.
        Me.strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DS.Tables(strTblName).Rows(0)("InstrDepDt")
        Me.strscreenxml = objthedll.FnDSToXML(DS)
        ' A TBLCONTROLDEF table with HDU_PK_ID is required; if it is missing, this throws out to
        ' the calling method.
        Me.strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
    End Function


    ''' <summary>
    ''' Builds a one-row main DetailLdgr from the operation options for the header's OprID and the
    ''' literal "BCHK". It takes the option row flagged MainHead "Y" and uses the link row's full
    ''' AcctRealzAmt as the amount. HeaderLdgr must exist at index 0 first. A lookup other than
    ''' "-1", or no "Y" row, returns False without listing the instrument; only an exception lists
    ''' it.
    ''' </summary>
    Private Function FnFormDetailLdgr2(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dsAcct As New DataSet
            Dim OptnAmt As Double
            Dim strGLHeadID, strGLheadName, strOptType, strOptnTypeID, strOprtnId, strSetlmntID As String
            Dim rowno As Integer
            Dim Ldgr As Boolean

            dsxml.Tables.Add("DetailLdgr")
            Dim dr As DataRow = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(dr)
            Dim col As DataColumnCollection = dsxml.Tables("DetailLdgr").Columns

            StrRet = objBnkSys.Fn_SAM_sSelOprsOptions(strunqid, CType(dsxml.Tables("HeaderLdgr").Rows(0)("OprID"), String), "BCHK")
            If StrRet(0) = "-1" Then
                dsAcct = objTdll.FnXMLToDS(StrRet(1), "")
                For rowno = 0 To dsAcct.Tables(0).Rows.Count - 1
                    ' Every field goes through FnAssignToDS2, which adds the column each time, so
                    ' a second MainHead "Y" row throws on the duplicate column and ends in the
                    ' Catch.
                    If dsAcct.Tables(0).Rows(rowno)("MainHead") = "Y" Then
                        With col
                            FnAssignToDS2(dsxml, "TxnIDSubSlNo", CType(dsxml.Tables("DetailLdgr").Rows.Count, String), 1)
                            FnAssignToDS2(dsxml, "OptnType", CType(dsAcct.Tables(0).Rows(rowno)("OptnType"), String), 1)
                            FnAssignToDS2(dsxml, "OptnTypeID", CType(dsAcct.Tables(0).Rows(rowno)("OptnTypeID"), String), 1)
                            FnAssignToDS2(dsxml, "OptnName", CType(dsAcct.Tables(0).Rows(rowno)("GlHeadName"), String), 1)
                            FnAssignToDS2(dsxml, "OptnID", CType(dsAcct.Tables(0).Rows(rowno)("GLHeadId"), String), 1)
                            FnAssignToDS2(dsxml, "SetlmntID", CType(dsAcct.Tables(0).Rows(rowno)("SetlmntOptnID"), String), 1)
                            FnAssignToDS2(dsxml, "SetlmntOptnName", CType(dsAcct.Tables(0).Rows(rowno)("SetlmntOptnName"), String), 1)
                            FnAssignToDS2(dsxml, "Amount", CType(dsnew.Tables(0).Rows(j)("AcctRealzAmt"), String), 1)
                            FnAssignToDS2(dsxml, "TxnID", strTxnID, 1)
                            FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 1)
                            FnAssignToDS2(dsxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1)
                            FnAssignToDS2(dsxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1)
                            FnAssignToDS2(dsxml, "TxnPrdID", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnACNo", CType(strTxnPrdID, String), 1)
                            FnAssignToDS2(dsxml, "TxnJVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 1)
                            FnAssignToDS2(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(i)("InstrNo"), String), 1)
                            FnAssignToDS2(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(i)("InstrDt"), String), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(i)("DrawnBnk"), String), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(i)("DrawnBr"), String), 1)
                            FnAssignToDS2(dsxml, "TxnInFavourof", " ", 1)
                            FnAssignToDS2(dsxml, "ValueDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "Narration", " ", 1)
                            FnAssignToDS2(dsxml, "Realised", CType(ds.Tables(0).Rows(i)("InstrStat"), String), 1)
                            FnAssignToDS2(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 1)
                            FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 1)
                            FnAssignToDS2(dsxml, "InsGrpSlNo", CType(1, String), 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(0, String), 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1)
                            FnAssignToDS2(dsxml, "Ldgr", CType(dsnew.Tables(0).Rows(j)("PrdType"), String), 1)
                            FnAssignToDS2(dsxml, "TxnType", CType(dsAcct.Tables(0).Rows(rowno)("GlHeadIdCD"), String), 1)

                        End With

                        Ldgr = True

                    End If


                Next rowno
                If Ldgr = True Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds opposite detail rows from FnGetODAmt for the full AcctRealzAmt, one row per line with
    ''' a positive OptnAmt. The settlement option and TxnType come from the first row of the GL head
    ''' lookup, keyed by the main detail row's ContraOprtnID, SetlmntID and TxnPrdID. It reads
    ''' dsxml's DetailLdgr and writes to table index 1, so both ledgers' earlier tables must exist.
    ''' </summary>
    Private Function FnFormOppDetailLedger2(ByRef dsOppxml As DataSet) As Boolean
        Try

            Dim StrRet(2), StrDrawBr, strValStr As String
            Dim dsdetl, dsAcct As New DataSet
            Dim OptnAmt As Double
            Dim strGLHeadID, strGLheadName, strOptType, strOptnTypeID, strOprtnId, strSetlmntID As String
            Dim rowno As Integer
            Dim rowcount As Integer

            StrRet = objdal.FnGetGLHeadDetl(strunqid, CType(dsxml.Tables("DetailLdgr").Rows(0)("ContraOprtnID"), String), CType(dsxml.Tables("DetailLdgr").Rows(0)("SetlmntID"), String), CType(dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"), String))
            ' A lookup other than "-1" skips to the end, where the function returns its default
            ' False without listing the instrument.
            If StrRet(0) = "-1" Then
                dsdetl = objTdll.FnXMLToDS(StrRet(1), "")
                dsOppxml.Tables.Add("DetailLdgr")
                strValStr = objdal.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j)("AcctID"), String), dsnew.Tables(0).Rows(j)("PrdID"), CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dsnew.Tables(0).Rows(j)("AcctRealzAmt"), String), CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), strBusnDt, CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), dsnew.Tables(0).Rows(j)("OprType"))
                dsAcct = objTdll.FnXMLToDS(strValStr, "")
                For rowno = 0 To dsAcct.Tables(0).Rows.Count - 1
                    OptnAmt = dsAcct.Tables(0).Rows(rowno)("OptnAmt")
                    If OptnAmt > 0 Then
                        strOptnTypeID = dsAcct.Tables(0).Rows(rowno)("OptnTypeID")
                        strOptType = dsAcct.Tables(0).Rows(rowno)("OptnType")
                        strGLheadName = dsAcct.Tables(0).Rows(rowno)("GLHeadName")
                        strGLHeadID = dsAcct.Tables(0).Rows(rowno)("GLHeadID")
                        strOprtnId = dsnew.Tables(0).Rows(j)("OprtnId")
                        Dim dr As DataRow = dsOppxml.Tables("DetailLdgr").NewRow
                        dsOppxml.Tables("DetailLdgr").Rows.Add(dr)
                        Dim col As DataColumnCollection = dsOppxml.Tables("DetailLdgr").Columns
                        With col
                            ' TxnIDSubSlNo is the row's position in the opposite DetailLdgr, 1 for
                            ' the first row.
                            FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CType(dsOppxml.Tables("DetailLdgr").Rows.Count, String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "OptnType", strOptType, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "OptnTypeID", strOptnTypeID, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "OptnName", strGLheadName, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "OptnID", strGLHeadID, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "SetlmntID", CType(dsdetl.Tables(0).Rows(0)("SetlmntOptnID"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "SetlmntOptnName", CType(dsdetl.Tables(0).Rows(0)("SetlmntOptnName"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "Amount", CType(OptnAmt, String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnID", strTxnID, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "FASTxnID", strInsGrpID, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnPrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnACNo", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnJVNo", CType(ds.Tables(0).Rows(IntHdrCnt)("JVNo"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, rowcount)
                            FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "Narration", " ", 1, rowcount)
                            FnAssignToDS3(dsOppxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, rowcount)
                            FnAssignToDS3(dsOppxml, "HdrUnqID", CType(2, String), 1, rowcount)
                            ' InsGrpSlNo is set from the class counter j, the link row index, not
                            ' from the running InsGrpSlNo field.
                            FnAssignToDS3(dsOppxml, "InsGrpSlNo", CType(j, String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1, rowcount)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, rowcount)
                            ' Ldgr comes from strPrdType, set by the product category lookup in
                            ' FnSetToDB.
                            FnAssignToDS3(dsOppxml, "Ldgr", CType(strPrdType, String), 1, rowcount)
                            FnAssignToDS3(dsOppxml, "TxnType", CType(dsdetl.Tables(0).Rows(0)("GlHeadIdCD"), String), 1, rowcount)
                        End With
                        rowcount = rowcount + 1
                    End If
                Next rowno
                If rowcount > 0 Then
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
