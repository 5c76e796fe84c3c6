' Loads and reshapes screen XML for a partial screen class, using shared class fields such as
' colnEntVar, dsobj, ds, dsnew, strunqid and StrRet. FnInitPage parses the incoming XML, stamps
' branch and business-date values into the first rows and returns the reserialised XML.
' FnCallFrmUIEvent parses the XML into dsobj, opens a connection keyed by strunqid and, when a
' Multiselect list is present, builds the DataGrid1 grid. It builds that grid from a data-access
' select or from unauthorised-record fetches, and always closes the connection in Finally.
' FnAssignToDS1 adds missing string columns and writes one cell, and the callers use it to copy
' rows between differently shaped tables.
Imports WELNONOFRW.FRW.TTCBSEventArgs
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRS_DAL
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.SessionMgt
Imports WELNONOFRW.FRW.TTSysCentral
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTAuthorized
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_WELNONO

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP
    ''' <summary>
    ''' Both TBLCONTROL and BRS_tBillsReceivDet must already hold a row 0 after parsing, or the
    ''' assignments below throw. StrRet(0) = "-1" is the marker these methods set on every normal
    ''' return.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Dim ds As DataSet
        Dim StrRet(2) As String
        Try
            ds = New DataSet
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' The operating branch and the detail branch both come from the session branch, and
            ' TransDate and UptoDate below both receive the business date.
            ds.Tables("TBLCONTROL").Rows(0)("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            ds.Tables("TBLCONTROL").Rows(0)("TransDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ds.Tables("TBLCONTROL").Rows(0)("UptoDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " FnCallFrmUIEvent() "

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean) As Object
        Dim dsFetch As DataSet
        Dim dsgrid As DataSet
        Dim dsitem As DataSet
        Dim dsitemnew As DataSet
        Dim dtgrid As DataTable
        Dim dtitem As DataTable
        Dim dtdlg As DataTable
        Dim dslist3 As DataSet
        Dim dsHdr As DataSet
        Dim ii As Integer
        Dim iRowInd As Integer
        Dim icInd As Integer
        Dim strGridval As String
        Dim strgriditemnew As String
        Dim strgridnew As String
        Dim strmultiselect As String
        Dim strXmlAcc As String

        Try
            dsFetch = New DataSet
            dsHdr = New DataSet
            dsitem = New DataSet
            dtitem = New DataTable
            dtdlg = New DataTable
            dtgrid = New DataTable
            dsgrid = New DataSet
            dsitemnew = New DataSet
            dslist3 = New DataSet

            ' Parsing fills colnEntVar and the shared dsobj, and every later step reads the
            ' session values and screen tables from these two.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' The connection id is the plain concatenation of user, menu and timestamp, e.g. "U1"
            ' + "M2" + "T9" gives "U1M2T9". Finally closes the connection with this same field
            ' value.
            strunqid = strUsrID + strMnuID + strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' An empty Multiselect skips all grid building, and dsobj is just reserialised in the
            ' Else at the end.
            strmultiselect = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
            If Not strmultiselect = "" Then
                dsgrid = objthedll.FnXMLToDS(strmultiselect, "")
                ' A result code of "1" means the select returned data, and that data arrives as
                ' XML with at least three tables.
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, strmultiselect)
                If StrLclRet(0) = "1" Then
                    dsHdr = objthedll.FnXMLToDS(StrLclRet(1), "")
                    ' The tables are copied first because a DataTable can belong to only one
                    ' DataSet. The originals stay in dsHdr, and the copies are added to dsitem and
                    ' ds.
                    dtgrid = dsHdr.Tables(0).Copy()
                    dtitem = dsHdr.Tables(1).Copy()
                    dtdlg = dsHdr.Tables(2).Copy()
                    ' After removal dsHdr keeps only its first table, renamed ITEMDET and given an
                    ' hdnaccdet column to carry per-row nested XML.
                    dsHdr.Tables.Remove("Table1")
                    dsHdr.Tables.Remove("Table2")
                    dsHdr.Tables.Item(0).Columns.Add("hdnaccdet")
                    dsHdr.Tables(0).TableName = "ITEMDET"
                    dsitem.Tables.Add(dtitem)
                    dsitem.Tables(0).TableName = "ITEMDET"
                    strgriditemnew = objthedll.FnXMLInAttrFrmt(dsitem)
                    ds.Tables.Add(dtdlg)
                    ' Each header row is matched by BRDID against the rows of ds.Tables(0), and
                    ' each match gets an XML snapshot of its filtered item rows.
                    For iRowInd = 0 To dsHdr.Tables(0).Rows.Count - 1
                        For ii = 0 To ds.Tables(0).Rows.Count - 1
                            Dim dvitem As New DataView(dsitem.Tables(0))
                            ' The filter is set on the table's DefaultView, and the loop below
                            ' also reads DefaultView, so it sees only items linked to this BRDID.
                            dvitem.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(ii)("BRDID") & "'"
                            If dsHdr.Tables(0).Rows(iRowInd)("BRDID") = ds.Tables(0).Rows(ii)("BRDID") Then
                                Dim dsItmAcc As New DataSet
                                ' The new ITEMDET table starts with no columns, and FnAssignToDS1
                                ' creates each one the first time a row writes to it.
                                dsItmAcc.Tables.Add("ITEMDET")
                                For i As Integer = 0 To dvitem.Table.DefaultView.Count - 1
                                    Dim drItemAcc1 As DataRow = dsItmAcc.Tables("ITEMDET").NewRow()
                                    dsItmAcc.Tables("ITEMDET").Rows.Add(drItemAcc1)
                                    For j As Integer = 0 To dvitem.Table.Columns.Count - 1
                                        FnAssignToDS1(dsItmAcc, dvitem.Table.Columns(j).ColumnName, dvitem.Table.DefaultView.Item(i).Item(j), i)
                                    Next
                                Next
                                strXmlAcc = objthedll.FnXMLInAttrFrmt(dsItmAcc)
                                dsHdr.Tables(0).Rows(iRowInd)("hdnaccdet") = strXmlAcc
                            End If
                        Next
                    Next
                    ' The key joins branch, Brdid, AccountID and product with pipes, e.g.
                    ' "01|5|A7|P1". A "-1" from FnFetchFrmUnAuth means a saved unauthorised record
                    ' exists.
                    For iRowInd = 0 To dsgrid.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsgrid.Tables(0).Rows(iRowInd)("Brdid") + "|" + dsgrid.Tables(0).Rows(iRowInd)("AccountID") + "|" + dsobj.Tables(0).Rows(0)("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsFetch = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' The fetched first cell is itself screen XML, and its TBLCONTROL
                            ' DataGrid1 field holds a further XML grid.
                            dsnew = objthedll.FnXMLToDS(dsFetch.Tables(0).Rows(0).Item(0), "")
                            strgriditemnew = dsnew.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            ds = objthedll.FnXMLToDS(strgriditemnew, "")
                            ' Only row 0 of the fetched grid is appended to ITEMDET, so each
                            ' selected row adds at most one row.
                            Dim drGridnew As DataRow = dsHdr.Tables("ITEMDET").NewRow()
                            dsHdr.Tables("ITEMDET").Rows.Add(drGridnew)
                            For j As Integer = 0 To ds.Tables(0).Columns.Count - 1
                                FnAssignToDS1(dsHdr, ds.Tables(0).Columns(j).ColumnName, ds.Tables(0).Rows(0).Item(j), dsHdr.Tables("ITEMDET").Rows.Count - 1)
                            Next
                        End If
                    Next

                    ' The merged grid is written back in attribute format into dsobj's DataGrid1
                    ' before the full screen XML is rebuilt.
                    strmultiselect = objthedll.FnXMLInAttrFrmt(dsHdr)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strmultiselect
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr

                Else
                    ' This path runs when the select did not return "1", and it builds the result
                    ' only from unauthorised-record fetches.
                    For icInd = 0 To dsgrid.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsgrid.Tables(0).Rows(icInd)("Brdid") + "|" + dsgrid.Tables(0).Rows(icInd)("AccountID") + "|" + dsobj.Tables(0).Rows(0)("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsFetch = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsobj = objthedll.FnXMLToDS(dsFetch.Tables(0).Rows(0).Item(0), "")

                            ' The presence of TBLCONTROL in dslist3 marks whether any fetch has
                            ' succeeded yet. The first success becomes the base screen, and later
                            ' ones only add grid rows.
                            If Not dslist3.Tables.Contains("TBLCONTROL") Then
                                dslist3 = dsobj.Copy()
                            Else
                                strGridval = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                                dsnew = objthedll.FnXMLToDS(strGridval, "")
                                strgridnew = dslist3.Tables("TBLCONTROL").Rows(0)("DataGrid1")


                                ' The base grid is reparsed, extended with row 0 of the new grid
                                ' and reserialised on each pass. This path uses FnDSToXML rather
                                ' than the attribute format used in the other path.
                                dsitemnew = objthedll.FnXMLToDS(strgridnew, "")
                                Dim drGridnew As DataRow = dsitemnew.Tables("ITEMDET").NewRow()
                                dsitemnew.Tables("ITEMDET").Rows.Add(drGridnew)
                                For j As Integer = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsitemnew, dsnew.Tables(0).Columns(j).ColumnName, dsnew.Tables(0).Rows(0).Item(j), dsitemnew.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                strgridnew = objthedll.FnDSToXML(dsitemnew)
                                dslist3.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strgridnew
                            End If
                        End If
                    Next
                    ' If no fetch succeeded, dslist3 is still the empty DataSet created above and
                    ' is serialised as it is.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dslist3, StrErrMsg)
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
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region


    ''' <summary>
    ''' The list lookup uses the strunqid field as last set, for example by FnCallFrmUIEvent, and
    ''' returns the resulting DataSet as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim objds As New DataSet
            objsys.FuncInitComp()
            objds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(objds)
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
    ''' Adds ItmName as a new String column to the first table, so a name that already exists
    ''' throws. Then it writes ItmVal into every row, while an empty ItmVal leaves the new column
    ''' unset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Searches the first table's columns by exact name and adds a String column only when none
    ''' matches. RowID must point to an existing row, so callers add the row before calling.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim IsColExist As Boolean = False
        Dim dc As New DataColumn
        Try
            For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    IsColExist = True
                    Exit For
                End If
            Next
            If IsColExist = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' This schema string is passed to every FuncGetXMLString call that parses screen XML here.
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
    ''' DS is ByRef and is replaced with a new DataSet, so the caller receives the parsed screen
    ''' tables. The function returns no value, and its results live in DS and the class fields it
    ''' sets.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        DS = New DataSet()

        Dim ds1 As DataSet = New DataSet()
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        ' The second parse reads the same XML into ds1, whose first table supplies the screen,
        ' user, mode, menu and timestamp values below.
        objxmlmsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)

        strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
        strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
        strmode = ds1.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = ds1.Tables(0).Rows(0).Item("evDateTime")
        ' The business date is read from the Coln argument, while language and branch come from
        ' colnEntVar.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID + strMnuID + strCrtdDt
        strconn = objconfig.GetCnStr
        ' The record key joins BrID, product, account and UptoDate with pipes, e.g. "01|P1|A7|D".
        ' It requires row 0 in both the first table and TBLCONTROL.
        strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0)("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)
        ' TBLCONTROLDEF must exist with a row 0, or this final lookup throws after all the other
        ' fields are already set.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
    End Function


End Class
End Namespace
