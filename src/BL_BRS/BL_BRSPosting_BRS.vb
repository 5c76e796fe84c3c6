Namespace BL_BRS
    Public Class BL_BRSPosting_BRS
        Public Function FnchkStat(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Property ScrXmlSchema As String
    End Class
End Namespace
