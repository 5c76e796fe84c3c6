' Handles a screen event by merging bill rows and pending unapproved entries into the screen's
' DataGrid1 grid, then sends the screen XML back. FnCallFrmUIEvent parses the incoming XML into
' the shared colnEntVar and dsobj, opens a connection keyed by strunqid, and closes it in its
' Finally block. FnAssignToDS1 adds one value to a row, creating the column when needed, and the
' merge loops call it for every cell. The methods share class fields (strunqid, colnEntVar, dsobj,
' ds, dsnew, StrRet), so each event call overwrites what an earlier call left in them.
Imports System
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRS_DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports System.Xml.Schema
Imports System.Data
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

    ''' <summary>
    ''' Returns the StrRet array: element 0 is "-1" on every path that ends normally, and element 1
    ''' is the rebuilt screen XML. The Return at the end replaces the value assigned to the function
    ''' name.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try

            Dim dsTmpShadow As DataSet, dsobj1 As DataSet, dsResult As DataSet, DsPKID As DataSet, dsGrid As DataSet
            Dim datagrid As DataTable, datagrid1 As DataTable, datagrid2 As DataTable
            Dim j As Integer, i As Integer, k As Integer, p As Integer
            Dim accdet, Ssdata, Ssoutobj, Ssoutnew, Strctrl As String
            Dim dv As DataView
            Dim dsTmp As DataSet
            Dim dsItem As DataSet
            Dim rownew As DataRow, rowobj As DataRow, Dsrow As DataRow
            dsTmpShadow = New DataSet
            dsobj1 = New DataSet
            DsPKID = New DataSet
            datagrid = New DataTable
            datagrid1 = New DataTable
            datagrid2 = New DataTable
            dsTmp = New DataSet
            dsGrid = New DataSet
            dsResult = New DataSet

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' The key is user, menu and timestamp joined together: "U1", "M2" and "T3" give
            ' "U1M2T3". It names the connection opened here and closed in Finally, and it goes to
            ' every data call.
            strunqid = strUsrID + strMnuID + strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Multiselect holds XML for the selected rows, and each row's Brdid drives the lookups
            ' below. When it is empty, the screen is sent back unchanged.
            Strctrl = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect"))
            If Strctrl <> "" Then
                dsTmpShadow = objthedll.FnXMLToDS(Strctrl, "")
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, Strctrl)
                ' "1" means the query returned data. Its XML holds three tables: grid rows,
                ' account links and the BRDIDs to match.
                If StrLclRet(0) = "1" Then
                    dsobj1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                    ' The tables are copied because a DataTable can belong to only one DataSet,
                    ' and they are added to dsTmp and ds below.
                    datagrid = dsobj1.Tables(0).Copy()
                    datagrid1 = dsobj1.Tables(1).Copy()
                    datagrid2 = dsobj1.Tables(2).Copy()
                    ' Dropping the other two tables leaves only ITEMDET in dsobj1, so its later
                    ' serialization carries just the grid.
                    dsobj1.Tables.Remove("Table1")
                    dsobj1.Tables.Remove("Table2")
                    dsobj1.Tables(0).Columns.Add("hdnaccdet")
                    dsobj1.Tables(0).TableName = "ITEMDET"
                    dsTmp.Tables.Add(datagrid1)
                    dsTmp.Tables(0).TableName = "ITEMDET"
                    Ssdata = objthedll.FnXMLInAttrFrmt(dsTmp)
                    ds = New DataSet
                    ds.Tables.Add(datagrid2)
                    For j = 0 To dsobj1.Tables(0).Rows.Count - 1
                        For i = 0 To ds.Tables(0).Rows.Count - 1
                            dv = New DataView(dsTmp.Tables(0))
                            ' The filter is set on the table's DefaultView, and the loop below
                            ' reads from DefaultView. That way only the link rows for this BRDID
                            ' are copied.
                            dv.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(i)("BRDID") & "'"
                            If dsobj1.Tables(0).Rows(j)("BRDID") = ds.Tables(0).Rows(i)("BRDID") Then
                                dsItem = New DataSet
                                dsItem.Tables.Add("ITEMDET")
                                ' Each filtered link row becomes one dsItem row. dsItem starts
                                ' with no columns, so the first row's calls create them.
                                For k = 0 To dv.Table.DefaultView.Count - 1
                                    Dsrow = dsItem.Tables("ITEMDET").NewRow()
                                    dsItem.Tables("ITEMDET").Rows.Add(Dsrow)
                                    For p = 0 To dv.Table.Columns.Count - 1
                                        FnAssignToDS1(dsItem, dv.Table.Columns(p).ColumnName, dv.Table.DefaultView(k).Item(p), k)

                                    Next p
                                Next k

                                accdet = objthedll.FnXMLInAttrFrmt(dsItem)
                                ' If two link rows carry BRDID_BRS_tInstrAcctLink "B7", the grid
                                ' row with BRDID "B7" gets both of them, serialized into
                                ' hdnaccdet.
                                dsobj1.Tables(0).Rows(j)("hdnaccdet") = accdet
                            End If
                        Next i
                    Next j
                    For i = 0 To dsTmpShadow.Tables(0).Rows.Count - 1
                        ' The lookup key is branch and Brdid joined by "|", for example "01|B7".
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsTmpShadow.Tables(0).Rows(i).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' "-1" here means a pending entry was found. The first cell of
                        ' StrLclRet(1) holds the saved screen XML.
                        If StrLclRet(0) = "-1" Then
                            DsPKID = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsnew = objthedll.FnXMLToDS(CStr(DsPKID.Tables(0).Rows(0).Item(0)), "")
                            Ssdata = CStr(dsnew.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                            ds = objthedll.FnXMLToDS(Ssdata, "")
                            rownew = dsobj1.Tables("ITEMDET").NewRow()
                            dsobj1.Tables("ITEMDET").Rows.Add(rownew)
                            For k = 0 To ds.Tables(0).Columns.Count - 1
                                ' Only the first row of the pending DataGrid1 is copied, into a
                                ' new last ITEMDET row. Any columns that ITEMDET lacks are added.
                                FnAssignToDS1(dsobj1, ds.Tables(0).Columns(k).ColumnName, ds.Tables(0).Rows(0).Item(k), dsobj1.Tables("ITEMDET").Rows.Count - 1)
                            Next k

                        End If
                    Next i
                    Ssoutobj = objthedll.FnXMLInAttrFrmt(dsobj1)


                    ' The merged grid replaces DataGrid1 in the incoming screen before it is
                    ' serialized together with the event variables.
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = Ssoutobj
                    FnCallFrmUIEvent = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = FnCallFrmUIEvent
                Else
                    For i = 0 To dsTmpShadow.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsTmpShadow.Tables(0).Rows(i).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            DsPKID = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' Each pending screen that is found overwrites the shared dsobj. After
                            ' the loop, dsobj holds the last one found.
                            dsobj = objthedll.FnXMLToDS(CStr(DsPKID.Tables(0).Rows(0).Item(0)), "")
                            ' The first pending entry found becomes the base response. Later
                            ' entries are added to its DataGrid1 grid, each as a new last row.
                            If dsResult.Tables.Count = 0 Then
                                dsResult = dsobj.Copy()
                            Else

                                Ssdata = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                                dsnew = objthedll.FnXMLToDS(Ssdata, "")
                                Ssoutnew = CStr(dsResult.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                                dsGrid = objthedll.FnXMLToDS(Ssoutnew, "")
                                rowobj = dsGrid.Tables("ITEMDET").NewRow()
                                dsGrid.Tables("ITEMDET").Rows.Add(rowobj)
                                For k = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsGrid, dsnew.Tables(0).Columns(k).ColumnName, dsnew.Tables(0).Rows(0).Item(k), dsGrid.Tables("ITEMDET").Rows.Count - 1)
                                Next k
                                ' This branch writes the grid back with FnDSToXML, while the other
                                ' branch uses FnXMLInAttrFrmt.
                                Ssoutnew = objthedll.FnDSToXML(dsGrid)
                                dsResult.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = Ssoutnew
                            End If
                        End If
                    Next i
                    ' With no pending entry found, dsobj is still the screen as sent.
                    If dsResult.Tables.Count = 0 Then dsResult = dsobj
                    FnCallFrmUIEvent = objxmlmsg.FuncSetXMLString(colnEntVar, dsResult, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = FnCallFrmUIEvent
                End If
            Else
                FnCallFrmUIEvent = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = FnCallFrmUIEvent
            End If

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on a rethrown exception alike, so the connection for strunqid is
            ' always released.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Fetches list items for strPurpose and returns them as XML; strxml is not read.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ds As DataSet

            ds = New DataSet
            objsys.FuncInitComp()
            ' Uses strunqid as the last event call left it.
            ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            FnRtnListItem = objthedll.FnDSToXML(ds)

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
    ''' Adds ItmName as a string column to the first table and writes ItmVal into every row. An
    ''' empty ItmVal leaves the new cells null.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' DataColumnCollection.Add throws if the column name already exists, so this suits
            ' only new columns.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                End If
            Next i
        Catch
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Writes ItmVal into row RowID of the first table. A linear search by name finds the column,
    ''' and a string column is added when none matches. For example, ("Amt", "100", 2) creates Amt
    ''' if it is missing and sets it on row 2.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)

        Dim z As Integer
        Dim flag As Boolean = False
        Dim dcCol As DataColumn = New DataColumn()

        Try

            For z = 0 To DSet.Tables(0).Columns.Count - 1

                If DSet.Tables(0).Columns(z).ColumnName = ItmName Then

                    flag = True

                    Exit For

                End If

            Next

            If Not flag Then

                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            ' RowID must be an existing row index, which is why every caller adds the row before
            ' calling.
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()

        Catch ex As Exception

            Throw

        End Try

    End Function
    ''' <summary>
    ''' Passed to FuncGetXMLString when XML is parsed into colnEntVar, so set it before any event
    ''' call.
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
    ''' Loads an event's XML into DS and fills the shared screen fields: ids, mode, unique key,
    ''' lookup key, display text and primary key. No connection is opened here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)


        Dim Dsevnt As New DataSet


        DS = New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        ' A second parse fills Dsevnt, whose first row supplies the event ids read below.
        objxmlmsg.FuncGetXMLString(strXML, Dsevnt, DS, StrErrMsg)

        strScrID = Dsevnt.Tables(0).Rows(0).Item("evScrId")
        strUsrID = Dsevnt.Tables(0).Rows(0).Item("evUsrId")
        strmode = Dsevnt.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = Dsevnt.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = Dsevnt.Tables(0).Rows(0).Item("evDateTime")

        ' The business date comes from the Coln argument, while language and branch come from
        ' colnEntVar.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID + strMnuID + strCrtdDt
        strconn = objconfig.GetCnStr

        ' The key joins branch, period, account and UptoDate: "01", "P1", "A9" and "X" give
        ' "01|P1|A9|X". The first table must carry BrID, BRSPrdId and BRSAcctID.
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)
        ' Requires a TBLCONTROLDEF table with HDU_PK_ID in its first row.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

    End Function
End Class
End Namespace
