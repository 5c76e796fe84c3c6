Namespace DAL_WELNONO
    Partial Public Class clsWELNONO
        Public Function FnReturnRecStatusEnt(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object, ByVal p8 As Object, ByVal p9 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
