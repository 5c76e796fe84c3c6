' Server-side handlers for a bills-received status screen in the OM_BillsRecStat class. Each
' handler turns the screen's XML into a DataSet through objxmlmsg with the _ScrXmlSchema schema,
' and returns XML built the same way. Initialisation fills branch and business-date defaults. The
' UI event expands the accounts chosen in Multiselect into grid rows, merging stored rows read
' through objdal with pending records read through objuna. The handlers share state through class
' fields such as dsobj, ds, colnEntVar and strunqid, so FnRtnListItem depends on strunqid having
' been set by an earlier call.
Imports BL_BRS.BRS_BL
Imports DAL_BRS.BRS_DAL
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BR_TTSEC.TSEC
Imports System.EventArgs
Imports System.Reflection.Assembly
Imports System.Security.PermissionSet
Imports TTDataAccess
Imports TTDataAccess.FRW
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRS_OM
Imports OM_Reports
Namespace BRS_OM
    Partial Class OM_BillsRecStat

#Region "Properties"

        ''' <summary>
        ''' Parses the incoming screen XML and pre-fills the operating branch, the record branch,
        ''' the transaction date and the up-to date from the session values in colnEntVar, so a new
        ''' screen opens on the user's branch and business day. Row 0 of TBLCONTROL and of
        ''' BRS_tBillsReceivDet must already exist in the parsed data, or these assignments throw.
        ''' The result holds "-1" in slot 0 and the updated XML in slot 1; slot 2 stays Nothing.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
            Try
                Dim dsdetail As New DataSet
                Dim arrrslt(2) As String

                dsdetail.DataSetName = "DETAIL"

                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsdetail, StrErrMsg, _ScrXmlSchema)

                dsdetail.Tables("TBLCONTROL").Rows(0)("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                dsdetail.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
                ' TransDate and UptoDate both start at the business date, so the default range
                ' ends on the current business day.
                dsdetail.Tables("TBLCONTROL").Rows(0)("TransDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                dsdetail.Tables("TBLCONTROL").Rows(0)("UptoDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

                arrrslt(0) = "-1"
                arrrslt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdetail, StrErrMsg)
                Return arrrslt
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Handles a screen event by rebuilding the DataGrid1 grid for the accounts listed in
        ''' TBLCONTROL.Multiselect, and returns StrRet with "-1" and the new screen XML. The
        ''' function has no declared return type, so callers receive it as Object. The parsed
        ''' request goes into the class field dsobj, replacing whatever an earlier call left there.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
            Dim dsunauth, dsdetails, dsdupdet, dslink As DataSet
            Dim dsunauthinst As DataSet
            Dim dtdupdet, dtInstrlink As DataTable
            Dim dtdetlink As DataTable
            Dim i, j, k, l As Integer
            Dim strpc, strpcinst, stracitms As String
            Dim dvunauth As DataView
            Dim dsunauthinstr As DataSet
            Dim drw, drnw As DataRow
            Dim dsaccount As New DataSet
            Try
                dsunauth = New DataSet
                dsdupdet = New DataSet
                dsdetails = New DataSet
                dslink = New DataSet
                dtdupdet = New DataTable
                dtInstrlink = New DataTable
                dtdetlink = New DataTable
                dsunauthinst = New DataSet
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
                strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                ' User, menu and request time together form the key for the connection opened next
                ' and for every objdal and objuna call. The Finally block closes the same key, so
                ' strunqid must not change before then.
                strunqid = strUsrID + strMnuID + strCrtdDt
                strconn = objconfig.GetCnStr
                objDATxn.FuncCreateConnection(strunqid, strconn)
                stracitms = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
                ' An empty Multiselect means no accounts were chosen, and the final Else sends the
                ' request XML back unchanged.
                If stracitms <> "" Then

                    dsaccount = objthedll.FnXMLToDS(stracitms, "")

                    ' The data layer receives the whole selection XML. A "1" in slot 0 means
                    ' stored rows came back in slot 1, which is read as three tables: grid rows,
                    ' instrument-account links keyed by BRDID_BRS_tInstrAcctLink, and a
                    ' detail-link table.
                    StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, stracitms)
                    If StrLclRet(0) = "1" Then
                        dsdupdet = objthedll.FnXMLToDS(StrLclRet(1), "")

                        ' Copies are needed because a DataTable can belong to only one DataSet.
                        ' The originals stay in dsdupdet until Table1 and Table2 are removed,
                        ' which leaves only the grid rows.
                        dtdupdet = dsdupdet.Tables(0).Copy()
                        dtInstrlink = dsdupdet.Tables(1).Copy()
                        dtdetlink = dsdupdet.Tables(2).Copy()
                        dsdupdet.Tables.Remove("Table1")
                        dsdupdet.Tables.Remove("Table2")
                        ' hdnaccdet carries, for each grid row, the XML of that row's instrument
                        ' links.
                        dsdupdet.Tables(0).Columns.Add("hdnaccdet")
                        dsdupdet.Tables(0).TableName = "ITEMDET"
                        dslink.Tables.Add(dtInstrlink)
                        dslink.Tables(0).TableName = "ITEMDET"
                        strpcinst = objthedll.FnXMLInAttrFrmt(dslink)
                        ' The loop below matches grid rows against the BRDID values in
                        ' ds.Tables(0).
                        ds.Tables.Add(dtdetlink)
                        For i = 0 To dsdupdet.Tables(0).Rows.Count - 1
                            For j = 0 To ds.Tables(0).Rows.Count - 1
                                dvunauth = New DataView(dslink.Tables(0))
                                ' The filter is set on the table's DefaultView rather than on the
                                ' new view, so the k loop must read through
                                ' dvunauth.Table.DefaultView to see only the links for BRDID j.
                                dvunauth.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(j).Item("BRDID") & "'"

                                ' Each grid row whose BRDID matches gets a fresh ITEMDET set with
                                ' one row per filtered link, and FnAssignToDS1 adds the string
                                ' columns as it goes. For example, two link rows for BRDID 7 give
                                ' an ITEMDET with two rows, serialized into that grid row's
                                ' hdnaccdet.
                                If dsdupdet.Tables(0).Rows(i).Item("BRDID") = ds.Tables(0).Rows(j).Item("BRDID") Then
                                    dsunauthinstr = New DataSet
                                    dsunauthinstr.Tables.Add("ITEMDET")
                                    For k = 0 To dvunauth.Table.DefaultView.Count - 1
                                        drw = dsunauthinstr.Tables("ITEMDET").NewRow
                                        dsunauthinstr.Tables("ITEMDET").Rows.Add(drw)
                                        For l = 0 To dvunauth.Table.Columns.Count - 1
                                            FnAssignToDS1(dsunauthinstr, dvunauth.Table.Columns(l).ColumnName, dvunauth.Table.DefaultView(k).Item(l), k)
                                        Next
                                    Next

                                    stracitms = objthedll.FnXMLInAttrFrmt(dsunauthinstr)
                                    dsdupdet.Tables(0).Rows(i).Item("hdnaccdet") = stracitms

                                End If

                            Next

                        Next
                        ' Pending records held by objuna are then appended after the stored rows,
                        ' one grid row for each account that has one.
                        For i = 0 To dsaccount.Tables(0).Rows.Count - 1

                            ' The lookup key is branch|BRDID|account|product. For example, branch
                            ' 01, Brdid 5, AccountID 100 and BRSPrdId BR give 01|5|100|BR.
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsaccount.Tables(0).Rows(i).Item("Brdid") + "|" + dsaccount.Tables(0).Rows(i).Item("AccountID") + "|" + dsobj.Tables(0).Rows(0).Item("BRSPrdId")
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ' Here "-1" from FnFetchFrmUnAuth means a pending record was found.
                            ' Its first cell holds the saved screen XML, and that XML's DataGrid1
                            ' holds the grid.
                            If StrLclRet(0) = "-1" Then
                                dsunauth = objthedll.FnXMLToDS(StrLclRet(1), "")
                                dsnew = objthedll.FnXMLToDS(dsunauth.Tables(0).Rows(0)(0), "")
                                strpc = dsnew.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                                ' This overwrites the class field ds, and only its first grid row
                                ' is copied into the new ITEMDET row.
                                ds = objthedll.FnXMLToDS(strpc, "")
                                drnw = dsdupdet.Tables("ITEMDET").NewRow
                                dsdupdet.Tables("ITEMDET").Rows.Add(drnw)
                                For l = 0 To ds.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsdupdet, ds.Tables(0).Columns(l).ColumnName, ds.Tables(0).Rows(0)(l), dsdupdet.Tables("ITEMDET").Rows.Count - 1)
                                Next

                            End If
                        Next

                        ' The merged grid goes back into DataGrid1 of the request dataset, so the
                        ' reply keeps every other field the caller sent.
                        strpc = objthedll.FnXMLInAttrFrmt(dsdupdet)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strpc
                        xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = xmlstr
                    Else
                        ' With no stored rows, the reply is built from pending records alone.
                        For i = 0 To dsaccount.Tables(0).Rows.Count - 1
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsaccount.Tables(0).Rows(i).Item("Brdid") + "|" + dsaccount.Tables(0).Rows(i).Item("AccountID") + "|" + dsobj.Tables(0).Rows(0).Item("BRSPrdId")
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            If StrLclRet(0) = "-1" Then
                                dsunauth = objthedll.FnXMLToDS(StrLclRet(1), "")
                                ' dsobj is overwritten by each record found, so the reply is built
                                ' from dsdetails rather than dsobj.
                                dsobj = objthedll.FnXMLToDS(dsunauth.Tables(0).Rows(0)(0), "")
                                ' The first pending record found supplies the whole screen
                                ' dataset. Each later one only contributes the first grid row of
                                ' its record, appended to that grid.
                                If dsdetails.Tables.Count = 0 Then
                                    dsdetails = dsobj.Copy()
                                Else
                                    strpc = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    dsnew = objthedll.FnXMLToDS(strpc, "")
                                    strpcinst = dsdetails.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                                    dsunauthinst = objthedll.FnXMLToDS(strpcinst, "")
                                    drnw = dsunauthinst.Tables("ITEMDET").NewRow
                                    dsunauthinst.Tables("ITEMDET").Rows.Add(drnw)
                                    For j = 0 To dsnew.Tables(0).Columns.Count - 1
                                        FnAssignToDS1(dsunauthinst, dsnew.Tables(0).Columns(j).ColumnName, dsnew.Tables(0).Rows(0)(j), dsunauthinst.Tables("ITEMDET").Rows.Count - 1)
                                    Next
                                    ' Unlike the branch above, this grid is re-serialized with
                                    ' FnDSToXML rather than FnXMLInAttrFrmt.
                                    strpcinst = objthedll.FnDSToXML(dsunauthinst)
                                    dsdetails.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strpcinst
                                End If


                            End If
                        Next
                        ' If no account has a pending record, dsdetails is still the empty DataSet
                        ' created at the start.
                        xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsdetails, StrErrMsg)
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
                ' Runs after both success and failure, so the connection opened under strunqid is
                ' released either way.
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function


        ''' <summary>
        ''' Returns the list items for strPurpose as XML, read through objsys under the strunqid key
        ''' left in the class field by an earlier call.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim dslist As New DataSet
                objsys.FuncInitComp()

                dslist = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
                Return objthedll.FnDSToXML(dslist)

            Catch ex As Exception
                Throw
            End Try
        End Function

        Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal val As String)
                _ScrXmlCaption = val
            End Set
        End Property

        ''' <summary>
        ''' Adds ItmName as a new string column to the first table and writes ItmVal into every row.
        ''' An empty ItmVal leaves the column DBNull. Adding a name the table already has raises an
        ''' exception, which the Catch rethrows.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                Dim RowCntr As Integer
                For RowCntr = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(RowCntr)(ItmName) = ItmVal.ToString()
                    End If
                Next

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one value into row RowID of the first table, adding ItmName as a string column
        ''' only if no column already has that exact name. RowID must already exist, so callers add
        ''' the target row first. A source row with extra columns therefore widens the target table
        ''' instead of failing.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
            Try
                Dim i As Integer
                Dim blnColExists As Boolean = False
                Dim objcol As New DataColumn
                For i = 0 To DSet.Tables(0).Columns.Count - 1
                    If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                        blnColExists = True
                        Exit For
                    End If
                Next
                If Not blnColExists Then
                    DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw

            End Try
        End Function
        ''' <summary>
        ''' This schema is passed to FuncGetXMLString whenever request XML is parsed in this class.
        ''' </summary>
        Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal val As String)
                _ScrXmlSchema = val
            End Set
        End Property
        ''' <summary>
        ''' Parses the request into a new DSet, reads the event variables from a second parse into
        ''' DetailSet, and fills the class fields used by later steps. These include user, menu,
        ''' mode, dates, branch, the connection key strunqid and the record keys.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXMLIn As String, ByRef Coln() As Collection, ByRef DSet As DataSet)
            DSet = New DataSet
            Dim DetailSet As New DataSet
            objxmlmsg.FuncGetXMLString(strXMLIn, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            ' This second overload fills DetailSet with the event values that the following lines
            ' read from its first table.
            objxmlmsg.FuncGetXMLString(strXMLIn, DetailSet, DSet, StrErrMsg)
            strScrID = DetailSet.Tables(0).Rows(0)("evScrId")
            strUsrID = DetailSet.Tables(0).Rows(0)("evUsrId")
            strmode = DetailSet.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DetailSet.Tables(0).Rows(0)("evMnuId")
            strCrtdDt = DetailSet.Tables(0).Rows(0)("evDateTime")
            ' The business date comes from the Coln argument, while language and branch come from
            ' colnEntVar.
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strTblName = DSet.Tables(0).TableName
            ' Joins the same three request values as FnCallFrmUIEvent does, so the same request
            ' yields the same connection key.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr
            ' The record key is BrID|BRSPrdId|BRSAcctID|UptoDate, taken from row 0 of the data
            ' table and of TBLCONTROL. For example, 01, BR and 100 with up-to date U give
            ' 01|BR|100|U. The display name is just product|account.
            strScrMVal = DSet.Tables(strTblName).Rows(0)("BrID") + "|" + DSet.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DSet.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DSet.Tables("TBLCONTROL").Rows(0)("UptoDate")
            StrDispFldName = DSet.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DSet.Tables(strTblName).Rows(0)("BRSAcctID")
            strscreenxml = objthedll.FnDSToXML(DSet)
            ' HDU_PK_ID must be present in row 0 of TBLCONTROLDEF, or this line throws.
            strPKID = DSet.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        End Function

#End Region

    End Class
End Namespace
