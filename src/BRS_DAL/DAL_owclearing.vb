Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace BRS_DAL
    ''' <summary>
    ''' Data access of the outward clearing return screen (OM_owclearing) on BRS_tOWClrEntryHdr,
    ''' BRS_tOWClrEntrydtl, SAM_tPDC and SAM_tGeneral.
    ''' </summary>
    Public Class DAL_owclearing

        Private objTTDepr As New StrManip

        Public Property ScrXmlSchema As String

        ' The lodged cheques (status N) of a clearing type lodged on a date. Instrument, bank and amount
        ' narrow the list when given. Column 0 (Sel) is the selection flag the grid sends back as "Y".
        Private Const SQL_RETNMARKING As String =
            "SELECT 'N' AS Sel, d.OWClrDtlID, p.InstrNo, COALESCE(p.ChequeDt,'') AS ChequeDt, COALESCE(p.BnkID,'') AS BnkID, " &
            "d.TxnAmount, d.BrID, COALESCE(d.BRSAcctId,'') AS BRSAcctId " &
            "FROM BRS_tOWClrEntrydtl d JOIN BRS_tOWClrEntryHdr h ON h.OWClrID = d.OWClrID " &
            "JOIN SAM_tGeneral g ON g.GenID = h.GenID JOIN SAM_tPDC p ON p.PDCID = d.PDCID " &
            "WHERE h.Lodgementdate = @p0 AND g.Descr = @p1 AND d.RtnStatus = 'N' " &
            "AND (@p2 = '' OR p.InstrNo = @p2) AND (@p3 = '' OR p.BnkID = @p3) " &
            "AND (@p4 = '' OR CAST(d.TxnAmount AS REAL) = CAST(@p4 AS REAL)) ORDER BY d.OWClrDtlID"

        Private Const SQL_VIEW_FROM As String =
            " FROM BRS_tOWClrEntrydtl d JOIN BRS_tOWClrEntryHdr h ON h.OWClrID = d.OWClrID " &
            "JOIN SAM_tGeneral g ON g.GenID = h.GenID JOIN SAM_tPDC p ON p.PDCID = d.PDCID " &
            "WHERE d.BrID = @p0 AND d.BRSPrdID = @p1 AND d.BRSAcctId = @p2 AND h.Lodgementdate BETWEEN @p3 AND @p4"

        ''' <summary>
        ''' BTNfilter: the lodged cheques matching lodgement date, clearing type (SAM_tGeneral.Descr),
        ''' instrument number, bank and amount; the last three match anything when empty.
        ''' </summary>
        Public Function FnBRS_sRetnMarking(ByVal strUnqID As String, ByVal strLodgementDt As String, ByVal strClrType As String,
                                           ByVal strInstrNo As String, ByVal strBnkID As String, ByVal strTxnAmount As String) As DataSet
            Try
                Return DAComCon.FnGetDS(strUnqID, SQL_RETNMARKING, strLodgementDt, strClrType, strInstrNo, strBnkID, strTxnAmount)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Applies the return marking of the grid rows (ITEMDET in TBLCONTROL.DataGrid1, unescaped in
        ''' strScrXml). "MC" marks lodged cheques as waiting for approval under TBLCONTROL.GenNum; "A"
        ''' applies the return (date and reason of BRS_tOWClrEntrydtl, TBLCONTROL.ReturnCharge, the
        ''' approver in LSTAPPRVDBY/LSTAPPRVDDT) to the cheques marked under that GenNum.
        ''' "-1" when every grid row was updated, "0" otherwise.
        ''' </summary>
        Public Function FnBRS_sRetMark_Upd(ByVal strUnqID As String, ByVal strScrXml As String, ByVal strOprtn As String) As String()
            Try
                Dim strRet(2) As String
                Dim xDoc As New XmlDocument
                xDoc.LoadXml(strScrXml)
                Dim strGenNum As String = FnNodeVal(xDoc, "TBLCONTROL", "GenNum")
                Dim xRows As XmlNodeList = xDoc.SelectNodes("//ITEMDET")
                Dim intUpd As Integer = 0
                For Each xRow As XmlNode In xRows
                    Dim strDtlID As String = FnItemVal(xRow, "OWClrDtlID")
                    If strOprtn = "A" Then
                        intUpd += DAComCon.FnExecute(strUnqID,
                            "UPDATE BRS_tOWClrEntrydtl SET RtnStatus = 'R', ReturnDate = @p0, ReturnReason = @p1, ReturnCharge = @p2, " &
                            "LstApprvdBy = @p3, LstApprvdDt = @p4 WHERE OWClrDtlID = @p5 AND RtnStatus = 'M' AND GenNum = @p6",
                            FnNodeVal(xDoc, "BRS_tOWClrEntrydtl", "ReturnDate"), FnNodeVal(xDoc, "BRS_tOWClrEntrydtl", "ReturnReason"),
                            FnNodeVal(xDoc, "TBLCONTROL", "ReturnCharge"), FnNodeVal(xDoc, "", "LSTAPPRVDBY"),
                            FnNodeVal(xDoc, "", "LSTAPPRVDDT"), strDtlID, strGenNum)
                    Else
                        intUpd += DAComCon.FnExecute(strUnqID,
                            "UPDATE BRS_tOWClrEntrydtl SET RtnStatus = 'M', GenNum = @p0 WHERE OWClrDtlID = @p1 AND RtnStatus = 'N'",
                            strGenNum, strDtlID)
                    End If
                Next
                If xRows.Count > 0 And intUpd = xRows.Count Then
                    strRet(0) = "-1"
                Else
                    strRet(0) = "0"
                End If
                strRet(1) = CStr(intUpd)
                Return strRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetch V: the clearing cheques of a branch, product and account lodged between two dates.
        ''' Element 1 holds three tables: the cheques (BRDID is the detail id), their cheque details
        ''' keyed by BRDID_BRS_tInstrAcctLink, and the BRDID list. "-1" when there are cheques, "0"
        ''' when none.
        ''' </summary>
        Public Function FnBRS_sSelBillsPayView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String,
                                               ByVal strAcctID As String, ByVal strFrmDt As String, ByVal strToDt As String) As String()
            Try
                Dim strRet(2) As String
                Dim strSql As String =
                    "SELECT d.OWClrDtlID AS BRDID, d.BrID, d.BRSPrdID, d.BRSAcctId, h.Lodgementdate, g.Descr, d.TxnAmount, d.RtnStatus, " &
                    "COALESCE(d.ReturnDate,'') AS ReturnDate, COALESCE(d.ReturnReason,'') AS ReturnReason, " &
                    "COALESCE(d.ReturnCharge,'') AS ReturnCharge" & SQL_VIEW_FROM & " ORDER BY d.OWClrDtlID;" &
                    "SELECT d.OWClrDtlID AS BRDID_BRS_tInstrAcctLink, p.InstrNo, COALESCE(p.ChequeDt,'') AS ChequeDt, " &
                    "COALESCE(p.BnkID,'') AS BnkID, COALESCE(p.Amount,'') AS Amount" & SQL_VIEW_FROM & " ORDER BY d.OWClrDtlID;" &
                    "SELECT d.OWClrDtlID AS BRDID" & SQL_VIEW_FROM & " ORDER BY d.OWClrDtlID"
                Dim ds As DataSet = DAComCon.FnGetDS(strUnqID, strSql, strBrID, strPrdID, strAcctID, strFrmDt, strToDt)
                If ds.Tables(0).Rows.Count > 0 Then
                    strRet(0) = "-1"
                Else
                    strRet(0) = "0"
                End If
                strRet(1) = objTTDepr.FnDSToXML(ds)
                Return strRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ' A column of a table of the screen XML (child element or attribute); strTable "" finds the
        ' column element in any table. "" when absent.
        Private Function FnNodeVal(ByVal xDoc As XmlDocument, ByVal strTable As String, ByVal strCol As String) As String
            If strTable = "" Then
                Dim xCol As XmlNode = xDoc.SelectSingleNode("//" & strCol)
                Return If(xCol Is Nothing, "", xCol.InnerText)
            End If
            Dim xNode As XmlNode = xDoc.SelectSingleNode("//" & strTable)
            Return If(xNode Is Nothing, "", FnItemVal(xNode, strCol))
        End Function

        Private Function FnItemVal(ByVal xNode As XmlNode, ByVal strCol As String) As String
            If xNode.Attributes IsNot Nothing AndAlso xNode.Attributes(strCol) IsNot Nothing Then Return xNode.Attributes(strCol).Value
            Dim xChild As XmlNode = xNode.SelectSingleNode(strCol)
            If xChild IsNot Nothing Then Return xChild.InnerText
            Return ""
        End Function

    End Class
End Namespace
