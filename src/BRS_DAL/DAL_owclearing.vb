Imports TTDataAccess.FRW.TTDataAccess
Imports System.Text.RegularExpressions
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
                Dim strGenNum As String = FnColVal(strScrXml, "GenNum")
                Dim lstDtlID As List(Of String) = FnGridIDs(strScrXml, "ITEMDET", "OWClrDtlID")
                Dim intUpd As Integer = 0
                For Each strDtlID As String In lstDtlID
                    If strOprtn = "A" Then
                        intUpd += DAComCon.FnExecute(strUnqID,
                            "UPDATE BRS_tOWClrEntrydtl SET RtnStatus = 'R', ReturnDate = @p0, ReturnReason = @p1, ReturnCharge = @p2, " &
                            "LstApprvdBy = @p3, LstApprvdDt = @p4 WHERE OWClrDtlID = @p5 AND RtnStatus = 'M' AND GenNum = @p6",
                            FnColVal(strScrXml, "ReturnDate"), FnColVal(strScrXml, "ReturnReason"), FnColVal(strScrXml, "ReturnCharge"),
                            FnColVal(strScrXml, "LSTAPPRVDBY"), FnColVal(strScrXml, "LSTAPPRVDDT"), strDtlID, strGenNum)
                    Else
                        intUpd += DAComCon.FnExecute(strUnqID,
                            "UPDATE BRS_tOWClrEntrydtl SET RtnStatus = 'M', GenNum = @p0 WHERE OWClrDtlID = @p1 AND RtnStatus = 'N'",
                            strGenNum, strDtlID)
                    End If
                Next
                If lstDtlID.Count > 0 And intUpd = lstDtlID.Count Then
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

        ' The callers hand the screen XML with its nested grid unescaped (only &lt; and &gt; turned back),
        ' so it is not well-formed when the columns are attributes: values are found by pattern.

        ' A column of the screen's own tables, as attribute or element: "" when absent.
        Private Shared Function FnColVal(ByVal strXml As String, ByVal strCol As String) As String
            Dim m As Match = Regex.Match(strXml, "\s" & strCol & "\s*=\s*""([^""]*)""|<" & strCol & ">([^<]*)</" & strCol & ">")
            If Not m.Success Then Return ""
            Return Net.WebUtility.HtmlDecode(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
        End Function

        ' The values of one column over the rows of a nested grid table, attribute (quotes possibly
        ' still escaped) or element form.
        Private Shared Function FnGridIDs(ByVal strXml As String, ByVal strTable As String, ByVal strCol As String) As List(Of String)
            Dim lst As New List(Of String)
            For Each mRow As Match In Regex.Matches(strXml, "<" & strTable & "(\s[^>]*?)?(/>|>(.*?)</" & strTable & ">)", RegexOptions.Singleline)
                Dim m As Match = Regex.Match(mRow.Value, "\s" & strCol & "\s*=\s*(?:""|&quot;)(.*?)(?:""|&quot;)|<" & strCol & ">([^<]*)</" & strCol & ">")
                If m.Success Then lst.Add(Net.WebUtility.HtmlDecode(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)))
            Next
            Return lst
        End Function

    End Class
End Namespace
