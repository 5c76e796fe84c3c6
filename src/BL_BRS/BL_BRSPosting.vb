Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_BRS
    ''' <summary>
    ''' Business layer of the BRS posting screen. The screen sets ScrXmlSchema before calling
    ''' FnchkStat, so the screen XML is read with the declared columns.
    ''' </summary>
    Public Class BL_BRSPosting
        Private objxmlmsg As New clsXMLMessage

        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Status check of fetch N: the branch, BRS product and BRS account on the screen must have
        ''' cheques pending realisation (status R: recorded realised, not yet posted). Returns "1" and
        ''' the number of such cheques; otherwise "0" and the code the screen appends to V002
        ''' ("NOPEND").
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim StrRet(2) As String
            Dim colnEntVar() As Collection = Nothing
            Dim dsScr As New DataSet
            Dim strErrMsg As String = "<ERRMSG></ERRMSG>"
            Dim drScr As DataRow
            Dim objCnt As Object
            Try
                objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScr, strErrMsg, ScrXmlSchema)
                drScr = dsScr.Tables("BRS_tBillsReceivDet").Rows(0)
                objCnt = DAComCon.FnScalar(strUnqID, _
                    "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 " & _
                    "AND InstrStat = 'R'", _
                    drScr("BrID"), drScr("BRSPrdId"), drScr("BRSAcctID"))
                If CInt(objCnt) > 0 Then
                    StrRet(0) = "1"
                    StrRet(1) = CStr(objCnt)
                Else
                    StrRet(0) = "0"
                    StrRet(1) = "NOPEND"
                End If
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
