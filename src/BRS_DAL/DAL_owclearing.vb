Namespace BRS_DAL
    Public Class DAL_owclearing
        Public Function FnBRS_sRetMark_Upd(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sRetnMarking(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sSelBillsPayView(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Property ScrXmlSchema As String
    End Class
End Namespace
