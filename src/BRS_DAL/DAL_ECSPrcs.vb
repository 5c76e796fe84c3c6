Imports TTDataAccess.FRW.TTDataAccess

Namespace BRS_DAL
    ''' <summary>
    ''' Data access of the ECS processing screen (OM_ECSPrcs) on BRS_tBillsReceivDet: a branch's
    ''' bills waiting for their status (Status '0') of a purpose (the bill's product, BRSPrdId)
    ''' deposited on the value date (InstrDepDt equal to it, not up to it).
    ''' </summary>
    Public Class DAL_ECSPrcs

        Private Const SQL_BRANCH_WHERE As String =
            " WHERE BrID = @p0 AND BRSPrdId = @p1 AND InstrDepDt = @p2 AND IFNULL(Status, '0') = '0'"
        Private Const SQL_BRANCH_RECORDS As String = " FROM BRS_tBillsReceivDet" & SQL_BRANCH_WHERE

        ''' <summary>The branch's records of the purpose on the value date (table 0).</summary>
        Public Function FnECS_FetchBrchRcds(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPurpose As String, ByVal strValueDate As String) As DataSet
            Try
                Return DAComCon.FnGetDS(strUnqID,
                    "SELECT BRDID, BrID, BRSPrdId, BRSAcctID, AccountName, InstrNo, InstrDt, InstrDepDt, InstrAmt, DrawnBnk, DrawnBr" &
                    SQL_BRANCH_RECORDS & " ORDER BY BRDID", strBrID, strPurpose, strValueDate)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>Total amount (Sum) and number (Count) of the same records, one row.</summary>
        Public Function FnECS_FetchRcdsCount(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPurpose As String, ByVal strValueDate As String) As DataSet
            Try
                Return DAComCon.FnGetDS(strUnqID,
                    "SELECT TOTAL(CAST(InstrAmt AS REAL)) AS ""Sum"", COUNT(*) AS ""Count""" & SQL_BRANCH_RECORDS,
                    strBrID, strPurpose, strValueDate)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>"-1" when the value date is a calendar date written yyyy-MM-dd, else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal strUnqID As String, ByVal strValueDate As String) As String()
            Try
                Dim objOk As Object = DAComCon.FnScalar(strUnqID, "SELECT CASE WHEN date(@p0) = @p0 THEN 1 ELSE 0 END", strValueDate)
                Return New String() {If(CStr(objOk) = "1", "-1", "0"), ""}
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Marks the branch's records of the purpose on the value date processed: Status '1', status
        ''' and posting date the value date, posted by the user. "-1" when records were updated, "0"
        ''' when there were none; element 1 holds the number.
        ''' </summary>
        Public Function FnUpdtBrStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPurpose As String, ByVal strValueDate As String, ByVal strUsrID As String) As String()
            Try
                Dim intRows As Integer = DAComCon.FnExecute(strUnqID,
                    "UPDATE BRS_tBillsReceivDet SET Status = '1', InstrStatDt = @p2, PostedBy = @p3, PostedDt = @p2" & SQL_BRANCH_WHERE,
                    strBrID, strPurpose, strValueDate, strUsrID)
                Return New String() {If(intRows > 0, "-1", "0"), CStr(intRows)}
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
