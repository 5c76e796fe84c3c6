Namespace WELNONOGEN
    Public Class clsWELNONOGEN
        Public Function FnRtnEntColValue(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
