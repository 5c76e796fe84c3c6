Namespace BRValidation
    Public Class ClsBRValidation
        Public Function FnBrValidation(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing, Optional ByVal p9 As Object = Nothing, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
