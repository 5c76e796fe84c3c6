Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_WELNONO
    Public Class clsYrEndRoutine

        ' The returned cheques (status R, not yet posted) of clearing type @p2 lodged on @p0 at branch @p4.
        Private Const SQL_ITEMS As String =
            " FROM BRS_tOWClrEntrydtl d JOIN BRS_tOWClrEntryHdr h ON h.OWClrID = d.OWClrID " &
            "JOIN SAM_tGeneral g ON g.GenID = h.GenID "
        Private Const SQL_ITEMS_WHERE As String =
            " WHERE h.Lodgementdate = @p0 AND g.Descr = @p2 AND d.BrID = @p4 AND d.RtnStatus = 'R' AND d.LdgrPosted = 'N'"

        ''' <summary>
        ''' Posts the ledger entries of a clearing option, type and purpose (BRS_tClrLdgrDef) for the
        ''' returned cheques of that clearing type lodged on strBusnDt at the branch: one BRS_tClrLdgr
        ''' row per definition line and cheque, dated strBusnDt; a charge line is left out for a cheque
        ''' without a return charge. The cheques are then flagged as posted.
        ''' "-1" with the number of entries written in element 1, "0" when there was nothing to post.
        ''' </summary>
        Public Function FNAutoLdgrPost(ByVal strUnqID As String, ByVal strBusnDt As String, ByVal strClrOptn As String,
                                       ByVal strClrType As String, ByVal strPurpose As String, ByVal strBrID As String,
                                       ByVal strUsrID As String) As String()
            Try
                Dim strRet(2) As String
                Dim intRows As Integer = DAComCon.FnExecute(strUnqID,
                    "INSERT INTO BRS_tClrLdgr (BrID, TxnDate, ClrOptn, ClrType, Purpose, OWClrDtlID, SlNo, DrCr, AcctID, Amount, CrtdBy) " &
                    "SELECT d.BrID, @p0, f.ClrOptn, f.ClrType, f.Purpose, d.OWClrDtlID, f.SlNo, f.DrCr, " &
                    "CASE f.AcctSrc WHEN 'CUST' THEN COALESCE(d.BRSAcctId,'') ELSE COALESCE(f.GLHead,'') END, " &
                    "CASE f.AmtSrc WHEN 'CHRG' THEN d.ReturnCharge ELSE d.TxnAmount END, @p5" & SQL_ITEMS &
                    "JOIN BRS_tClrLdgrDef f ON f.ClrOptn = @p1 AND f.ClrType = @p2 AND f.Purpose = @p3" & SQL_ITEMS_WHERE &
                    " AND NOT (f.AmtSrc = 'CHRG' AND CAST(COALESCE(d.ReturnCharge,'0') AS REAL) = 0) ORDER BY d.OWClrDtlID, f.SlNo",
                    strBusnDt, strClrOptn, strClrType, strPurpose, strBrID, strUsrID)
                If intRows > 0 Then
                    DAComCon.FnExecute(strUnqID,
                        "UPDATE BRS_tOWClrEntrydtl SET LdgrPosted = 'Y' WHERE OWClrDtlID IN (SELECT d.OWClrDtlID" & SQL_ITEMS & SQL_ITEMS_WHERE & ")",
                        strBusnDt, strClrOptn, strClrType, strPurpose, strBrID)
                    strRet(0) = "-1"
                Else
                    strRet(0) = "0"
                End If
                strRet(1) = CStr(intRows)
                Return strRet
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
