Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports System.Security.Cryptography
Imports System.Convert
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

Namespace BRS_OM
''' <summary>
''' Serves a bill-payment status screen under a maker-checker scheme: it loads payment rows with
''' their account details, saves them either directly or into an unauthorized (pending) store, and
''' approves or rejects pending rows. Each public call parses the incoming screen XML into dsobj and
''' the entity-variable collection, then derives strunqid from the user, menu and date-time.
''' strunqid keys the connection and transaction held by objDATxn, and every Finally block closes
''' that connection. Grids travel as XML strings in the TBLCONTROL columns GrdPayDet_GrdXml and
''' GrdAccDet_GrdXml. Each payment row keeps its account rows as nested XML in hdnaccdet, which the
''' save paths merge into one account grid. FnFetchFrmDB and FnSetToDB call FnAssgnEvToStr first,
''' because it fills strmode, strunqid and the other fields their branches read.
''' </summary>
Public Class OM_BillsPayStat

    ''' <summary>
    ''' Message XML that FuncAppendMessage adds entries to and FuncSetXMLString embeds in every
    ''' returned screen. As a field it keeps whatever earlier steps on the same instance appended,
    ''' because no public method resets it on entry.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Schema passed to FuncGetXMLString when screen XML is parsed, and copied onto objbl or objdal
    ''' before their calls. It is set only through the ScrXmlSchema property, so callers set that
    ''' property before invoking the public methods.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strscreenxml As String
    ''' <summary>
    ''' Filled from objconfig.GetCnStr in FnAssgnEvToStr and FnCallFrmUIEvent, then passed to
    ''' FuncCreateConnection.
    ''' </summary>
    Private strconn As String
    ''' <summary>
    ''' Concatenation of user id, menu id and date-time. It is the key under which objDATxn holds
    ''' the connection and transaction, and it is the first argument of every data-access call. So
    ''' all calls made during one request share a single connection and transaction.
    ''' </summary>
    Private strunqid As String

    ''' <summary>
    ''' Three-element result array. Element 0 is a status code and element 1 is XML. Callers treat
    ''' "-1" in element 0 as success.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' Second result array of the same shape. Several branches build their final reply in it, and
    ''' DAL calls assign to it.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strchanges As String
    Private strmode As String
    Private strCrtdDt As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Main value used as the key in the unauthorized store. FnAssgnEvToStr sets it to
    ''' BrID|BRSPrdId|BRSAcctID|FromDate|ToDate; for example "01", "7", "123", "F" and "T" give
    ''' "01|7|123|F|T". The per-row loops then overwrite it with each row's BRDID.
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Set from HDU_PK_ID in TBLCONTROLDEF, then overwritten with each selected PK_ID in fetch mode
    ''' "U".
    ''' </summary>
    Private strPKID As String
    ''' <summary>
    ''' Name of the first table in the parsed screen dataset. Row 0 of that table supplies BrID,
    ''' BRSPrdId and BRSAcctID.
    ''' </summary>
    Private strTblName As String
    Private StrOprBrId As String
    Private strlang As String
    Private strMsgID As String
    Private strlinkid As String
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String
    ''' <summary>
    ''' Entity-variable collection filled by FuncGetXMLString. FnRtnEntColValue reads keys such as
    ''' evBrId and evUsrId from it, and FuncSetXMLString writes it back into each reply.
    ''' </summary>
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private colln As Collection
    Private objds As New DataSet()
    Private dsnew As New DataSet()
    Private dsobj As New DataSet()
    Private dsapp As New DataSet()
    Private dsby As New DataSet()
    Private dsdraft As New DataSet()
    Private ds As New DataSet()
    Private dsHis As New DataSet()
    Private dssel As New DataSet()
    Private ds1 As New DataSet()
    Private dssupd As New DataSet()
    ''' <summary>
    ''' True while a transaction begun in FnSetToDB is open. The Finally block rolls back when it is
    ''' still True, so each commit or rollback path sets it to False to prevent a second rollback.
    ''' </summary>
    Private TxnFlag As Boolean

