Namespace DAL_BRS
    ''' <summary>
    ''' FnBRS_sBillsRecevdpost_Sel of the _CCC screen is DAL_BRSPosting's, inherited unchanged.
    ''' </summary>
    Partial Public Class DAL_BRSPosting_CCC
    End Class
End Namespace
