' Drives a screen that lists a branch's ECS records for a value date and then confirms them in one
' status update. Each entry point that takes screen XML, apart from FnInitPage, first runs
' FnAssgnEvToStr. That call rebuilds dsobj and fills the shared fields (mode, user, menu,
' language, table name) and the connection key strunqid, which the objDATxn calls after it rely
' on. FnInitPage fills in the default branch and value date. FnFetchFrmDB in mode "M" loads the
' grid and its totals. FnSetToDB in mode "MC" checks the value date, asks for a yes/no
' confirmation unless override is allowed, then updates branch status inside a transaction. The
' handled paths return a string array holding a status ("-1" success, "0" message) and the rebuilt
' screen XML, so calls on one instance must not overlap.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Math
Imports System.Diagnostics.Debug 
Imports WELNONO.ECS_DAL
Imports WELNONO.DAL_BRS
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW
Imports WELNONO.BRValidation
Imports WELNONO.BRS_DAL

'**********************************************************************************
'Page Version 		: V.1.0.0.0
'Date Created		: 18-Mar-2006
'Module			: BRS
'Functions		:
'					1.FnFetchFrmDB
'					2.FnDeleteFrmDB
'					3.FnSetToDB
'					4.FnInitPage
'					5.FnCallFrmUIEvent
'					
'**********************************************************************************

Namespace BRS_OM

Public Class OM_ECSPrcs

#Region "variables"

