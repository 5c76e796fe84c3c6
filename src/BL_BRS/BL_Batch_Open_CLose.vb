Imports System.Data
Imports WELNONOFRW
Imports WELNONO.DAL_BRS

Namespace BL_BRS
    ''' <summary>
    ''' Rules of the batch open/close screen. Results are String(): status in (0), an ERRMSG
    ''' block in (1).
    ''' </summary>
    Public Class BL_Batch_Open_CLose

        Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
        Dim objTheDll As New FRW.TTDeveloper.StrManip
        Dim objdal As New DAL_Batch_Open_Close
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN

        ''' <summary>
        ''' Checks the requested clrstatus of row 0 of table 0 of the request (BrID, ClrDate,
        ''' ClrType, ClrOptn) against the batch's current status (its latest entry): "1" when an
        ''' open ("O") finds it open already, "2" when the batch is closed already ("C"), else "-1".
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXML As String, ByVal strSchema As String) As String()
            Dim StrRet(2) As String
            Dim ColnEntVar() As Collection
            Dim ds As New DataSet
            Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, strSchema)
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                Dim strCurStat As String = objdal.FuncBRS_sClrStatus(strUnqID, dr("BrID"), dr("ClrDate"), dr("ClrType"), dr("ClrOptn"))
                Dim strReqStat As String = dr("clrstatus")
                If strCurStat = "C" Then
                    StrRet(0) = "2"
                ElseIf strReqStat = "O" And strCurStat = "O" Then
                    StrRet(0) = "1"
                Else
                    StrRet(0) = "-1"
                End If
                StrRet(1) = StrErrMsg
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' "-1" when the other-bank account of the request (BrID of SAM_tCountryMaster, CusId of
        ''' CUS_tOthBnkAcct) is in CUS_tOthBnkAcct, else "0" with V017.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim StrRet(2) As String
            Dim ColnEntVar() As Collection
            Dim ds As New DataSet
            Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
                Dim strLang As String = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                If objdal.FnOthBnkAcctExists(strUnqID, ds.Tables("SAM_tCountryMaster").Rows(0)("BrID"), ds.Tables("CUS_tOthBnkAcct").Rows(0)("CusId")) Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                End If
                StrRet(1) = StrErrMsg
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

    End Class
End Namespace
