Namespace DAL_WELNONO
    Partial Public Class clsWELNONO
        Public Function Fn_SAM_sSelOprsOptions(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