#Region "variables"

    '******************************************************
    '			Display Variable Declaration 			 
    '******************************************************
    Private StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Message envelope that FuncAppendMessage adds validation and process messages to; it is
    ''' embedded in the screen XML that is returned.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema for parsing incoming screen XML, set through the ScrXmlSchema property and copied
    ''' into objbl before business calls.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    '******************************************************
    '			Posting Variable Declaration 
    '******************************************************
    Private strscreenxml As String
    Private strconn As String
    ''' <summary>
    ''' Key built in FnAssgnEvToStr from user, menu and event time; every objDATxn call passes it so
    ''' that they all share one connection and transaction.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Result array: element 0 holds the status and element 1 the screen XML. It is a field, so a
    ''' path that does not set an element returns whatever an earlier call left there.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    Private blnTxnFlag As Boolean
    ''' <summary>
    ''' Result array for FnSetToDB, first filled from DAL results; the same status and XML layout as
    ''' StrRet.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strchanges As String
    Private colParamName As Collection
    Private dsxml As New DataSet
    Private dsfas As New DataSet
    Private dsfas2 As New DataSet
    Private dsOppxml As New DataSet
    Private dsComm As DataSet
    Private dsOBChrg As DataSet
    ''' <summary>
    ''' Operation tag read from the event header; it selects the branch in FnFetchFrmDB ("M") and
    ''' FnSetToDB ("MC").
    ''' </summary>
    Private strmode As String
    Private objPost As Object
    Private strCrtdDt As String
    Private strScrChangXML As String

    Private strScrMVal As String


    Private StrDispFldName As String
    Private strScrID As String
    Private strUsrID As String
    Private strPKID As String
    ''' <summary>
    ''' Set by FnAssgnEvToStr to the name of the first parsed table; FnSetToDB then sets it to
    ''' BRS_tBillsReceivDet.
    ''' </summary>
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
  
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private dblCommChrg As Double
    Private dblOBChrg As Double
    Private dblPreClose As Double
    Private dblAcctRealzAmt, dblAcctRealzAmt1 As Double
    Private SetlmntID As String
    Private SetlmntOptnName As String
    Private colln As Collection
    Private i, k, j As Integer
  
    Private StrInstrNo As String = ""
#End Region

#Region " Dataset"

    Private objds As New DataSet
    Private dsnew As New DataSet
    ''' <summary>
    ''' Screen dataset, replaced by a fresh one each time FnAssgnEvToStr runs.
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

    ''' <summary>
    ''' True only between begin and commit or rollback, so the Finally block in FnSetToDB knows
    ''' whether a transaction is still open.
    ''' </summary>
    Private TxnFlag As Boolean

#End Region

#Region ""

    Private objdal As New DAL_ECSPrcs
    Private objdal1 As New DAL_BRSPosting
    Private ObjChrgCal As New clsDmdChrgCalc
    Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBnkSys As New DAL_WELNONO.clsWELNONO
    Private objILP As New clsInstLdgrPosting
    Private objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objbl As New BRS_BL.BL_ECSPrcs
    Private BRSpost As New OM_BRS.OM_BRSPosting
    Private objBRVld As New BRValidation.ClsBRValidation
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
#End Region

#End Region

#Region "FnFetchFrmDB"
    '/**************************************************************************************************
    'Function Name          :   FnFetchFrmDB()
    'Created/Modified Date  :   18/03/2006
    'Input                  :   XMLStr as string
    'Output                 :   Returns System DataSet in XMLformat
    'Purpose                :   Fetching the records from the DataBase
    '***************************************************************************************************/
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsRowCopy As DataSet = New DataSet
            Dim dsBlankRowCopy As DataSet = New DataSet
            Dim dsCopy As DataSet = New DataSet
            Dim dsBlankCopy As DataSet = New DataSet
            Dim dtCopy, dtBlankCopy, dtTargetTemp As DataTable
            Dim strCopiedRows As String
            Dim i, tempPrimaryKeyID As Integer
            Dim strBlank(2), strElement(2), strSeqGenSP, strLoanAcctId, strAccruedIntAmt, strLoanIntPayType, strCurntIntPayable As String
            Dim dsBrchRcds As New DataSet
            Dim strLclInsGrpId As String
            Dim strRcptGrp As String()

            ' Must run first: it sets strunqid and strconn, which the connection call below needs.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' The Finally block closes this connection on every exit, including exceptions.
            objDATxn.FuncCreateConnection(strunqid, strconn) 
            'set dafault tbl
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

            ' Only mode "M" does work; any other mode returns StrRet unchanged from earlier calls.
            Select Case strmode
                Case "M"

                    Dim objds As New DataSet
                    Dim objds1 As New DataSet
                    Dim objds2 As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    '' '------------------------------------------------------------------------------------------
                    'here creating a dataset for ecs control grid
                    'USED SP IF IT IN BRS ND FETCHES ON VALUE DATE BUT NOT TILL VALUE DATE
                    '' '------------------------------------------------------------------------------------------
                    dsBrchRcds = objdal.FnECS_FetchBrchRcds(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), dsobj.Tables(strTblName).Rows(0).Item("CBOPurpose"), dsobj.Tables("TBLCONTROL").Rows(0).Item("ValueDate"))
                    ' Records are looked up by branch, purpose and value date. The grid is filled
                    ' only when the first returned table has rows; it gets the records as dataset
                    ' XML. If no table comes back at all, StrRet(0) is not set by this call.
                    If dsBrchRcds.Tables.Count > 0 Then
                        If dsBrchRcds.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsBrchRcds.GetXml
                            ' Sum and count for the same branch, purpose and value date, copied
                            ' into TotAmt and TotRecords for display.
                            objds1 = objdal.FnECS_FetchRcdsCount(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), dsobj.Tables(strTblName).Rows(0).Item("CBOPurpose"), dsobj.Tables("TBLCONTROL").Rows(0).Item("ValueDate"))
                            If objds1.Tables.Count > 0 Then
                                If objds1.Tables(0).Rows.Count > 0 Then
                                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotAmt") = objds1.Tables(0).Rows(0).Item("Sum")
                                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotRecords") = objds1.Tables(0).Rows(0).Item("Count")
                                End If
                            End If
                            StrRet(0) = "-1"
                        Else
                            ' No records for the value date: status "0" with message V017 instead
                            ' of a grid.
                            StrRet(0) = "0"
                            ' V017 is read in the user's browser language.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        End If
                    End If
                    ' Rebuilt after the grid, totals and messages are written so that all of them
                    ' reach the screen.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(1) = XMLStr
                    Return StrRet


            End Select
            Return StrRet

        Catch ex As Exception

            Throw

        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Writes one control-state row into TBLOMTASK. With IsNewDataRow False it overwrites the last
    ''' existing row; on an empty table that index is -1 and Rows(-1) throws. With IsNewDataRow True
    ''' the index moves to Count and a row is added there. Example: a table with 2 rows gets row 1
    ''' overwritten by default, or a new row 2 added.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
         ByVal CtlID As String, _
         Optional ByVal yRnEnable As Char = Nothing, _
         Optional ByVal yRnVisible As Char = Nothing, _
         Optional ByVal yRnReadOnly As Char = Nothing, _
         Optional ByVal yRnRowHide As Char = Nothing, _
         Optional ByVal yRnClearCtl As Char = Nothing, _
         Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intLoop As Integer
            Dim dr As DataRow
            intLoop = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intLoop += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intLoop Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("CTLID") = CtlID
            ' An omitted Char argument is the null character, which equals Nothing, so each flag
            ' not passed is written as an empty string instead.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "FnDeleteFrmDB"

    '/**************************************************************************************************
    'Function Name          :   FnDeleteFrmDB()
    'Created/Modified Date  :   18/03/2006
    'Input                  :   XMLStr as string
    'Output                 :   Returns an array 
    'Purpose                :   Deleting the records from the DB
    '***************************************************************************************************/
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
     
    End Function

