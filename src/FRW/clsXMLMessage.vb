Namespace Global.WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage
        Public Shared Function FnAssgnMsgParam(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Function FnReadCaption(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncAppendMessage(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, Optional ByVal p5 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncGetXMLString(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, Optional ByVal p5 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncSetXMLString(ByVal p1 As Object, ByVal p2 As Object, Optional ByVal p3 As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
