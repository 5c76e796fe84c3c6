Namespace WELNONOGEN
    Public Class clsWELNONOGEN
        ''' <summary>
        ''' The value of an event variable that FuncGetXMLString put in Coln, looked up without
        ''' regard to case ("EVBUSNSDT" and "evBusnsDt" are the same); "" when it is absent.
        ''' </summary>
        Public Function FnRtnEntColValue(ByVal Coln() As Collection, ByVal strName As String) As String
            If Coln IsNot Nothing Then
                For Each colEv As Collection In Coln
                    If colEv IsNot Nothing AndAlso colEv.Contains(strName) Then Return CType(colEv(strName), String())(1)
                Next
            End If
            Return ""
        End Function
    End Class
End Namespace
