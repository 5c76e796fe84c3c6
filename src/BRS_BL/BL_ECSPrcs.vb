Namespace BRS_BL
    ''' <summary>
    ''' Business layer of the ECS processing screen: it holds the screen's schema and captions; the
    ''' screen's checks are the value-date check and the confirmation prompt in OM_ECSPrcs itself.
    ''' </summary>
    Public Class BL_ECSPrcs
        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String
    End Class
End Namespace
