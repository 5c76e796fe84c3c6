Namespace BL_BRS
    ''' <summary>
    ''' Business layer of the _BRS posting screen: the same status check as BL_BRSPosting.
    ''' </summary>
    Public Class BL_BRSPosting_BRS
        Inherits BL_BRSPosting
    End Class
End Namespace