#Region "InitializeComponent"
    ''' <summary>
    ''' Screen data access: group id lookup, the view and history selects, and the bills update
    ''' call.
    ''' </summary>
    Dim objdal As New BRS_DAL.DAL_BillsEnty()


    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage()

    ''' <summary>
    ''' Source of the list items returned by FnRtnListItem and of the connection string read in the
    ''' save path.
    ''' </summary>
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN()
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Unauthorized-store operations: fetch, insert, update, delete, approve, reject and the
    ''' approval-configuration check.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager. Every call to it passes strunqid to pick the connection.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config()
    ''' <summary>
    ''' Business layer whose FnchkStat validates the screen before the fetch modes "M", "V" and "H"
    ''' read data.
    ''' </summary>
    Dim objbl As New BRS_BL.BL_BillsEnty
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

''' <summary>
''' Loads data for display according to strmode. "M" returns a stored pending screen for the current
''' main value. "U" merges the pending screens of the selected rows. "V" and "H" build the payment
''' grid with nested account details, from a filtered select or a history select. "M", "V" and "H"
''' run FnchkStat first, and any status other than "-1" is returned as status "1" with the check's
''' message.
''' </summary>
Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
    Dim strgroupid As String
    Dim stripaccid, strinprdt, strCmd, strInt, stramend As String
    Dim strxml1, strgrdxml, strline As String
    Dim dsnew1, dstemp3, dsnew, dstemp2 As DataSet
    Dim dstemp4 As DataTable
    Dim StrRetNew(), StrLclRetNew(), StrUnAuthRet(), StrPrmds1() As String
    Dim i, j, k, l As Integer


    Try
        dsnew1 = New DataSet()
        dstemp3 = New DataSet()
        dsnew = New DataSet()
        dstemp2 = New DataSet()
        StrRetNew = New String(2) {}
        StrLclRetNew = New String(2) {}
        ' Must run first: it fills dsobj, colnEntVar, strmode, strunqid, strconn and strScrMVal,
        ' which every branch below depends on.
        FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
        ' Opens the connection keyed by strunqid. The Finally block closes it on every exit,
        ' including the early Returns inside the Select.
        objDATxn.FuncCreateConnection(strunqid, strconn)
        ' Group id looked up by screen id. It is passed to FnchkStat here and to the update call
        ' in FnSetToDB.
        strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)

        Select Case strmode
            Case "M"
                Dim DsTemp As New DataSet
                Dim dsTemp1 As New DataSet
                objbl.ScrXmlSchema = _ScrXmlSchema
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                ' Mode "M" passes an empty mode string to FnchkStat, while "V" and "H" pass
                ' strmode.
                StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strgroupid, "")
                ' A status other than "-1" counts as a failed check. Its message (element 1)
                ' becomes StrErrMsg and is returned inside the screen XML with status "1".
                If (StrLclRet(0) <> "-1") Then
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                Else
                    Dim dsunauth As New DataSet
                    ' Looks up the pending record by menu, main value and branch. Code "6" appends
                    ' message P010, code "0" returns the current screen with "-1", and any other
                    ' code, "-1" included, is read as a stored screen.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        If StrRet(0) <> "0" Then
                            ' The unauthorized result is XML whose first table's first cell holds
                            ' the stored screen XML, so two parses are needed to reach the screen
                            ' tables.
                            DsTemp = objthedll.FnXMLToDS(StrRet(1), "")
                            dsnew = objthedll.FnXMLToDS(DsTemp.Tables(0).Rows(0)(0), "")
                            ' Returns the stored screen only when it has rows. Otherwise control
                            ' reaches the Return below with StrRet still holding the raw lookup
                            ' result.
                            If dsnew.Tables(0).Rows.Count > 0 Then
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                                Return StrRet
                            End If
                        Else
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        End If
                    End If

                End If
                Return StrRet


            Case "U"
                Dim dsTemp As New DataSet
                Dim dsUnAuth As New DataSet
                Dim dsMulti As New DataSet
                Dim dsScrDetails As New DataSet

                ' Multiselect holds an XML list of the selected rows. The PK_ID of each row
                ' identifies its pending entry.
                strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
                dsTemp = objthedll.FnXMLToDS(strxml, "")
                For i = 0 To dsTemp.Tables(0).Rows.Count - 1
                    strPKID = dsTemp.Tables(0).Rows(i).Item("PK_ID")
                    StrUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsUnAuth = objthedll.FnXMLToDS(StrUnAuthRet(1), "")
                    ' dsobj is replaced by each pending screen in turn, so after the loop it holds
                    ' the last one.
                    dsobj = objthedll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)(0), "")
                    ' The first pending screen becomes the merge base. Each later screen
                    ' contributes row 0 of its GrdPayDet grid as an appended row.
                    If i = 0 Then
                        dsMulti = dsobj.Copy()
                    Else
                        strgrdxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        dsUnAuth = objthedll.FnXMLToDS(strgrdxml, "")
                        strxml1 = dsMulti.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        dsScrDetails = objthedll.FnXMLToDS(strxml1, "")
                        Dim DRNew As DataRow
                        ' Appends a blank row, then copies the values into row index i. That index
                        ' is the appended row when every stored grid holds one row; for example,
                        ' at i=2 the merged grid has rows 0 and 1 before the append, so the new
                        ' row is row 2.
                        DRNew = dsScrDetails.Tables("ITEMDET").NewRow()
                        dsScrDetails.Tables("ITEMDET").Rows.Add(DRNew)
                        For k = 0 To dsUnAuth.Tables(0).Columns.Count - 1
                            FnAssignToDS1(dsScrDetails, dsUnAuth.Tables(0).Columns(k).ColumnName, dsUnAuth.Tables(0).Rows(0).Item(k), i)
                        Next
                        ' Serialized back into dsMulti on each pass, so the next iteration
                        ' re-parses the grid with all rows appended so far.
                        strxml1 = objthedll.FnDSToXML(dsScrDetails)
                        dsMulti.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml1

                    End If
                Next
                ' This branch has no Return of its own and reaches the Return after End Select.
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMulti, StrErrMsg)
                StrRet(0) = "-1"

            Case "V"
                Dim DsTemp As New DataSet
                objbl.ScrXmlSchema = _ScrXmlSchema
                StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strgroupid, strmode)
                If (StrLclRet(0) <> "-1") Then
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Else
                    ' Reads the view filters from the main table and TBLCONTROL. They are passed
                    ' to the select in the order branch, product, account, from-date, to-date.
                    stripaccid = dsobj.Tables(strTblName).Rows(0).Item("BrID")
                    strinprdt = dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")
                    strCmd = dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")
                    strInt = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromDate")
                    stramend = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToDate")
                    ' Result tables as used below: 0 holds the payment rows, 1 holds the
                    ' account-link rows tagged by BRDID_BRS_tInstrAcctLink, and 2 holds the BRDIDs
                    ' to match.
                    StrPrmds1 = objdal.FnBRS_sSelBillsPayView(strunqid, stripaccid, strinprdt, strCmd, strInt, stramend)
                    dsHis = objthedll.FnXMLToDS(StrPrmds1(1), "")
                    ' Copy() is needed because a DataTable can belong to only one DataSet, and
                    ' Tables.Add throws for a table already owned by dsHis.
                    dstemp4 = dsHis.Tables(0).Copy()
                    dstemp3.Tables.Add(dstemp4)
                    dstemp3.Tables(0).TableName = "ITEMDET"
                    dstemp4 = dsHis.Tables(1).Copy()
                    dstemp2.Tables.Add(dstemp4)
                    dstemp2.Tables(0).TableName = "ITEMDET"
                    Dim dstemp6 As DataTable
                    dstemp6 = dsHis.Tables(2).Copy()
                    dsnew.Tables.Add(dstemp6)

                    ' Holds, per payment row, that row's account-link rows as nested
                    ' attribute-format XML.
                    dstemp3.Tables(0).Columns.Add("hdnaccdet")

                    ' For each payment row, every BRDID in table 2 equal to the row's BRDID
                    ' triggers packing the matching link rows. For example, payment row BRDID "B1"
                    ' with two link rows tagged "B1" gets hdnaccdet XML holding two ITEMDET rows.
                    For x As Integer = 0 To dstemp3.Tables(0).Rows.Count - 1
                        For l = 0 To dsnew.Tables(0).Rows.Count - 1

                            Dim dsview As New DataView(dstemp2.Tables(0))
                            ' The filter is set on the table's DefaultView, and that DefaultView
                            ' is also what the loop below reads, so the filter applies to those
                            ' rows rather than to dsview itself.
                            dsview.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsnew.Tables(0).Rows(l).Item("BRDID") & "'"

                            If dstemp3.Tables(0).Rows(x).Item("BRDID") = dsnew.Tables(0).Rows(l).Item("BRDID") Then
                                Dim getvalues As New DataSet
                                getvalues.Tables.Add("ITEMDET")
                                Dim Drget As DataRow
                                For i = 0 To dsview.Table.DefaultView.Count - 1
                                    Drget = getvalues.Tables("ITEMDET").NewRow
                                    getvalues.Tables("ITEMDET").Rows.Add(Drget)
                                    For j = 0 To dsview.Table.Columns.Count - 1
                                        ' getvalues' ITEMDET starts with no columns. FnAssignToDS1
                                        ' adds each column on first use and writes into row i,
                                        ' which was just appended.
                                        FnAssignToDS1(getvalues, dsview.Table.Columns(j).ColumnName, dsview.Table.DefaultView(i).Item(j), i)
                                    Next
                                Next
                                strline = objthedll.FnXMLInAttrFrmt(getvalues)
                                dstemp3.Tables(0).Rows(x).Item("hdnaccdet") = strline
                            End If
                        Next
                    Next

                    ' The payment grid, now with nested details, is serialized and placed in
                    ' GrdPayDet_GrdXml for the reply.
                    strxml = objthedll.FnXMLInAttrFrmt(dstemp3)

                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The integer -1 is stored as the string "-1" through implicit conversion,
                    ' matching the string checks elsewhere.
                    StrRet(0) = -1

                End If
                Return StrRet

            ' History mode. It follows the same check-then-nest steps as "V", but the rows come
            ' from a history select keyed by HDU_PK_ID.
            Case "H"
                Dim dsTemp As New DataSet
                objbl.ScrXmlSchema = _ScrXmlSchema
                StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strgroupid, strmode)
                If (StrLclRet(0) <> "-1") Then
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Else

                    ' HDU_PK_ID from TBLCONTROLDEF is the history key for this select.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim StrPrmds() As String
                    StrPrmds = objdal.FnBRS_sBillsPayStat_Sel_H(strunqid, strlinkid)
                    dsTemp = objthedll.FnXMLToDS(StrPrmds(1), "")
                    dstemp4 = dsTemp.Tables(0).Copy()
                    dstemp3.Tables.Add(dstemp4)
                    dstemp3.Tables(0).TableName = "ITEMDET"
                    dstemp4 = dsTemp.Tables(1).Copy()
                    dstemp2.Tables.Add(dstemp4)
                    Dim dstemp6 As DataTable
                    dstemp6 = dsTemp.Tables(2).Copy()
                    dsnew.Tables.Add(dstemp6)
                    dstemp2.Tables(0).TableName = "ITEMDET"
                    dstemp3.Tables(0).Columns.Add("hdnaccdet")
                    ' Same nesting as in mode "V": the link rows whose BRDID_BRS_tInstrAcctLink
                    ' matches each payment row's BRDID are packed into that row's hdnaccdet.
                    For m As Integer = 0 To dstemp3.Tables(0).Rows.Count - 1
                        For l = 0 To dsnew.Tables(0).Rows.Count - 1
                            Dim dsview As New DataView(dstemp2.Tables(0))
                            dsview.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsnew.Tables(0).Rows(l).Item("BRDID") & "'"
                            If dstemp3.Tables(0).Rows(m).Item("BRDID") = dsnew.Tables(0).Rows(l).Item("BRDID") Then
                                Dim getvalues As New DataSet
                                getvalues.Tables.Add("ITEMDET")
                                Dim Drget As DataRow
                                For i = 0 To dsview.Table.DefaultView.Count - 1
                                    Drget = getvalues.Tables("ITEMDET").NewRow
                                    getvalues.Tables("ITEMDET").Rows.Add(Drget)
                                    For j = 0 To dsview.Table.Columns.Count - 1
                                        FnAssignToDS1(getvalues, dsview.Table.Columns(j).ColumnName, dsview.Table.DefaultView(i).Item(j), i)
                                    Next
                                Next
                                strline = objthedll.FnXMLInAttrFrmt(getvalues)
                                dstemp3.Tables(0).Rows(m).Item("hdnaccdet") = strline
                            End If
                        Next

                    Next
                    strxml = objthedll.FnXMLInAttrFrmt(dstemp3)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                End If

        End Select
        ' Modes "U" and "H" return from here. A strmode outside M, U, V and H returns StrRet as
        ' the field currently holds it.
        Return StrRet
    Catch ex As Exception
        Throw
    Finally
        ' Closes the connection opened above, whether the method returned or threw.
        objDATxn.FuncCloseConnection(strunqid)

    End Try
