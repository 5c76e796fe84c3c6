Namespace DAL_WELNONO
    Public Class clsYrEndRoutine
        Public Function FNAutoLdgrPost(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
