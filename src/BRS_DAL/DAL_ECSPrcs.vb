Namespace BRS_DAL
    Public Class DAL_ECSPrcs
        Public Function FnBRS_schkValueDate(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnECS_FetchBrchRcds(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnECS_FetchRcdsCount(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnUpdtBrStatus(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
