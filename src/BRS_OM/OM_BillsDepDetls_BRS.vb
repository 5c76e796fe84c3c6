' Loads data for a bills deposit screen in the BRS module. FnFetchFrmDB takes the screen XML and
' unpacks it into the entity collections and the dsobj dataset. It then opens a connection keyed
' by strunqid and, depending on strmode, loads grid data or a stored unauthorized entry and writes
' the result back into the screen XML. Each branch returns a string array whose element 0 is a
' status code, with "-1" marking a successful load, and whose element 1 is usually the rebuilt
' XML. The shared fields dsobj, colnEntVar, StrErrMsg and StrRet carry state between these steps.
' FnTaskGroup fills TBLOMTASK with per-control enable, visibility and focus directives.
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports WELNONOFRW
Imports WELNONO.BL_BRS
Imports TTDataAccess.FRW.TTDataAccess

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Error envelope that starts with no messages; FuncAppendMessage adds entries to it, and
    ''' FuncSetXMLString embeds it in the returned screen XML.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
#Region "Page Variable Declaration"

    Private _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    Dim strunqid As String
    ''' <summary>
    ''' StrRet is the result array shared by the fetch branches: element 0 holds the status code and
    ''' element 1 the XML. Because it is a field, it keeps its contents between calls.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    Dim blnTxnFlag As Boolean
    Dim StrLclRet(2), strchanges As String
    Dim colParamName As Collection

    Dim dsxml As New DataSet
    Dim dsfas As New DataSet
    Dim dsfas2 As New DataSet
    Dim dsOppxml As New DataSet
    Dim dsComm As DataSet
    Dim dsOBChrg As DataSet
    Dim strmode As String
    Dim objPost As Object
    Dim strCrtdDt, strScrChangXML, strScrMVal As String
    Dim StrDispFldName As String
    Dim strScrID, strUsrID As String
    Dim strPKID As String
    Dim strTblName, StrOprBrId As String
    Dim strlang As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strBusnDt As String
    Dim strInputDate As String
    Dim strTxnPrdID As String
    Dim strTxnAcctID As String
    Dim strPrdType As String
    Dim InstrNo As String
    Dim strTxnBrID As String
    Dim strTxnID As String
    Dim strInsGrpID As String
    Dim StrRtnILP(4) As String
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim IntHdrCnt As Long
    Dim InsGrpSlNo As Long
    Dim StrXMLPost, StrFASPost, StrHdrXML, StrOppXML As String
    ''' <summary>
    ''' Entity variable collections that FnAssgnEvToStr fills from the incoming XML;
    ''' FuncSetXMLString uses them with dsobj to rebuild the outgoing XML.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim dblCommChrg, dblOBChrg As Double
    Dim dblPreClose As Double
    Dim dblAcctRealzAmt As Double
    Dim SetlmntID As String
    Dim SetlmntOptnName As String
    Dim colln As Collection
    Dim i As Integer
    Dim k As Integer
    Dim j As Integer
#End Region


    Dim StrInstrNo As String = ""
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Working copy of the screen data. Row 0 of TBLCONTROL carries the DataGrid1, Multiselect,
    ''' UptoDate and DtOfDep values that the fetch branches read and write.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds, ds2 As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim TxnFlag As Boolean
    Dim objdal As New BRS_DAL.DAL_BillsDepDetls_BRS
    Dim objdal1 As New DAL_BRS.DAL_BRSPosting_BRS
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BRS_BL.BL_BillsDepDetls_BRS
    Dim BRSpost As New OM_BRS.OM_BRSPosting_BRS
    Dim objBRVld As New BRValidation.ClsBRValidation
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator


    ''' <summary>
    ''' Loads screen data according to strmode. M checks status, then either returns a stored
    ''' unauthorized entry or fills the grid with record status details. U reopens the unauthorized
    ''' entry picked in Multiselect. V loads bill history up to UptoDate. H loads bill status
    ''' history together with the linked account rows of each bill.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

        Dim StrRetFrmBS(), strStatGroupID As String
        Dim DSins, dsele As New DataSet
        Dim dscbt, DsObj1, dsRecStat As DataSet
        Dim DTItemDet As DataTable
        Dim dsAcctBrID As DataTable
        Dim StrAcctNo() As String
        Dim StrCtrlDet() As String

        Try
            dscbt = New DataSet
            DsObj1 = New DataSet
            StrCtrlDet = New String(2) {}
            StrAcctNo = New String(2) {}
            dsRecStat = New DataSet
            ' Must run first: it fills colnEntVar and dsobj from the incoming XML, and every later
            ' step reads them.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' Every DAL call below passes strunqid to use this connection. The Finally block
            ' closes it on every exit, including the early returns.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            '' Below code is to clear the GridData value.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

            ''get status group id
            strStatGroupID = objdal.FnFetchGroupID(strunqid, strScrID)

            Select Case strmode

                Case "M"

                    Dim strStatMsg As String
                    Dim dsnew1, dsnew2 As New DataSet

                    ' FnchkStat gets the screen schema and the current screen XML; any result
                    ' other than "-1" is treated as a failed status check.
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strStatGroupID, "")

                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                    ' A failed check returns code "1", with the check's message placed in the
                    ' error envelope of the rebuilt XML and the grid left cleared.
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim dsnew3 As New DataSet
                    ' Looks up an unauthorized entry for this menu and screen key at the operating
                    ' branch. Code "6" appends message P010 and returns with "6"; any other
                    ' non-"0" code carries the entry as nested XML; "0" leads to the record status
                    ' load.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The entry's XML sits in the first cell of the outer dataset, so it is
                        ' parsed twice. If the inner first table has no rows, the raw result from
                        ' FnFetchFrmUnAuth is returned as it is.
                        dsnew1 = objthedll.FnXMLToDS(StrRet(1), "")
                        dscbt = objthedll.FnXMLToDS(dsnew1.Tables(0).Rows(0).Item(0), "")
                        If dscbt.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dscbt, StrErrMsg)
                            Return StrRet
                        End If

                    Else
                        ' The grid is filled with record status details filtered by branch,
                        ' account, from and to branch, the up-to date and the deposit date.
                        dsRecStat = objdal.FnBRS_sRecStatDetls(strunqid, CStr(dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID")), CStr(dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID")), CStr(dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("FrmBrID")), CStr(dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToBrID")), CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")), CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DtOfDep")))

                        ' An empty result leaves DataGrid1 as the empty string set above.
                        If dsRecStat.Tables.Count > 0 Then
                            If dsRecStat.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsRecStat.GetXml
                            End If
                        End If
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet


                Case "U"

                    Dim dsunatuh As New DataSet
                    Dim dsunauChnge As New DataSet
                    Dim dsunauth As New DataSet
                    Dim dsChnge As New DataSet
                    Dim StrRtnUnAuth() As String


                    ' Multiselect holds the picked grid rows as XML; only the first row's PK_ID is
                    ' used to find the unauthorized entry.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")

                    ' An empty selection, either an empty string or an empty NewDataSet element,
                    ' skips the load and returns StrRet unchanged, still holding whatever the
                    ' previous call left in it.
                    If strxml <> "" And strxml <> "<NewDataSet />" Then
                        dsunatuh = objthedll.FnXMLToDS(strxml, "")
                        strPKID = dsunatuh.Tables(0).Rows(0).Item("PK_ID")

                        StrRtnUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)

                        dsunauth = objthedll.FnXMLToDS(StrRtnUnAuth(1), "")

                        ' The stored entry is nested XML in the first cell, so it is unwrapped
                        ' here. The grid is then rebuilt from the whole Multiselect XML, not just
                        ' the first row.
                        dsunauChnge = objthedll.FnXMLToDS(dsunauth.Tables(0).Rows(0).Item(0), "")

                        dsunauChnge.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

                        dsChnge = objdal.FnBRS_sfetchRecStatDetls(strunqid, strxml)

                        If dsChnge.Tables.Count > 0 Then
                            If dsChnge.Tables(0).Rows.Count > 0 Then
                                dsunauChnge.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsChnge.GetXml
                            End If
                        End If
                        ' The response is built from the stored entry's dataset rather than dsobj,
                        ' so the returned fields are those of the stored entry.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsunauChnge, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    End If
                    Return StrRet

                Case "V"

                    Dim dsviewmode As New DataSet
                    Dim strAcctBrID, strPrdctTypeVal, strUptoDt As String

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strStatGroupID, strmode)

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ''sel hist
                    Dim strCrtdDt As String
                    ' The local strCrtdDt shadows the field of the same name and carries BRSAcctID
                    ' to the history query.
                    strAcctBrID = dsobj.Tables(strTblName).Rows(0).Item("BrID")
                    strPrdctTypeVal = dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")
                    strCrtdDt = dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")
                    strUptoDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
                    StrRetFrmBS = objdal.FnBRS_sSelBillsView(strunqid, strAcctBrID, strPrdctTypeVal, strCrtdDt, strUptoDt)
                    ' A "0" code from the history query is answered with message V017 in the
                    ' envelope and a returned code of "0".
                    If StrRetFrmBS(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRetFrmBS(0) = "0"
                        StrRetFrmBS(1) = StrErrMsg
                        StrRetFrmBS(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRetFrmBS
                    Else
                        ' The result holds three tables: table 0 becomes ITEMDET for the grid,
                        ' table 1 goes to DsObj1 and table 2 to dscbt. Each is copied because a
                        ' DataTable can belong to only one DataSet, and in this mode only table 0
                        ' reaches the response.
                        dsHis = objthedll.FnXMLToDS(StrRetFrmBS(1), "")
                        DTItemDet = dsHis.Tables(0).Copy
                        dsele.Tables.Add(DTItemDet)
                        dsele.Tables(0).TableName = "ITEMDET"
                        DTItemDet = dsHis.Tables(1).Copy
                        DsObj1.Tables.Add(DTItemDet)
                        DsObj1.Tables(0).TableName = "ITEMDET"
                        dsAcctBrID = dsHis.Tables(2).Copy
                        dscbt.Tables.Add(dsAcctBrID)

                        If dsele.Tables.Count > 0 Then
                            If dsele.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsele.GetXml
                            End If
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Assigning the integer -1 to a string element stores "-1" through
                        ' implicit conversion.
                        StrRet(0) = -1
                        Return StrRet
                    End If


                Case "H"

                    Dim dssthis As New DataSet
                    Dim strr1() As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strStatGroupID, strmode)

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' HDU_PK_ID in TBLCONTROLDEF identifies the record whose status history is
                    ' fetched.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strr1 = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)
                    dssthis = objthedll.FnXMLToDS(strr1(1), "")

                    DTItemDet = dssthis.Tables(0).Copy
                    dsele.Tables.Add(DTItemDet)
                    dsele.Tables(0).TableName = "ITEMDET"
                    DTItemDet = dssthis.Tables(1).Copy
                    DsObj1.Tables.Add(DTItemDet)
                    dsAcctBrID = dssthis.Tables(2).Copy
                    dscbt.Tables.Add(dsAcctBrID)
                    DsObj1.Tables(0).TableName = "ITEMDET"
                    ' For each bill row, hdnaccdet will hold that bill's linked account rows as
                    ' attribute-format XML.
                    dsele.Tables(0).Columns.Add("hdnaccdet")

                    Dim dscopy As DataSet
                    Dim IntNewRowseq As Integer
                    Dim row As DataRow
                    Dim dvj As DataView
                    Dim strxmlval As String
                    Dim l As Integer
                    Dim intJ As Integer
                    Dim intK As Integer
                    ' Example: take a bill row with BRDID 7, one dscbt row with BRDID 7, and three
                    ' DsObj1 rows of which two have BRDID_BRS_tInstrAcctLink 7. That bill's
                    ' hdnaccdet gets two ITEMDET rows. Bill rows with no match in dscbt keep
                    ' hdnaccdet as DBNull.
                    For IntNewRowseq = 0 To dsele.Tables(0).Rows.Count - 1

                        For intJ = 0 To dscbt.Tables(0).Rows.Count - 1
                            ' The inner loop scans the table's DefaultView, which this code never
                            ' filters, so every DsObj1 row is compared.
                            dvj = New DataView(DsObj1.Tables(0))
                            If dsele.Tables(0).Rows(IntNewRowseq).Item("BRDID") = dscbt.Tables(0).Rows(intJ).Item("BRDID") Then

                                dscopy = New DataSet
                                dscopy.Tables.Add("ITEMDET")
                                ' Only the rows of DsObj1 table 1 with this BRDID are copied
                                ' into hdnaccdet.
                                For l = 0 To dvj.Table.DefaultView.Count - 1
                                    If dvj.Table.DefaultView.Item(l).Item("BRDID_BRS_tInstrAcctLink") = dscbt.Tables(0).Rows(intJ).Item("BRDID") Then
                                    ' Each matching row is added empty, and FnAssignToDS1 then
                                    ' fills it column by column at the last row index.
                                    row = dscopy.Tables("ITEMDET").NewRow
                                    dscopy.Tables("ITEMDET").Rows.Add(row)
                                    For intK = 0 To dvj.Table.Columns.Count - 1

                                        FnAssignToDS1(dscopy, dvj.Table.Columns.Item(intK).ColumnName, dvj.Table.DefaultView.Item(l).Item(intK), dscopy.Tables("ITEMDET").Rows.Count - 1)

                                    Next
                                    End If
                                Next
                                ' If dscbt holds the same BRDID twice, the second pass rebuilds
                                ' the same XML and writes it again.
                                strxmlval = objthedll.FnXMLInAttrFrmt(dscopy)
                                dsele.Tables(0).Rows(IntNewRowseq).Item("hdnaccdet") = strxmlval

                            End If

                        Next

                    Next
                    ' The grid is serialized in attribute format here, whereas modes M, U and V
                    ' use GetXml.
                    strxml = objthedll.FnXMLInAttrFrmt(dsele)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml

                    dsRecStat = objdal.FnBRS_sRecStatDetls(strunqid, CStr(dsobj.Tables(strTblName).Rows(0).Item("BrID")), CStr(dsobj.Tables(strTblName).Rows(0).Item("FrmBrID")), CStr(dsobj.Tables(strTblName).Rows(0).Item("ToBrID")), CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")), CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")), "")

                    If dsRecStat.Tables.Count > 0 Then
                        If dsRecStat.Tables(0).Rows.Count > 0 Then

                        End If
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

            End Select

            ' Reached only when strmode matches none of the four cases, because each case returns
            ' on its own.
            Return StrRet

        Catch ex As Exception
            ' Rethrows with the stack trace intact; Finally still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Writes one directive row to TBLOMTASK for control CtlID. With IsNewDataRow True, a row is
    ''' appended and filled; otherwise the last existing row is overwritten. With an empty table,
    ''' the caller must therefore pass True, or the row index would be -1. dsTask is passed ByRef
    ''' and the caller keeps it to pass the directives on.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional _
    ByVal yRnEnable As Char = CChar(vbNullChar), Optional ByVal yRnVisible As Char = CChar(vbNullChar), _
    Optional ByVal yRnReadOnly As Char = CChar(vbNullChar), Optional ByVal yRnRowHide As Char = CChar(vbNullChar), _
    Optional ByVal yRnClearCtl As Char = CChar(vbNullChar), Optional ByVal FocusToCtlID As String = Nothing, _
    Optional ByVal IsNewDataRow As Boolean = False)

        Try
            'Optional in this type of method and if no data specified to the same, does not alter the available data
            'Y : Yes is applicable to ENABLE/VISIBLE/READONLY/ROWHIDE
            'N : No is applicable to ENABLE/VISIBLE/READONLY/ROWHIDE
            'Note : Please refer the add notes provided in Development guidlines to know the applicability of these status for various controls in a screen
            'Usage ; this method is to be called for any screen logic regarding individual controls as applicable, even for screen level
            'ydsTask TO BE HOLD ON TO THE CALLING ROUTINE WHEN DOING CALL
            'CtlID : the ID ctl to which it is to be applied to
            'yREnable : Should be Y/N
            'yRVisible : Should be Y/N
            'yRReadOnly : Should be Y/N
            'FocusToCtlID: The control to which Focus has to be moved to


            Dim intAdd As Integer
            intAdd = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dataRow As DataRow
            ' Example: with 3 rows, intAdd starts at 2; IsNewDataRow True makes it 3, and since
            ' the count 3 is <= 3, a fourth row is added and written.
            If IsNewDataRow = True Then
                intAdd = intAdd + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intAdd Then
                    dataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dataRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("CTLID") = CtlID
            ' vbNullChar marks an omitted flag, which writes an empty string. This overwrites any
            ' value a reused row held.
            If yRnEnable <> CChar(vbNullChar) Then
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("ENABLE") = ""
            End If

            If yRnVisible <> CChar(vbNullChar) Then
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> CChar(vbNullChar) Then
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("READONLY") = ""
            End If

            If yRnRowHide <> CChar(vbNullChar) Then
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("ROWHIDE") = ""
            End If


            If yRnClearCtl <> CChar(vbNullChar) Then
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("CLEARCTL") = ""
            End If

            ' Comparing a string with Nothing treats an empty string the same as Nothing, so both
            ' write an empty FOCUSTOCTRL.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intAdd).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try

    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

    End Function

End Class
End Namespace
