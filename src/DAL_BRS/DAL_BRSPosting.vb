Namespace DAL_BRS
    Partial Public Class DAL_BRSPosting
        Public Function FnBRS_sBillsStat_Chk_Closure(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object, ByVal p8 As Object, ByVal p9 As Object, ByVal p10 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sUpdInstrStatus(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnFrameBRSComm(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object, ByVal p8 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Function FnGetGLHeadDetl(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, Optional ByVal p4 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnGetODAmt(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnSAM_sGetPrdCatgy(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
