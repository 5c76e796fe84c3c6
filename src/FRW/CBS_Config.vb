Namespace Global.WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        Public Function GetCnStr() As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
