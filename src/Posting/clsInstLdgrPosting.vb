' Plain stand-in for the bank's instant ledger posting: it writes the ledger, appropriation, FAS
' and ITEMDET rows it is handed to the tables of the "LEDGER POSTING (issue 5)" section of
' Schema.sql, on the caller's connection and transaction. Balances are not kept.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator

Public Class clsInstLdgrPosting
    ''' <summary>
    ''' Posts one set of ledgers. strLdgrXML (and strSubLdgrXML, when given) is a run of Ledger
    ''' elements, each holding HeaderLdgr and DetailLdgr rows and, when appropriated, ApprRec
    ''' rows; strFASXML holds the TransactionDetails voucher lines and strItemDetXML the ITEMDET
    ''' rows. Every row written carries a new posting reference (sequence LDGRPOST of the
    ''' operating branch). Returns element 0 "-1", element 1 the posting reference and element 2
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

            Dim strBrID As String = ""
            Dim nodeFirst As XmlElement = CType(xmlLdgr.SelectSingleNode("//HeaderLdgr"), XmlElement)
            If nodeFirst IsNot Nothing Then strBrID = nodeFirst.GetAttribute("OprBrID")
            Dim strPostRef As String = FnNextPostRef(strUnqID, strBrID)
            Dim strApprove As String = If(blnApproved, "Y", "N")

            Dim intLdgr As Integer = 0
            For Each nodeLdgr As XmlNode In xmlLdgr.DocumentElement.SelectNodes("Ledger")
                intLdgr += 1
                For Each hdr As XmlElement In nodeLdgr.SelectNodes(".//HeaderLdgr")
                    DAComCon.FnExecute(strUnqID,
                        "INSERT INTO SAM_tLdgrHdr (PostRef, LdgrSlNo, BrID, PrdID, AcctID, OprBrID, TxnID, FASTxnID, InsGrpID, OprType, OprID, " &
                        "BusnsDt, Ldgr, CyFK, Approve, TxnMode, MnuID, CrtdBy, CrtdDt, RowXml) VALUES " &
                        "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19)",
                        strPostRef, intLdgr, A(hdr, "BrID"), A(hdr, "PrdID"), A(hdr, "AcctID"), A(hdr, "OprBrID"), A(hdr, "TxnID"),
                        A(hdr, "FASTxnID"), A(hdr, "InsGrpID"), A(hdr, "OprType"), A(hdr, "OprID"), A(hdr, "BusnsDt"), A(hdr, "Ldgr"),
                        A(hdr, "CyFK"), strApprove, strTxnMode, strMnuID, A(hdr, "CrtdBy"), A(hdr, "CrtdDt"), hdr.OuterXml)
                Next
                Dim intDet As Integer = 0
                For Each det As XmlElement In nodeLdgr.SelectNodes(".//DetailLdgr")
                    intDet += 1
                    DAComCon.FnExecute(strUnqID,
                        "INSERT INTO SAM_tLdgrDet (PostRef, LdgrSlNo, DetSlNo, TxnID, TxnIDSubSlNo, OptnTypeID, OptnType, OptnID, TxnType, Amount, " &
                        "TxnBrID, TxnPrdID, TxnACNo, TxnChqNo, ValueDt, BRDID, RowXml) VALUES " &
                        "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16)",
                        strPostRef, intLdgr, intDet, A(det, "TxnID"), A(det, "TxnIDSubSlNo"), A(det, "OptnTypeID"), A(det, "OptnType"),
                        A(det, "OptnID"), A(det, "TxnType"), A(det, "Amount"), A(det, "TxnBrID"), A(det, "TxnPrdID"), A(det, "TxnACNo"),
                        A(det, "TxnChqNo"), A(det, "ValueDt"), A(det, "BRDID"), det.OuterXml)
                Next
                For Each appr As XmlElement In nodeLdgr.SelectNodes(".//ApprRec")
                    DAComCon.FnExecute(strUnqID,
                        "INSERT INTO SAM_tLdgrAppr (PostRef, LdgrSlNo, AcctID, BrID, PrdID, OptnTypeID, OptnAmt, OverDueAmt, CDAmt, PendAmt) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                        strPostRef, intLdgr, A(appr, "AcctID"), A(appr, "BrID"), A(appr, "PrdID"), A(appr, "OptnTypeID"),
                        A(appr, "OptnAmt"), A(appr, "OverDueAmt"), A(appr, "CDAmt"), A(appr, "PendAmt"))
                Next
            Next

            Dim intFAS As Integer = 0
            For Each fas As XmlElement In xmlFAS.SelectNodes("//TransactionDetails")
                intFAS += 1
                DAComCon.FnExecute(strUnqID,
                    "INSERT INTO FAS_tTxnDetails (PostRef, SlNo, OprtngBrID, VchType, VchNo, PrdID, GLHeadID, AcctID, AcctBrID, ValDt, " &
                    "TxnType, DrAmt, CrAmt, CyID, Narration, InitFrom) VALUES " &
                    "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)",
                    strPostRef, intFAS, A(fas, "OprtngBrID"), A(fas, "VchType"), A(fas, "VchNo"), A(fas, "PrdID"), A(fas, "GLHeadID"),
                    A(fas, "AcctID"), A(fas, "AcctBrID"), A(fas, "ValDt"), A(fas, "TxnType"), A(fas, "DrAmt"), A(fas, "CrAmt"),
                    A(fas, "CyID"), A(fas, "Narration"), A(fas, "InitFrom"))
            Next

            For Each item As XmlElement In xmlItem.SelectNodes("//ITEMDET")
                DAComCon.FnExecute(strUnqID,
                    "INSERT INTO SAM_tItemDet (PostRef, BrID, BusnDt, CrtdBy, CrtdDt, FASTxnID, Amount) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                    strPostRef, A(item, "BrID"), A(item, "BusnDt"), A(item, "CrtdBy"), A(item, "CrtdDt"), A(item, "FASTxnID"), If(strAmount, ""))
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

    ' Attribute value, "" when absent.
    Private Function A(ByVal el As XmlElement, ByVal strName As String) As String
        Return el.GetAttribute(strName)
    End Function

    ' Next posting reference from sequence LDGRPOST of the branch, recorded as used.
    Private Function FnNextPostRef(ByVal strUnqID As String, ByVal strBrID As String) As String
        Dim objSeq As New DAComCon_SeqCreator
        Dim objthedll As New StrManip()
        Dim dsSeq As DataSet = objthedll.FnXMLToDS(objSeq.GetNextValue(strUnqID, "LDGRPOST", strBrID), "")
        Dim strValue As String = CStr(dsSeq.Tables(0).Rows(0)("Value"))
        Dim dsSet As DataSet = objthedll.FnXMLToDS(objSeq.SetNextValue(strUnqID, strValue, "LDGRPOST", "", strBrID), "")
        If dsSet.Tables.Count > 0 AndAlso dsSet.Tables(0).Columns.Contains("Changed") AndAlso CStr(dsSet.Tables(0).Rows(0)("Changed")) <> "0" Then
            strValue = CStr(dsSet.Tables(0).Rows(0)("Value"))
        End If
        Return strValue
    End Function
End Class
