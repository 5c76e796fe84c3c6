Namespace DAL_BRS
    Public Class DAL_Batch_Open_Close
        Public Function FnDelOthBnkAcct(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnOthBnkseditChk(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncBRS_sInsClearing(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncCUS_sSelEnt(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncCUS_sUpdEnt(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncCUS_sView(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
