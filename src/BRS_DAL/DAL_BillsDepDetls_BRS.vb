Namespace BRS_DAL
    Public Class DAL_BillsDepDetls_BRS
        Public Function BRS_sChequedistinct(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sBillsEntry_Upd(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sBillsRecevd_Sel(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sBillsStat_Sel_H(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sRecStatDetls(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sSelBillsView(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sUpdateBRSAcctID(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnBRS_sfetchRecStatDetls(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnFetchGroupID(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FnFetchIDS(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Property ScrXmlSchema As String
    End Class
End Namespace
