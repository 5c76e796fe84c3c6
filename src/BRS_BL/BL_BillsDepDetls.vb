Namespace BRS_BL
    ''' <summary>
    ''' Business layer of the bills deposit details screen. The screen checks the record status
    ''' (FnchkStat) and carries ScrXmlSchema/ScrXmlCaption exactly as the bills status screen does,
    ''' so all of it comes from BL_BillsEnty.
    ''' </summary>
    Public Class BL_BillsDepDetls
        Inherits BL_BillsEnty
    End Class
End Namespace
