Namespace Global.WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
    End Class
End Namespace
