Namespace Global.WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
        Public Function GetNextValue(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function SetNextValue(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
