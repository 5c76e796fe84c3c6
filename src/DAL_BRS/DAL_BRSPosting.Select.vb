Namespace DAL_BRS
    Partial Public Class DAL_BRSPosting
        Public Function FnBRS_sBillsRecevdpost_Sel(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
