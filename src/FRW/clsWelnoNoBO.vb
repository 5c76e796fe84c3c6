Namespace Global.WELNONOFRW.FRW.WELNONOFrmWrk
    Public Class clsWelnoNoBO
    End Class
End Namespace
