    Public Class clsDmdChrgCalc
        Public Function FnChrgRoutine(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
    End Class
