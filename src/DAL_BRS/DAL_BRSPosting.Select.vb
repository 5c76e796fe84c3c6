Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_BRS
    Partial Public Class DAL_BRSPosting
        ''' <summary>
        ''' The cheques picked in the Multiselect list (XML rows carrying Brdid) that are still
        ''' pending realisation (status R; posting sets Posted). Returns "1" and the XML of three
        ''' tables: Table, the cheques (BRDID_BRS_tBillsReceivDet and the columns the posting
        ''' reads); Table1, the accounts each cheque is realised into (BRID_BRS_tInstrAcctLink,
        ''' BRDID, PrdID, AcctID, PrdType, OprtnId, OprType, AcctRealzAmt); Table2, the BRDIDs of
        ''' the cheques. Returns "0" when none of the picked cheques is pending.
        ''' </summary>
        Public Function FnBRS_sBillsRecevdpost_Sel(ByVal strUnqID As String, ByVal strListXML As String) As String()
            Dim StrRet(2) As String
            Dim objthedll As New StrManip
            Dim dsList As DataSet
            Dim dsOut As New DataSet
            Dim dsPart As DataSet
            Dim arrBRDID As New List(Of Object)
            Dim strIn, strPend As String
            Dim intRow As Integer
            Try
                dsList = objthedll.FnXMLToDS(strListXML)
                If dsList.Tables.Count > 0 Then
                    For intRow = 0 To dsList.Tables(0).Rows.Count - 1
                        arrBRDID.Add(dsList.Tables(0).Rows(intRow)("Brdid"))
                    Next
                End If
                StrRet(0) = "0"
                StrRet(1) = ""
                If arrBRDID.Count = 0 Then Return StrRet

                strIn = String.Join(",", Enumerable.Range(0, arrBRDID.Count).Select(Function(n) "@p" & n))
                strPend = " FROM BRS_tBillsReceivDet r WHERE r.BRDID IN (" & strIn & ") AND r.InstrStat = 'R'"

                dsPart = DAComCon.FnGetDS(strUnqID, "SELECT r.BRDID AS BRDID_BRS_tBillsReceivDet, r.BrID, r.BRSPrdId, r.BRSAcctID, r.InstrNo, r.InstrDt, r.DrawnBnk, r.DrawnBr, r.InstrAmt, r.InstrDepDt, r.InstrStat, r.InstrStatDt, r.CommAmt, r.JVNo, r.WaiveOthBnkChrg, r.OthBnkChrg" & strPend & " ORDER BY r.BRDID", arrBRDID.ToArray())
                If dsPart.Tables(0).Rows.Count = 0 Then Return StrRet
                dsOut.Tables.Add(dsPart.Tables(0).Copy())

                dsPart = DAComCon.FnGetDS(strUnqID, "SELECT l.BRID AS BRID_BRS_tInstrAcctLink, l.BRDID, l.PrdID, l.AcctID, l.PrdType, l.OprtnId, l.OprType, l.AcctRealzAmt FROM BRS_tInstrAcctLink l WHERE l.BRDID IN (SELECT r.BRDID" & strPend & ") ORDER BY l.BRDID, l.rowid", arrBRDID.ToArray())
                dsPart.Tables(0).TableName = "Table1"
                dsOut.Tables.Add(dsPart.Tables(0).Copy())

                dsPart = DAComCon.FnGetDS(strUnqID, "SELECT r.BRDID" & strPend & " ORDER BY r.BRDID", arrBRDID.ToArray())
                dsPart.Tables(0).TableName = "Table2"
                dsOut.Tables.Add(dsPart.Tables(0).Copy())

                StrRet(0) = "1"
                StrRet(1) = objthedll.FnDSToXML(dsOut)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