#End Region

#Region "FnSetToDB"

    '/**************************************************************************************************
    'Function Name          :   FnSetToDB()
    'Created/Modified Date  :   18/03/2006
    'Input                  :   XMLStr as string
    'Output                 :   Returns an array in XMLformat
    'Purpose                :   To Save a record in DataBase
    '***************************************************************************************************/
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim dsTemp As New DataSet
        Dim yRetValue As New DataSet
        Dim dt As DataTable
        Dim i As Integer
        Dim strTempVar As Object
        Dim StrValue As String = "-1"
        Dim strRetArr(2), strReturnArr(2) As String
        Dim strErrMsgRes1 As String
        Try
            Dim BrID As String
            Dim strxml As String
            Dim strmsg As String
            Dim strValueDate, strGridXml1 As String
            Dim strRemarks As String
            Dim intSeqNo As Integer

            ' Parses the event XML and refreshes all shared fields before the connection key is
            ' used.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
             

            ' here assiging value to current module
            If strMnuID = "BM2" Then
                strTblName = "BRS_tBillsReceivDet"
            Else
                strTblName = "BRS_tBillsReceivDet"
            End If

            ' Opened before the mode switch; the Finally block closes it on every path.
            objDATxn.FuncCreateConnection(strunqid, strconn)  
            Select Case strmode
                 
                ' Confirm step. It returns early on a bad value date or a missing confirmation,
                ' and otherwise updates branch status in one transaction.
                Case "MC"

                    Dim objds As New DataSet
                    Dim objds1 As New DataSet
                    Dim strLclRetArr(2) As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Caption passed to the business layer with the schema, so its messages can
                    ' name screen fields.
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    strValueDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("ValueDate")
                    strGridXml1 = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")

                    ' The grid XML arrives HTML-encoded. Single-encoded entities are replaced
                    ' first and double-encoded ones after, so "&amp;lt;Row&amp;gt;" becomes
                    ' "<Row>" and "&lt;Row&gt;" also becomes "<Row>".
                    strGridXml1 = strGridXml1.Replace("&lt;", "<")
                    strGridXml1 = strGridXml1.Replace("&gt;", ">")
                    strGridXml1 = strGridXml1.Replace("&amp;gt;", ">")
                    strGridXml1 = strGridXml1.Replace("&amp;lt;", "<")


                    ' A DAL status of "0" means the value date failed its check. Message V002,
                    ' with "Value Date" as its parameter, is returned before any transaction
                    ' starts.
                    StrLclRet = objdal.FnBRS_schkValueDate(strunqid, strValueDate)
                    If StrLclRet(0) = "0" Then
                        strmsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objthedll.FNReadResource("V002", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strmsg, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                  
                    ' The first submit, without override, returns only a yes/no prompt. The
                    ' closing ERRMSG tag is removed so the MSGBOXSET block sits inside the
                    ' envelope and is then re-closed. The client must submit again with
                    ' AllowOverride True to go on.
                    If Not AllowOverride Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm", "")
                        StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                        StrErrMsg = StrErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                    ' Started only after validation and confirmation, with read-uncommitted
                    ' isolation; TxnFlag records that it is open.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True

                    ' Updates status for the branch, purpose and value date as the current user.
                    ' Any result other than "-1" rolls back and reports P037.
                    StrLclRet = objdal.FnUpdtBrStatus(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), dsobj.Tables(strTblName).Rows(0).Item("CBOPurpose"), dsobj.Tables("TBLCONTROL").Rows(0).Item("ValueDate"), strUsrID)
                    If StrLclRet(0) <> "-1" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        ' Cleared after the explicit rollback so the Finally block does not roll
                        ' back a second time.
                        TxnFlag = False
                        StrLclRet(0) = "0"
                        StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrErrMsg1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Commit, then the flag is cleared; StrLclRet(0) keeps the "-1" returned by
                    ' the update.
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    ' P020 is the success message and is added to the same envelope as any earlier
                    ' messages.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' Other modes do no database work and only return the rebuilt screen XML.
                Case Else
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
            End Select


        Catch ex As Exception
            Throw
        Finally

            ' Rolls back only when an exception left the transaction open between begin and
            ' commit.
            If TxnFlag Then
                TxnFlag = False
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

