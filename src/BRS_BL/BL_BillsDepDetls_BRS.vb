Namespace BRS_BL
    ''' <summary>
    ''' Business layer of the BRS variant of the deposit details screen; its callers need nothing
    ''' beyond BL_BillsDepDetls.
    ''' </summary>
    Public Class BL_BillsDepDetls_BRS
        Inherits BL_BillsDepDetls
    End Class
End Namespace
