Namespace BL_BRS
    ''' <summary>
    ''' Business layer of the _CCC posting screen: the same status check as BL_BRSPosting.
    ''' </summary>
    Public Class BL_BRSPosting_CCC
        Inherits BL_BRSPosting
    End Class
End Namespace
