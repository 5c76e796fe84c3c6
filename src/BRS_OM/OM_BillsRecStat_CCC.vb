' Loads bills reconciliation status data for a screen and returns it as screen XML. FnFetchFrmDB
' calls FnAssgnEvToStr with the incoming XML, colnEntVar and dsobj, opens a connection keyed by
' strunqid, and branches on strmode ("M", "U", "V" or "H"). Each branch reads keys from dsobj,
' calls the data layer, puts grid XML into the DataGrid1 column of TBLCONTROL, and rebuilds the
' reply with FuncSetXMLString. The reply is a string array whose element 0 is a status and element
' 1 is XML. FnTaskGroup separately writes control-state rows into a TBLOMTASK table supplied by
' the caller.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationSettings
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_BL
Imports WELNONO.DAL_BRS


Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

#Region "Error Strings"

    ''' <summary>
    ''' Holds an empty ERRMSG element that messages are added to. It is passed into every
    ''' FuncSetXMLString call so that any messages travel back inside the returned screen XML.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
#End Region

#Region "Private Variables"

    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    Private strscreenxml As String
    Private strconn As String
    Private strunqid As String
    ''' <summary>
    ''' VB array bounds are inclusive, so this has three slots (0 to 2). Slot 0 carries the status
    ''' and slot 1 the XML. The field is reused across calls, so a branch that sets only some slots
    ''' returns whatever the other slots last held.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    Private blnTxnFlag As Boolean
    Private StrLclRet(2) As String

    Private strchanges As String
    Private colParamName As Collection
    ''' <summary>
    ''' The field-level DataSets and helper objects are created once per instance and shared by
    ''' every method of the partial class, so state such as dsobj and StrErrMsg persists between
    ''' calls on the same object.
    ''' </summary>
    Private dsxml As DataSet = New DataSet
    Private dsfas As DataSet = New DataSet
    Private dsfas2 As DataSet = New DataSet
    Private dsOppxml As DataSet = New DataSet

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
    ''' Passed together with dsobj to FnAssgnEvToStr and to every FuncSetXMLString call, so it pairs
    ''' screen entities with the tables in dsobj.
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

    Private i, k, j As Integer
    Private StrInstrNo As String = ""
    Private objds As DataSet = New DataSet
    Private dsnew As DataSet = New DataSet
    Private dsobj As DataSet = New DataSet
    Private dsapp As DataSet = New DataSet
    Private dsby As DataSet = New DataSet
    Private dsdraft As DataSet = New DataSet
    Private ds As DataSet = New DataSet
    Private ds2 As DataSet = New DataSet
    Private dsHis As DataSet = New DataSet
    Private dssel As DataSet = New DataSet
    Private ds1 As DataSet = New DataSet
    Private dssupd As DataSet = New DataSet
    Private TxnFlag As Boolean
    Private objdal As BRS_DAL.DAL_BillsEnty_CCC = New BRS_DAL.DAL_BillsEnty_CCC
    Private objdal1 As DAL_BRS.DAL_BRSPosting_CCC = New DAL_BRS.DAL_BRSPosting_CCC
    Private ObjChrgCal As clsDmdChrgCalc = New clsDmdChrgCalc
    Private objxmlmsg As WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage = New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As DAL_WELNONO.clsWELNONO = New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As WELNONOGEN.clsWELNONOGEN = New WELNONOGEN.clsWELNONOGEN
    Private objBnkSys As DAL_WELNONO.clsWELNONO = New DAL_WELNONO.clsWELNONO
    Private objILP As clsInstLdgrPosting = New clsInstLdgrPosting
    Private objtheysdll As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As WELNONOFRW.FRW.TTDraft.DAL_Draft = New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Opens and closes the database connection registered under strunqid. FnFetchFrmDB opens it
    ''' after parsing and closes it in Finally.
    ''' </summary>
    Private objDATxn As TTDataAccess.FRW.TTDataAccess.DAComCon = New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objconfig As WELNONOFRW.FRW.CBS_Config.CBS_Config = New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objbl As BRS_BL.BL_BillsEnty_CCC = New BRS_BL.BL_BillsEnty_CCC
    Private BRSpost As WELNONO.OM_BRS.OM_BRSPosting_CCC = New WELNONO.OM_BRS.OM_BRSPosting_CCC
    Private objBRVld As BRValidation.ClsBRValidation = New BRValidation.ClsBRValidation
    Private objSeqGen As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

