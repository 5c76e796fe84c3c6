' Takes a screen posted as XML, copies its session values into shared fields, and rebuilds the
' grid XML kept in the TBLCONTROL row from the rows listed in its Multiselect XML.
' FnCallFrmUIEvent parses the screen and opens a connection keyed by user, menu and timestamp. It
' merges retrieved database rows and entries fetched through objuna into one ITEMDET table, writes
' that table back, and closes the connection on every exit. FnAssignToDS1 is the helper that
' copies one value into a chosen row and adds the column the first time it is needed.
' FnAssgnEvToStr and FnRtnListItem set or read the same shared fields, such as strunqid.
Option Strict Off
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports BL_BRS
Imports DAL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
    ''' <summary>
    ''' Rebuilds the screen's grid and returns StrRet. On every path that returns, slot 0 is "-1"
    ''' and slot 1 is the screen XML. Exceptions are rethrown after the Finally block closes the
    ''' connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try
            Dim str As DataSet
            Dim strdet As DataSet
            Dim lcldsXML As DataSet
            Dim tblitmdet As DataTable
            Dim tblitmdetd As DataTable
            Dim tblHdu As DataTable
            Dim DSAvl As DataSet
            Dim DSAvlr As DataSet
            Dim DSAvlrb As New DataSet
            Dim i, K, RwCnt, ClCnt, j As Integer
            Dim strMultiselect, strAvl, strAcc, StrRcptNum As String
            Dim dvAccInstr As DataView
            Dim DSAccDet As DataSet
            Dim drAccDet, dritem, drbrdpot As DataRow

            str = New DataSet
            strdet = New DataSet
            lcldsXML = New DataSet
            tblitmdet = New DataTable
            tblitmdetd = New DataTable
            tblHdu = New DataTable
            DSAvl = New DataSet
            DSAvlr = New DataSet
            ' Fills colnEntVar with the session values and dsobj with the screen tables, using the
            ' screen schema. Every read below depends on this running first.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            ' Session key for the connection. For example, user "U1", menu "M2" and timestamp "T3"
            ' give "U1M2T3". The Finally block closes the connection by this same field, so it
            ' must not change between here and there.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Multiselect holds the selected rows as XML, each with a Brdid. An empty value skips
            ' all lookups.
            strMultiselect = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")

            If strMultiselect <> "" Then

                DSAvl = objthedll.FnXMLToDS(strMultiselect, "")
                ' A "1" in slot 0 means slot 1 holds a three-table dataset. The tables are item
                ' rows, rows linked through BRDID_BRS_tInstrAcctLink, and header rows carrying
                ' BRDID.
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, strMultiselect)
                If StrLclRet(0) = "1" Then
                    strdet = objthedll.FnXMLToDS(StrLclRet(1), "")

                    ' The tables are copied because a DataTable can belong to only one DataSet,
                    ' and these tables are added to DSAvlrb and ds below.
                    tblitmdet = strdet.Tables(0).Copy
                    tblitmdetd = strdet.Tables(1).Copy
                    tblHdu = strdet.Tables(2).Copy
                    ' Removing the second and third tables leaves only the item table, renamed
                    ' ITEMDET, as the grid. The new hdnaccdet column will carry each item's linked
                    ' rows as nested XML.
                    strdet.Tables.Remove("Table1")
                    strdet.Tables.Remove("Table2")
                    strdet.Tables(0).Columns.Add("hdnaccdet")
                    strdet.Tables(0).TableName = "ITEMDET"
                    DSAvlrb.Tables.Add(tblitmdetd)
                    DSAvlrb.Tables(0).TableName = "ITEMDET"
                    StrRcptNum = objthedll.FnXMLInAttrFrmt(DSAvlrb)
                    ds = New DataSet
                    ds.Tables.Add(tblHdu)
                    ' For each item row and each header row with the same BRDID, the linked rows
                    ' are copied into a fresh ITEMDET dataset and stored in that item's hdnaccdet.
                    ' For example, an item with BRDID 7 and three linked rows tagged 7 gets a
                    ' three-row XML.
                    For i = 0 To strdet.Tables(0).Rows.Count - 1
                        For K = 0 To ds.Tables(0).Rows.Count - 1
                            dvAccInstr = New DataView(DSAvlrb.Tables(0))
                            ' The filter is set on the table's DefaultView, and the loop below
                            ' reads that DefaultView rather than dvAccInstr.
                            dvAccInstr.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(K)("BRDID") & "'"
                            If strdet.Tables(0).Rows(i)("BRDID") = ds.Tables(0).Rows(K)("BRDID") Then
                                DSAccDet = New DataSet
                                DSAccDet.Tables.Add("ITEMDET")
                                ' Each row is added before its columns are filled, because
                                ' FnAssignToDS1 writes into an existing row by index RwCnt.
                                For RwCnt = 0 To dvAccInstr.Table.DefaultView.Count - 1
                                    drAccDet = DSAccDet.Tables("ITEMDET").NewRow()
                                    DSAccDet.Tables("ITEMDET").Rows.Add(drAccDet)
                                    For ClCnt = 0 To dvAccInstr.Table.Columns.Count - 1
                                        FnAssignToDS1(DSAccDet, dvAccInstr.Table.Columns(ClCnt).ColumnName, dvAccInstr.Table.DefaultView(RwCnt)(ClCnt), RwCnt)
                                    Next
                                Next

                                strAcc = objthedll.FnXMLInAttrFrmt(DSAccDet)
                                strdet.Tables(0).Rows(i)("hdnaccdet") = strAcc
                            End If
                        Next
                    Next
                    ' Each selected Brdid is then looked up under the key branch|Brdid. When slot
                    ' 0 is "-1", row 0 of the fetched grid is appended to ITEMDET beside the
                    ' retrieved rows.
                    For j = 0 To DSAvl.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + DSAvl.Tables(0).Rows(j)("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            DSAvlr = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' The first cell of the fetched payload is itself a whole screen XML.
                            ' Its TBLCONTROL DataGrid1 value holds the grid, and only that grid's
                            ' first row is taken.
                            dsnew = objthedll.FnXMLToDS(DSAvlr.Tables(0).Rows(0)(0), "")
                            strMultiselect = dsnew.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            ds = objthedll.FnXMLToDS(strMultiselect, "")

                            drbrdpot = strdet.Tables("ITEMDET").NewRow()
                            strdet.Tables("ITEMDET").Rows.Add(drbrdpot)
                            For ClCnt = 0 To ds.Tables(0).Columns.Count - 1
                                ' Columns that ITEMDET lacks are added by FnAssignToDS1, so the
                                ' grid can widen. Values always go into the row just appended.
                                FnAssignToDS1(strdet, ds.Tables(0).Columns(ClCnt).ColumnName, ds.Tables(0).Rows(0)(ClCnt), strdet.Tables("ITEMDET").Rows.Count - 1)
                            Next

                        End If
                    Next
                    ' The merged grid reaches the caller only because it is written back into
                    ' DataGrid1 before dsobj is serialized.
                    strMultiselect = objthedll.FnXMLInAttrFrmt(strdet)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strMultiselect
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else

                    ' Here the screen is built only from fetched entries. The first entry found is
                    ' copied whole, and each later one adds row 0 of its grid to the first entry's
                    ' DataGrid1.
                    For j = 0 To DSAvl.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + DSAvl.Tables(0).Rows(j)("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            DSAvlr = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsobj = objthedll.FnXMLToDS(DSAvlr.Tables(0).Rows(0)(0), "")
                            If lcldsXML.Tables.Count = 0 Then
                                lcldsXML = dsobj.Copy
                            Else
                                strMultiselect = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                dsnew = objthedll.FnXMLToDS(strMultiselect, "")


                                strAvl = lcldsXML.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                str = objthedll.FnXMLToDS(strAvl, "")
                                drbrdpot = str.Tables("ITEMDET").NewRow()
                                str.Tables("ITEMDET").Rows.Add(drbrdpot)
                                For ClCnt = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(str, dsnew.Tables(0).Columns(ClCnt).ColumnName, dsnew.Tables(0).Rows(0)(ClCnt), str.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                ' The grid is reparsed from lcldsXML on every pass, so rows
                                ' appended on earlier passes are kept when it is written back.
                                strAvl = objthedll.FnDSToXML(str)
                                lcldsXML.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strAvl
                            End If
                        End If
                    Next
                    ' This returns lcldsXML, not dsobj, because dsobj was replaced by each fetched
                    ' entry. With no entry found, dsobj is still the screen as sent.
                    If lcldsXML.Tables.Count = 0 Then lcldsXML = dsobj
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, lcldsXML, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If

            Else
                ' With no selection, the parsed screen is serialized back without changes.
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and after any exception, releasing the connection opened under
            ' strunqid.
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function
    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It uses whatever strunqid the last call to set
    ''' it left behind, and FuncInitComp runs first on every call.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim DSListItemItemLbl As New DataSet
            objsys.FuncInitComp()
            DSListItemItemLbl = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(DSListItemItemLbl)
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
    ''' Adds ItmName as a new string column to the first table and sets it on every existing row,
    ''' leaving DBNull when ItmVal is empty. Adding a name that already exists throws
    ''' DuplicateNameException, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim j As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For j = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(j)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes ItmVal into row RowID of the first table, adding ItmName as a string column first if
    ''' no column has exactly that name. RowID must already exist, so every caller adds the row
    ''' before calling. Under Option Strict Off, callers' object values are converted to String on
    ''' the way in.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim ItmExists As Boolean = False
        Dim dc As New DataColumn
        Dim j As Integer
        Try
            For j = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(j).ColumnName = ItmName Then
                    ItmExists = True
                    Exit For
                End If
            Next
            If Not ItmExists Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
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
    ''' Parses the screen XML into DS through ByRef and copies the session values into shared
    ''' fields. The second parse fills dsSystem, whose first row supplies screen, user, mode, menu
    ''' and timestamp. Returns Nothing, so its results are the fields and DS.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim dsSystem = New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, dsSystem, DS, StrErrMsg)
        strScrID = dsSystem.Tables(0).Rows(0)("evScrId")
        strUsrID = dsSystem.Tables(0).Rows(0)("evUsrId")
        strmode = dsSystem.Tables(0).Rows(0)("evOprtnTag")
        strMnuID = dsSystem.Tables(0).Rows(0)("evMnuId")
        strCrtdDt = dsSystem.Tables(0).Rows(0)("evDateTime")
        ' The business date comes from the Coln argument, while language and branch come from
        ' colnEntVar, filled by the first parse.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        ' The first table's name locates the screen's data row. Row 0 of that table must have
        ' BrID, BRSPrdId and BRSAcctID.
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        ' Builds the key branch|product|account|UptoDate. For example, "01", "P1", "A1" and "X"
        ' give "01|P1|A1|X". The + operator joins them as text while the values are strings.
        strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0)("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)
        ' HDU_PK_ID is read from the TBLCONTROLDEF table, not the data table, so the posted XML
        ' must include that table.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Return Nothing
    End Function

End Class
End Namespace
