Namespace BRS_BL
    Public Class BL_owclearing
        Public Function FnKeyFiledValdtion(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String
    End Class
End Namespace
