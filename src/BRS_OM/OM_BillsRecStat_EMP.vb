' Serves a bills-receivable status screen. Screen XML is parsed into the shared dataset dsobj and
' the collection array colnEntVar, and data is fetched according to the mode held in strmode. The
' screen XML is then rebuilt and returned as a string array: element 0 is a status code and
' element 1 is the XML. FnFetchFrmDB opens a connection keyed by strunqid before any fetch and
' closes it in its Finally block. Class-level fields such as strmode, strTblName, strMnuID and
' StrErrMsg are read throughout, so they carry state between steps and between calls on the same
' instance. FnTaskGroup separately writes control-behaviour instructions into a TBLOMTASK table.
Imports System
Imports System.Data


Imports WELNONO.BRS_DAL
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_BRS
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRS_BL
Imports WELNONO.OM_BRS
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW.TTSeqCreator


Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_EMP

        Dim StrErrMsg1 As String = ("<ERRMSG></ERRMSG>")
        ''' <summary>
        ''' Starts as an empty ERRMSG envelope. Messages are appended to it and it is embedded into
        ''' every rebuilt screen XML. Being a field, it keeps appended messages across calls on the
        ''' same instance.
        ''' </summary>
        Dim StrErrMsg As String = ("<ERRMSG></ERRMSG>")


        ''' <summary>
        ''' Copied into objbl.ScrXmlSchema before each status check in modes M, V and H.
        ''' </summary>
        Dim _ScrXmlSchema As String

        Private _ScrXmlCaption As String
        Dim strscreenxml As String

        Dim strconn As String
        Dim strunqid As String
        ''' <summary>
        ''' StrRet(2) declares elements 0 to 2. Element 0 carries the status code ("-1" on the
        ''' normal success paths), element 1 the screen XML. As a field, it keeps its last contents
        ''' when a branch returns it without assigning.
        ''' </summary>
        Dim StrRet(2), strdraft As String, strstatus As String,
            blnTxnFlag As Boolean
        ''' <summary>
        ''' Receives the status-check result. Any element 0 other than "-1" is turned into an error
        ''' return with code "1".
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim strchanges As String
        Dim colParamName As Collection
        Dim dsxml As New DataSet
        Dim dsfas As New DataSet
        Dim dsfas2 As New DataSet
        Dim dsOppxml As New DataSet

        Dim dsComm, dsOBChrg As DataSet

        ''' <summary>
        ''' The branch key in FnFetchFrmDB is M, U, V or H. Any other value skips every case and
        ''' returns StrRet unchanged.
        ''' </summary>
        Dim strmode As String    '= mode 
        Dim objPost As Object
        Dim strCrtdDt As String
        Dim strScrChangXML As String
        Dim strScrMVal As String
        Dim StrDispFldName As String
        Dim strScrID As String
        Dim strUsrID As String
        ''' <summary>
        ''' In mode U, this is overwritten once per selected row with that row's PK_ID.
        ''' </summary>
        Dim strPKID As String
        ''' <summary>
        ''' Names the table in dsobj that holds BrID, BRSPrdId, BRSAcctID and CMPID for the current
        ''' screen.
        ''' </summary>
        Dim strTblName As String
        Dim StrOprBrId As String
        Dim strlang As String
        Dim strMsgID As String
        ''' <summary>
        ''' Set in mode H from TBLCONTROLDEF.HDU_PK_ID to select the history record.
        ''' </summary>
        Dim strlinkid As String

        Dim strBusnDt As String
        Dim strInputDate As String  '= busndate 
        Dim strTxnPrdID As String   '= product id 
        Dim strTxnAcctID As String  '= acct id   
        Dim strPrdType As String    '= prdtype (lookup) 
        Dim InstrNo As String
        Dim strTxnBrID As String    '= branchid 
        Dim strTxnID As String
        Dim strInsGrpID As String
        Dim StrRtnILP(4) As String '= return values array for ILP
        Dim strtxnflag As String
        Dim strMnuID As String
        Dim strxml As String
        Dim IntHdrCnt As Long
        Dim InsGrpSlNo As Long
        Dim StrXMLPost As String
        Dim StrFASPost As String
        Dim StrHdrXML As String
        Dim StrOppXML As String
        ''' <summary>
        ''' Filled when the incoming XML is parsed. It is passed back on every FuncSetXMLString call
        ''' so the output XML follows the same field layout.
        ''' </summary>
        Dim colnEntVar() As Collection
        Dim colparam As Collection
        Dim dblCommChrg, dblOBChrg As Double
        Dim dblPreClose, dblAcctRealzAmt, dblAcctRealzAmt1 As Double
        Dim SetlmntID As String
        Dim SetlmntOptnName As String
        Dim colln As Collection

        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim StrInstrNo As String = ""

        Dim objds As New DataSet
        Dim dsnew As New DataSet
        Dim dsobj As New DataSet
        Dim dsapp As New DataSet
        Dim dsby As New DataSet
        Dim dsdraft As New DataSet
        Dim ds As New DataSet
        Dim ds2 As New DataSet
        Dim dsHis As New DataSet
        Dim dssel As New DataSet
        Dim ds1 As New DataSet
        Dim dssupd As New DataSet

        Dim TxnFlag As Boolean

        ''' <summary>
        ''' Helper objects are created once per class instance and shared by all its methods.
        ''' </summary>
        Dim objdal As New DAL_BillsEnty_EMP
        Dim objdal1 As New DAL_BRSPosting
        Dim ObjChrgCal As New clsDmdChrgCalc
        Dim objxmlmsg As New TTXMLMessage.clsXMLMessage
        Dim objsys As New clsWELNONO
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objILP As New clsInstLdgrPosting
        Dim objtheysdll As New TTDeveloper.StrManip
        Dim objdraft As New TTDraft.DAL_Draft
        Dim objuna As New TTUnAuthorized.TTUnAuthorized
        Dim objDATxn As New DAComCon
        Dim objthedll As New TTDeveloper.StrManip
        Dim objconfig As New CBS_Config.CBS_Config
        Dim objbl As New BL_BillsEnty_EMP
        Dim BRSpost As New OM_BRS.OM_BRSPosting
        Dim objBRVld As New ClsBRValidation
        Dim objSeqGen As New DAComCon_SeqCreator

        ''' <summary>
        ''' Returns the status code in element 0 and the rebuilt screen XML in element 1. Mode M
        ''' gives a status view or a pending unauthorised record, U merges several unauthorised
        ''' records, V gives the bills view, and H gives history with per-item account links.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
            Dim dtItem, dtBills As DataTable
            Dim intRow, intBill As Integer
            Dim strGrpID As String
            Dim StrUnAuth() As String
            Dim strGridXml, strMergeXml As String
            Dim drNew As DataRow
            Dim strAcctID, strBrID, strUptoDate, strPrdID As String
            Dim StrViewRet() As String
            Dim StrHistRet() As String
            Dim intCol, intColIdx, intItem As Integer
            Dim strAccDet As String
            Dim dvLink As DataView
            Dim dsAccDet As DataSet
            Dim drAccDet As DataRow
            Try
                Dim dsTemp As New DataSet
                Dim dsItemDet As New DataSet
                Dim dsBills As New DataSet
                Dim dsAcctLink As New DataSet
                Dim StrArr2(2) As String
                Dim StrArr1(2) As String
                Dim dsRecStat As New DataSet
                ' Must run first, because every later step reads dsobj and colnEntVar filled here.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                ' The Finally block closes this connection, so every Return inside the Try also
                ' releases it.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' Clears the grid so an incoming grid value is not echoed back when the fetch
                ' below finds no rows.
                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                ' The group ID is passed to each FnchkStat call below.
                strGrpID = objdal.FnFetchGroupID(strunqid, strScrID)
                Select Case strmode
                    Case "M"
                        Dim dsUnAuthXml As New DataSet
                        Dim dsChk As New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        ' Rebuilds XMLStr from dsobj after the grid was cleared, so the status
                        ' check sees the cleared grid.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strGrpID, "")
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        Dim dsUnAuth As New DataSet
                        ' Looks for a pending unauthorised record for this menu, screen key and
                        ' operating branch. The returned code picks one of the three paths below.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' Code "6" appends message P010 and returns with element 0 still "6" and
                        ' the message inside the XML.
                        If StrRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then
                            dsUnAuthXml = objthedll.FnXMLToDS(StrRet(1), "")
                            dsBills = objthedll.FnXMLToDS(CStr(dsUnAuthXml.Tables(0).Rows(0)(0)), "")
                            If dsBills.Tables(0).Rows.Count > 0 Then
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsBills, StrErrMsg)
                                Return StrRet
                            End If
                        Else
                            ' Code "0" means nothing is pending, so current status details are
                            ' loaded by branch, product, account, up-to date, company and menu.
                            dsRecStat = objdal.FnBRS_sRecStatDetls_EMP(strunqid, CStr(dsobj.Tables(strTblName).Rows(0)("BrID")), CStr(dsobj.Tables(strTblName).Rows(0)("BRSPrdId")), CStr(dsobj.Tables(strTblName).Rows(0)("BRSAcctID")), CStr(dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")), CStr(dsobj.Tables(strTblName).Rows(0)("CMPID")), strMnuID)
                            If dsRecStat.Tables.Count > 0 Then
                                ' The grid is filled only when the first table has rows. Otherwise
                                ' DataGrid1 stays cleared.
                                If dsRecStat.Tables(0).Rows.Count > 0 Then dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsRecStat.GetXml()
                            End If
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        End If
                        Return StrRet
                    Case "U"
                        Dim dsMulti As New DataSet
                        Dim dsRecord As New DataSet
                        Dim dsFirst As New DataSet
                        Dim dsGridMerge As New DataSet
                        strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect"))
                        ' Skips both an empty selection and an empty serialized dataset. Either
                        ' one returns StrRet as it currently stands.
                        If strxml <> "" And strxml <> "<NewDataSet />" Then
                            dsMulti = objthedll.FnXMLToDS(strxml, "")
                            For intRow = 0 To dsMulti.Tables(0).Rows.Count - 1
                                strPKID = CStr(dsMulti.Tables(0).Rows(intRow)("PK_ID"))
                                ' Each selected PK_ID yields a wrapper whose first cell holds the
                                ' full screen XML saved for that record.
                                StrUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                                dsRecord = objthedll.FnXMLToDS(StrUnAuth(1), "")
                                ' dsobj is replaced on every pass, so after the loop it holds the
                                ' last record. The output is built from dsFirst instead.
                                dsobj = objthedll.FnXMLToDS(CStr(dsRecord.Tables(0).Rows(0)(0)), "")
                                ' The first record supplies the header fields and the base grid of
                                ' the merged result.
                                If intRow = 0 Then
                                    dsFirst = dsobj.Copy()
                                Else
                                    ' Only row 0 of each later record's grid is taken. For three
                                    ' selections, dsFirst's grid ends with its own rows plus the
                                    ' first grid row of records two and three.
                                    strGridXml = CStr(dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1"))
                                    dsRecord = objthedll.FnXMLToDS(strGridXml, "")
                                    strMergeXml = CStr(dsFirst.Tables("TBLCONTROL").Rows(0)("DataGrid1"))
                                    ' dsGridMerge is re-parsed from dsFirst on each pass. The
                                    ' write-back below is what makes the rows accumulate across
                                    ' iterations.
                                    dsGridMerge = objthedll.FnXMLToDS(strMergeXml, "")
                                    drNew = dsGridMerge.Tables("ITEMDET").NewRow()
                                    dsGridMerge.Tables("ITEMDET").Rows.Add(drNew)
                                    For intCol = 0 To dsRecord.Tables(0).Columns.Count - 1
                                        ' Copies each column by name into the row just added,
                                        ' addressed by index Rows.Count - 1.
                                        FnAssignToDS1(dsGridMerge, dsRecord.Tables(0).Columns(intCol).ColumnName, CStr(dsRecord.Tables(0).Rows(0)(intCol)), dsGridMerge.Tables("ITEMDET").Rows.Count - 1)
                                    Next
                                    strMergeXml = objthedll.FnDSToXML(dsGridMerge)
                                    dsFirst.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strMergeXml
                                End If
                            Next
                            ' This case has no Return, so control reaches the Return after End
                            ' Select with these values.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsFirst, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            Return StrRet
                        End If
                    Case "V"
                        Dim dsView As New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strGrpID, strmode)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        strBrID = CStr(dsobj.Tables(strTblName).Rows(0)("BrID"))
                        strPrdID = CStr(dsobj.Tables(strTblName).Rows(0)("BRSPrdId"))
                        strAcctID = CStr(dsobj.Tables(strTblName).Rows(0)("BRSAcctID"))
                        strUptoDate = CStr(dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"))
                        ' The returned XML must contain at least three tables. Only table 0, item
                        ' details, reaches the grid on this path.
                        StrViewRet = objdal.FnBRS_sSelBillsView(strunqid, strBrID, strPrdID, strAcctID, strUptoDate)
                        dsHis = objthedll.FnXMLToDS(StrViewRet(1), "")
                        ' Copy() is needed because a DataTable can belong to only one DataSet, and
                        ' dtItem is added to another one.
                        dtItem = dsHis.Tables(0).Copy()
                        dsItemDet.Tables.Add(dtItem)
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dtItem = dsHis.Tables(1).Copy()
                        dsAcctLink.Tables.Add(dtItem)
                        dsAcctLink.Tables(0).TableName = "ITEMDET"
                        dtBills = dsHis.Tables(2).Copy()
                        dsBills.Tables.Add(dtBills)
                        If dsItemDet.Tables.Count > 0 Then
                            If dsItemDet.Tables(0).Rows.Count > 0 Then dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsItemDet.GetXml()
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' CStr(-1) yields "-1", the same success code used in the other branches.
                        StrRet(0) = CStr(-1)
                        Return StrRet
                    Case "H"
                        Dim dsHist As New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strGrpID, strmode)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' The history key comes from TBLCONTROLDEF rather than the main table.
                        strlinkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                        StrHistRet = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)
                        dsHist = objthedll.FnXMLToDS(StrHistRet(1), "")
                        dtItem = dsHist.Tables(0).Copy()
                        dsItemDet.Tables.Add(dtItem)
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dtItem = dsHist.Tables(1).Copy()
                        dsAcctLink.Tables.Add(dtItem)
                        dtBills = dsHist.Tables(2).Copy()
                        dsBills.Tables.Add(dtBills)
                        dsAcctLink.Tables(0).TableName = "ITEMDET"
                        ' The new column receives, per item, the serialized account-link rows for
                        ' its bill.
                        dsItemDet.Tables(0).Columns.Add("hdnaccdet")
                        ' For each item, every bill is scanned. When the item's BRDID equals the
                        ' bill's BRDID, the link rows filtered to that BRDID become the item's
                        ' hdnaccdet.
                        For intItem = 0 To dsItemDet.Tables(0).Rows.Count - 1
                            For intBill = 0 To dsBills.Tables(0).Rows.Count - 1
                                dvLink = New DataView(dsAcctLink.Tables(0))
                                ' The filter is set on the table's DefaultView, not on dvLink
                                ' itself, so the loops below read DefaultView. For a bill with
                                ' BRDID 5, only link rows whose BRDID_BRS_tInstrAcctLink is '5'
                                ' remain visible.
                                dvLink.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsBills.Tables(0).Rows(intBill)("BRDID") & "'"
                                If dsItemDet.Tables(0).Rows(intItem)("BRDID") = dsBills.Tables(0).Rows(intBill)("BRDID") Then
                                    dsAccDet = New DataSet
                                    dsAccDet.Tables.Add("ITEMDET")
                                    ' For example, two matching link rows give a two-row ITEMDET
                                    ' table. It is serialized in attribute form and stored on that
                                    ' item.
                                    For intRow = 0 To dvLink.Table.DefaultView.Count - 1
                                        drAccDet = dsAccDet.Tables("ITEMDET").NewRow()
                                        dsAccDet.Tables("ITEMDET").Rows.Add(drAccDet)
                                        For intColIdx = 0 To dvLink.Table.Columns.Count - 1
                                            FnAssignToDS1(dsAccDet, dvLink.Table.Columns(intColIdx).ColumnName, CStr(dvLink.Table.DefaultView(intRow)(intColIdx)), intRow)
                                        Next
                                    Next
                                    strAccDet = objthedll.FnXMLInAttrFrmt(dsAccDet)
                                    dsItemDet.Tables(0).Rows(intItem)("hdnaccdet") = strAccDet
                                End If
                            Next
                        Next
                        ' The whole item grid, with the nested hdnaccdet strings, is written into
                        ' DataGrid1 in attribute format.
                        strxml = objthedll.FnXMLInAttrFrmt(dsItemDet)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                        dsRecStat = objdal.FnBRS_sRecStatDetls(strunqid, CStr(dsobj.Tables(strTblName).Rows(0)("BrID")), CStr(dsobj.Tables(strTblName).Rows(0)("BRSPrdId")), CStr(dsobj.Tables(strTblName).Rows(0)("BRSAcctID")), strMnuID, "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = CStr(-1)
                        Return StrRet
                End Select
                Return StrRet
            Catch ex As Exception
                ' Rethrows with the original stack. The Finally still closes the connection first.
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

        ''' <summary>
        ''' Writes one control instruction (control ID plus enable, visible, read-only, row-hide,
        ''' clear and focus values) into TBLOMTASK. By default it overwrites the last existing row,
        ''' so the table needs at least one row, because index -1 throws. With IsNewDataRow the
        ''' index becomes Rows.Count, so a new row is always appended. Omitted flags are stored as
        ''' "". Passing ChrW(0) equals omitting a Char flag. An empty FocusToCtlID also stores "",
        ''' because VB treats Nothing and "" as equal strings. No value is returned, so the result
        ''' is Nothing.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False) As Object
            Try
                Dim intIdx As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim drTask As DataRow
                If IsNewDataRow Then
                    intIdx = intIdx + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intIdx Then
                        drTask = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intIdx)("CTLID") = CtlID
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("CLEARCTL") = ""
                End If
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intIdx)("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        End Function

    End Class
End Namespace
