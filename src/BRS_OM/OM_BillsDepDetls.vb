' Turns bills-deposit screen XML into a reply XML carrying grid data chosen by the mode in
' strmode, and builds the control-behaviour rows a screen reads from TBLOMTASK. FnFetchFrmDB loads
' the incoming XML into dsobj via FnAssgnEvToStr, opens a connection keyed by strunqid, then per
' mode runs a status check, reads a pending or stored record, and places grid XML in
' TBLCONTROL.DataGrid1. Each path returns a string array whose element 0 is a status code ("-1" on
' success) and element 1 the screen XML built by FuncSetXMLString. State is shared through class
' fields such as StrErrMsg, StrRet and StrLclRet, which keep their values between calls on the
' same instance.
Imports WELNONOFRW
Imports WELNONO.BL_BRS
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.OM_BRS
Imports WELNONO.BRS_DAL
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
    ''' <summary>
    ''' Starts as an empty message envelope; the fetch passes it to FuncAppendMessage and
    ''' FuncSetXMLString, and replaces it with FnchkStat's message when a status check fails.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>" 
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlCaption As String
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Indices 0 to 2; callers read index 0 as the status code and index 1 as the reply XML.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft, strstatus As String
    Private blnTxnFlag As Boolean
    ''' <summary>
    ''' Holds the FnchkStat result; only "-1" in element 0 lets a mode continue.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim colParamName As Collection
    Dim dsxml, dsfas, dsfas2, dsOppxml As New DataSet
    Dim dsComm, dsOBChrg As DataSet
    Private strmode As String
    Dim objPost As Object
    Dim strCrtdDt As String
    Private strScrChangXML As String
    Private strScrMVal As String
    Private StrDispFldName As String
    Private strScrID As String
    Private strUsrID As String
    Private strPKID As String
    Private strTblName As String
    Dim StrOprBrId As String
    Dim strlang As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strBusnDt As String
    Dim strInputDate As String
    Dim strTxnPrdID As String
    Dim strTxnAcctID As String
    Dim strPrdType, InstrNo As String
    Dim strTxnBrID As String
    Dim strTxnID As String
    Dim strInsGrpID As String
    Dim StrRtnILP(4) As String
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim IntHdrCnt, InsGrpSlNo As Long
    Dim StrXMLPost As String
    Dim StrFASPost As String
    Dim StrHdrXML As String
    Dim StrOppXML As String
    Dim colnEntVar() As Collection
    Dim colparam As Collection

    Dim dblCommChrg As Double
    Dim dblOBChrg As Double
    Dim dblPreClose As Double
    Dim dblAcctRealzAmt As Double
    Dim SetlmntID As String
    Dim SetlmntOptnName As String
    Dim colln As Collection
    Dim i, k, j As Integer
    Dim StrInstrNo As String = ""
    Dim objds, dsnew, dsobj, dsapp, dsby, dsdraft As New DataSet
    Dim ds, ds2, dsHis, dssel, ds1, dssupd As New DataSet
    Dim TxnFlag As Boolean
    Dim objdal As New WELNONO.BRS_DAL.DAL_BillsDepDetls
    Dim objdal1 As New WELNONO.DAL_BRS.DAL_BRSPosting
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New WELNONO.BRS_BL.BL_BillsDepDetls
    Dim BRSpost As New WELNONO.OM_BRS.OM_BRSPosting
    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator

#Region "Function FnFetchFrmDB"
    ''' <summary>
    ''' Every path except an exception returns StrRet or StrLclRet; a strmode other than M, U, V or
    ''' H falls through to the final return with StrRet as it was left by earlier work on this
    ''' instance.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim StrMsg As String
            Dim dsXml, dsedit As DataSet
            Dim dss, dss1 As DataSet
            Dim dsTxn As DataSet
            Dim StrPKVal As String

            dsXml = New DataSet
            dss = New DataSet
            dsTxn = New DataSet
            dss1 = New DataSet
            dsedit = New DataSet

            ' Must run first: it fills dsobj from XMLStr, and every later step reads dsobj tables
            ' such as TBLCONTROL.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' The connection opened here is closed in the Finally block, so early returns and
            ' exceptions release it too.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The grid is blanked so no grid XML from the incoming request is echoed back unless a
            ' fetch below refills it.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
            ' The group ID is passed to every FnchkStat call below as the key value for the status
            ' check.
            StrPKVal = objdal.FnFetchGroupID(strunqid, strScrID)


            Select Case strmode
                Case "M"
                    Dim dsUnAuth, dsFrm As DataSet
                    Dim intCOunt As Integer
                    Dim strcolname As String

                    dsFrm = New DataSet
                    dsUnAuth = New DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' XMLStr is rebuilt from dsobj so the status check sees the blanked grid
                    ' rather than the caller's original XML.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, StrPKVal, "")
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""


                    ' Any code other than "-1" is reported as "1" with the form XML carrying
                    ' FnchkStat's message.
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim dsSel As DataSet
                    dsSel = New DataSet

                    ' Looks for an unauthorised entry for this menu, screen key and operating
                    ' branch before reading live data.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                    ' Code "6" keeps its status and returns the form with the P010 message read
                    ' from the en-US resource.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        ' A non-zero code means a pending entry exists; its first row's first
                        ' column is itself the XML of the saved screen dataset, which becomes the
                        ' reply when it has rows.
                        If StrRet(0) <> "0" Then
                            dsSel = objthedll.FnXMLToDS(StrRet(1))

                            dsTxn = objthedll.FnXMLToDS(dsSel.Tables(0).Rows(0).Item(0))
                            If (dsTxn.Tables(0).Rows.Count > 0) Then


                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTxn, StrErrMsg)


                                Return StrRet
                            End If
                        Else
                            ' Code "0" means nothing pending, so live details are read by branch,
                            ' account, UptoDate and DtOfDep.
                            dsedit = objdal.FnBRS_sRecStatDetls(strunqid,
                                                   dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID"),
                                                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID"),
                                                     dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"),
                                                     dsobj.Tables("TBLCONTROL").Rows(0).Item("DtOfDep"))
                            ' DataGrid1 is set only when a table with rows came back; otherwise it
                            ' stays empty from the earlier reset.
                            If dsedit.Tables.Count > 0 Then
                                If dsedit.Tables(0).Rows.Count > 0 Then
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsedit.GetXml
                                End If
                            End If
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        End If


                    End If
                    Return StrRet
                Case "U"
                    Dim dsUnAuth, dsUnAuthNew, dsTxn1 As DataSet
                    Dim StrRetUnAuth() As String
                    Dim strScrTblName As String

                    dsUnAuth = New DataSet
                    dsUnAuthNew = New DataSet
                    dsTxn1 = New DataSet
                    ' Multiselect holds the XML of the rows picked on screen; "<NewDataSet />" is
                    ' what an empty selection serialises to.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
                    If strxml <> "" And strxml <> "<NewDataSet />" Then
                        dsUnAuth = objthedll.FnXMLToDS(strxml)
                        ' Only the first selected row's PK_ID chooses the unauthorised entry,
                        ' while the whole selection XML is sent to the detail fetch below.
                        strPKID = dsUnAuth.Tables(0).Rows(0).Item("PK_ID")
                        StrRetUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                        dsUnAuthNew = objthedll.FnXMLToDS(StrRetUnAuth(1))
                        dsTxn1 = objthedll.FnXMLToDS(dsUnAuthNew.Tables(0).Rows(0).Item(0))
                        ' The saved dataset's grid is cleared so it holds only the details fetched
                        ' now.
                        dsTxn1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                        dsedit = objdal.FnBRS_sfetchRecStatDetls(strunqid, strxml)
                        If dsedit.Tables.Count > 0 Then
                            If dsedit.Tables(0).Rows.Count > 0 Then
                                dsTxn1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsedit.GetXml
                            End If
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTxn1, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' With no selection the array is returned as earlier calls on this
                        ' instance left it.
                        Return StrRet
                    End If

                Case "V"
                    Dim str1, str2, str3, str4 As String
                    Dim strArr() As String
                    Dim varHDUPKID As String
                    Dim i As Integer
                    Dim dtCopy, ObjReplaceRow, CopyTable As DataTable
                    Dim dsTempHis As DataSet

                    dsTempHis = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' The check is given strmode here, unlike the M path, which passes an empty
                    ' mode.
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), StrPKVal, strmode)
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If


                    ' Key values come from the table named in strTblName, while UptoDate comes
                    ' from TBLCONTROL.
                    str1 = dsobj.Tables(strTblName).Rows(0).Item("BrID")
                    str2 = dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")
                    str3 = dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")
                    str4 = dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
                    strArr = objdal.FnBRS_sSelBillsView(strunqid, str1, str2, str3, str4)
                    ' Status "0" means no bills were found; the V017 message is read in the user's
                    ' language strlang.
                    If (strArr(0) = "0") Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        strArr(0) = "0"
                        strArr(1) = StrErrMsg
                        strArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return strArr
                    End If
                    ' The result XML carries three tables: headers in 0, instrument links in 1,
                    ' and a third set in 2.
                    dsHis = objthedll.FnXMLToDS(strArr(1))

                    dtCopy = dsHis.Tables(0).Copy()
                    ' A DataTable can belong to only one DataSet, so each table is copied before
                    ' being added.
                    dss.Tables.Add(dtCopy)
                    dss.Tables(0).TableName = "ITEMDET"
                    dtCopy = dsHis.Tables(1).Copy()

                    dss1.Tables.Add(dtCopy)
                    dss1.Tables(0).TableName = "ITEMDET"

                    CopyTable = dsHis.Tables(2).Copy()

                    dsTxn.Tables.Add(CopyTable)



                    If dss.Tables.Count > 0 Then
                        If dss.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dss.GetXml
                        End If
                    End If


                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The integer -1 is converted to the string "-1" on assignment.
                    StrRet(0) = -1
                    Return StrRet

                Case "H"
                    Dim dsHisHid As DataSet
                    Dim ArrHisHid() As String
                    Dim ObjDTHHid, ObjDTHid, ObjDTsHid As DataTable
                    Dim i, j, k As Integer

                    dsHisHid = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), StrPKVal, strmode)
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' History is read through the HDU_PK_ID link stored in TBLCONTROLDEF, not
                    ' through the screen's key fields.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ArrHisHid = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)

                    dsHisHid = objthedll.FnXMLToDS(ArrHisHid(1))


                    ObjDTHHid = dsHisHid.Tables(0).Copy()
                    dss.Tables.Add(ObjDTHHid)
                    dss.Tables(0).TableName = "ITEMDET"
                    ObjDTsHid = dsHisHid.Tables(1).Copy()
                    dss1.Tables.Add(ObjDTsHid)
                    ObjDTHid = dsHisHid.Tables(2).Copy()
                    dsTxn.Tables.Add(ObjDTHid)
                    dss1.Tables(0).TableName = "ITEMDET"

                    Dim dataView1 As DataView
                    Dim dtDias1 As DataSet
                    Dim dtaccdet1 As DataRow
                    Dim strEntryXML1 As String

                    ' The new column carries, for each header row, the XML of its own instrument
                    ' rows.
                    dss.Tables(0).Columns.Add("hdnaccdet")
                    ' For header i, each row of the third table with the same BRDID rebuilds the
                    ' nested grid, so several matches rebuild it with the same content, and a
                    ' header with no match keeps hdnaccdet empty.
                    For i = 0 To dss.Tables(0).Rows.Count - 1
                        For j = 0 To dsTxn.Tables(0).Rows.Count - 1
                            ' The view has no row filter; the inner loop keeps only the instrument
                            ' rows from the second result table that share the header row's BRDID.
                            dataView1 = New DataView(dss1.Tables(0))

                            If dss.Tables(0).Rows(i).Item("BRDID") = dsTxn.Tables(0).Rows(j).Item("BRDID") Then
                                dtDias1 = New DataSet
                                dtDias1.Tables.Add("ITEMDET")
                                '--- Inner grid for the instrument numbers ---
                                For k = 0 To dataView1.Table.DefaultView.Count - 1
                                    ' Example: if header BRDID is 7 and three of five instrument
                                    ' rows have BRDID_BRS_tInstrAcctLink 7, the nested ITEMDET
                                    ' table gets those three rows.
                                    If dataView1.Table.DefaultView(k).Item("BRDID_BRS_tInstrAcctLink") = dss.Tables(0).Rows(i).Item("BRDID") Then
                                    ' The row is added before its columns are filled because the
                                    ' values are written by row index.
                                    dtaccdet1 = dtDias1.Tables("ITEMDET").NewRow()
                                    dtDias1.Tables("ITEMDET").Rows.Add(dtaccdet1)
                                    For cols As Integer = 0 To dataView1.Table.Columns.Count - 1
                                        ' Rows.Count minus 1 is the index of the row just added,
                                        ' so every column of instrument row k lands in that row.
                                        FnAssignToDS1(dtDias1, dataView1.Table.Columns(cols).ColumnName, dataView1.Table.DefaultView(k).Item(cols), dtDias1.Tables("ITEMDET").Rows.Count - 1)
                                    Next
                                    End If
                                Next
                                ' Attribute-format XML lets the nested grid sit inside a single
                                ' column value of the outer grid.
                                strEntryXML1 = objthedll.FnXMLInAttrFrmt(dtDias1)

                                dss.Tables(0).Rows(i).Item("hdnaccdet") = strEntryXML1
                            End If
                        Next
                    Next

                    ' The outer grid, including each hdnaccdet string, becomes DataGrid1 in
                    ' attribute format.
                    strxml = objthedll.FnXMLInAttrFrmt(dss)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml

                    dsedit = objdal.FnBRS_sRecStatDetls(strunqid,
                                                  dsobj.Tables(strTblName).Rows(0).Item("BrID"),
                                                  dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"),
                                                  dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), "")


                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

            End Select
            Return StrRet
        Catch ex As Exception
            ' Rethrowing keeps the original stack trace, and the Finally block still closes the
            ' connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Writes one TBLOMTASK row of flags for CtlID; without IsNewDataRow it overwrites the last
    ''' existing row, so the table needs at least one row unless IsNewDataRow is True.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet,
                      ByVal CtlID As String,
                      Optional ByVal yRnEnable As Char = Nothing,
                      Optional ByVal yRnVisible As Char = Nothing,
                      Optional ByVal yRnReadOnly As Char = Nothing,
                      Optional ByVal yRnRowHide As Char = Nothing,
                      Optional ByVal yRnClearCtl As Char = Nothing,
                      Optional ByVal FocusToCtlID As String = Nothing,
                      Optional ByVal IsNewDataRow As Boolean = False)
        Try


            Dim iRCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim row As DataRow
            If IsNewDataRow = True Then
                ' Example: with 3 rows iRCnt becomes 3, and because Rows.Count 3 is not above 3 a
                ' new row is added at index 3 and then filled.
                iRCnt = iRCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRCnt Then
                    row = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(row)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("CTLID") = CtlID
            ' A Char compared with Nothing is compared with its default value, so an omitted flag
            ' writes an empty string rather than a null character; all six columns are written on
            ' every call, replacing that row's earlier values.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("CLEARCTL") = ""
            End If
            ' In Visual Basic an empty string equals Nothing here, so both an omitted and an empty
            ' focus target write an empty string.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
    End Function
End Class
End Namespace
