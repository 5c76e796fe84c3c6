Namespace Global.WELNONOFRW.FRW.WELNONOFrmWrk
    ''' <summary>
    ''' Base class of the framework's business objects. The screens that inherit it call no member of it.
    ''' </summary>
    Public Class clsWelnoNoBO
    End Class
End Namespace
