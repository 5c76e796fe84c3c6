Namespace Global.WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Public Function FnApprove(ByVal p1 As Object, ByVal p2 As Object, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnChkApprv(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnDelUnAuthRecs(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnDeleteUnAuth(ByVal p1 As Object, ByVal p2 As Object, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnFetchFrmUnAuth(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnGETUnAuth(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnInsertUnAuth(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnReject(ByVal p1 As Object, ByVal p2 As Object, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnUpdateUnAuth(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
