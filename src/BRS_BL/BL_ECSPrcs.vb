Namespace BRS_BL
    Public Class BL_ECSPrcs
        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String
    End Class
End Namespace
