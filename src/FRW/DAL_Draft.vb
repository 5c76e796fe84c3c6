Namespace Global.WELNONOFRW.FRW.TTDraft
    ''' <summary>
    ''' Draft store of the framework. The screens create it but call no member of it.
    ''' </summary>
    Public Class DAL_Draft
    End Class
End Namespace
