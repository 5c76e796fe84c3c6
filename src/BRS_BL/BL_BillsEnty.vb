Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRValidation

Namespace BRS_BL
    ''' <summary>
    ''' Checks of the bills status screens. Both run the screen's business rules
    ''' (ClsBRValidation, rules kept as data per menu and operation) on the screen XML and answer
    ''' "-1" when they hold, else "0" with the ERRMSG fragment in (1). The screen's group is taken as
    ''' the screens pass it; the rules are kept per menu.
    ''' The _CCC/_EMP classes inherit from this one.
    ''' </summary>
    Public Class BL_BillsEnty
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Status check before a fetch: the rules of the fetch mode (M when the caller passes "",
        ''' else V or H) for the menu of the request.
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXML As String, ByVal strGroupID As String, ByVal strMode As String) As String()
            Try
                If strMode = "" Then strMode = "M"
                Return FnRunRules(strUnqID, strXML, strMode)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>Record validation before a save: the rules of operation MC for the menu of the request.</summary>
        Public Function FnRecordValdtion(ByVal strUnqID As String, ByVal strXML As String, ByVal strGroupID As String) As String()
            Try
                Return FnRunRules(strUnqID, strXML, "MC")
            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Function FnRunRules(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
            Dim objxmlmsg As New clsXMLMessage()
            Dim objBRVld As New ClsBRValidation()
            Dim dsEvent As New DataSet
            Dim dsScreen As New DataSet
            Dim strErr As String = "<ERRMSG></ERRMSG>"
            objxmlmsg.FuncGetXMLString(strXML, dsEvent, dsScreen, strErr)
            Dim drEvent As DataRow = dsEvent.Tables(0).Rows(0)
            Return objBRVld.FnBrValidation(CStr(drEvent("evMnuId")), strXML, strOprtn, strUnqID, CStr(drEvent("evUsrBrwLang")))
        End Function
    End Class
End Namespace
