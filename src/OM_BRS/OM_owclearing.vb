' Serves a screen over the BRS_tOWClrEntryHdr and BRS_tOWClrEntrydtl entry tables. Most public
' entry points parse the request XML into the entity collection ColnEntVar and the screen DataSet
' dsOM, open a connection keyed by a string built from menu, user and time, and branch on the
' operation tag or the clicked control. They answer a string array whose slot 0 is a status ("-1"
' success, "0" otherwise) and whose slot 1 is usually the screen XML with StrErrMsg merged in.
' FnInitPage fills defaults, and FnCallFrmUIEvent's BTNfilter loads candidate items into the
' DataGrid1 grid. BTNupdate keeps only the rows flagged "Y", stamps a generated number and queues
' a snapshot for approval under the pipe-joined key strScrMVal. FnSetToDB with tag "A" approves
' that entry, reapplies it, posts to the ledger and removes it from the queue in one transaction;
' all of these steps share class fields filled by FnAssgnEvToStr, so it must run before them.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRS_BL
Imports WELNONO.BRS_DAL
Namespace OM_BRS
Public Class OM_owclearing

    ''' <summary>
    ''' Current screen DataSet. Each FuncGetXMLString parse replaces its contents, so whichever
    ''' method ran last decides what the next step reads.
    ''' </summary>
    Dim dsOM As DataSet
    Dim dsnew As New DataSet
    Dim dsobj As DataSet
    Dim dsun As New DataSet
    Dim strscreenxml As String
    Dim strBRxml As String
    Dim strscreenxml1 As String
    Dim ColnEntVar() As Collection
    Dim strLang As String
    Dim strDtTime As String
    Dim strTxnFlg As String = "N"
    ''' <summary>
    ''' Messages accumulate in this class field across calls on the same instance, because nothing
    ''' shown resets it to the empty ERRMSG element.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim strKeyID As String
    ''' <summary>
    ''' Pipe-joined record key used for the approval queue, for example "D|GeneralClearing|B1|G7|R"
    ''' for lodgement date, clearing type, branch, generated number and return date.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strUnqID As String
    Dim strBRSID As String
    Dim strPKID As String
    Dim strLyears As String
    Dim strLMon As String
    Dim stropbrid As String
    ''' <summary>
    ''' Set True just after a transaction begins and False after its commit or rollback.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim strLDay As String
    Dim strBusnDt As String
    Dim ds As DataSet = New DataSet
    Dim strUYears As String
    Dim strGENID As String
    Dim strClrOptn As String
    Dim strClrType As String
    Dim strPurpose As String
    Dim strOPRTN1 As String
    ''' <summary>
    ''' Shared result array. Dim x(2) gives three slots, 0 to 2; only slot 0 (status) and slot 1
    ''' (XML or messages) are filled.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim StrLclRet1(2) As String
    Dim StrLclBR(2) As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    Dim strxml As String
    Dim strxml2 As String
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String
    Dim strslabdet As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private strOprBrID As String
    ''' <summary>
    ''' Detail table name that FnFetchDetls uses for its key fields and for the DataTable it
    ''' declares.
    ''' </summary>
    Private strTName As String = "BRS_tOWClrEntrydtl"
    Private strUniqueID As String
    Private strstringxml As String
    Private strUserID As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String
#Region " Class Level Objects Declaration "
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objBL As New BL_owclearing
    Dim objDAL As New DAL_owclearing
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objDALBills As New DAL_BillsEnty
    Dim objBnkSysGen As New clsWELNONOGEN
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objSeqGen1 As New DAComCon_SeqCreator
    Dim objDALComm As New clsYrEndRoutine
#End Region 'Class Level Objects Declaration " 
#Region " ScrXmlSchema / Caption Property Implementation "
    ''' <summary>
    ''' Stores the value in XMLSchema, the schema passed to every FuncGetXMLString parse in this
    ''' class.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the value in ScrCaptnSchema, which FnView hands to objBL and FnReadCaption reads for
    ''' the V007 message.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property

#End Region

#Region "Parent Id Implementation"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property


    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Read entry point. Tag "V" runs FnView. Tag "U" reloads the snapshot stored in the approval
    ''' queue under the record's HDU_PK_ID. Any other tag returns the array with both slots empty.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Connection key, for example menu "M1", user "U1" and time "T1" give "M1U1T1". The
            ' same key must reach FuncCloseConnection in Finally.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRetQ(2) As String
            Select Case strOPRTN
                Case "V"
                    strRetArr = FnView(strUnqID, XMLStr)
                Case "U"
                    ' The queued record is found by the primary key carried in TBLCONTROLDEF, so a
                    ' request without that row throws here.
                    strPKID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    strRetQ = objUnAuth.FnGETUnAuth(strUnqID, strPKID)
                    ' Unwrapped twice: slot 1 of FnGETUnAuth is XML whose first table's first cell
                    ' holds a second XML document, the screen snapshot, which becomes dsun.
                    dsobj = objthedll.FnXMLToDS(strRetQ(1), "")
                    dsun = objthedll.FnXMLToDS(CStr(dsobj.Tables(0).Rows(0)(0)), "")
                    strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    strRetArr(0) = "-1"
            End Select
            Return strRetArr
        Catch
            Throw
        Finally
            ' Runs on success and on a rethrown error alike, so the connection opened above is
            ' always released.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Write entry point. Only tag "A" does work here; tags "NC", "MC", "GC", "R", "NF" and "GF"
    ''' fall through and return StrLclRet as it stands.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetArr(2) As String
            Dim strTemp As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Must precede the reads below. It fills strscreenxml and strScrMVal from the request
            ' and replaces dsobj; the later reads then override strLogDt with evDateTime.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRetQ(2) As String
            Select Case strOPRTN
                Case "NC", "MC", "GC"
                    '...Continue
                Case "R"
                    '...Continue
                Case "NF", "GF"

                Case "A"

                    Dim dsin As DataSet = New DataSet
                    Dim dsTR As DataSet = New DataSet
                    Dim intAccBrID As String
                    Dim treatAsSin As String = "N"
                    Dim intSeqNo As Integer = 1
                    Dim rdate As String
                    Dim rreason As String
                    Dim rcharge As String
                    'GET XML INTO DATASET
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    strClrType = ds.Tables("SAM_tGeneral").Rows(0).Item("Descr")
                    strClrOptn = "OUTWARD"
                    strPurpose = "RETURN"
                    ' The lodgement date becomes the business date passed to the ledger posting
                    ' below.
                    strBusnDt = ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate")
                    rdate = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("returndate")
                    rreason = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnReason")
                    rcharge = ds.Tables("TBLCONTROL").Rows(0).Item("ReturnCharge")
                    ' Each call adds a new string column to ds.Tables(0) and fills it in every
                    ' row. Adding a column that already exists throws.
                    FnAssignToDS(ds, "CrtdDt", strLogDt)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDDT", strLogDt)
                    intAccBrID = ds.Tables(0).Rows(0).Item("BrID")
                    ' The validator gets a copy without the two control tables.
                    ' DataTableCollection.Remove throws if either table is absent.
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' Turns escaped angle brackets back into markup, so XML held inside column
                    ' values reaches the validator as elements. Only &gt; and &lt; are reverted;
                    ' &amp; stays escaped.
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")
                    'BR32 start
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
                    ' A validation status of "0" stops the approval before any transaction starts.
                    ' The reply carries V007, built from the ChequeDt caption and a fixed text,
                    ' over dsobj.
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    'BR32 end
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove code "1" continues and applies the return. Codes 2 to 5 (checker is
                    ' the maker, no record, already processed, already processed and checker is the
                    ' maker) only select the message P014, P007, P009 or P008 below.
                    strRetQ = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strLogDt)
                    If strRetQ(0) = "1" Then
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' The full ds, control tables included, is passed to the update with tag
                        ' "A", after the same angle-bracket unescaping as above.
                        strstringxml = objthedll.FnDSToXML(ds)
                        strstringxml = Replace(strstringxml, "&gt;", ">")
                        strstringxml = Replace(strstringxml, "&lt;", "<")
                        StrLclRet = objDAL.FnBRS_sRetMark_Upd(strUnqID, strstringxml, strOPRTN)
                        If StrLclRet(0) = "-1" Then
                            ' Posts in the open transaction with fixed option OUTWARD and purpose
                            ' RETURN. Its result is not checked, so only the delete's status
                            ' decides the commit below.
                            objDALComm.FNAutoLdgrPost(strUnqID, strBusnDt, strClrOptn, strClrType, strPurpose, strOprBrID, strUsrID)
                            strRetQ = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            ' StrLclRet(0) is already "-1" on this path, so whether the
                            ' transaction commits depends on FnDeleteUnAuth returning "-1".
                            If StrLclRet(0) = "-1" And strRetQ(0) = "-1" Then
                                objTxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objTxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If

                            If StrLclRet(0) = "-1" And strRetQ(0) = "-1" Then
                                strTemp = "P003"
                            Else
                                strTemp = "E014"
                                StrLclRet(0) = "0"
                            End If
                        Else
                            ' Update failure returns at once with E001, read in en-US, not in the
                            ' user's language. The open transaction is left for Finally to close.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            Return StrLclRet
                        End If
                    ElseIf strRetQ(0) = "2" Then
                        strTemp = "P014"
                    ElseIf strRetQ(0) = "3" Then
                        strTemp = "P007"
                    ElseIf strRetQ(0) = "4" Then
                        strTemp = "P009"
                    ElseIf strRetQ(0) = "5" Then
                        strTemp = "P008"
                    End If
                    ' The message code chosen above is read in the user's language and appended as
                    ' a PROCESS message.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strTemp, "PROCESS", objthedll.FNReadResource(strTemp, strLang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End Select
            Return StrLclRet
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Parses the request and opens a connection keyed by strUnqID and strConn as last set by
    ''' another method on this instance. On error it rolls back under that key and rethrows.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetArr(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            objTxn.FuncCreateConnection(strUnqID, strConn)
        Catch e As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fills the event fields, strScrMVal, strscreenxml and stropbrid from the request. Callers use
    ''' these field effects and the replaced DS, not a return value.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim ColnLcl() As Collection
        Try
            DS = New DataSet
            Dim Dst As New DataSet
            ' Parsed twice: once with the schema into a local collection and DS, then into Dst,
            ' whose first table, row 0, supplies the event values below.
            objXMLMsg.FuncGetXMLString(strXML, ColnLcl, DS, StrErrMsg, XMLSchema)
            objXMLMsg.FuncGetXMLString(strXML, Dst, DS, StrErrMsg)
            strScrID = Dst.Tables(0).Rows(0).Item("evScrId")
            strUsrID = Dst.Tables(0).Rows(0).Item("evUsrId")
            strMnuID = Dst.Tables(0).Rows(0).Item("evMnuId")
            ' strLogDt is taken from evLogTime here, while strDtTime holds evDateTime. Callers
            ' that reread evDateTime afterwards overwrite strLogDt.
            strLogDt = Dst.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = Dst.Tables(0).Rows(0).Item("evDateTime")
            strLang = Dst.Tables(0).Rows(0).Item("evUsrBrwLang")
            Dim strBranchID, strLodgeDt As String
            Dim strTblNm As String = DS.Tables(0).TableName
            strConn = objconfig.GetCnStr
            ' Same five-part key that BTNupdate builds, but the fourth part is the GenNum already
            ' stored in TBLCONTROL. FnApprove can therefore find the entry that FnInsertUnAuth
            ' queued.
            strScrMVal = DS.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") + "|" + DS.Tables("SAM_tGeneral").Rows(0).Item("Descr") + "|" + DS.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("GenNum") + "|" + DS.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnDate")
            strLodgeDt = DS.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate")
            Dim strGenType As String = DS.Tables("SAM_tGeneral").Rows(0).Item("Descr")
            strBranchID = DS.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID")
            ' Snapshot of the whole parsed request. FnSetToDB rebuilds its working DataSet from
            ' this string.
            strscreenxml = objthedll.FnDSToXML(DS)
            stropbrid = Dst.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' UI event handler for two buttons: BTNfilter fills the grid and BTNupdate saves and queues
    ''' the marking. Any other control only returns the parsed screen.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim strInsRet(2) As String
            Dim dsTmp As New DataSet
            Dim strRetArr(2) As String
            Dim strTran As String
            Dim strBnk As String
            Dim strInst As String
            Dim strDesc As String
            Dim strLod As String
            Dim strEvBrID As String
            Dim rcharge As String
            Dim rdate As String
            Dim rreason As String
            Dim strInsFlag As String
            Dim datarow As DataRow
            Dim strGrdXml As String

            '---To get schemas---
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' This key differs from strUnqID in parts and order: user "U1", screen "S1" and time
            ' "T1" give "U1S1T1". Every call in this method uses it.
            strUniqueID = strUsrID & strScrID & strDtTime
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strEvBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            '---
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            If Ctrl = "BTNfilter" Then

                strLod = CStr(dsOM.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate"))
                strDesc = CStr(dsOM.Tables("SAM_tGeneral").Rows(0).Item("Descr"))
                strInst = CStr(dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("InstrNo"))
                strBnk = CStr(dsOM.Tables("BRS_tOBanks").Rows(0).Item("BnkID"))
                strTran = CStr(dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("TxnAmount"))

                ' Candidates are selected by lodgement date, clearing type, instrument number,
                ' bank and amount taken from the screen.
                dsTmp = objDAL.FnBRS_sRetnMarking(strUniqueID, strLod, strDesc, strInst, strBnk, strTran)

                ' If the result has no tables at all, neither branch runs and StrLclRet(0) keeps
                ' its previous value.
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        Dim dt As New DataTable
                        dt = New DataTable
                        dt.Columns.Add("DataGrid1", Type.GetType("System.String"))
                        datarow = dt.NewRow
                        dt.Rows.Add(datarow)
                        Dim dt1 As New DataTable
                        Dim ds1 As New DataSet
                        ' The first result table is copied because a DataTable can belong to only
                        ' one DataSet. It is renamed ITEMDET inside a DataSet named NewDataSet
                        ' before conversion to the attribute-format grid XML.
                        dt1 = dsTmp.Tables(0).Copy
                        ds1.Tables.Add(dt1)
                        ds1.Tables(0).TableName = "ITEMDET"
                        ds1.DataSetName = "NewDataSet"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objTTDepr.FnXMLInAttrFrmt(ds1)
                        StrLclRet(0) = "-1"
                    Else
                        ' No matching rows gives V017 and status "0". Slot 1 set here is replaced
                        ' by the full screen XML at the end of the method.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "0"
                    End If
                End If

            ElseIf Ctrl = "BTNupdate" Then

                '-----to generate sequence-----
                strGENID = FuncGenCode(strUniqueID, "OWCBRGEN", "")
                ' The number from GetNextValue is passed to SetNextValue. If the result row's
                ' Changed is not "0", its Value replaces the number: "G7" with Changed "1" and
                ' Value "G8" becomes "G8".
                strGENID = FuncGenCodeChk(strUniqueID, strGENID, "OWCBRGEN", "")
                ' The key is built with the fresh number before GenNum is written into TBLCONTROL,
                ' so both agree for FnAssgnEvToStr when the entry is later approved.
                strScrMVal = dsOM.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") + "|" + dsOM.Tables("SAM_tGeneral").Rows(0).Item("Descr") + "|" + dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID") + "|" + strGENID + "|" + dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnDate")
                strOPRTN1 = "MC"
                Dim stritrenum As String = ""
                Dim dsTMApp As New DataSet
                Dim dsTMret As New DataSet
                Dim dsItr As New DataSet
                ' The marking and its queueing run in a transaction under strUniqueID; what is not
                ' committed is rolled back when Finally closes the connection.
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                '-------------return 
                rdate = CStr(dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("returndate"))
                rreason = CStr(dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnReason"))
                rcharge = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("ReturnCharge"))
                strBRxml = objthedll.FnDSToXML(dsOM)
                strBRxml = Replace(strBRxml, "&gt;", ">")
                strBRxml = Replace(strBRxml, "&lt;", "<")
                'RETURN CHARGE TO BE POSTED
                strGrdXml = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                ' The grid XML is parsed, and the first column of each row is taken as the
                ' selection flag.
                dsItr = objthedll.FnXMLToDS(strGrdXml, "")
                ' Walks from the last row to the first, so deleting a row cannot shift an index
                ' still to be visited. For flags Y, N, Y only row 1 goes.
                Dim iRow As Integer = dsItr.Tables(0).Rows.Count - 1
                While iRow >= 0
                    If dsItr.Tables(0).Rows(iRow).Item(0) <> "Y" Then
                        dsItr.Tables(0).Rows(iRow).Delete()
                    End If
                    iRow = iRow - 1
                End While
                ' Only the selected rows are written back, so both the update and the queued
                ' snapshot see just those rows.
                dsOM.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnDSToXML(dsItr)
                dsOM.Tables("TBLCONTROL").Rows(0).Item("GenNum") = strGENID
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strscreenxml = objthedll.FnDSToXML(dsOM)
                strscreenxml1 = Replace(strscreenxml, "&gt;", ">")
                strscreenxml1 = Replace(strscreenxml1, "&lt;", "<")
                ' The update gets the unescaped XML with tag "MC". The queue entry below gets the
                ' escaped form, which FnFetchFrmDB later reparses.
                StrLclRet = objDAL.FnBRS_sRetMark_Upd(strUniqueID, strscreenxml1, strOPRTN1)
                ' Queues the marking for checker approval under strScrMVal, with the escaped
                ' screen XML as the snapshot, before the commit: a failed queueing fails the update.
                strInsRet = objUnAuth.FnInsertUnAuth(strUniqueID, strMnuID, strScrMVal, strEvBrID, stritrenum, strUserID, strLogDt, strscreenxml)
                ' A queueing failure forces status "0", which skips the commit; Finally then
                ' closes the connection.
                If Not strInsRet(0) = "-1" Then
                    strInsFlag = "0"
                    StrLclRet(0) = "0"
                End If
                ' Success also ends with status "0". P001 is returned with V563, which carries the
                ' generated number.
                If StrLclRet(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    TxnFlag = False
                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strGENID, objthedll.FNReadResource("V563", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V563", "Process", strmsgparam1, "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(0) = "0"
                End If
            End If
            ' Slot 1 always ends as the screen XML with all messages, replacing any message-only
            ' value set in the branches above.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            strRetArr(0) = StrLclRet(0)
            strRetArr(1) = StrLclRet(1)
            Return strRetArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Checks a generated value against the sequence named by strPurpose. It keeps strCurVal unless
    ''' the reply's Changed column differs from "0".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds1 As New DataSet
            Dim ds As New DataSet
            Dim strResult As String
            With objSeqGen
                ds = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            End With
            ' Reads row 0 of the first reply table without checking, so an empty reply throws
            ' here.
            If ds.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strResult = ds.Tables(0).Rows(0).Item("Value")
            Else
                strResult = strCurVal
            End If
            Return strResult
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Gets the next value for strPurpose from the sequence generator. If the reply has no table or
    ''' no row, the function ends without a value and returns Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")

        Try
            Dim Ds1 As New DataSet
            Dim ds As New DataSet
            Dim strResult As String
            With objSeqGen
                Ds1 = objthedll.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If Ds1.Tables.Count > 0 Then
                    If Ds1.Tables(0).Rows.Count > 0 Then
                        strResult = Ds1.Tables(0).Rows(0).Item("Value")
                        Return strResult
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the initial screen without a database connection. The lodgement and return dates
    ''' default to the business date, the branch to the user's branch, the type to GeneralClearing
    ''' and the return charge to 0.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetArr(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("SAM_tGeneral").Rows(0).Item("Descr") = "GeneralClearing"
            dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("returncharge") = 0
            strRetArr(0) = "-1"
            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills a list for purpose from the generic list source with empty request and result
    ''' collections, and returns that DataSet as XML instead of the screen.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim reqList As New Collection
            Dim rtnList As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, rtnList, reqList)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' ItmVal is written to every row of the first table. An empty ItmVal still adds the column but
    ''' leaves each row's value as DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim introwcnt As Integer
            For introwcnt = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(introwcnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' For tag "V" it runs key-field validation with the group ID found for this screen, and
    ''' fetches details only when that returns "-1". Other tags return the local array, which
    ''' shadows the class field, with both slots empty.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strBrID As String
            Dim StrLclBR(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            Select Case strOPRTN
                Case "V"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    strBrID = objDALBills.FnFetchGroupID(strUnqID, strScrID)
                    StrLclBR = objBL.FnKeyFiledValdtion(strUnqID, XMLStr, strBrID)
                    If StrLclBR(0) = "-1" Then
                        StrLclBR = FnFetchDetls(strUnqID, XMLStr)
                    End If

                Case "G", "U"

                Case "H"

            End Select
            Return StrLclBR
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads the payment items for the branch, product, account and date range on screen into
    ''' PayDet_GrdXml. Each item row gets an AccDetail sub-grid of its account links, then the
    ''' status is mapped to a message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim strNonEODXN As String
            Dim strTrnfrBrNonEODXN As String
            Dim sacctid As String
            Dim sbrid As String
            Dim strTmp As String
            Dim sFrmdt As String
            Dim sprdid As String
            Dim strRetArr1(2) As String
            Dim strRetArr(2) As String
            Dim strRetArr2(2) As String
            Dim strRetnQ(2) As String
            Dim dsRet As New DataSet
            Dim dt As New DataTable(strTName)
            Dim dtCD As New DataTable("TBLCONTROLDEF")
            Dim dtOT As New DataTable("TBLOMTASK")
            Dim dtCtrl As New DataTable("TBLCONTROL")
            Dim Objds As New DataSet
            Dim dsItr As New DataSet
            Dim ds3 As New DataSet
            Dim Ds4 As New DataSet
            Dim sTodt As String
            Dim strKystr As String
            Dim strAccDtls As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Key of branch, product and account from strTName and the from and to dates from
            ' TBLCONTROL, joined by pipes.
            strTmp = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSPrdID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSAcctId") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt")
            strScrMVal = strTmp
            If strOPRTN = "M" Then
            End If
            ' And binds tighter than Or, so this reads as (tag "M" and status "0") or any tag
            ' other than "M".
            If strOPRTN = "M" And strRetArr(0) = "0" Or strOPRTN <> "M" Then
                sbrid = CStr(dsOM.Tables(strTName).Rows(0).Item("BrID"))
                sprdid = CStr(dsOM.Tables(strTName).Rows(0).Item("BRSPrdId"))
                sacctid = CStr(dsOM.Tables(strTName).Rows(0).Item("BRSAcctID"))
                sFrmdt = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt"))
                sTodt = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt"))
                strRetnQ = objDAL.FnBRS_sSelBillsPayView(strUnqID, sbrid, sprdid, sacctid, sFrmdt, sTodt)
                If strRetnQ(0) = "-1" Then

                    ' The reply XML holds three tables. Table 0 has the items, table 1 the account
                    ' links and table 2 the BRDID values that tie them together.
                    Objds = objTTDepr.FnXMLToDS(strRetnQ(1), "")
                    Dim tblAcc1 As DataTable
                    tblAcc1 = Objds.Tables(0).Copy
                    dsItr.Tables.Add(tblAcc1)
                    dsItr.Tables(0).TableName = "ITEMDET"
                    Dim tblAcc2 As DataTable
                    tblAcc2 = Objds.Tables(1).Copy
                    ds3.Tables.Add(tblAcc2)
                    ds3.Tables(0).TableName = "ITEMDET"
                    Dim tblAcc3 As DataTable
                    tblAcc3 = Objds.Tables(2).Copy
                    Ds4.Tables.Add(tblAcc3)
                    dsItr.Tables(0).Columns.Add("AccDetail")
                    For i As Integer = 0 To dsItr.Tables(0).Rows.Count - 1
                        For j As Integer = 0 To Ds4.Tables(0).Rows.Count - 1
                            Dim dvErr As New DataView(ds3.Tables(0))
                            ' The filter is set on the table's DefaultView, which the k loop below
                            ' reads; dvErr only supplies the table. The value is quoted, so BRDID
                            ' "7" selects link rows whose BRDID_BRS_tInstrAcctLink is '7'.
                            dvErr.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & Ds4.Tables(0).Rows(j).Item("BRDID") & "'"
                            ' An item gets an AccDetail only when its BRDID appears in table 2. A
                            ' later match for the same item overwrites the earlier one.
                            If dsItr.Tables(0).Rows(i).Item("BRDID") = Ds4.Tables(0).Rows(j).Item("BRDID") Then


                                Dim dsacc As New DataSet
                                dsacc.Tables.Add("ITEMDET")
                                For k As Integer = 0 To dvErr.Table.DefaultView.Count - 1
                                    Dim drUpd As DataRow
                                    drUpd = dsacc.Tables("ITEMDET").NewRow
                                    dsacc.Tables("ITEMDET").Rows.Add(drUpd)

                                    For col As Integer = 0 To dvErr.Table.Columns.Count - 1

                                        ' Copies each filtered cell into the new row k. Columns
                                        ' are created only while k is 0, which is why the row is
                                        ' added before its cells are set.
                                        FnAssignToDS1(dsacc, dvErr.Table.Columns(col).ColumnName, dvErr.Table.DefaultView.Item(k).Item(col), k)
                                    Next
                                Next
                                strAccDtls = objTTDepr.FnXMLInAttrFrmt(dsacc)

                                dsItr.Tables(0).Rows(i).Item("AccDetail") = strAccDtls
                            End If

                        Next
                    Next
                    ' The key columns are dropped from the grid after matching. Remove throws if
                    ' the reply lacks any of them.
                    dsItr.Tables(0).Columns.Remove("BrID")
                    dsItr.Tables(0).Columns.Remove("BRSPrdID")
                    dsItr.Tables(0).Columns.Remove("BRSAcctId")
                    strKystr = objTTDepr.FnXMLInAttrFrmt(dsItr)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("PayDet_GrdXml") = strKystr
                    ' The number -1 is stored through an implicit conversion as the string "-1",
                    ' which the checks below compare against.
                    strRetArr(0) = -1
                Else
                    strRetArr(0) = "0"
                End If
            End If
            ' Runs on every path, including when the selection was skipped or found nothing, with
            ' the evBRID branch from the request.
            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strNonEODXN, strTrnfrBrNonEODXN)
            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ' Maps the status: "-1" passes through, "6" gives P009, and anything else gives V017
            ' for tags "M" and "V" or P019 otherwise, each with status "0".
            If strRetArr(0) = "-1" Then
                strRetArr1(0) = "-1"
                strRetArr1(1) = strRetArr(1)
            Else
                If strRetArr(0) = "6" Then
                    strRetArr1(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strRetArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    If strOPRTN = "M" Or strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                    strRetArr1(0) = "0"
                    strRetArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strRetArr1
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unwraps a stored snapshot: the first cell of DS's first table is an XML document that
    ''' replaces dsOM. The request's HDU_PK_ID and operating branch are written back into it.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DsChk As New DataSet
            Dim PKID As String
            Dim strRetArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            PKID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            Dim strSt As String
            ' If DS has no tables or no rows, slot 0 stays empty and dsOM remains the parsed
            ' request.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strSt = CStr(DS.Tables(0).Rows(0).Item(0))
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strSt, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = PKID
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                            strRetArr(0) = "-1"
                            ' Only tags "U" and "M" record status, with both flags passed as "N".
                            If Oprtn = "U" Or Oprtn = "M" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            strRetArr(0) = "0"
                        End If
                    Else
                        strRetArr(0) = "0"
                    End If
                End If
            End If
            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets column ItmName in row RowID of the first table. The column is created only when RowID
    ''' is 0, so later rows rely on the first row having made it, and row RowID must already exist.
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


End Class
End Namespace
