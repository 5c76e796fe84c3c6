' Produces screen XML for a bills status screen and records per-control UI behaviour for the
' caller. FnFetchFrmDB loads the incoming screen XML into dsobj and colnEntVar and opens a
' connection keyed by strunqid. It then branches on strmode. "M" runs a status check, then returns
' either a pending unauthorized copy of the record or fresh detail rows. "U" merges several
' unauthorized records into one grid. "V" and "H" load view or history rows into the DataGrid1
' field. Each branch returns a two-slot string array holding a status code and the rebuilt screen
' XML. FnTaskGroup writes one row of enable, visible, read-only, hide, clear and focus flags into
' TBLOMTASK.
Imports System
Imports System.Data

Imports BRS_AL = WELNONO.BRS_BL
Imports BRS_DL = WELNONO.BRS_DAL
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_WELNONO
Imports DAL_BRS = WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports WELNONO.BRValidationValue
Imports WELNONO.BRValidationValue.clsBRValidationEnum
Imports BR = WELNONO.OM_BRS.OM_BRSPosting
Imports OMRPTS = WELNONO.OM_BRS.OMNewRpts
Imports WELNONO.WELNONOGEN

Namespace BRS_OM
Partial Public Class OM_BillsRecStat
    ''' <summary>
    ''' Both error fields start as an empty ERRMSG envelope. FuncAppendMessage adds entries to it,
    ''' and FuncSetXMLString embeds it in the returned screen XML.
    ''' </summary>
    Private StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strscreenxml As String
    Private strconn As String
    Private strunqid As String
    ''' <summary>
    ''' Shared result array that the methods return. Slot 0 is a status code: "-1" for success, "1"
    ''' for a failed status check, and "6" passed through from the unauthorized lookup. Slot 1 is
    ''' the screen XML.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    Private blnTxnFlag As Boolean
    Private StrLclRet(2) As String
    Private strchanges As String
    Private colParamName As Collection
    Private dsxml As New DataSet
    Private dsfas As New DataSet
    Private dsfas2 As New DataSet
    Private dsOppxml As New DataSet
    Private dsComm As DataSet
    Private dsOBChrg As DataSet
    Private strmode As String
    Private objPost As Object
    Private strCrtdDt As String
    Private strScrChangXML As String
    Private strScrMVal As String
    Private StrDispFldName As String
    Private strScrID As String
    Private strUsrID As String
    Private strPKID As String
    Private strTblName As String
    Private StrOprBrId As String
    Private strlang As String
    Private strMsgID As String
    Private strlinkid As String
    Private strBusnDt As String
    Private strInputDate As String
    Private strTxnPrdID As String
    Private strTxnAcctID As String
    Private strPrdType As String
    Private InstrNo As String
    Private strTxnBrID As String
    Private strTxnID As String
    Private strInsGrpID As String
    Private StrRtnILP(4) As String
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String
    Private IntHdrCnt As Long
    Private InsGrpSlNo As Long
    Private StrXMLPost As String
    Private StrFASPost As String
    Private StrHdrXML As String
    Private StrOppXML As String
    ''' <summary>
    ''' Per-screen field collections. They are passed, together with dsobj, to every
    ''' FuncSetXMLString call so that the output XML keeps the screen's layout.
    ''' </summary>
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private dblCommChrg As Double
    Private dblOBChrg As Double
    Private dblPreClose As Double
    Private dblAcctRealzAmt As Double
    Private dblAcctRealzAmt1 As Double
    Private SetlmntID As String
    Private SetlmntOptnName As String
    Private colln As Collection
    Private i As Integer
    Private k As Integer
    Private j As Integer
    Private StrInstrNo As String = ""
    Private objds As New DataSet
    Private dsnew As New DataSet
    ''' <summary>
    ''' Working copy of the screen data. Its TBLCONTROL, TBLCONTROLDEF and strTblName tables are
    ''' read and written by every mode branch.
    ''' </summary>
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private ds2 As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private ds1 As New DataSet
    Private dssupd As New DataSet
    Private TxnFlag As Boolean
    ''' <summary>
    ''' Helper objects are created with each instance and shared by all methods. objDATxn holds the
    ''' connection that FnFetchFrmDB opens and closes under strunqid.
    ''' </summary>
    Private objdal As New BRS_DL.DAL_BillsEnty()
    Private objdal1 As New DAL_BRS.DAL_BRSPosting
    Private ObjChrgCal As New clsDmdChrgCalc
    Private objxmlmsg As New clsXMLMessage()
    Private objsys As New DAL_WELNONO.clsWELNONO()
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN()
    Private objBnkSys As New DAL_WELNONO.clsWELNONO()
    Private objILP As New clsInstLdgrPosting()
    Private objtheysdll As New StrManip()
    Private objdraft As New DAL_Draft
    Private objuna As New TTUnAuthorized()
    Private objDATxn As New DAComCon()
    Private objthedll As New StrManip()
    Private objconfig As New CBS_Config()
    Private objbl As New BRS_AL.BL_BillsEnty
    Private BRSpost As New BR
    Private objBRVld As New ClsBRValidation
    Private objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Entry point for loading screen data. It reads strmode, strunqid, strTblName, strScrID and
    ''' strMnuID only after FnAssgnEvToStr has run on XMLStr. The allowoverride parameter is not
    ''' read here. An unmatched mode returns StrRet as it already stood.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsHeader As DataSet
            Dim dsDetail As DataSet
            Dim dsSub1 As DataSet
            Dim dsSub2 As DataSet
            Dim dtInt As DataTable
            Dim dtHistory As DataTable
            Dim StrInstr As String
            Dim strStatus As String()
            Dim StrRetVal As String()

            Dim i As Integer
            Dim j As Integer
            Dim k As Integer

            Dim dsfrag As DataSet
            Dim cnt As Integer
            Dim strrow As String
            Dim tempds As DataSet
            Dim tempds1 As DataSet
            Dim strXMLHis As String()
            Dim StrXMLInt As String()
            Dim strParties As String
            Dim dtParty As DataTable
            Dim accdst As DataSet
            Dim StrBrID As String
            Dim StrOrgBrID As String
            Dim StrAcctLinkPk As String
            Dim strProdCode As String
            Dim GrpID As String
            Dim dsBGrd1 As DataSet
            Dim StrXMLBGrd1 As String()
            Dim StrLdgrDate As String
            Dim dsUnAuthXML As DataSet
            Dim StrUnAuthXML As String
            Dim boolupdval As Boolean
            Dim GrpSecKey As String

            dsDetail = New DataSet
            dsHeader = New DataSet
            dsSub1 = New DataSet
            dsSub2 = New DataSet
            StrRetVal = New String(2) {}
            strStatus = New String(2) {}
            tempds = New DataSet
            ' This call must come first, because dsobj and colnEntVar, which every later line
            ' uses, are only filled from XMLStr here.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' DataGrid1 is blanked up front, so a branch that finds no rows returns an empty grid
            ' rather than the caller's old one.
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
            GrpID = objdal.FnFetchGroupID(strunqid, strScrID)
            Select Case strmode
                Case "M"
                    dsUnAuthXML = New DataSet
                    tempds1 = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The "M" branch passes an empty mode string to the status check, while "V"
                    ' and "H" pass strmode. Any result other than "-1" is turned into status "1",
                    ' with the check's message rebuilt into the screen XML.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, GrpID, "")
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    dsfrag = New DataSet
                    ' Looks for a pending unauthorized copy of this record by menu, screen key
                    ' value and operating branch before reading live data.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    ElseIf StrRet(0) <> "0" Then 'table has record
                        ' The unauthorized payload is nested: the first cell of the outer XML's
                        ' first table is itself the saved screen XML. That inner XML is parsed
                        ' again to get dsSub2. If the inner data has no rows, control falls to the
                        ' final return with StrRet still holding the raw lookup result.
                        dsUnAuthXML = objthedll.FnXMLToDS(StrRet(1), "")
                        dsSub2 = objthedll.FnXMLToDS(dsUnAuthXML.Tables(0).Rows(0)(0), "")
                        If dsSub2.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsSub2, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' No pending copy exists, so live detail rows are fetched by branch,
                        ' product, account and the UptoDate cut-off. The whole result set's XML
                        ' becomes DataGrid1 only when its first table has rows.
                        tempds = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID)
                        If tempds.Tables.Count > 0 Then
                            If tempds.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = tempds.GetXml
                            End If
                        End If
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet
                Case "U"
                    Dim dsTempval As DataSet
                    Dim dsfragVal As DataSet
                    Dim dsfinval As DataSet
                    Dim dsDtlsVal As DataSet

                    dsTempval = New DataSet
                    dsfragVal = New DataSet
                    dsfinval = New DataSet
                    dsDtlsVal = New DataSet

                    ' Multiselect holds XML listing the chosen unauthorized records by PK_ID. An
                    ' empty string or the empty "<NewDataSet />" document skips the merge and
                    ' returns StrRet unchanged.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")

                    If strxml <> "" And strxml <> "<NewDataSet />" Then
                        dsTempval = objthedll.FnXMLToDS(strxml, "")
                        ' Each selected PK_ID is fetched and parsed twice, in the same nested way
                        ' as in "M". dsobj is replaced on every pass, so after the loop it holds
                        ' the last record's data.
                        For i = 0 To dsTempval.Tables(0).Rows.Count - 1
                            strPKID = dsTempval.Tables(0).Rows(i)("PK_ID")
                            StrRetVal = objuna.FnGETUnAuth(strunqid, strPKID)
                            dsfragVal = objthedll.FnXMLToDS(StrRetVal(1), "")
                            dsobj = objthedll.FnXMLToDS(dsfragVal.Tables(0).Rows(0)(0), "")
                            ' The first record is copied whole and becomes the base. Each later
                            ' record adds only the first row of its DataGrid1 as a new ITEMDET
                            ' row. For example, three selections give the first record's grid plus
                            ' two appended rows.
                            If i = 0 Then
                                dsfinval = dsobj.Copy
                            Else

                                strrow = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                dsfragVal = objthedll.FnXMLToDS(strrow, "")
                                strrow = dsfinval.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                dsDtlsVal = objthedll.FnXMLToDS(strrow, "")
                                Dim drnew As DataRow
                                drnew = dsDtlsVal.Tables("ITEMDET").NewRow
                                dsDtlsVal.Tables("ITEMDET").Rows.Add(drnew)
                                For j = 0 To dsfragVal.Tables(0).Columns.Count - 1
                                    ' Each column is copied by name into the row just added, which
                                    ' is always the last index (Rows.Count - 1).
                                    FnAssignToDS1(dsDtlsVal, dsfragVal.Tables(0).Columns(j).ColumnName, dsfragVal.Tables(0).Rows(0)(j), dsDtlsVal.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                strrow = objthedll.FnDSToXML(dsDtlsVal)
                                dsfinval.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strrow
                            End If
                        Next
                        ' The merged grid is returned with the first record's other fields. This
                        ' path exits through the shared return after the Select block.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsfinval, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        Return StrRet
                    End If

                Case "V"
                    Dim DsValVal As DataSet

                    DsValVal = New DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), GrpID, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    StrBrID = dsobj.Tables(strTblName).Rows(0)("BrID")
                    strProdCode = dsobj.Tables(strTblName).Rows(0)("BRSPrdId")
                    StrOrgBrID = dsobj.Tables(strTblName).Rows(0)("BRSAcctID")
                    StrLdgrDate = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                    ' The view query must return at least three tables, because indexes 0 to 2 are
                    ' read unconditionally. Table 0, renamed ITEMDET, is what reaches DataGrid1.
                    StrXMLInt = objdal.FnBRS_sSelBillsView(strunqid, StrBrID, strProdCode, StrOrgBrID, StrLdgrDate)
                    dsHis = objthedll.FnXMLToDS(StrXMLInt(1), "")
                    dtInt = dsHis.Tables(0).Copy
                    dsDetail.Tables.Add(dtInt)
                    dsDetail.Tables(0).TableName = "ITEMDET"
                    dtInt = dsHis.Tables(1).Copy
                    dsSub1.Tables.Add(dtInt)
                    dsSub1.Tables(0).TableName = "ITEMDET"
                    dtInt = dsHis.Tables(2).Copy
                    dsSub2.Tables.Add(dtInt)

                    If dsDetail.Tables.Count > 0 Then
                        If dsDetail.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsDetail.GetXml
                        End If
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The numeric -1 is converted to the string "-1" when stored, matching the
                    ' success code the other branches use.
                    StrRet(0) = -1
                    Return StrRet
                Case "H"
                    Dim dsValidHis As DataSet
                    Dim drow As DataRow
                    Dim dv As DataView
                    Dim foo3 As DataSet
                    Dim temp9 As String

                    dsValidHis = New DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), GrpID, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' History is keyed by the HDU_PK_ID that TBLCONTROLDEF carries. The result
                    ' supplies detail rows (table 0), linked account rows (table 1) and key rows
                    ' holding BRDID (table 2).
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrXMLInt = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)
                    dsValidHis = objthedll.FnXMLToDS(StrXMLInt(1), "")
                    dtInt = dsValidHis.Tables(0).Copy
                    dsDetail.Tables.Add(dtInt)
                    dsDetail.Tables(0).TableName = "ITEMDET"
                    dtInt = dsValidHis.Tables(1).Copy
                    dsSub1.Tables.Add(dtInt)
                    dtInt = dsValidHis.Tables(2).Copy
                    dsSub2.Tables.Add(dtInt)
                    dsSub1.Tables(0).TableName = "ITEMDET"

                    ' hdnaccdet is added to every detail row. It is filled only where a key row
                    ' with the same BRDID exists, and stays empty otherwise.
                    dsDetail.Tables(0).Columns.Add("hdnaccdet")
                    For cnt = 0 To dsDetail.Tables(0).Rows.Count - 1
                        For i = 0 To dsSub2.Tables(0).Rows.Count - 1
                            dv = New DataView(dsSub1.Tables(0))
                            ' The filter is applied to the table's DefaultView, which the inner
                            ' loop then reads. That view therefore shows only the account rows
                            ' linked to the current key row's BRDID.
                            dv.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsSub2.Tables(0).Rows(i)("BRDID") & "'"
                            ' Example: a detail row with BRDID 7 matches a key row with BRDID 7.
                            ' Two account rows link to 7, so foo3 gets a two-row ITEMDET table,
                            ' which is stored in hdnaccdet. If several key rows match, the last
                            ' one written wins.
                            If dsDetail.Tables(0).Rows(cnt)("BRDID") = dsSub2.Tables(0).Rows(i)("BRDID") Then
                                foo3 = New DataSet()
                                foo3.Tables.Add("ITEMDET")
                                For k = 0 To dv.Table.DefaultView.Count - 1
                                    drow = foo3.Tables("ITEMDET").NewRow
                                    foo3.Tables("ITEMDET").Rows.Add(drow)
                                    For j = 0 To dv.Table.Columns.Count - 1
                                        FnAssignToDS1(foo3, dv.Table.Columns(j).ColumnName, dv.Table.DefaultView(k)(j), k)
                                    Next
                                Next
                                ' The nested account rows are serialized in attribute format. The
                                ' outer grid at the next step is serialized the same way, so the
                                ' whole DataGrid1 value shares one format.
                                temp9 = objthedll.FnXMLInAttrFrmt(foo3)
                                dsDetail.Tables(0).Rows(cnt)("hdnaccdet") = temp9
                            End If
                        Next
                    Next
                    strxml = objthedll.FnXMLInAttrFrmt(dsDetail)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml

                    tempds = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), strMnuID, "")

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet
            End Select
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed here whether the method returns or the rethrown exception
            ' leaves it. Every early Return inside the Select block also passes through this step.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Writes one row of control-behaviour flags for CtlID into TBLOMTASK, which is passed ByRef. A
    ''' flag left at its default of Chr(0) is stored as an empty string. Example: CtlID "txtAmt"
    ''' with yRnEnable "Y"c and IsNewDataRow True gives a new row with ENABLE "Y" and every other
    ''' flag empty.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Chr(0), Optional ByVal yRnVisible As Char = Chr(0), Optional ByVal yRnReadOnly As Char = Chr(0), Optional ByVal yRnRowHide As Char = Chr(0), Optional ByVal yRnClearCtl As Char = Chr(0), Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim drTaskGrp As DataRow
        Try
            Dim RowCount As Integer
            ' By default the last existing row is overwritten. If TBLOMTASK is empty and
            ' IsNewDataRow is False, the index is -1 and the row access throws.
            RowCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                RowCount = RowCount + 1
                ' After the increment, RowCount equals Rows.Count, so this test is always true and
                ' a new row is appended whenever IsNewDataRow is True.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RowCount Then
                    drTaskGrp = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTaskGrp)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(RowCount)("CTLID") = CtlID

            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("ENABLE") = ""
            End If

            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("READONLY") = ""
            End If

            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("ROWHIDE") = ""
            End If


            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("CLEARCTL") = ""
            End If

            ' In Visual Basic, comparing a string with Nothing treats Nothing as an empty string.
            ' So both a missing FocusToCtlID and an empty one store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

    End Function

End Class
End Namespace
