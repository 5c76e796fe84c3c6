Namespace DAL_BRS
    ''' <summary>
    ''' Posting lookups for the cash-credit screens. Their callers need nothing beyond
    ''' DAL_BRSPosting, so every member is inherited.
    ''' </summary>
    Public Class DAL_BRSPosting_CCC
        Inherits DAL_BRSPosting
    End Class
End Namespace
