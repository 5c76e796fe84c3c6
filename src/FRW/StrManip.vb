Namespace Global.WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip
        Public Function FNReadResource(ByVal p1 As Object, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnDSToXML(ByVal p1 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnXMLInAttrFrmt(ByVal p1 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnXMLToDS(ByVal p1 As Object, Optional ByVal p2 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
