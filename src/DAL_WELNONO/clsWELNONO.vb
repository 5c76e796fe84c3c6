Namespace DAL_WELNONO
    Partial Public Class clsWELNONO
        Public Function FnRtnListItem(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncGetTxnID(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncInitComp() As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncSetTxnID(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCnStr() As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
