' Builds ledger posting records inside DataSets for the bills deposit class: a header row plus one
' or more detail rows per instrument. The two opposite-ledger builders each add new HeaderLdgr and
' DetailLdgr tables to the caller's DataSet. They fill the single header row from the second row
' of one source table and the single detail row from the second row of the next, taking the amount
' from a shared charge field. The pre-close builder instead appends one more row to a DetailLdgr
' table that must already exist. All three read the current instrument from shared state (ds and
' the row indexes IntHdrCnt, i and j), and all three report failure by calling
' ProcFailedInstrNo(InstrNo) and returning False instead of throwing.
Imports TRBSTRSR.TermDepRnwl
Imports WELNONOFRW.SQLHelper
Imports System.Data
Imports TTSplMsgHndlng

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls


#Region "Global Headers"

#End Region

    ''' <summary>
    ''' Builds the commission opposite-ledger record in dsOppxml from dsComm and dblCommChrg,
    ''' returning True once every value is assigned. dsOppxml must not already hold a table named
    ''' HeaderLdgr or DetailLdgr, because Tables.Add raises DuplicateNameException for a repeated
    ''' name, and that lands in the Catch.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dr As DataRow
        Dim dc As DataColumnCollection
        Try
            ' The new table gets exactly one row, so every header assignment below passes row
            ' index 0.
            dsOppxml.Tables.Add("HeaderLdgr")
            dr = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)
            dc = dsOppxml.Tables("HeaderLdgr").Columns
            ' Rows(1) is the second row, not the first, so dsComm.Tables(0) needs at least two
            ' rows or an IndexOutOfRangeException sends control to the Catch.
            Dim drComm As DataRow = dsComm.Tables(0).Rows(1)
            With dc
                FnAssignToDS2(dsOppxml, "BrID", drComm("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drComm("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drComm("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drComm("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drComm("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drComm("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drComm("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drComm("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drComm("OprID"), 0)
                ' From here the header mixes source columns with values set by the caller
                ' (strBusnDt, strUsrID, strCrtdDt) and fixed values such as status "I" and
                ' currency "INR".
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' HdrUnqID is fixed at 1, matching the one header row built at index 0.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drComm("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drComm("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drComm("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drComm("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drComm("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With
            ' Detail values go through FnAssignToDS3 with an extra argument of 1 and row 0, while
            ' header values went through FnAssignToDS2 with row 0 alone.
            dsOppxml.Tables.Add("DetailLdgr")
            dr = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)
            dc = dsOppxml.Tables("DetailLdgr").Columns
            ' drComm is reused for the second source table, again reading its second row (index
            ' 1).
            drComm = dsComm.Tables(1).Rows(1)
            With dc
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drComm("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drComm("OptnTypeID"), 1, 0)
                ' Option name and ID come from the source's GLHeadName and GLHeadID columns, not
                ' from columns named OptnName or OptnID.
                FnAssignToDS3(dsOppxml, "OptnName", drComm("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drComm("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drComm("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drComm("SetlmntOptnName"), 1, 0)
                ' The amount is the shared dblCommChrg value, not a column of dsComm, so it must
                ' be set before this call.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drComm("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drComm("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drComm("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drComm("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drComm("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drComm("TxnACNo"), 1, 0)
                ' Instrument details come from ds.Tables(0) at row IntHdrCnt, so IntHdrCnt must
                ' point at the instrument being processed. TxnChqDt and RealisedDt both take
                ' InstrStatDt.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                ' ValueDt and AvailDt both use strInputDate.
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drComm("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drComm("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drComm("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drComm("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drComm("Ldgr"), 1, 0)
                ' BRDID is copied only here; the outward charge builder below leaves it unset.
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drComm("TxnType"), 1, 0)
            End With
            Return True
        Catch ex As Exception
            ' The tables added before the failure stay in dsOppxml with no rollback, so calling
            ' again with the same DataSet fails on the duplicate table name.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same shape and preconditions as FnFormOppCommLdgr, but the rows come from dsOBChrg and the
    ''' amount from dblOBChrg, and the detail row has no BRDID.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dr As DataRow
        Dim dc As DataColumnCollection
        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            dr = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)
            dc = dsOppxml.Tables("HeaderLdgr").Columns
            ' Again the second row (index 1) of the first source table, so dsOBChrg.Tables(0)
            ' needs at least two rows.
            Dim drChrg As DataRow = dsOBChrg.Tables(0).Rows(1)

            With dc
                FnAssignToDS2(dsOppxml, "BrID", drChrg("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drChrg("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drChrg("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drChrg("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drChrg("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drChrg("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drChrg("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drChrg("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drChrg("OprID"), 0)
                ' The header constants and caller-set dates and user match the commission header
                ' exactly.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drChrg("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drChrg("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drChrg("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drChrg("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drChrg("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)

            End With
            dsOppxml.Tables.Add("DetailLdgr")
            dr = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)
            dc = dsOppxml.Tables("DetailLdgr").Columns

            ' The detail source is the second row of dsOBChrg.Tables(1).
            drChrg = dsOBChrg.Tables(1).Rows(1)
            With dc
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drChrg("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drChrg("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drChrg("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drChrg("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drChrg("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drChrg("SetlmntOptnName"), 1, 0)
                ' The amount comes from the shared dblOBChrg field.
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drChrg("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drChrg("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drChrg("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drChrg("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drChrg("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drChrg("TxnACNo"), 1, 0)
                ' Instrument fields are taken from ds.Tables(0) at row IntHdrCnt, as in the
                ' commission builder.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drChrg("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drChrg("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drChrg("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drChrg("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drChrg("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drChrg("TxnType"), 1, 0)
            End With
            Return True
        Catch ex As Exception
            ' As above, any tables already added remain in dsOppxml after a failure.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one pre-close charge detail row to the DetailLdgr table in dsxml, taking the GL head
    ''' and overdue amount from drPC. It creates no tables, so it must run after DetailLdgr exists.
    ''' Otherwise Tables("DetailLdgr") returns Nothing, and the NullReferenceException that follows
    ''' is caught.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, _
                                           ByVal drPC As DataRow) As Boolean
        Dim dc As DataColumnCollection
        Dim dr As DataRow
        Try
            Dim IntRowcnt As Integer
            ' The count read before Add equals the new row's index. With 2 rows present, IntRowcnt
            ' is 2 and the added row is Rows(2). Reading the count after Add would point one past
            ' the new row.
            IntRowcnt = dsxml.Tables("DetailLdgr").Rows.Count
            dr = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(dr)
            dc = dsxml.Tables("DetailLdgr").Columns
            With dc
                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, IntRowcnt)
                ' TxnType comes from drPC's GLHeadIDCD column rather than a TxnType column.
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, IntRowcnt)
                ' TxnIDSubSlNo is left empty here, where the opposite-ledger builders use 1.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, IntRowcnt)
                ' The settlement ID and name come from shared fields, so the caller must set them
                ' first.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, IntRowcnt)
                ' The amount is drPC's OverDueAmt.
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, IntRowcnt)
                ' strInsGrpID fills both FASTxnID and MnLdgrInsGrpID, and strTxnID supplies TxnID.
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, IntRowcnt)
                ' The contra operation and account fields come from dsnew.Tables(0).Rows(j), so
                ' the caller's j selects the linked account row.
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1, IntRowcnt)
                ' Instrument fields use ds row i, not IntHdrCnt as in the opposite-ledger
                ' builders, so i must index the current instrument.
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, IntRowcnt)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "Narration", " ", 1, IntRowcnt)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1, IntRowcnt)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1, IntRowcnt)
                ' HdrUnqID and InsGrpSlNo are fixed at 1, MnLdgrInsGrpSlNo at 0 and Ldgr at "LON",
                ' whatever drPC holds.
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, IntRowcnt)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, IntRowcnt)
            End With
            Return True
        Catch ex As Exception
            ' The failure is reported against InstrNo, not drPC. The row added above stays in
            ' DetailLdgr, filled only up to the point of failure.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
