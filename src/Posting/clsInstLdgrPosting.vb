' Plain stand-in for the bank's instant ledger posting: it writes the ledger, appropriation, FAS
' and ITEMDET rows it is handed to the tables of the "LEDGER POSTING" section of
' Schema.sql, on the caller's connection and transaction. Balances are not kept.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Public Class clsInstLdgrPosting
    ''' <summary>
    ''' Posts one set of ledgers. strLdgrXML (and strSubLdgrXML, when given) is a run of Ledger
    ''' elements, each holding HeaderLdgr and DetailLdgr rows and, when appropriated, ApprRec
    ''' rows; strFASXML holds the TransactionDetails voucher lines and strItemDetXML the ITEMDET
    ''' rows. Every row written carries a new posting reference (sequence LDGRPOST, shared by
    ''' all branches). Returns element 0 "-1", element 1 the posting reference and element 2
    ''' "0" (charges go under the same reference). On any failure nothing of it stays written,
    ''' element 0 is Nothing and element 1 is strErrMsg with message E501 appended.
    ''' </summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strLdgrXML As String, ByVal strSubLdgrXML As String, ByVal strFASXML As String, ByVal strItemDetXML As String, ByVal strTxnMode As String, ByVal strLang As String, ByVal strErrMsg As String, ByVal blnApproved As Boolean, ByVal strMnuID As String, ByVal strAmount As String) As String()
        Dim StrRet(2) As String
        Dim blnSavepoint As Boolean = False
        Try
            ' The rows of one posting are written together or not at all, also when the caller's
            ' transaction was already committed by an earlier instrument.
            DAComCon.FnExecute(strUnqID, "SAVEPOINT InstLdgrPost")
            blnSavepoint = True
            Dim xmlLdgr As New XmlDocument
            xmlLdgr.LoadXml("<Ledgers>" & strLdgrXML & strSubLdgrXML & "</Ledgers>")
            Dim xmlFAS As New XmlDocument
            xmlFAS.LoadXml("<FAS>" & strFASXML & "</FAS>")
            Dim xmlItem As New XmlDocument
            xmlItem.LoadXml("<ITEMS>" & strItemDetXML & "</ITEMS>")

            Dim strPostRef As String = FnNextPostRef(strUnqID)
            Dim strApprove As String = If(blnApproved, "Y", "N")

            Dim intLdgr As Integer = 0
            For Each nodeLdgr As XmlNode In xmlLdgr.DocumentElement.SelectNodes("Ledger")
                intLdgr += 1
                For Each hdr As XmlElement In nodeLdgr.SelectNodes(".//HeaderLdgr")
                    FnInsertRow(strUnqID, "SAM_tLdgrHdr", "PostRef, LdgrSlNo, Approve, TxnMode, MnuID, RowXml",
                                New Object() {strPostRef, intLdgr, strApprove, strTxnMode, strMnuID, hdr.OuterXml}, hdr,
                                "BrID,PrdID,AcctID,OprBrID,TxnID,FASTxnID,InsGrpID,OprType,OprID,BusnsDt,Ldgr,CyFK,CrtdBy,CrtdDt")
                Next
                Dim intDet As Integer = 0
                For Each det As XmlElement In nodeLdgr.SelectNodes(".//DetailLdgr")
                    intDet += 1
                    FnInsertRow(strUnqID, "SAM_tLdgrDet", "PostRef, LdgrSlNo, DetSlNo, RowXml", New Object() {strPostRef, intLdgr, intDet, det.OuterXml}, det,
                                "TxnID,TxnIDSubSlNo,OptnTypeID,OptnType,OptnID,TxnType,Amount,TxnBrID,TxnPrdID,TxnACNo,TxnChqNo,ValueDt,BRDID")
                Next
                For Each appr As XmlElement In nodeLdgr.SelectNodes(".//ApprRec")
                    FnInsertRow(strUnqID, "SAM_tLdgrAppr", "PostRef, LdgrSlNo", New Object() {strPostRef, intLdgr}, appr,
                                "AcctID,BrID,PrdID,OptnTypeID,OptnAmt,OverDueAmt,CDAmt,PendAmt")
                Next
            Next

            Dim intFAS As Integer = 0
            For Each fas As XmlElement In xmlFAS.SelectNodes("//TransactionDetails")
                intFAS += 1
                FnInsertRow(strUnqID, "FAS_tTxnDetails", "PostRef, SlNo", New Object() {strPostRef, intFAS}, fas,
                            "OprtngBrID,VchType,VchNo,PrdID,GLHeadID,AcctID,AcctBrID,ValDt,TxnType,DrAmt,CrAmt,CyID,Narration,InitFrom")
            Next

            For Each item As XmlElement In xmlItem.SelectNodes("//ITEMDET")
                FnInsertRow(strUnqID, "SAM_tItemDet", "PostRef, Amount", New Object() {strPostRef, If(strAmount, "")}, item, "BrID,BusnDt,CrtdBy,CrtdDt,FASTxnID")
            Next

            DAComCon.FnExecute(strUnqID, "RELEASE InstLdgrPost")
            StrRet(0) = "-1"
            StrRet(1) = strPostRef
            StrRet(2) = "0"
            Return StrRet
        Catch ex As Exception
            If blnSavepoint Then
                DAComCon.FnExecute(strUnqID, "ROLLBACK TO InstLdgrPost")
                DAComCon.FnExecute(strUnqID, "RELEASE InstLdgrPost")
            End If
            Dim objthedll As New StrManip()
            Dim strText As String = clsXMLMessage.FnAssgnMsgParam(ex.Message, objthedll.FNReadResource("E501", strLang, "MSG"))
            StrRet(0) = Nothing
            StrRet(1) = New clsXMLMessage().FuncAppendMessage(If(strErrMsg, "<ERRMSG></ERRMSG>"), "E501", "ERROR", strText, "")
            Return StrRet
        End Try
    End Function

    ' Inserts one row into strTable: the columns of strCols take objVals in order, and each
    ' column of strAttrCols takes the attribute of that name of el ("" when absent).
    Private Sub FnInsertRow(ByVal strUnqID As String, ByVal strTable As String, ByVal strCols As String, ByVal objVals() As Object, ByVal el As XmlElement, ByVal strAttrCols As String)
        Dim lstVals As New List(Of Object)(objVals)
        For Each strAttr As String In strAttrCols.Split(","c)
            lstVals.Add(el.GetAttribute(strAttr))
        Next
        DAComCon.FnExecute(strUnqID, "INSERT INTO " & strTable & " (" & strCols & ", " & strAttrCols.Replace(",", ", ") & ") VALUES (" &
                           String.Join(", ", Enumerable.Range(0, lstVals.Count).Select(Function(n) "@p" & n)) & ")", lstVals.ToArray())
    End Sub

    ' Next posting reference from sequence LDGRPOST, one for all branches so that a reference
    ' names one posting, recorded as used.
    Private Function FnNextPostRef(ByVal strUnqID As String) As String
        Dim objBnkSys As New DAL_WELNONO.clsWELNONO()
        Return objBnkSys.FuncSetTxnID(strUnqID, "LDGRPOST", "", objBnkSys.FuncGetTxnID(strUnqID, "LDGRPOST", "", "")(1), "")(1)
    End Function
End Class
