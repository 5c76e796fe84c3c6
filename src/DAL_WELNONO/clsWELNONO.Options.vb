Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_WELNONO
    Partial Public Class clsWELNONO
        ''' <summary>
        ''' The GL heads of an operation under one settlement option (e.g. BCHK), whatever the
        ''' product, from SAM_tOprGLHead: MainHead ("Y" for the head in serial 1), OptnType,
        ''' OptnTypeID, GlHeadName, GLHeadId, SetlmntOptnID, SetlmntOptnName, GlHeadIdCD. Returns
        ''' "-1" and their XML, or "0" when the operation has no head under it.
        ''' </summary>
        Public Function Fn_SAM_sSelOprsOptions(ByVal strUnqID As String, ByVal strOprtnID As String, ByVal strSetlmntOptnID As String) As String()
            Dim StrRet(2) As String
            Dim dsOptns As DataSet
            Try
                dsOptns = DAComCon.FnGetDS(strUnqID, _
                    "SELECT DISTINCT CASE WHEN SlNo = 1 THEN 'Y' ELSE 'N' END AS MainHead, OptnType, OptnTypeID, GLHeadName AS GlHeadName, GLHeadID AS GLHeadId, " & _
                    "SetlmntOptnID, SetlmntOptnName, GLHeadIDCD AS GlHeadIdCD FROM SAM_tOprGLHead WHERE OprtnID = @p0 AND SetlmntOptnID = @p1 " & _
                    "ORDER BY MainHead DESC, OptnTypeID", _
                    strOprtnID, strSetlmntOptnID)
                If dsOptns.Tables(0).Rows.Count > 0 Then
                    StrRet(0) = "-1"
                    StrRet(1) = New StrManip().FnDSToXML(dsOptns)
                Else
                    StrRet(0) = "0"
                    StrRet(1) = ""
                End If
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
