' Builds the ledger data for one bills-deposit instrument as "HeaderLdgr" and "DetailLdgr" tables
' added to a caller's DataSet. Values come from class-level state: row j of dsnew (the account
' link), row IntHdrCnt of ds (the instrument), and strings such as strTxnID, strInsGrpID,
' strBusnDt and strUsrID. FnFormHeaderLdgr adds only HeaderLdgr and FnFormDetailLdgr adds only
' DetailLdgr, so run together on one DataSet they give a header with its detail rows.
' FnFormCommLdgr adds both tables itself for a commission charge, so it needs a DataSet that holds
' neither. Every function returns True or False and reports InstrNo through ProcFailedInstrNo when
' it fails, rather than throwing.
Imports System.Data.SqlClient


Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
   
    'FnFormHeaderLdgr Function Form Header Ledger XML
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            ' DataTableCollection.Add throws DuplicateNameException if dsxml already has
            ' HeaderLdgr; the Catch turns that into False.
            dsxml.Tables.Add("HeaderLdgr")
            Dim drHdr As DataRow
            ' Exactly one header row is made here; the assignments below fill it through dsxml
            ' rather than through drHdr.
            drHdr = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(drHdr)

            Dim dcHdr As DataColumnCollection
            dcHdr = dsxml.Tables("HeaderLdgr").Columns
            With dcHdr
                ' Account-side values come from row j of dsnew, and BrID and OprBrID both take the
                ' same link branch. The 0 argument matches HeaderLdgr's index when it is the first
                ' table in dsxml.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both take strInsGrpID.
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                ' These are fixed flags: status "I", currency "INR", Approve "Y", and Reject and
                ' SendToEdit "N".
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' HdrUnqID 1 here pairs with HdrUnqID 2 on each row FnFormDetailLdgr writes.
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 0)
                FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "RVersion", "", 0)
                FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsxml, "SunReversed", "", 0)
            End With
            Return True
        Catch ex As Exception
            ' Any exception, such as a duplicate table or a missing dsnew column, records InstrNo
            ' and yields False, so nothing propagates to the caller.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one DetailLdgr row for each positive amount in an overdue lookup for the account in
    ''' dsnew row j. If StrApprXML is not empty it is used as that lookup directly; if it is empty,
    ''' the lookup is fetched through objdal1. Returns True only if at least one row was written.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        Try
            Dim dsOverdueLkUp, dsGLHead As New DataSet
            Dim arr(2) As String
            Dim AmtODNew As Double
            Dim strGLHeadName As String
            Dim strGLHeadID As String
            Dim OprtnId As String
            Dim dblNetRealzAmt As Double
            Dim strOptnTypeID, strOptnType As String
            Dim strODXml As String
            Dim strTxnType As String
            Dim intODGrido As Integer = 0

            ' The class-level serial is incremented on entry, before any check. It therefore rises
            ' on every call, failing ones included, and all rows from one call share the new
            ' value.
            InsGrpSlNo = InsGrpSlNo + 1
            ' This net amount feeds the lookup. For example, dblAcctRealzAmt 10000 less
            ' dblPreClose 2500 gives 7500.
            dblNetRealzAmt = dblAcctRealzAmt - dblPreClose
            arr = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
            ' Only a first element of "-1" goes on, and arr(1) then carries the GL-head XML. Any
            ' other result fails the instrument before DetailLdgr is added.
            If arr(0) = "-1" Then
                dsGLHead = objthedll.FnXMLToDS(arr(1), "")
                ' These class-level fields are overwritten from the first GL-head row. An empty
                ' table throws here and ends in the Catch.
                SetlmntID = dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnID")
                SetlmntOptnName = dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnName")

                ' DetailLdgr is added only on this path; if dsxml already holds a table by that
                ' name, the add throws.
                dsxml.Tables.Add("DetailLdgr")

                If StrApprXML = "" Then
                    ' The lookup is keyed by account, product, link branch, net amount, operation
                    ' ID, business date, the instrument's status date and operation type.
                    strODXml = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblNetRealzAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                    dsOverdueLkUp = objthedll.FnXMLToDS(strODXml, "")
                Else
                    dsOverdueLkUp = objthedll.FnXMLToDS(StrApprXML, "")
                End If

                For i As Integer = 0 To dsOverdueLkUp.Tables(0).Rows.Count - 1
                    AmtODNew = dsOverdueLkUp.Tables(0).Rows(i).Item("OptnAmt")
                    ' Zero or negative amounts produce no row and leave intODGrido unchanged.
                    If AmtODNew <= 0 Then Continue For
                    strOptnTypeID = dsOverdueLkUp.Tables(0).Rows(i).Item("OptnTypeID")
                    strOptnType = dsOverdueLkUp.Tables(0).Rows(i).Item("OptnType")
                    strGLHeadName = dsOverdueLkUp.Tables(0).Rows(i).Item("GLHeadName")
                    strGLHeadID = dsOverdueLkUp.Tables(0).Rows(i).Item("GLHeadID")
                    strTxnType = dsOverdueLkUp.Tables(0).Rows(i).Item("GLHeadIDCD")
                    OprtnId = dsnew.Tables(0).Rows(j).Item("OprtnId")
                    Dim drDetl As DataRow
                    drDetl = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(drDetl)
                    Dim dcDetl As DataColumnCollection
                    dcDetl = dsxml.Tables("DetailLdgr").Columns
                    With dcDetl
                        ' TxnIDSubSlNo is the row count after the add, so it runs 1, 2, 3 over the
                        ' written rows while intODGrido runs 0, 1, 2. For example, amounts 500, 0
                        ' and 200 give rows at index 0 and 1 with sub numbers 1 and 2. The 1
                        ' argument matches DetailLdgr's index when HeaderLdgr was added first.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, intODGrido)
                        FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, intODGrido)
                        FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, intODGrido)
                        FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, intODGrido)
                        FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, intODGrido)
                        FnAssignToDS3(dsxml, "SetlmntID", dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "Amount", AmtODNew, 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intODGrido)
                        FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intODGrido)
                        FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, intODGrido)
                        ' Cheque details come from instrument row IntHdrCnt of ds, and its status
                        ' date serves as cheque, value and realised date.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intODGrido)
                        FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intODGrido)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, intODGrido)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intODGrido)
                        ' The value 2 here pairs with the header's HdrUnqID of 1.
                        FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, intODGrido)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, intODGrido)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, intODGrido)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intODGrido)
                        FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, intODGrido)
                        FnAssignToDS3(dsxml, "TxnType", strTxnType, 1, intODGrido)
                    End With

                    intODGrido = intODGrido + 1
                Next
                ' A lookup with no positive amount fails the instrument, even though DetailLdgr is
                ' already in dsxml.
                If intODGrido > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    'FnFormCommLdgr Function Form Commission Ledger XML
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        ' Builds a one-row header and a one-row detail for the commission dblCommChrg from the XML
        ' returned by FnFrameBRSComm rather than from dsnew. Returns True once both rows are
        ' filled.
        Try
            ' This function adds HeaderLdgr and later DetailLdgr, so dsxml must hold neither. If a
            ' later step fails, HeaderLdgr stays in dsxml.
            dsxml.Tables.Add("HeaderLdgr")
            Dim drHdr As DataRow
            Dim drNewHdr As DataRow
            drHdr = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(drHdr)
            Dim dcHdr As DataColumnCollection
            dcHdr = dsxml.Tables("HeaderLdgr").Columns

            Dim ProductId, BrnchId, TransactionId As String
            ' The branch comes from row j of dsnew, the current account row.
            BrnchId = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            ProductId = strTxnPrdID
            ' The fixed "BRSComm" is passed as the transaction ID to the framing call.
            TransactionId = "BRSComm"
            ' The result lands in the class-level strxml and dsComm, so both still hold this
            ' commission data after the call returns.
            strxml = objdal1.FnFrameBRSComm(strunqid, BrnchId, ProductId, dblCommChrg, strBusnDt, strUsrID, TransactionId, strInsGrpID)

            dsComm = objthedll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppCommLdgr reads;
                ' fewer rows, like no table at all, count as a failure.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    ' Header values come mostly from framed row 0; only the dates, user, status
                    ' flags and currency are set locally.
                    drNewHdr = dsComm.Tables(0).Rows(0)
                    With dcHdr
                        FnAssignToDS2(dsxml, "BrID", drNewHdr.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drNewHdr.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drNewHdr.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drNewHdr.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drNewHdr.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drNewHdr.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drNewHdr.Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", drNewHdr.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", drNewHdr.Item("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' Approve is "0" here, while FnFormHeaderLdgr writes "Y".
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drNewHdr.Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drNewHdr.Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drNewHdr.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drNewHdr.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drNewHdr.Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With
                    dsxml.Tables.Add("DetailLdgr")
                    Dim drDetl As DataRow
                    drDetl = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(drDetl)
                    Dim dcDetl As DataColumnCollection
                    dcDetl = dsxml.Tables("DetailLdgr").Columns
                    ' drNewHdr is reused for row 0 of the second table in dsComm. Without a second
                    ' table this lookup throws, and the Catch returns False.
                    drNewHdr = dsComm.Tables(1).Rows(0)
                    With dcDetl
                        ' With a single detail row, the sub serial is fixed at 1 and the row index
                        ' at 0.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drNewHdr.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drNewHdr.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", drNewHdr.Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drNewHdr.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drNewHdr.Item("SetlmntOptnName"), 1, 0)
                        ' The amount is the commission charge passed to the framing call, not a
                        ' value read back from dsComm.
                        FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drNewHdr.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drNewHdr.Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drNewHdr.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drNewHdr.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drNewHdr.Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drNewHdr.Item("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Unlike FnFormDetailLdgr, the value date here is strInputDate rather than
                        ' the instrument's status date.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drNewHdr.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drNewHdr.Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drNewHdr.Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drNewHdr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drNewHdr.Item("Ldgr"), 1, 0)
                        ' BRDID from the instrument row is set only on this commission detail.
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drNewHdr.Item("TxnType"), 1, 0)
                    End With
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
