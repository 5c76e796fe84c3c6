' Serves a bills-receivable status screen. Screen XML comes in as a string, is parsed into
' DataSets with the shared entity-value collection, edited, and sent back as XML. FnInitPage seeds
' branch and business-date fields for a new screen. FnCallFrmUIEvent expands the rows named in the
' Multiselect field into the DataGrid1 grid, merging database rows with pending records looked up
' by a pipe-joined key. Methods talk through shared partial-class fields (colnEntVar, dsobj, ds,
' StrRet, strunqid), so FnRtnListItem uses whatever strunqid the last event or FnAssgnEvToStr set.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BRS_DAL
Imports WELNONO.DAL.DAL_DAL.DAL_Connect
Imports WELNONOFRW.FRW.CacheMaintenance
Imports WELNONO.BRS_OM.OM_Reports
Imports WELNONOFRW.FRW

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

    ''' <summary>
    ''' Returns a three-slot array: index 0 is "-1", index 1 is the updated screen XML, and index 2
    ''' stays Nothing.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dstestini As DataSet
            Dim stinitret(2) As String

            dstestini = New DataSet
            dstestini.DataSetName = "DETAIL"

            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dstestini, StrErrMsg, _ScrXmlSchema)
            ' Both TBLCONTROL and BRS_tBillsReceivDet must hold a first row after parsing, or
            ' Rows(0) throws. The operating branch is copied into both tables.
            dstestini.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dstestini.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")

            ' TransDate and UptoDate both start at the session business date.
            dstestini.Tables("TBLCONTROL").Rows(0).Item("TransDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            dstestini.Tables("TBLCONTROL").Rows(0).Item("UptoDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            stinitret(0) = "-1"

            stinitret(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dstestini, StrErrMsg)
            Return stinitret

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace; nothing is logged or cleaned up
            ' here.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared StrRet array with "-1" at index 0 and the rebuilt screen XML at index 1
    ''' on every normal path.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Dim dsuncompxml As DataSet
        Dim uncompscrstr As String
        Dim dsnewuncopxml, dsOriguncopxml As DataSet
        Dim dtCunclVO, dtCancelinst, dtExtlAcct As DataTable
        Dim i, j As Integer
        Dim uncompxmlstr As String
        Dim uncopxmlstr As String
        Dim uncompscr As String
        Dim dvInstrDet As DataView
        Dim dsLoadselected, dsCntrVal, dsuncopxml As DataSet
        Dim dscast As DataSet
        Dim drITerrow, drITEmdetRow, dritemdet As DataRow


        Try
            dsuncopxml = New DataSet
            dsLoadselected = New DataSet
            dsOriguncopxml = New DataSet
            dtCancelinst = New DataTable
            dtCunclVO = New DataTable
            dtExtlAcct = New DataTable
            dsnewuncopxml = New DataSet
            dscast = New DataSet
            dsuncompxml = New DataSet
            ' Parses into the shared dsobj, so the screen state from this call replaces any
            ' earlier one.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            ' The session key is plain concatenation. For example, user "U1", menu "M5" and time
            ' "T9" give "U1M5T9".
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr

            ' The connection is registered under strunqid, and the Finally block closes it under
            ' the same key. strunqid must not change while the method runs.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ''if slected checlbox will loaded with the below line
            uncopxmlstr = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
            ' When nothing is selected, the screen is only re-serialized and returned unchanged.
            If Not uncopxmlstr = "" Then
                dsnewuncopxml = objthedll.FnXMLToDS(uncopxmlstr, "")
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, uncopxmlstr)
                ' A "1" status means the query returned data. The result must carry at least three
                ' tables, read below by position.
                If StrLclRet(0) = "1" Then
                    dsLoadselected = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dtCunclVO = dsLoadselected.Tables(0).Copy
                    dtCancelinst = dsLoadselected.Tables(1).Copy
                    dtExtlAcct = dsLoadselected.Tables(2).Copy
                    ' Copies were taken first, so removing the default-named Table1 and Table2
                    ' leaves only the first table, which becomes the grid.
                    dsLoadselected.Tables.Remove("Table1")
                    dsLoadselected.Tables.Remove("Table2")
                    dsLoadselected.Tables(0).Columns.Add("hdnaccdet")
                    dsLoadselected.Tables(0).TableName = "ITEMDET"
                    dsuncopxml.Tables.Add(dtCancelinst)
                    dsuncopxml.Tables(0).TableName = "ITEMDET"
                    uncompscr = objthedll.FnXMLInAttrFrmt(dsuncopxml)

                    ' Appends the account table to the shared ds. The loop below reads
                    ' ds.Tables(0), whichever table sits first.
                    ds.Tables.Add(dtExtlAcct)

                    For i = 0 To dsLoadselected.Tables(0).Rows.Count - 1
                        For j = 0 To ds.Tables(0).Rows.Count - 1
                            dvInstrDet = New DataView(dsuncopxml.Tables(0))
                            ' The filter is set on the underlying table's DefaultView, and the
                            ' loop reads that DefaultView. The new DataView only serves as a route
                            ' to the table.
                            dvInstrDet.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(j).Item("BRDID") & "'"
                            ' Only selected rows whose BRDID matches an account row get hdnaccdet.
                            ' All other rows keep DBNull.
                            If dsLoadselected.Tables(0).Rows(i).Item("BRDID") = ds.Tables(0).Rows(j).Item("BRDID") Then
                                dsCntrVal = New DataSet
                                dsCntrVal.Tables.Add("ITEMDET")
                                For RowCnt = 0 To dvInstrDet.Table.DefaultView.Count - 1
                                    dritemdet = dsCntrVal.Tables("ITEMDET").NewRow
                                    dsCntrVal.Tables("ITEMDET").Rows.Add(dritemdet)
                                    For ColCnt = 0 To dvInstrDet.Table.Columns.Count - 1
                                        ' The row is added before the copy because FnAssignToDS1
                                        ' writes into an existing row index.
                                        FnAssignToDS1(dsCntrVal, dvInstrDet.Table.Columns(ColCnt).ColumnName, dvInstrDet.Table.DefaultView(RowCnt).Item(ColCnt), RowCnt)
                                    Next
                                Next
                                uncompxmlstr = objthedll.FnXMLInAttrFrmt(dsCntrVal)
                                dsLoadselected.Tables(0).Rows(i).Item("hdnaccdet") = uncompxmlstr
                            End If
                        Next
                    Next
                    For k = 0 To dsnewuncopxml.Tables(0).Rows.Count - 1
                        ' Builds the pending-record key as branch|Brdid|AccountID|BRSPrdId. For
                        ' example, "01", "B7", "A3" and "P2" give "01|B7|A3|P2".
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsnewuncopxml.Tables(0).Rows(k).Item("Brdid") + "|" + dsnewuncopxml.Tables(0).Rows(k).Item("AccountID") + "|" + dsobj.Tables(0).Rows(0).Item("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' A "-1" status means a pending record exists for the key. Otherwise the
                        ' selection adds nothing.
                        If StrLclRet(0) = "-1" Then
                            dsuncompxml = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' The first cell of the first returned table holds the saved screen
                            ' XML. Its DataGrid1 field holds the grid XML.
                            dsnew = objthedll.FnXMLToDS(dsuncompxml.Tables(0).Rows(0).Item(0), "")
                            uncompscr = dsnew.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                            ds = objthedll.FnXMLToDS(uncompscr, "")
                            drITEmdetRow = dsLoadselected.Tables("ITEMDET").NewRow
                            dsLoadselected.Tables("ITEMDET").Rows.Add(drITEmdetRow)
                            For ColCnt = 0 To ds.Tables(0).Columns.Count - 1
                                ' Only the first row of the saved grid is copied, into the row
                                ' just appended at the last index.
                                FnAssignToDS1(dsLoadselected, ds.Tables(0).Columns(ColCnt).ColumnName, ds.Tables(0).Rows(0).Item(ColCnt), dsLoadselected.Tables("ITEMDET").Rows.Count - 1)
                            Next
                        End If
                    Next
                    ' Writes the merged grid back in attribute format.
                    uncopxmlstr = objthedll.FnXMLInAttrFrmt(dsLoadselected)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = uncopxmlstr
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    ' Without database rows, the grid is built only from pending records.
                    For k = 0 To dsnewuncopxml.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsnewuncopxml.Tables(0).Rows(k).Item("Brdid") + "|" + dsnewuncopxml.Tables(0).Rows(k).Item("AccountID") + "|" + dsobj.Tables(0).Rows(0).Item("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsuncompxml = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' dsobj is replaced by each fetched screen, so the last hit becomes
                            ' the shared state.
                            dsobj = objthedll.FnXMLToDS(dsuncompxml.Tables(0).Rows(0).Item(0), "")
                            If dsOriguncopxml.Tables.Count = 0 Then
                                ' The first hit becomes the base screen. Later hits append their
                                ' first grid row to its DataGrid1.
                                dsOriguncopxml = dsobj.Copy
                            Else
                                uncompxmlstr = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                dsnew = objthedll.FnXMLToDS(uncompxmlstr, "")
                                uncompscrstr = dsOriguncopxml.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                dscast = objthedll.FnXMLToDS(uncompscrstr, "")
                                drITerrow = dscast.Tables("ITEMDET").NewRow
                                dscast.Tables("ITEMDET").Rows.Add(drITerrow)
                                For ColCnt = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dscast, dsnew.Tables(0).Columns(ColCnt).ColumnName, dsnew.Tables(0).Rows(0).Item(ColCnt), dscast.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                ' This branch serializes the grid with FnDSToXML, while the other
                                ' branch uses FnXMLInAttrFrmt.
                                uncompxmlstr = objthedll.FnDSToXML(dscast)
                                dsOriguncopxml.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = uncompxmlstr
                            End If
                        End If
                    Next
                    ' If no key matched, dsOriguncopxml is still the empty DataSet created at the
                    ' start.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsOriguncopxml, StrErrMsg)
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
            ' Runs on success and on exceptions, releasing the connection opened above.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim TestDSLstItem As New DataSet
        Try
            objsys.FuncInitComp()
            ' Uses the shared strunqid, which must already be set by an event call.
            TestDSLstItem = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            '******DS TO STR****************
            Return objthedll.FnDSToXML(TestDSLstItem)

        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Adds a string column to the first table and fills every existing row with ItmVal.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Columns.Add throws DuplicateNameException if the column already exists, so each name
            ' can be added only once per table.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For RowCnt = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty ItmVal leaves the new column DBNull in every row.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(RowCnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one string cell into the first table at row RowID, creating the column on demand.
    ''' Repeated calls with the same name reuse the column.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim intcolexistsWithName As Boolean = False
        Dim Dtcol As New DataColumn
        Try
            ' A linear scan with an exact name comparison decides whether a column must be added.
            For ColCnt = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(ColCnt).ColumnName = ItmName Then
                    intcolexistsWithName = True
                    Exit For
                End If
            Next

            If intcolexistsWithName = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            ' RowID must name an existing row, which is why callers add a row first.
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the screen XML into the ByRef DS and sets the shared session fields: ids, key, display
    ''' text, screen XML and primary key.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim dsEvals As DataSet
        DS = New DataSet
        dsEvals = New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        ' A second parse fills dsEvals, whose first row supplies the ev* values read below.
        objxmlmsg.FuncGetXMLString(strXML, dsEvals, DS, StrErrMsg)

        strScrID = dsEvals.Tables(0).Rows(0).Item("evScrId")
        strUsrID = dsEvals.Tables(0).Rows(0).Item("evUsrId")
        strmode = dsEvals.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = dsEvals.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = dsEvals.Tables(0).Rows(0).Item("evDateTime")
        ' The business date comes from the Coln argument, while language and branch come from
        ' colnEntVar.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        ' Key example: BrID "01", product "P2", account "A3" and UptoDate "D" give "01|P2|A3|D".
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)

        ' A TBLCONTROLDEF table with a first row is required, or this line throws.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

    End Function


End Class
End Namespace
