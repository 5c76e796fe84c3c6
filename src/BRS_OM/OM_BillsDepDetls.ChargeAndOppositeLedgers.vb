' Builds the ledger DataSets for posting an other-bank charge on a BRS instrument: a HeaderLdgr
' and DetailLdgr for the charge side, then a matching pair for the opposite side. FnFormOBChrgLdgr
' asks the data layer to frame the commission entry and copies the returned rows into dsxml.
' FnFormOppHeaderLdgr and FnFormOppDetailLedger fill dsOppxml from class state, the dsnew row j,
' the ds instrument row and a GL head lookup. The opposite header reads the TxnBrID of dsxml's
' detail row, and the opposite detail reads the OprID of the opposite header, so the three must
' run in that order. Each failure, thrown or not, reports InstrNo through ProcFailedInstrNo and
' returns False rather than raising.
Imports WELNONO.DAL_BRS.DAL_BRSPosting
Imports WELNONOFRW.FRW.TTDeveloper
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
#Region "Variables"
#End Region
    ''' <summary>
    ''' Fills dsxml with the charge-side header and detail from the framed commission entry; returns
    ''' True only when both were written.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Dim HeaderDtRow, DetailDtRow As DataRow
        Dim headerDtColumns, DetailDtColumns As DataColumnCollection
        Dim GlBrCD As String
        Try
            ' Tables.Add throws if dsxml already has a HeaderLdgr table, so a fresh DataSet is
            ' needed; that exception lands in the Catch and counts as a failed instrument.
            dsxml.Tables.Add("HeaderLdgr")
            HeaderDtRow = dsxml.Tables("HeaderLdgr").NewRow()
            ' One empty row is added first so the header has a row to receive the values assigned
            ' below.
            dsxml.Tables("HeaderLdgr").Rows.Add(HeaderDtRow)
            headerDtColumns = dsxml.Tables("HeaderLdgr").Columns
            ' The branch passed to the framing call comes from row j of dsnew, as the contra
            ' ledger reads.
            GlBrCD = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")

            ' The framing call gets the commission amount dblCommChrg and the code "BRSOthBnkCom",
            ' and returns XML.
            strxml = objdal1.FnFrameBRSComm(strunqid, GlBrCD, strTxnPrdID, dblCommChrg, strBusnDt, strUsrID, "BRSOthBnkCom", strInsGrpID)

            ' The XML becomes a DataSet: its table 0 supplies the header fields and its table 1
            ' the detail fields below.
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")
            If dsOBChrg.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppOBChrgLdgr reads;
                ' fewer rows, like no table at all, count as a failure.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    ' Row 0 of the framed header table supplies the header fields.
                    DetailDtRow = dsOBChrg.Tables(0).Rows(0)
                    With headerDtColumns
                        FnAssignToDS2(dsxml, "BrID", DetailDtRow("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", DetailDtRow("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", DetailDtRow("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", DetailDtRow("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", DetailDtRow("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", DetailDtRow("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", DetailDtRow("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", DetailDtRow("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", DetailDtRow("OprID"), 0)
                        ' From here the values come from class state or constants, not from the
                        ' framed row. This side gets HdrUnqID 1 and Approve "0", while
                        ' FnFormOppHeaderLdgr writes HdrUnqID 2 and Approve "Y".
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", DetailDtRow("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", DetailDtRow("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", DetailDtRow("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", DetailDtRow("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", DetailDtRow("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        ' The RVersion and Sun reversal fields start blank on a new entry.
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    '''''Detail Ledger
                    dsxml.Tables.Add("DetailLdgr")
                    ' The detail table is built the same way, with one empty row.
                    DetailDtRow = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(DetailDtRow)
                    DetailDtColumns = dsxml.Tables("DetailLdgr").Columns
                    ' DetailDtRow is reused to point at row 0 of the framed table 1. A missing
                    ' table 1 throws here and is handled by the Catch.
                    DetailDtRow = dsOBChrg.Tables(1).Rows(0)
                    With DetailDtColumns
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", DetailDtRow("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", DetailDtRow("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        ' OptnID is filled from the framed GLHeadID column, and OptnName is left
                        ' blank.
                        FnAssignToDS3(dsxml, "OptnID", DetailDtRow("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", DetailDtRow("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", DetailDtRow("SetlmntOptnName"), 1, 0)
                        ' Amount is dblOBChrg, not the dblCommChrg passed to the framing call.
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", DetailDtRow("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", DetailDtRow("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", DetailDtRow("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", DetailDtRow("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", DetailDtRow("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", DetailDtRow("TxnACNo"), 1, 0)
                        ' The instrument fields come from ds row IntHdrCnt, whereas
                        ' FnFormOppDetailLedger reads ds row i.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Both ValueDt and AvailDt take strInputDate here; the opposite detail
                        ' takes ValueDt from InstrStatDt.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", DetailDtRow("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", DetailDtRow("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", DetailDtRow("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", DetailDtRow("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", DetailDtRow("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", DetailDtRow("TxnType"), 1, 0)
                    End With
                    Return True
                Else
                    ' The framed entry has a table but no second row.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' The framed XML produced no tables.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills dsOppxml's HeaderLdgr for the opposite side, mostly from class state rather than
    ''' framed data.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim HeaderDtColumns As DataColumnCollection
        Dim BHeaderDtRow As DataRow

        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            BHeaderDtRow = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(BHeaderDtRow)
            HeaderDtColumns = dsOppxml.Tables("HeaderLdgr").Columns
            With HeaderDtColumns
                ' This reads the class-level dsxml, so its DetailLdgr must already hold a row;
                ' otherwise the lookup throws and the method returns False.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                ' OprBrID uses the same dsnew column as the branch passed to the framing call.
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID, InsGrpID and MnLdgrInsGrpID below all take strInsGrpID, which ties
                ' this header to the charge-side group.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                ' Approve is "Y" and HdrUnqID is 2 on this side.
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
                ' FrmIDH, Ldgr and TxnSrc are fixed values on this side rather than copied from a
                ' framed row.
                FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", "M", 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills dsOppxml's DetailLdgr from the first GL head row that FnGetGLHeadDetl returns for the
    ''' opposite header's OprID.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Dim DetailDtColumns As DataColumnCollection
        Dim BDetailDtRow As DataRow
        Dim dsGLHead As New DataSet
        ' k is never assigned, so it stays 0 and only the first GL head row is used.
        Dim k As Integer
        ' bflag is set only once every detail field has been written, and it decides the result.
        Dim bflag As Boolean
        Try
            ' As with the header, a DetailLdgr table already in dsOppxml makes Tables.Add throw.
            dsOppxml.Tables.Add("DetailLdgr")
            BDetailDtRow = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(BDetailDtRow)
            DetailDtColumns = dsOppxml.Tables("DetailLdgr").Columns
            ' The lookup is keyed by the OprID in dsOppxml's HeaderLdgr, so FnFormOppHeaderLdgr
            ' must run first.
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), "BCHK", strTxnPrdID)
            ' In this code "-1" in StrRet(0) marks success, and StrRet(1) carries the GL head XML.
            ' Any other status is a failure.
            If StrRet(0) = "-1" Then
                dsGLHead = objthedll.FnXMLToDS(StrRet(1), "")
                ' With zero GL head rows nothing is written and bflag stays False, so the
                ' instrument fails.
                If dsGLHead.Tables(0).Rows.Count > 0 Then
                    ' InsGrpSlNo is class state and grows by one for each detail that reaches this
                    ' point. For example, 3 becomes 4 and 4 is written. It is advanced before the
                    ' assignments, so an exception below still leaves it advanced.
                    InsGrpSlNo = InsGrpSlNo + 1
                    With DetailDtColumns
                        ' TxnIDSubSlNo is the row count of dsxml's DetailLdgr. When that holds
                        ' only the one row FnFormOBChrgLdgr adds, this is 1.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        FnAssignToDS2(dsOppxml, "OptnType", dsGLHead.Tables(0).Rows(k)("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsGLHead.Tables(0).Rows(k)("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsGLHead.Tables(0).Rows(k)("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsGLHead.Tables(0).Rows(k)("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsGLHead.Tables(0).Rows(k)("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(k)("SetlmntOptnName"), 1)
                        ' The amount posted here is dblAcctRealzAmt, not the charge amount used on
                        ' the charge side.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        ' ContraOprtnID, TxnBrID, TxnPrdID and TxnACNo come from dsnew row j, the
                        ' same link row that the header used.
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1)
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i)("BRDID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        ' HdrUnqID is 1 here, while the header this detail belongs to carries 2.
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", "0", 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' TxnType comes from the GL head's GlHeadIdCD.
                        FnAssignToDS2(dsOppxml, "TxnType", dsGLHead.Tables(0).Rows(k)("GlHeadIdCD"), 1)
                        bflag = True
                    End With
                End If
                If bflag Then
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