#End Region

#Region "Method - FnFetchFrmDB"
    ''' <summary>
    ''' Returns status "-1" with screen XML when the fetch succeeds. It returns "1" with the error
    ''' XML when the FnchkStat check fails. In the "M" branch it can also return the raw status from
    ''' FnGETUnAuth.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Dim dtGrid, dtBrd As DataTable
        Dim k, m As Integer
        Dim strGrpID As String
        Dim dsChk, dsUnAuthXml As DataSet
        Dim dsGetUnAuth As DataSet
        Dim dsAcct, dsHdr, dsDtls, dsUnAuthDtls, dsSel As DataSet
        Dim StrRetGetUnauth() As String
        Dim dsView As DataSet
        Dim stracctid, strBrID, strdate, strprdid As String
        Dim StrRetSelView() As String
        Dim dsSelH As DataSet
        Dim StrRetSelH() As String
        Try
            Dim j, i As Integer
            Dim strAcctDet As String
            Dim dvInstr As DataView
            Dim dsAcctDet As DataSet
            Dim drow As DataRow

            Dim FinalDs As DataSet = New DataSet
            Dim dsGrid As DataSet = New DataSet
            Dim dsBrd As DataSet = New DataSet
            Dim dsInstr As DataSet = New DataSet
            Dim StrRetChk(2) As String
            Dim StrRetSts(2) As String
            Dim dsStat As DataSet = New DataSet
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Clears the grid first, so that a branch that finds no rows returns an empty grid
            ' rather than data from an earlier call on this instance.
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
            strGrpID = objdal.FnFetchGroupID(strunqid, strScrID)
            ' Each Case reads its keys from the strTblName, TBLCONTROL and TBLCONTROLDEF tables of
            ' dsobj. A missing column or an empty table throws, and the exception is passed on by
            ' the Catch below.
            Select Case strmode
                Case "M"
                    dsUnAuthXml = New DataSet
                    dsChk = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' In this mode FnchkStat receives an empty mode string, while "V" and "H" pass
                    ' strmode. The screen XML is rebuilt first so that the check sees the current
                    ' dsobj.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strGrpID, "")
                    ' Any result other than "-1" is a failed check. Its text becomes the error
                    ' message, the status is forced to "1", and the screen is sent back unchanged
                    ' with the message attached.
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    dsGetUnAuth = New DataSet
                    ' Looks up a pending unauthorised record for strPKID, and the returned status
                    ' picks one of three paths below.
                    StrRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' Status "6" adds the P010 process message from resources to the reply.
                    ' Control then reaches the Return after End If with status "6" still in slot
                    ' 0.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The unauthorised payload is nested: the first cell of its first table
                        ' holds a second XML document, so it is parsed twice. If that inner
                        ' document has no rows, StrRet is returned as FnGETUnAuth gave it.
                        dsUnAuthXml = objthedll.FnXMLToDS(StrRet(1), "")
                        dsBrd = objthedll.FnXMLToDS(dsUnAuthXml.Tables(0).Rows(0)(0), "")
                        If dsBrd.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsBrd, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' Status "0" means nothing is pending. Live status details are then
                        ' fetched by branch, from and to branch, product, account, the three
                        ' control dates and strMnuID.
                        dsStat = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("FrmBrID"), dsobj.Tables(strTblName).Rows(0)("ToBrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), dsobj.Tables("TBLCONTROL").Rows(0)("FromDate"), dsobj.Tables("TBLCONTROL").Rows(0)("ToDate"), strMnuID)
                        If dsStat.Tables.Count > 0 Then
                            ' The whole result DataSet is serialised with GetXml, so every table
                            ' it holds goes into the grid, not just the first.
                            If dsStat.Tables(0).Rows.Count > 0 Then dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsStat.GetXml()
                        End If
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet

                ' This branch has no Return of its own and reaches the shared Return after End
                ' Select with status "-1".
                Case "U"
                    dsSel = New DataSet
                    dsDtls = New DataSet
                    dsHdr = New DataSet
                    dsAcct = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrRetGetUnauth = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' Replaces dsobj with the outer unauthorised document. The reply is then built
                    ' from the inner document held in its first cell, not from the screen input.
                    dsobj = objthedll.FnXMLToDS(StrRetGetUnauth(1), "")
                    dsUnAuthDtls = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsUnAuthDtls, StrErrMsg)
                    StrRet(0) = "-1"

                Case "V"
                    dsView = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strGrpID, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strBrID = dsobj.Tables(strTblName).Rows(0)("BrID")
                    strprdid = dsobj.Tables(strTblName).Rows(0)("BRSPrdId")
                    stracctid = dsobj.Tables(strTblName).Rows(0)("BRSAcctID")
                    strdate = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                    ' Element 1 of the result is XML expected to hold at least three tables. Only
                    ' the first becomes the grid here, and a missing table throws at the index.
                    StrRetSelView = objdal.FnBRS_sSelBillsView(strunqid, strBrID, strprdid, stracctid, strdate)
                    dsHis = objthedll.FnXMLToDS(StrRetSelView(1), "")
                    ' Tables are copied because a DataTable that already belongs to one DataSet
                    ' cannot be added to another.
                    dtGrid = dsHis.Tables(0).Copy()
                    dsGrid.Tables.Add(dtGrid)
                    ' Renamed so that each grid row is written as an ITEMDET element.
                    dsGrid.Tables(0).TableName = "ITEMDET"
                    dtGrid = dsHis.Tables(1).Copy()
                    dsInstr.Tables.Add(dtGrid)
                    dsInstr.Tables(0).TableName = "ITEMDET"
                    dtBrd = dsHis.Tables(2).Copy()
                    dsBrd.Tables.Add(dtBrd)
                    If dsGrid.Tables.Count > 0 Then
                        If dsGrid.Tables(0).Rows.Count > 0 Then dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsGrid.GetXml()
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Assigning the integer -1 to a String slot converts it to "-1", the same
                    ' success status the other branches set as text.
                    StrRet(0) = -1
                    Return StrRet

                Case "H"
                    dsSelH = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strGrpID, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Reads the link key from TBLCONTROLDEF. Tables 0, 1 and 2 of the result
                    ' become the grid, the instrument rows and the rows used for matching.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrRetSelH = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)
                    dsSelH = objthedll.FnXMLToDS(StrRetSelH(1), "")
                    dtGrid = dsSelH.Tables(0).Copy()
                    dsGrid.Tables.Add(dtGrid)
                    dsGrid.Tables(0).TableName = "ITEMDET"
                    dtGrid = dsSelH.Tables(1).Copy()
                    dsInstr.Tables.Add(dtGrid)
                    dtBrd = dsSelH.Tables(2).Copy()
                    dsBrd.Tables.Add(dtBrd)
                    dsInstr.Tables(0).TableName = "ITEMDET"
                    ' Each grid row gets a hidden column holding an XML list of the instrument
                    ' rows that belong to it.
                    dsGrid.Tables(0).Columns.Add("hdnaccdet")
                    For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                        For m = 0 To dsBrd.Tables(0).Rows.Count - 1
                            dvInstr = New DataView(dsInstr.Tables(0))
                            ' The filter is set on the table's shared DefaultView rather than on
                            ' dvInstr itself, and every count and read below goes through that
                            ' DefaultView. The filter is rebuilt for each matching row m.
                            dvInstr.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsBrd.Tables(0).Rows(m)("BRDID") & "'"
                            ' Example: grid row BRDID 5, matching rows with BRDID 5 and 7, and
                            ' instrument rows linked to 5, 5 and 7. The grid row receives two
                            ' ITEMDET rows. If two matching rows share the same BRDID, the later
                            ' one overwrites hdnaccdet with an identical list.
                            If dsGrid.Tables(0).Rows(i)("BRDID") = dsBrd.Tables(0).Rows(m)("BRDID") Then
                                dsAcctDet = New DataSet
                                dsAcctDet.Tables.Add("ITEMDET")
                                For k = 0 To dvInstr.Table.DefaultView.Count - 1
                                    ' An empty row is added first, because FnAssignToDS1 is given
                                    ' the row index k to fill.
                                    drow = dsAcctDet.Tables("ITEMDET").NewRow()
                                    dsAcctDet.Tables("ITEMDET").Rows.Add(drow)
                                    For j = 0 To dvInstr.Table.Columns.Count - 1
                                        FnAssignToDS1(dsAcctDet, dvInstr.Table.Columns(j).ColumnName, dvInstr.Table.DefaultView(k)(j), k)
                                    Next
                                Next
                                strAcctDet = objthedll.FnXMLInAttrFrmt(dsAcctDet)
                                dsGrid.Tables(0).Rows(i)("hdnaccdet") = strAcctDet
                            End If
                        Next
                    Next
                    ' The whole grid, including each row's hdnaccdet text, is serialised with
                    ' FnXMLInAttrFrmt rather than GetXml before being placed in DataGrid1.
                    strxml = objthedll.FnXMLInAttrFrmt(dsGrid)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                    ' Makes the same status-detail call as the "M" branch, using the same dsobj
                    ' columns and dates.
                    dsStat = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("FrmBrID"), dsobj.Tables(strTblName).Rows(0)("ToBrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), dsobj.Tables("TBLCONTROL").Rows(0)("FromDate"), dsobj.Tables("TBLCONTROL").Rows(0)("ToDate"), strMnuID)
                    If dsStat.Tables.Count > 0 Then
                        If dsStat.Tables(0).Rows.Count > 0 Then
                        End If
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet
            End Select

            Return StrRet
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace. The Finally still runs first.
            Throw
        Finally
            ' Runs on every exit, including the early Returns and exceptions, so the connection
            ' opened for strunqid is closed each time.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region "Method - FnTaskGroup"
    '*****************************************************************************
    ' Designer should assign their Designer based Task Group ID Here
    '*****************************************************************************
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes one row of TBLOMTASK. With IsNewDataRow False it overwrites the last existing
        ' row, so an empty table makes i equal -1 and the row access throws. The first call for a
        ' table must pass True.
        Try
            ' if IsNewDataRow is true then new data row add to enable datagrid row
            ' if IsNewDataRow is false then no new row added to datagrid

            ' means dclick enable the last document in DataGrid

            Dim i As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ' After the increment, i equals the current row count, so the check below passes
                ' and a fresh row is appended for this control.
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim dr As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID

            ' An omitted Char parameter defaults to Nothing, the null character. Omitted flags are
            ' stored as "" rather than as that character. For example, FnTaskGroup(ds, "txtA",
            ' "Y") sets ENABLE to "Y" and leaves every other flag "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
            End If
            ' VB treats Nothing and an empty string as equal in this comparison, so passing "" for
            ' FocusToCtlID also stores "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Method - FnDeleteFrmDB"
    ''' <summary>
    ''' Takes the same screen XML and override flag as FnFetchFrmDB and declares the same
    ''' string-array result.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

    End Function
#End Region

End Class
End Namespace