#End Region

#Region "FnInitPage"

    '/**************************************************************************************************
    'Function Name          :   FnInitPage()
    'Created/Modified Date  :   18/03/2006
    'Input                  :   XMLStr as string
    'Output                 :   Returns an array 
    'Purpose                :   Initialising the page
    '***************************************************************************************************/
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsinit As New DataSet
            Dim itmval As String
            Dim RefNum As String
            Dim appenv As String
            Dim rmparam As String
            Dim brnCode As String
            Dim RetArray(2) As String
            Dim BrID As String
            Dim strBrStatus As String
            dsinit.DataSetName = "DETAIL"

            ' Parses into a local dataset rather than dsobj and does not call FnAssgnEvToStr, so
            ' the shared fields are not refreshed here.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsinit, StrErrMsg, _ScrXmlSchema)
            ' The branch defaults to the session branch evBrID, and the value date defaults to the
            ' business date EVBUSNSDT.
            dsinit.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            dsinit.Tables("TBLCONTROL").Rows(0).Item("ValueDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "EVBUSNSDT")
            RetArray(0) = "-1"
            RetArray(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsinit, StrErrMsg)
            Return RetArray

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "FnCallFrmUIEvent"

    '/**************************************************************************************************
    'Function Name          :   FnCallFrmUIEvent()
    'Created/Modified Date  :   18/03/2006
    'Input                  :   XMLStr as string
    'Output                 :   Returns string
    'Purpose                :   Call the event throu UI events(From A Ctrl---->B Event)
    '***************************************************************************************************/
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
 
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dstemp As New DataSet
            ' objsys is initialised before each list query. The query uses strunqid from the
            ' latest FnAssgnEvToStr call, and the resulting dataset is returned as XML.
            objsys.FuncInitComp()
            dstemp = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dstemp)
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
#Region "FnAssignToDS"
    ''' <summary>
    ''' Adds a string column to the first table and writes ItmVal into every row; an empty ItmVal
    ''' leaves the new cells DBNull. Adding a name that already exists throws
    ''' DuplicateNameException, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim j As Integer

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            'Insert Default Values to all rows
            For j = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal = "" Then
                Else
                    DSet.Tables(0).Rows(j).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one cell in row RowID of the first table. It first looks for the column by exact name
    ''' comparison and adds it as a string column only when it is absent, so repeat calls with the
    ''' same name do not throw.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        'Purpose            :-Assigns a value to an exsting/nonexisting column in any table in the dataset
        'Date               :-09-12-08
        Dim Colval As Boolean = False
        Dim ColExitst As New DataColumn
        Try
            For iCounter As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(iCounter).ColumnName = ItmName Then
                    Colval = True
                    Exit For
                End If
            Next
            If Colval = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "properties"


    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Parses the event XML twice. The first pass fills colnEntVar and a fresh screen dataset,
    ''' which replaces the caller's through ByRef, using _ScrXmlSchema. The second pass reads the
    ''' event header into dsTemp. Each entry point that takes screen XML, apart from FnInitPage,
    ''' calls this first, since it sets every shared field used afterwards.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strEvXML As String, ByRef Coln() As Collection, ByRef DSet As DataSet)

        DSet = New DataSet
        Dim dsTemp As New DataSet

        objxmlmsg.FuncGetXMLString(strEvXML, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)

        objxmlmsg.FuncGetXMLString(strEvXML, dsTemp, DSet, StrErrMsg)
        ' Row 0 of the header table supplies screen, user, operation tag, menu and event time; a
        ' missing column throws.
        strScrID = dsTemp.Tables(0).Rows(0).Item("evScrId")
        strUsrID = dsTemp.Tables(0).Rows(0).Item("evUsrId")
        strmode = dsTemp.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = dsTemp.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = dsTemp.Tables(0).Rows(0).Item("evDateTime")
        ' In every call shown Coln is colnEntVar, so this reads the same collection as the next
        ' two lines.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        strTblName = DSet.Tables(0).TableName
        ' Concatenation of user, menu and event time; for example user U1, menu BM2 and time 1030
        ' give "U1BM21030".
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        strscreenxml = objthedll.FnDSToXML(DSet)
        ' Primary key id taken from TBLCONTROLDEF; the parse fails here if that table is absent.
        strPKID = DSet.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
    End Function
    ''' <summary>
    ''' Removes both the tables and their data, leaving an empty dataset that can be reused.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DSet As DataSet)
        DSet.Tables.Clear()
        DSet.Clear()
    End Sub

End Class

End Namespace
