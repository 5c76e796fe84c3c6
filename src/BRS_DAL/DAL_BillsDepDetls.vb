Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace BRS_DAL
    ''' <summary>
    ''' Data layer of the bills deposit details screen. The bills it works on are the received bills
    ''' of the bills status family (BRS_tBillsReceivDet with BRS_tInstrAcctLink), so the shared work
    ''' (group id, duplicate cheque check, bills entry update, selection, view and history lookups)
    ''' comes from DAL_BillsEnty. Only the deposit lookups and updates are written here.
    ''' </summary>
    Public Class DAL_BillsDepDetls
        Inherits DAL_BillsEnty

        Dim objthedll As New StrManip

        ''' <summary>
        ''' Bills of a branch and BRS account received up to strUptoDate and not yet deposited, as
        ''' the grid of the deposit screen (table ITEMDET). A bill without a deposit date gets
        ''' strDtOfDep, the deposit date of the screen.
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSAcctID As String, ByVal strUptoDate As String, ByVal strDtOfDep As String) As DataSet
            Try
                Return FnSelDepDetls(strUnqID, strBrID, strBRSAcctID, strUptoDate, strDtOfDep, "", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The lookup behind FnBRS_sRecStatDetls. With strFrmBrID and strToBrID given, only bills
        ''' whose originating branch lies in that range are listed.
        ''' </summary>
        Protected Function FnSelDepDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSAcctID As String, ByVal strUptoDate As String, ByVal strDtOfDep As String, ByVal strFrmBrID As String, ByVal strToBrID As String) As DataSet
            Dim dsRet As DataSet
            Dim strSql As String
            Try
                strSql = "SELECT * FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRSAcctID = @p1" &
                         " AND IFNULL(InstrStatDt, '') <= @p2 AND IFNULL(Deposited, '') <> 'Yes'"
                If strFrmBrID <> "" Or strToBrID <> "" Then
                    strSql = strSql & " AND OrgBrID BETWEEN @p3 AND @p4"
                End If
                strSql = strSql & " ORDER BY BRDID"
                dsRet = DAComCon.FnGetDS(strUnqID, strSql, strBrID, strBRSAcctID, strUptoDate, strFrmBrID, strToBrID)
                FnSetDepDt(dsRet, strDtOfDep)
                Return FnAsGrid(dsRet)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Current rows of the bills picked from the authorisation list. Each selected row names a
        ''' pending entry by PK_ID; the BRDIDs are those of the grid saved with that entry.
        ''' </summary>
        Public Function FnBRS_sfetchRecStatDetls(ByVal strUnqID As String, ByVal strSelXML As String) As DataSet
            Dim objuna As New TTUnAuthorized
            Dim dsSel, dsEntry, dsScr, dsGrid, dsRet As DataSet
            Dim StrRetUnAuth() As String
            Dim colBRDID As New List(Of String)
            Dim strBRDID As String
            Dim i, j As Integer
            Try
                dsSel = objthedll.FnXMLToDS(strSelXML, "")
                dsRet = New DataSet
                If dsSel.Tables.Count = 0 Then Return dsRet
                For i = 0 To dsSel.Tables(0).Rows.Count - 1
                    StrRetUnAuth = objuna.FnGETUnAuth(strUnqID, CStr(dsSel.Tables(0).Rows(i)("PK_ID")))
                    If StrRetUnAuth(0) <> "-1" Then Continue For
                    dsEntry = objthedll.FnXMLToDS(StrRetUnAuth(1), "")
                    dsScr = objthedll.FnXMLToDS(CStr(dsEntry.Tables(0).Rows(0)(0)), "")
                    dsGrid = objthedll.FnXMLToDS(CStr(dsScr.Tables("TBLCONTROL").Rows(0)("DataGrid1")), "")
                    If dsGrid.Tables.Count = 0 Then Continue For
                    For j = 0 To dsGrid.Tables(0).Rows.Count - 1
                        strBRDID = CStr(dsGrid.Tables(0).Rows(j)("BRDID"))
                        If Not colBRDID.Contains(strBRDID) Then colBRDID.Add(strBRDID)
                    Next
                Next
                If colBRDID.Count = 0 Then Return dsRet
                Dim strIn As String = ""
                For i = 0 To colBRDID.Count - 1
                    strIn = strIn & If(i = 0, "", ", ") & "@p" & i
                Next
                dsRet = DAComCon.FnGetDS(strUnqID, "SELECT * FROM BRS_tBillsReceivDet WHERE BRDID IN (" & strIn & ") ORDER BY BRDID", colBRDID.ToArray())
                Return FnAsGrid(dsRet)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Moves every bill of the grid to the BRS product and account of the screen.
        ''' Returns "-1" and the number of bills moved.
        ''' </summary>
        Public Function FnBRS_sUpdateBRSAcctID(ByVal strUnqID As String, ByVal strGridXML As String, ByVal strBRSPrdId As String, ByVal strBRSAcctID As String) As String()
            Dim StrRet(2) As String
            Dim dsGrid As DataSet
            Dim intCnt As Integer = 0
            Dim i As Integer
            Try
                dsGrid = objthedll.FnXMLToDS(strGridXML, "")
                If dsGrid.Tables.Count > 0 Then
                    For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                        intCnt = intCnt + DAComCon.FnExecute(strUnqID, "UPDATE BRS_tBillsReceivDet SET BRSPrdId = @p0, BRSAcctID = @p1 WHERE BRDID = @p2", strBRSPrdId, strBRSAcctID, CStr(dsGrid.Tables(0).Rows(i)("BRDID")))
                    Next
                End If
                StrRet(0) = "-1"
                StrRet(1) = CStr(intCnt)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Operation type of a bill with the product type and operating branch of the account it is
        ''' linked to, for posting its deposit. "-1" and the XML of one table, or "0" when the bill or
        ''' link is not found.
        ''' </summary>
        Public Function FnFetchIDS(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String()
            Dim StrRet(2) As String
            Dim dsRet As DataSet
            Try
                dsRet = DAComCon.FnGetDS(strUnqID, "SELECT B.OprType, L.PrdType, L.OprtngBrID FROM BRS_tInstrAcctLink L" &
                                         " JOIN BRS_tBillsReceivDet B ON B.BRDID = L.BRDID" &
                                         " WHERE L.BrID = @p0 AND L.BRDID = @p1", strBrID, strBRDID)
                If dsRet.Tables(0).Rows.Count = 0 Then
                    StrRet(0) = "0"
                    StrRet(1) = ""
                Else
                    StrRet(0) = "-1"
                    StrRet(1) = objthedll.FnDSToXML(dsRet)
                End If
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Names the first table ITEMDET (the grid's row element) in a NewDataSet.
        ''' </summary>
        Private Function FnAsGrid(ByVal dsRet As DataSet) As DataSet
            dsRet.DataSetName = "NewDataSet"
            If dsRet.Tables.Count > 0 Then dsRet.Tables(0).TableName = "ITEMDET"
            Return dsRet
        End Function

        Private Sub FnSetDepDt(ByVal dsRet As DataSet, ByVal strDtOfDep As String)
            Dim dr As DataRow
            If dsRet.Tables.Count = 0 OrElse Not dsRet.Tables(0).Columns.Contains("InstrDepDt") Then Exit Sub
            For Each dr In dsRet.Tables(0).Rows
                If IsDBNull(dr("InstrDepDt")) OrElse CStr(dr("InstrDepDt")) = "" Then dr("InstrDepDt") = strDtOfDep
            Next
        End Sub
    End Class
End Namespace
