Namespace BRS_BL
    ''' <summary>The checks of BL_BillsEnty for the _CCC bills status screen; it adds nothing.</summary>
    Public Class BL_BillsEnty_CCC
        Inherits BL_BillsEnty
    End Class
End Namespace
