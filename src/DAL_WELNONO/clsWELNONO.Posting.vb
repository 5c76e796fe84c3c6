' Plain stand-in: the charges that apply to a posting are read from SAM_tChrgApplc
' ("LEDGER POSTING" section of Schema.sql).
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_WELNONO
    Partial Public Class clsWELNONO
        ''' <summary>
        ''' The product charges that apply to a menu, operation and settlement option for a branch,
        ''' product and account on a business date (rows with an empty BrID or AcctID apply to
        ''' every branch or account; EffDt, when set, must not be after the date), in SlNo order.
        ''' Returns the rows (PrdChrgID, Amt, Yrs, Mnths, Days, CalcDays) as XML, or "" when none.
        ''' </summary>
        Public Function Fn_SAM_sGetChrgs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprtnID As String, ByVal strSetlmntOptnID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String
            Try
                Dim ds As DataSet = DAComCon.FnGetDS(strUnqID,
                    "SELECT PrdChrgID, Amt, Yrs, Mnths, Days, CalcDays FROM SAM_tChrgApplc " &
                    "WHERE MnuID = @p0 AND OprtnID = @p1 AND SetlmntOptnID = @p2 AND (BrID = '' OR BrID = @p3) " &
                    "AND PrdID = @p4 AND (AcctID = '' OR AcctID = @p5) AND (EffDt IS NULL OR EffDt <= @p6) ORDER BY SlNo",
                    strMnuID, strOprtnID, strSetlmntOptnID, strBrID, strPrdID, strAcctID, strBusnDt)
                If ds.Tables(0).Rows.Count = 0 Then Return ""
                Return New StrManip().FnDSToXML(ds)
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
