Imports System.Collections.Generic
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace BRS_DAL
    ''' <summary>
    ''' Data layer of the bills deposit details screen. Its bills are the bills received of the
    ''' bills family (BRS_tBillsReceivDet with BRS_tInstrAcctLink), so the shared work (group id,
    ''' duplicate cheque check, bills entry update, selection, view and history lookups) comes from
    ''' DAL_BillsEnty. Only the deposit lookups and updates are written here.
    ''' </summary>
    Public Class DAL_BillsDepDetls
        Inherits DAL_BillsEnty

        ' Grid of the deposit screen: the bill with the operation type of its first account link
        ' (the queue entry of a bill shows it).
        Private Const DepGridSql As String = "SELECT B.*," &
            " (SELECT L.OprType FROM BRS_tInstrAcctLink L WHERE L.BRDID = B.BRDID ORDER BY L.AcctID LIMIT 1) AS OprType" &
            " FROM BRS_tBillsReceivDet B WHERE "

        ''' <summary>
        ''' Bills of a branch and BRS account dated up to strUptoDate that wait for their deposit
        ''' (not deposited, or their deposit was rejected), as the grid of the deposit screen
        ''' (table ITEMDET). A bill without a deposit date gets strDtOfDep, the screen's deposit date.
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSAcctID As String, ByVal strUptoDate As String, ByVal strDtOfDep As String) As DataSet
            Dim lstCond As New List(Of String)
            Dim lstArgs As New List(Of Object)
            FnAddCond(lstCond, lstArgs, "B.BrID = @p{0}", strBrID)
            Return FnDepDetlsSel(strUnqID, strBRSAcctID, strUptoDate, strDtOfDep, lstCond, lstArgs)
        End Function

        ''' <summary>
        ''' The select behind FnBRS_sRecStatDetls; lstCond/lstArgs carry the caller's branch filter,
        ''' account, date and deposit state are added here.
        ''' </summary>
        Protected Function FnDepDetlsSel(ByVal strUnqID As String, ByVal strBRSAcctID As String, ByVal strUptoDate As String, ByVal strDtOfDep As String, ByVal lstCond As List(Of String), ByVal lstArgs As List(Of Object)) As DataSet
            Try
                FnAddCond(lstCond, lstArgs, "B.BRSAcctID = @p{0}", strBRSAcctID)
                FnAddCond(lstCond, lstArgs, "B.InstrDt <= @p{0}", strUptoDate)
                lstCond.Add("(IFNULL(B.Deposited, '') <> 'Yes' OR IFNULL(B.RealzReject, '') = 'Y')")
                Dim dsRet As DataSet = DAComCon.FnGetDS(strUnqID, DepGridSql & String.Join(" AND ", lstCond) & " ORDER BY B.BRDID", lstArgs.ToArray())
                FnNoNulls(dsRet)
                For Each drRow As DataRow In dsRet.Tables(0).Rows
                    If CStr(drRow("InstrDepDt")) = "" Then drRow("InstrDepDt") = strDtOfDep
                Next
                Return FnAsGrid(dsRet)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The deposit view: bills of one account deposited up to UptoDate (the status view of the
        ''' family lists bills by their recorded status instead). (0) "0" when none, else "1";
        ''' (1) Table, Table1, Table2 as in FnBRS_sBillsRecevd_Sel.
        ''' </summary>
        Public Shadows Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDate As String) As String()
            Return FnSelBills(strUnqID, TblRecv, "BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 AND Deposited = 'Yes' AND InstrDepDt <= @p3", _
                              New Object() {strBrID, strPrdID, strAcctID, strUptoDate}, "1")
        End Function

        ''' <summary>
        ''' Current rows of the bills picked from the authorisation list (rows carrying PK_ID of a
        ''' pending entry): the bills of the grid saved with each entry, shaped as FnBRS_sRecStatDetls.
        ''' </summary>
        Public Function FnBRS_sfetchRecStatDetls(ByVal strUnqID As String, ByVal strSelXML As String) As DataSet
            Dim objuna As New TTUnAuthorized
            Dim lstIDs As New List(Of String)
            Try
                Dim dsSel As DataSet = FnGridDS(strSelXML)
                If dsSel.Tables.Count > 0 Then
                    For Each drSel As DataRow In dsSel.Tables(0).Rows
                        Dim StrRetUnAuth() As String = objuna.FnGETUnAuth(strUnqID, FnCol(drSel, "PK_ID"))
                        If StrRetUnAuth(0) <> "-1" Then Continue For
                        Dim dsEntry As DataSet = objthedll.FnXMLToDS(StrRetUnAuth(1), "")
                        Dim dsScr As DataSet = objthedll.FnXMLToDS(CStr(dsEntry.Tables(0).Rows(0)(0)), "")
                        For Each strBRDID As String In FnGridBRDIDs(FnCol(dsScr.Tables("TBLCONTROL").Rows(0), "DataGrid1"))
                            If Not lstIDs.Contains(strBRDID) Then lstIDs.Add(strBRDID)
                        Next
                    Next
                End If
                If lstIDs.Count = 0 Then Return New DataSet
                Dim dsRet As DataSet = DAComCon.FnGetDS(strUnqID, DepGridSql & "B.BRDID IN (" & FnParamList(lstIDs.Count) & ") ORDER BY B.BRDID", lstIDs.ToArray())
                FnNoNulls(dsRet)
                Return FnAsGrid(dsRet)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Moves every bill of the grid to the BRS product and account of the screen.
        ''' (0) "-1", (1) the number of bills moved.
        ''' </summary>
        Public Function FnBRS_sUpdateBRSAcctID(ByVal strUnqID As String, ByVal strGridXML As String, ByVal strBRSPrdId As String, ByVal strBRSAcctID As String) As String()
            Dim intRows As Integer = 0
            Try
                For Each strBRDID As String In FnGridBRDIDs(strGridXML)
                    intRows += DAComCon.FnExecute(strUnqID, "UPDATE BRS_tBillsReceivDet SET BRSPrdId = @p0, BRSAcctID = @p1 WHERE BRDID = @p2", strBRSPrdId, strBRSAcctID, strBRDID)
                Next
                Return FnResult("-1", CStr(intRows))
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Operation type, product type and operating branch of the account links of a bill (link
        ''' branch and BRDID), for posting its deposit. (0) "-1" and the XML of one table, or "0"
        ''' when the bill has no link in that branch.
        ''' </summary>
        Public Function FnFetchIDS(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String()
            Try
                Dim dsRet As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT OprType, PrdType, BrID AS OprtngBrID FROM BRS_tInstrAcctLink WHERE BrID = @p0 AND BRDID = @p1 ORDER BY AcctID", strBrID, strBRDID)
                If dsRet.Tables(0).Rows.Count = 0 Then Return FnResult("0", "")
                FnNoNulls(dsRet)
                Return FnResult("-1", objthedll.FnDSToXML(dsRet))
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