End Function

Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

End Function

    ''' <summary>
    ''' Saves the screen according to strmode. "MC" writes directly with automatic approval flags
    ''' when approval is not configured, or stores each payment row as its own pending screen. "A"
    ''' approves each selected row, writes the approved flags and deletes the pending entries. "R"
    ''' rejects the pending entries and writes the rejected flags. Each mode runs in one transaction
    ''' keyed by strunqid and commits only when every step it checks returned "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim i, j As Integer
        Dim dstemp As DataTable
        Dim strrettxnids, strgroupid As String
        Dim StrUnAuthDtls(), StrAuthConfigDtls(), StrApprvRet(), StrDelRet() As String
        Dim strImp, strgrdxml, strscrdtls As String

        Try
            Dim dsnewh As New DataSet()
            Dim DStemp23 As New DataSet
            ' Local status that hides the strstatus field. It starts at "-1" and becomes "0" as
            ' soon as any checked step fails.
            Dim strstatus As String = "-1"
            StrUnAuthDtls = New String(2) {}
            StrAuthConfigDtls = New String(2) {}
            ' Fills dsobj and the request fields. It must precede the connection and group-id
            ' calls, which use strunqid and strScrID.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)

            Select Case strmode
                Case "MC"
                    Dim dstemp1 As New DataSet()
                    Dim dsscr As New DataSet()
                    Dim strerror(2) As String

                    objbl.ScrXmlSchema = _ScrXmlSchema


                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' Untouched copy of the screen, kept before dsobj is reshaped. The pending
                    ' path uses it to build one stored screen per payment row.
                    dsscr = dsobj.Copy

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                    dsnewh = objthedll.FnXMLToDS(strxml, "")
                    ' The payment grid without hdnaccdet, so the grid written back does not carry
                    ' nested account XML.
                    dstemp = dsnewh.Tables(0).Copy()
                    dstemp1.Tables.Add(dstemp)
                    dstemp1.Tables(0).Columns.Remove("hdnaccdet")

                    ' Replaces strconn after the connection is already open, so the open
                    ' connection is not affected.
                    strconn = objsys.GetCnStr


                    ' ACID transaction on the strunqid connection. TxnFlag lets the Finally block
                    ' roll back if an exception escapes.
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ACID)
                    TxnFlag = True


                    ' A "0" result is taken as no approval configured for the menu, and the rows
                    ' are written directly.
                    StrAuthConfigDtls = objuna.FnChkApprv(strunqid, strMnuID)
                    If StrAuthConfigDtls(0) = "0" Then
                        ' FnAssignToDS adds a new column and sets it on every row of the grid.
                        ' Here the approver is recorded as "Auto".
                        FnAssignToDS(dstemp1, "ColltLstApprvdBy", "Auto")
                        FnAssignToDS(dstemp1, "ColltLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dstemp1, "ColltApprove", "Y")
                        FnAssignToDS(dstemp1, "ColltReject", "N")
                        FnAssignToDS(dstemp1, "ColltSendToEdit", "N")

                        ' Each hdnaccdet is a complete NewDataSet document. Stripping the wrappers
                        ' after each append and adding one wrapper afterwards merges all account
                        ' rows. For example, two rows of "<NewDataSet><ITEMDET/></NewDataSet>"
                        ' become "<NewDataSet><ITEMDET/><ITEMDET/></NewDataSet>".
                        For i = 0 To dsnewh.Tables(0).Rows.Count - 1
                            strImp = strImp + dsnewh.Tables(0).Rows(i).Item("hdnaccdet")
                            strImp = Replace(strImp, "<NewDataSet>", "")
                            strImp = Replace(strImp, "</NewDataSet>", "")
                        Next
                        strgrdxml = "<NewDataSet>" & strImp & "</NewDataSet>"
                        DStemp23 = objthedll.FnXMLToDS(strgrdxml, "")
                        ' An empty value makes FnAssignToDS add the column while leaving its cells
                        ' unset.
                        FnAssignToDS(DStemp23, "RealzLstApprvdBy", "")
                        FnAssignToDS(DStemp23, "RealzLstApprvdDt", "")
                        FnAssignToDS(DStemp23, "RealzApprove", "Y")
                        FnAssignToDS(DStemp23, "RealzReject", "N")
                        FnAssignToDS(DStemp23, "RealzSendToEdit", "N")
                        FnAssignToDS(DStemp23, "RealzLstModBy", strUsrID)
                        FnAssignToDS(DStemp23, "RealzLstModDt", strCrtdDt)
                        strgrdxml = objthedll.FnXMLInAttrFrmt(dstemp1)
                        strImp = objthedll.FnXMLInAttrFrmt(DStemp23)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strgrdxml
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = strImp
                        ' TBLCONTROLDEF is removed so it is not part of the XML sent to the
                        ' update.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        ' Any status other than "-1" from the update marks the transaction for
                        ' rollback below.
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strgroupid, AllowOverride)
                        If StrLclRet(0) <> "-1" Then
                            strstatus = "0"
                        End If


                    Else
                        ' Approval path: each payment row of the saved screen is checked in the
                        ' unauthorized store by its BRDID.
                        strImp = dsscr.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        dsnew = objthedll.FnXMLToDS(strImp, "")
                        For isnewh As Integer = 0 To dsnew.Tables(0).Rows.Count - 1
                            strScrMVal = dsnew.Tables(0).Rows(isnewh).Item("BRDID")
                            ' Transaction ids for the pending entry, in the form
                            ' InstrNo|InstrDt|InstrAmt|IssuedBnk|IssuedBr; for example
                            ' "100|x|500|BK|BR".
                            strrettxnids = dsnew.Tables(0).Rows(isnewh).Item("InstrNo") + "|" + dsnew.Tables(0).Rows(isnewh).Item("InstrDt") + "|" + dsnew.Tables(0).Rows(isnewh).Item("InstrAmt") + "|" + dsnew.Tables(0).Rows(isnewh).Item("IssuedBnk") + "|" + dsnew.Tables(0).Rows(isnewh).Item("IssuedBr")
                            StrUnAuthDtls = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ' Only a "0" lookup result leads to writing the row back with approval
                            ' off and send-to-edit on.
                            If StrUnAuthDtls(0) = "0" Then
                                ' FnAssignToDS1 changes only row isnewh and adds each column the
                                ' first time it is written.
                                FnAssignToDS1(dstemp1, "ColltLstApprvdBy", "", isnewh)
                                FnAssignToDS1(dstemp1, "ColltLstApprvdDt", "", isnewh)
                                FnAssignToDS1(dstemp1, "ColltApprove", "N", isnewh)
                                FnAssignToDS1(dstemp1, "ColltReject", "", isnewh)
                                FnAssignToDS1(dstemp1, "ColltSendToEdit", "Y", isnewh)
                                FnAssignToDS1(dstemp1, "ColltLstModBy", strUsrID, isnewh)
                                FnAssignToDS1(dstemp1, "ColltLstModDt", strCrtdDt, isnewh)

                                ' Uses the same wrapper-stripping merge. strImp already holds the
                                ' GrdPayDet XML read above, and on later rows the previous result,
                                ' and the account XML is appended to it.
                                For i = 0 To dsnewh.Tables(0).Rows.Count - 1
                                    strImp = strImp + dsnewh.Tables(0).Rows(i).Item("hdnaccdet")
                                    strImp = Replace(strImp, "<NewDataSet>", "")
                                    strImp = Replace(strImp, "</NewDataSet>", "")
                                Next
                                strscrdtls = "<NewDataSet>" & strImp & "</NewDataSet>"
                                DStemp23 = objthedll.FnXMLToDS(strscrdtls, "")
                                FnAssignToDS1(DStemp23, "RealzLstApprvdBy", "", isnewh)
                                FnAssignToDS1(DStemp23, "RealzLstApprvdDt", "", isnewh)
                                FnAssignToDS1(DStemp23, "RealzApprove", "N", isnewh)
                                FnAssignToDS1(DStemp23, "RealzReject", "", isnewh)
                                FnAssignToDS1(DStemp23, "RealzSendToEdit", "Y", isnewh)
                                FnAssignToDS1(DStemp23, "RealzLstModBy", strUsrID, isnewh)
                                FnAssignToDS1(DStemp23, "RealzLstModDt", strCrtdDt, isnewh)
                                strscrdtls = objthedll.FnXMLInAttrFrmt(dstemp1)
                                strImp = objthedll.FnXMLInAttrFrmt(DStemp23)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strscrdtls
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = strImp
                                StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strgroupid, AllowOverride)
                                If StrLclRet(0) <> "-1" Then
                                    strstatus = "0"
                                End If

                            End If
                        Next

                        ' Second pass: every payment row is stored in the unauthorized store as a
                        ' separate screen that holds only that row.
                        Dim drnew2, dsNew1, dstemp3 As New DataSet
                        Dim dstemp2 As DataSet
                        Dim drrow As DataRow
                        Dim strhold As String
                        strhold = dsscr.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        drnew2 = objthedll.FnXMLToDS(strhold, "")
                        For i = 0 To drnew2.Tables(0).Rows.Count - 1
                            ' The grid column is cleared and then refilled below with the current
                            ' row's one-row grid, so each stored screen carries one payment row.
                            dsscr.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = ""
                            drrow = drnew2.Tables(0).Rows(i)
                            dstemp2 = New DataSet
                            dstemp2.Tables.Add("ITEMDET")
                            Dim drNewrw3 As DataRow
                            drNewrw3 = dstemp2.Tables("ITEMDET").NewRow()
                            dstemp2.Tables("ITEMDET").Rows.Add(drNewrw3)
                            ' Copies every column of row i into row 0 of a fresh ITEMDET table,
                            ' which FnAssignToDS1 creates column by column.
                            For j = 0 To drnew2.Tables(0).Columns.Count - 1
                                FnAssignToDS1(dstemp2, drnew2.Tables(0).Columns(j).ColumnName, drnew2.Tables(0).Rows(i).Item(j), 0)
                            Next


                            strhold = objthedll.FnXMLInAttrFrmt(dstemp2)
                            strScrMVal = dstemp2.Tables(0).Rows(0).Item("BRDID")
                            strrettxnids = dstemp2.Tables(0).Rows(0).Item("InstrNo") + "|" + dstemp2.Tables(0).Rows(0).Item("InstrDt") + "|" + dstemp2.Tables(0).Rows(0).Item("InstrAmt") + "|" + dstemp2.Tables(0).Rows(0).Item("IssuedBnk") + "|" + dstemp2.Tables(0).Rows(0).Item("IssuedBr")
                            dsscr.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strhold
                            ' Snapshot of the whole screen with the one-row grid; it becomes the
                            ' stored screen for this BRDID.
                            strscreenxml = objthedll.FnDSToXML(dsscr)


                            StrUnAuthDtls = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ' "-1" means a pending entry already exists for this BRDID and it is
                            ' updated. Any other result inserts a new one.
                            If StrUnAuthDtls(0) <> "-1" Then

                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, strrettxnids, strUsrID, strCrtdDt, strscreenxml)
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, strrettxnids, strscreenxml, strUsrID, strCrtdDt)
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strstatus = "0"
                            End If
                        Next
                    End If

                    ' Commits only when no step flipped the status. Otherwise it rolls back and
                    ' returns status "0". TxnFlag is cleared in both cases so the Finally block
                    ' does not roll back again.
                    If strstatus = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                    End If
                    ' Overwritten after End Select with the full screen XML, which also embeds
                    ' StrErrMsg.
                    StrLclRet(1) = StrErrMsg

                Case "A" ' Approve Starts here

                    '# Define objects
                    Dim DsUnAuth As New DataSet
                    Dim DsTemp1 As New DataSet       '# Records selected for approval
                    Dim dsApprove As New DataSet
                    Dim dsxxsp As New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ACID)
                    TxnFlag = True

                    '# Loop for Multiple Records Approve
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                    DsTemp1 = objthedll.FnXMLToDS(strxml, "")
                    ' Approves each selected row in the unauthorized store, stopping at the first
                    ' result other than "1".
                    For j = 0 To DsTemp1.Tables(0).Rows.Count - 1

                        strScrMVal = DsTemp1.Tables(0).Rows(j).Item("BRDID")   '@ Getting MainValue of the Screen to test the details in the Unauthorized database
                        StrApprvRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)

                        If StrApprvRet(0) = "2" Then   '@ When Same Maker and Checker
                            strMsgID = "P014"
                            StrLclRet(0) = "0"
                            ' The message XML is replaced by the main value before the P014 entry
                            ' is appended.
                            StrErrMsg = strScrMVal
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        ElseIf StrApprvRet(0) = "3" Then  '@ When the Pending for this transaction Id does not exist
                            strMsgID = "P007"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        ElseIf StrApprvRet(0) = "4" Then  '@ When both the Maker and Checker are  different and Pending records does not exist for the combination of strUnqId and MnuId in Unauthorised Database
                            strMsgID = "V040"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        ElseIf StrApprvRet(0) = "5" Then  '@ When Both the Maker and Checker is same and Pending records does not exist for the combination of strUnqId and MnuId in Unauthorised Database
                            strMsgID = "P008"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        End If
                        If StrApprvRet(0) <> "1" Then Exit For
                    Next

                    ' Only "1" from the last attempt proceeds. Because the loop stops at the first
                    ' other code, this means every row returned "1".
                    If StrApprvRet(0) = "1" Then  '@ When both the Maker and Checker are  different and Pending Records exist for the combination of strUnqid and MnuId in Unauthorised Database
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        DStemp23 = objthedll.FnXMLToDS(strxml, "")
                        ' Same reshaping as the automatic "MC" path, but the approver is the
                        ' current user.
                        dstemp = DStemp23.Tables(0).Copy()
                        dsxxsp.Tables.Add(dstemp)
                        dsxxsp.Tables(0).Columns.Remove("hdnaccdet")
                        '@ Storing BY and Date in the grid to update the status
                        FnAssignToDS(dsxxsp, "ColltLstApprvdBy", strUsrID)
                        FnAssignToDS(dsxxsp, "ColltLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsxxsp, "ColltApprove", "Y")
                        FnAssignToDS(dsxxsp, "ColltReject", "N")
                        FnAssignToDS(dsxxsp, "ColltSendToEdit", "N")

                        ' Uses the same wrapper-stripping merge to combine every row's account XML
                        ' into one grid.
                        For i = 0 To DStemp23.Tables(0).Rows.Count - 1
                            strImp = strImp + DStemp23.Tables(0).Rows(i).Item("hdnaccdet")
                            strImp = Replace(strImp, "<NewDataSet>", "")
                            strImp = Replace(strImp, "</NewDataSet>", "")
                        Next

                        strxml = "<NewDataSet>" & strImp & "</NewDataSet>"

                        dsnew = objthedll.FnXMLToDS(strxml, "")
                        FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                        FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsnew, "RealzApprove", "Y")
                        FnAssignToDS(dsnew, "RealzReject", "N")
                        FnAssignToDS(dsnew, "RealzSendToEdit", "N")
                        strxml = objthedll.FnXMLInAttrFrmt(dsxxsp)
                        strImp = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = strImp
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, strgroupid, AllowOverride)
                        DsTemp1 = New DataSet()
                        strxml = ""
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        DsTemp1 = objthedll.FnXMLToDS(strxml, "")

                        '@ Once Approve is done successfully it will delete from the unauthorized table
                        For rr As Integer = 0 To DsTemp1.Tables(0).Rows.Count - 1
                            strScrMVal = DsTemp1.Tables(0).Rows(rr).Item("BRDID")
                            StrDelRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ' A failed delete sets the update status to "0". The commit below also
                            ' checks the status of the last delete.
                            If StrDelRet(0) <> "-1" Then StrLclRet(0) = "0"
                        Next
                        If StrLclRet(0) = "-1" And StrDelRet(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strunqid)   '@ Commit the Transaction 
                            TxnFlag = False
                            ' Multiselect is cleared only after a successful commit, so the
                            ' returned screen no longer shows the selection.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect") = ""
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid) '@ Rollback the Transaction Id
                            TxnFlag = False
                        End If


                        If StrLclRet(0) = "-1" Then '@ To Find whether the values were updated Successfully
                            strMsgID = "P003"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                        Else
                            ' Only the message id is set here. No entry is appended to StrErrMsg
                            ' on this path.
                            strMsgID = "E014"

                        End If
                    End If
                    ' Mode "A" returns here with the screen XML and never reaches the shared
                    ' assignment after End Select.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                Case "R"    '******************************** Rejection Starts from here
                    '# Define objects
                    Dim dssped As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ACID)
                    TxnFlag = True
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                    ds1 = objthedll.FnXMLToDS(strxml, "")
                    '# Loop for Multiple Records Reject
                    For i = 0 To ds1.Tables(0).Rows.Count - 1

                        strScrMVal = ds1.Tables(0).Rows(i).Item("BRDID")

                        ' Any rejection other than "-1" sets the local status to "0". That status
                        ' later forces the overall result to "0".
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then strstatus = "0"

                    Next

                    ' Parses the grid, serializes it and parses it again. DStemp23 then supplies
                    ' both the payment rows and their nested account XML.
                    ds = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml"), "")
                    strxml = objthedll.FnDSToXML(ds)
                    DStemp23 = objthedll.FnXMLToDS(strxml, "")
                    dstemp = DStemp23.Tables(0).Copy()
                    dssped.Tables.Add(dstemp)
                    dssped.Tables(0).Columns.Remove("hdnaccdet")
                    ' Rejection sets only the approve, reject and send-to-edit flags; no approver
                    ' or date columns are added.
                    FnAssignToDS(dssped, "ColltApprove", "N")
                    FnAssignToDS(dssped, "ColltReject", "Y")
                    FnAssignToDS(dssped, "ColltSendToEdit", "N")
                    For i = 0 To DStemp23.Tables(0).Rows.Count - 1
                        strImp = strImp + DStemp23.Tables(0).Rows(i).Item("hdnaccdet")
                        strImp = Replace(strImp, "<NewDataSet>", "")
                        strImp = Replace(strImp, "</NewDataSet>", "")
                    Next

                    strxml = "<NewDataSet>" & strImp & "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")
                    FnAssignToDS(dsnew, "RealzApprove", "N")
                    FnAssignToDS(dsnew, "RealzReject", "Y")
                    FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                    strxml = objthedll.FnXMLInAttrFrmt(dssped)
                    strImp = objthedll.FnXMLInAttrFrmt(dsnew)

                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = strImp
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' The schema is handed to objdal before the update only in this mode.
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, strgroupid, AllowOverride)
                    ' A failed rejection overrides a successful update, so commit requires both to
                    ' have succeeded.
                    If strstatus <> "-1" Then StrLclRet(0) = "0"
                    ' Message P004 and the commit happen only on success. On failure neither
                    ' commit nor rollback runs here, TxnFlag stays True, and the Finally block
                    ' rolls the transaction back.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If

            End Select

            ' Modes "MC" and "R" reach this line. It replaces element 1 with the screen XML, which
            ' embeds StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)


            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back whenever a branch or an exception left the transaction open.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Prepares the initial screen. It parses the XML into a new DETAIL dataset, copies the branch
    ''' from the entity variables into the control and detail tables, and returns "-1" without
    ''' touching the database.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()

        Try
            Dim DSet As DataSet
            DSet = New DataSet
            Dim StrRetValue(2) As String

            DSet.DataSetName = "DETAIL"

            ' Fills the colnEntVar field, which FnRtnEntColValue reads on the next lines.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)


            ' Requires TBLCONTROL and BRS_tBillsPayableDet to each have row 0 after parsing;
            ' otherwise the indexer throws.
            DSet.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DSet.Tables("BRS_tBillsPayableDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")

            StrRetValue(0) = "-1"
            StrRetValue(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DSet, StrErrMsg)
            Return StrRetValue

        Catch Excp As Exception
            Throw
        End Try

    End Function

    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
                                Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, _
                                Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim I As Integer = 0
            Dim DRow As DataRow

            I = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                I = I + 1
                If I >= dsTask.Tables("TBLOMTASK").Rows.Count Then
                    DRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(DRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(I).Item("CTLID") = CtlID

            ' An omitted Char argument is Nothing (Chr(0)), so this test tells a supplied flag
            ' apart and writes "" for an omitted one.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("CLEARCTL") = ""
            End If
            ' FocusToCtlID is a String, so Nothing and "" both compare equal to Nothing here, and
            ' both write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("FOCUSTOCTRL") = ""
            End If
        Catch Excp As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Handles a screen event on a selection. It parses its own entity variables instead of calling
    ''' FnAssgnEvToStr. With a non-empty Multiselect, a successful select builds the grid from the
    ''' database with nested account details and appends the selected rows that are pending.
    ''' Otherwise it merges the pending screens of the selection. An empty Multiselect returns the
    ''' screen unchanged.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Dim dsscrdetls, dsHis, dstemp4 As DataSet
        Dim dstemp17, dstemp18, dstemp16 As DataTable
        Dim dsMulti, dstemp2, dsmerge As DataSet
        Dim k, l, m, n As Integer
        Dim strinprdt, strgooddesc, strCmd, strline As String
        Try
            dsscrdetls = New DataSet()
            dsHis = New DataSet()
            dstemp4 = New DataSet()
            dstemp17 = New DataTable()
            dstemp18 = New DataTable()
            dstemp16 = New DataTable()
            dsMulti = New DataSet()
            dstemp2 = New DataSet()
            dsmerge = New DataSet()
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' Same unique-id formula as FnAssgnEvToStr, so the connection is keyed the same way.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strCmd = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")

            If strCmd <> "" Then
                dsMulti = objthedll.FnXMLToDS(strCmd, "")
                ' The raw Multiselect XML is passed to the select as its argument.
                StrLclRet = objdal.FnBRS_sBillsPayAcc_sel(strunqid, strCmd)

                ' Here "1" is the success status, unlike the "-1" tested after most other calls.
                If StrLclRet(0) = "1" Then

                    dsHis = objthedll.FnXMLToDS(StrLclRet(1), "")
                    ' The copies stay usable after Table1 and Table2, which are the default names
                    ' of the second and third result tables, are removed from dsHis below.
                    dstemp16 = dsHis.Tables(0).Copy()
                    dstemp17 = dsHis.Tables(1).Copy()
                    dstemp18 = dsHis.Tables(2).Copy()

                    dsHis.Tables.Remove("Table1")
                    dsHis.Tables.Remove("Table2")
                    ' Only the payment table remains in dsHis. It is renamed ITEMDET and receives
                    ' the hdnaccdet column for nested details.
                    dsHis.Tables(0).Columns.Add("hdnaccdet")
                    dsHis.Tables(0).TableName = "ITEMDET"
                    dstemp4.Tables.Add(dstemp17)
                    dstemp4.Tables(0).TableName = "ITEMDET"
                    strinprdt = objthedll.FnXMLInAttrFrmt(dstemp4)
                    ' ds is the class field. Its Tables(0) is read below as the list of BRDIDs to
                    ' match.
                    ds.Tables.Add(dstemp18)

                    ' Same nesting as in FnFetchFrmDB: each payment row whose BRDID matches gets
                    ' its filtered link rows as hdnaccdet XML.
                    For n = 0 To dsHis.Tables(0).Rows.Count - 1
                        For m = 0 To ds.Tables(0).Rows.Count - 1

                            Dim dsview As New DataView(dstemp4.Tables(0))
                            dsview.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(m).Item("BRDID") & "'"

                            If dsHis.Tables(0).Rows(n).Item("BRDID") = ds.Tables(0).Rows(m).Item("BRDID") Then
                                Dim getvalues As New DataSet
                                getvalues.Tables.Add("ITEMDET")
                                Dim Drget As DataRow
                                For k = 0 To dsview.Table.DefaultView.Count - 1
                                    Drget = getvalues.Tables("ITEMDET").NewRow
                                    getvalues.Tables("ITEMDET").Rows.Add(Drget)
                                    For l = 0 To dsview.Table.Columns.Count - 1
                                        FnAssignToDS1(getvalues, dsview.Table.Columns(l).ColumnName, dsview.Table.DefaultView(k).Item(l), k)
                                    Next
                                Next
                                strline = objthedll.FnXMLInAttrFrmt(getvalues)
                                dsHis.Tables(0).Rows(n).Item("hdnaccdet") = strline
                            End If
                        Next
                    Next

                    For n = 0 To dsMulti.Tables(0).Rows.Count - 1
                        ' The column is named "Brdid" here, while other code uses "BRDID". DataRow
                        ' lookup by name falls back to a case-insensitive match.
                        strScrMVal = dsMulti.Tables(0).Rows(n).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' In this method "-1" from FnFetchFrmUnAuth means a pending screen was
                        ' found.
                        If StrLclRet(0) = "-1" Then

                            dsscrdetls = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsnew = objthedll.FnXMLToDS(dsscrdetls.Tables(0).Rows(0)(0), "")
                            strinprdt = dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                            ds = objthedll.FnXMLToDS(strinprdt, "")
                            Dim DRNew As DataRow
                            DRNew = dsHis.Tables("ITEMDET").NewRow()
                            dsHis.Tables("ITEMDET").Rows.Add(DRNew)
                            For l = 0 To ds.Tables(0).Columns.Count - 1
                                ' Row 0 of the stored grid is copied into the row just appended,
                                ' whose index is Rows.Count - 1.
                                FnAssignToDS1(dsHis, ds.Tables(0).Columns(l).ColumnName, ds.Tables(0).Rows(0).Item(l), dsHis.Tables("ITEMDET").Rows.Count - 1)
                            Next
                        End If
                    Next

                    strCmd = objthedll.FnXMLInAttrFrmt(dsHis)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strCmd

                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr

                Else
                    ' The select did not return "1", so only pending screens are merged: the first
                    ' one found is the base, and each later one adds its row 0.
                    For k = 0 To dsMulti.Tables(0).Rows.Count - 1
                        strScrMVal = dsMulti.Tables(0).Rows(k).Item("Brdid")

                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsscrdetls = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsobj = objthedll.FnXMLToDS(dsscrdetls.Tables(0).Rows(0)(0), "")

                            If dsmerge.Tables.Count = 0 Then
                                dsmerge = dsobj.Copy()
                            Else
                                strinprdt = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")

                                dsnew = objthedll.FnXMLToDS(strinprdt, "")

                                strgooddesc = dsmerge.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")


                                dstemp2 = objthedll.FnXMLToDS(strgooddesc, "")

                                Dim DRNew As DataRow
                                DRNew = dstemp2.Tables("ITEMDET").NewRow()
                                dstemp2.Tables("ITEMDET").Rows.Add(DRNew)


                                For l = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dstemp2, dsnew.Tables(0).Columns(l).ColumnName, dsnew.Tables(0).Rows(0).Item(l), dstemp2.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                strgooddesc = objthedll.FnDSToXML(dstemp2)

                                dsmerge.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strgooddesc
                            End If

                        End If
                    Next
                    ' When no selected row is pending, dsmerge has no tables and the parsed screen
                    ' is returned instead.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, If(dsmerge.Tables.Count = 0, dsobj, dsmerge), StrErrMsg)

                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr

                End If
            Else
                ' Without a selection the screen is echoed back with status "-1".
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If


            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Returns list items for strPurpose as XML. strunqid is whatever value the last call on this
    ''' instance set, and it stays empty on a fresh instance.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try
            Dim Ds As New DataSet
            objsys.FuncInitComp()
            Ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(Ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Only stored here; no method in this class reads _ScrXmlCaption.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Adds ItmName as a new string column to table 0 and sets it on every row. An empty ItmVal
    ''' leaves the new cells unset. Adding a column name that already exists throws a
    ''' DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i, j As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch Excp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one cell in table 0, adding the column only when it is missing, so repeated calls for
    ''' the same column are allowed. RowID must be an existing row index.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch Excp As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Must be set before the public methods run, because parsing and the business checks read
    ''' _ScrXmlSchema.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the screen XML and loads the request fields used by both FnFetchFrmDB and FnSetToDB.
    ''' DS is replaced by a new DataSet, so the caller's dsobj points at the freshly parsed screen.
    ''' It requires a main table with BrID, BRSPrdId and BRSAcctID, TBLCONTROL with FromDate and
    ''' ToDate, and TBLCONTROLDEF with HDU_PK_ID; otherwise the indexers throw.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim objds As New DataSet

        '== the below code is used to obtain the parameters from the entitlement columns table 
        '== for appending it with the xmlstring and returning to the screen 

        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        ' Second parse that fills the local objds with the entity table. This local hides the
        ' objds field. The ev values below are read from its row 0.
        objxmlmsg.FuncGetXMLString(strXML, objds, DS, StrErrMsg)
        strScrID = objds.Tables(0).Rows(0).Item("evScrId")
        strUsrID = objds.Tables(0).Rows(0).Item("evUsrId")
        strmode = objds.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = objds.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = objds.Tables(0).Rows(0).Item("evDateTime")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

        ' The first parsed table is treated as the main table. Mode "V" reads its filter values
        ' from it through strTblName.
        strTblName = DS.Tables(0).TableName
        ' For example, user "U1", menu "M5" and date-time "X" give "U1M5X".
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        ' Composite main value from the main table and the date range, for example "01|7|123|F|T".
        ' The per-row save and approval loops replace it with each row's BRDID.
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("FromDate") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("ToDate")
        ' Snapshot of the whole parsed screen as XML.
        strscreenxml = objthedll.FnDSToXML(DS)
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
    End Function


#End Region

End Class
End Namespace
