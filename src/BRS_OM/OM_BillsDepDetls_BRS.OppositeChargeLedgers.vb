' Builds opposite-leg ledger entries for a bill instrument as rows in a DataSet with HeaderLdgr
' and DetailLdgr tables. FnFormOppCommLdgr and FnFormOppOBChrgLdgr each add both tables to the
' passed DataSet. Each fills one header row from row 1 of table 0 and one detail row from row 1 of
' table 1 of dsComm or dsOBChrg, with the amount from dblCommChrg or dblOBChrg.
' FnFormPreCloseChrgDet appends one more row to a DetailLdgr table that must already exist. All
' three read class state such as ds, the dates and the user ID, and signal failure only by
' returning False after calling ProcFailedInstrNo.
Imports DAL_BRS
Imports WELNONO.WELNONOFRW
Imports WELNONO.WELNONO
Imports BL_BRS.BL_BatchMaint_BRS

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS




    ''' <summary>
    ''' Fills dsOppxml with a HeaderLdgr and a DetailLdgr table, each holding one row for the
    ''' commission charge. dsOppxml must not already contain tables with those names, because
    ''' DataTableCollection.Add throws on a duplicate name. So the same DataSet cannot be passed
    ''' both here and to FnFormOppOBChrgLdgr. The Catch turns any exception into False, leaving in
    ''' dsOppxml whatever tables were already added.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean

        Dim dcLdgr As DataColumnCollection
        Dim drLdgr As DataRow
        Dim drOppComm As DataRow
        Dim strTableNames(2) As String
        Dim strSetlmntID As String
        Dim strSetlmntOptnName As String
        Dim type As Type

        Try
            ' The row is added before any FnAssignToDS2 call, and the trailing 0 passed below
            ' matches the index of this, the table's only row.
            dsOppxml.Tables().Add("HeaderLdgr")
            drLdgr = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drLdgr)
            dcLdgr = dsOppxml.Tables("HeaderLdgr").Columns()

            ' Rows(1) is the second row, not the first. dsComm.Tables(0) needs at least two rows,
            ' or this throws and the method returns False.
            drOppComm = dsComm.Tables(0).Rows(1)

            With dcLdgr

                ' Each value is converted with CStr, which throws on a DBNull column, so a null in
                ' any source column read here also ends in the Catch.
                FnAssignToDS2(dsOppxml, "BrID", CStr(drOppComm("BrID")), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CStr(drOppComm("PrdID")), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CStr(drOppComm("AcctID")), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CStr(drOppComm("OprBrID")), 0)
                FnAssignToDS2(dsOppxml, "TxnID", CStr(drOppComm("TxnID")), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CStr(drOppComm("FASTxnID")), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CStr(drOppComm("InsGrpID")), 0)
                FnAssignToDS2(dsOppxml, "OprType", CStr(drOppComm("OprType")), 0)
                FnAssignToDS2(dsOppxml, "OprID", CStr(drOppComm("OprID")), 0)
                ' The business date, approval and creation stamps come from class state
                ' (strBusnDt, strCrtdDt, strUsrID), not from the source row, so they must be set
                ' before this method runs.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' HdrUnqID is fixed at 1 in the header, while the detail row copies HdrUnqID from
                ' dsComm's second table, so the two agree only when that column holds 1.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CStr(drOppComm("MnLdgrInsGrpID")), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppComm("MnLdgrInsGrpSlNo")), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CStr(drOppComm("FrmIDH")), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", CStr(drOppComm("Ldgr")), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CStr(drOppComm("TxnSrc")), 0) 'Changes for DX
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables().Add("DetailLdgr")
            drLdgr = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drLdgr)
            dcLdgr = dsOppxml.Tables("DetailLdgr").Columns()

            ' Detail values come from row 1 of dsComm's second table, again its second row, so
            ' that table also needs two rows.
            drOppComm = dsComm.Tables(1).Rows(1)

            With dcLdgr

                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", CStr(drOppComm("OptnType")), 1, 0) ''Changes for DX
                FnAssignToDS3(dsOppxml, "OptnTypeID", CStr(drOppComm("OptnTypeID")), 1, 0) ''Changes for DX
                FnAssignToDS3(dsOppxml, "OptnName", CStr(drOppComm("GLHeadName")), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", CStr(drOppComm("GLHeadID")), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", CStr(drOppComm("SetlmntID")), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", CStr(drOppComm("SetlmntOptnName")), 1, 0)
                ' The amount is the class-level dblCommChrg rather than a column of the source
                ' row, so the caller must compute it before building the ledger.
                FnAssignToDS3(dsOppxml, "Amount", CStr(dblCommChrg), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", CStr(drOppComm("TxnID")), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", CStr(drOppComm("FASTxnID")), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", CStr(drOppComm("ContraOprtnID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", CStr(drOppComm("TxnBrID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", CStr(drOppComm("TxnPrdID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", CStr(drOppComm("TxnACNo")), 1, 0)
                ' Instrument details come from the row of ds.Tables(0) selected by IntHdrCnt,
                ' which must point at an existing row.
                FnAssignToDS3(dsOppxml, "TxnChqNo", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrNo")), 1, 0)
                ' TxnChqDt and RealisedDt below both take the instrument's InstrStatDt, while
                ' ValueDt and AvailDt both take strInputDate.
                FnAssignToDS3(dsOppxml, "TxnChqDt", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt")), 1, 0) 'Changes For BRS_RealChange
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0) 'Changes for DX
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0) 'Changes for DX
                FnAssignToDS3(dsOppxml, "Realised", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrStat")), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt")), 1, 0) 'Changes For BRS_RealChange
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", CStr(drOppComm("HdrUnqID")), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", CStr(drOppComm("InsGrpSlNo")), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CStr(drOppComm("MnLdgrInsGrpID")), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppComm("MnLdgrInsGrpSlNo")), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", CStr(drOppComm("Ldgr")), 1, 0)
                ' BRDID is written only in this commission detail row; the outstanding-charge
                ' version below omits it.
                FnAssignToDS3(dsOppxml, "BRDID", CStr(ds.Tables(0).Rows(IntHdrCnt)("BRDID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", CStr(drOppComm("TxnType")), 1, 0)

            End With

            Return True

        Catch ex As Exception
            ' The exception is not rethrown: the instrument number is passed to ProcFailedInstrNo
            ' and the caller learns of the failure only through the False result.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same two-table layout as FnFormOppCommLdgr from dsOBChrg, with dblOBChrg as the
    ''' amount. The same rules apply: no existing HeaderLdgr or DetailLdgr table in dsOppxml, at
    ''' least two rows in each dsOBChrg table read, and no DBNull in the columns converted with
    ''' CStr.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean

        Dim dcLdgr As DataColumnCollection
        Dim drLdgr As DataRow
        Dim drOppOBChrg As DataRow
        Dim strTableNames(2) As String
        Dim strSetlmntID As String
        Dim strSetlmntOptnName As String
        Dim type As Type

        Try
            dsOppxml.Tables().Add("HeaderLdgr")
            drLdgr = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drLdgr)
            dcLdgr = dsOppxml.Tables("HeaderLdgr").Columns()

            ' Index 1 again selects the second row of dsOBChrg.Tables(0), not the first.
            drOppOBChrg = dsOBChrg.Tables(0).Rows(1)

            With dcLdgr

                FnAssignToDS2(dsOppxml, "BrID", CStr(drOppOBChrg("BrID")), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CStr(drOppOBChrg("PrdID")), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CStr(drOppOBChrg("AcctID")), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CStr(drOppOBChrg("OprBrID")), 0)
                FnAssignToDS2(dsOppxml, "TxnID", CStr(drOppOBChrg("TxnID")), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CStr(drOppOBChrg("FASTxnID")), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CStr(drOppOBChrg("InsGrpID")), 0)
                FnAssignToDS2(dsOppxml, "OprType", CStr(drOppOBChrg("OprType")), 0)
                FnAssignToDS2(dsOppxml, "OprID", CStr(drOppOBChrg("OprID")), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' As in the commission header, HdrUnqID is the constant 1, while the detail row
                ' takes it from dsOBChrg's second table.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CStr(drOppOBChrg("MnLdgrInsGrpID")), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppOBChrg("MnLdgrInsGrpSlNo")), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CStr(drOppOBChrg("FrmIDH")), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", CStr(drOppOBChrg("Ldgr")), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CStr(drOppOBChrg("TxnSrc")), 0) 'Changes for DX
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables().Add("DetailLdgr")
            drLdgr = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drLdgr)
            dcLdgr = dsOppxml.Tables("DetailLdgr").Columns()

            ' The detail source is the second row of dsOBChrg.Tables(1), which must therefore hold
            ' at least two rows.
            drOppOBChrg = dsOBChrg.Tables(1).Rows(1)

            With dcLdgr

                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", CStr(drOppOBChrg("OptnType")), 1, 0) 'Changes for DX
                FnAssignToDS3(dsOppxml, "OptnTypeID", CStr(drOppOBChrg("OptnTypeID")), 1, 0) 'Changes for DX
                FnAssignToDS3(dsOppxml, "OptnName", CStr(drOppOBChrg("GLHeadName")), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", CStr(drOppOBChrg("GLHeadID")), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", CStr(drOppOBChrg("SetlmntID")), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", CStr(drOppOBChrg("SetlmntOptnName")), 1, 0)
                ' The amount is the class-level dblOBChrg, which must be set before this call.
                FnAssignToDS3(dsOppxml, "Amount", CStr(dblOBChrg), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", CStr(drOppOBChrg("TxnID")), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", CStr(drOppOBChrg("FASTxnID")), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", CStr(drOppOBChrg("ContraOprtnID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", CStr(drOppOBChrg("TxnBrID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", CStr(drOppOBChrg("TxnPrdID")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", CStr(drOppOBChrg("TxnACNo")), 1, 0)
                ' Cheque, drawee and realisation fields come from the ds.Tables(0) row selected by
                ' IntHdrCnt, exactly as in the commission version.
                FnAssignToDS3(dsOppxml, "TxnChqNo", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrNo")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt")), 1, 0) 'Changes For BRS_RealChange
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr")), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0) 'Changes for DX
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0) 'Changes for DX
                FnAssignToDS3(dsOppxml, "Realised", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrStat")), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", CStr(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt")), 1, 0) 'Changes For BRS_RealChange
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", CStr(drOppOBChrg("HdrUnqID")), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", CStr(drOppOBChrg("InsGrpSlNo")), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CStr(drOppOBChrg("MnLdgrInsGrpID")), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppOBChrg("MnLdgrInsGrpSlNo")), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", CStr(drOppOBChrg("Ldgr")), 1, 0)
                ' TxnType is the last field here; unlike the commission detail there is no BRDID
                ' assignment.
                FnAssignToDS3(dsOppxml, "TxnType", CStr(drOppOBChrg("TxnType")), 1, 0)
            End With

            Return True

        Catch ex As Exception
            ' Failure handling matches the commission version: ProcFailedInstrNo with the current
            ' InstrNo, then False, with any tables already added left in dsOppxml.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends one detail row for the pre-close charge in drPC to the existing DetailLdgr table of
    ''' dsxml, so a ledger DataSet built earlier can carry several detail lines. DetailLdgr must
    ''' already exist. Otherwise Tables("DetailLdgr") returns Nothing, the next call throws, and the
    ''' method returns False.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As System.Data.DataSet, ByVal drPC As DataRow) As Boolean
        Try
            Dim dc As DataColumnCollection
            Dim dr As DataRow
            Dim tempds As DataSet

            Dim INtS As Integer

            ' INtS is the row count before the Add, which equals the index the new row receives.
            ' For example, with one existing detail row INtS is 1, so every assignment below
            ' targets row 1 and row 0 is untouched.
            INtS = dsxml.Tables("DetailLdgr").Rows.Count  'Changes for DX

            dr = dsxml.Tables("DetailLdgr").NewRow()
            dsxml.Tables("DetailLdgr").Rows.Add(dr)
            dc = dsxml.Tables("DetailLdgr").Columns()
            With dc
                ' Option fields, TxnType and Amount are read from drPC: TxnType from its
                ' GLHeadIDCD column and Amount from its OverDueAmt column.
                FnAssignToDS3(dsxml, "OptnType", CStr(drPC("OptnType")), 1, INtS) 'Changes for DX
                FnAssignToDS3(dsxml, "OptnTypeID", CStr(drPC("OptnTypeID")), 1, INtS) 'Changes for DX
                FnAssignToDS3(dsxml, "OptnName", CStr(drPC("GlHeadName")), 1, INtS)  'Changes for DX
                FnAssignToDS3(dsxml, "OptnID", CStr(drPC("GLHeadId")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnType", CStr(drPC("GLHeadIDCD")), 1, INtS) ''Changes for DX
                ' TxnIDSubSlNo is left empty here, unlike the 1 set by the two opposite-ledger
                ' methods.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, INtS)
                ' Settlement values, TxnID and strInsGrpID are class state. strInsGrpID fills both
                ' FASTxnID and MnLdgrInsGrpID.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, INtS)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, INtS)
                FnAssignToDS3(dsxml, "Amount", CStr(drPC("OverDueAmt")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, INtS)
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, INtS)
                ' Account-link fields come from row j of dsnew.Tables(0) and instrument fields
                ' from row i of ds.Tables(0). Neither index is a local or parameter, so the caller
                ' must set both before calling.
                FnAssignToDS3(dsxml, "ContraOprtnID", CStr(dsnew.Tables(0).Rows(j)("OprtnId")), 1, INtS)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, INtS)
                FnAssignToDS3(dsxml, "TxnBrID", CStr(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnPrdID", CStr(dsnew.Tables(0).Rows(j)("PrdID")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnACNo", CStr(dsnew.Tables(0).Rows(j)("AcctID")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnChqNo", CStr(ds.Tables(0).Rows(i)("InstrNo")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnChqDt", CStr(ds.Tables(0).Rows(i)("InstrStatDt")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(i)("DrawnBnk")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(i)("DrawnBr")), 1, INtS)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, INtS) 'Changes for DX
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, INtS)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, INtS)
                FnAssignToDS3(dsxml, "Narration", " ", 1, INtS) 'Changes for DX
                FnAssignToDS3(dsxml, "Realised", CStr(ds.Tables(0).Rows(i)("InstrStat")), 1, INtS)
                FnAssignToDS3(dsxml, "RealisedDt", CStr(ds.Tables(0).Rows(i)("InstrStatDt")), 1, INtS)
                ' These grouping values are constants rather than drPC columns, so every pre-close
                ' row gets HdrUnqID 1, InsGrpSlNo 1, MnLdgrInsGrpSlNo 0 and ledger LON whatever
                ' the charge.
                FnAssignToDS3(dsxml, "HdrUnqID", CStr(1), 1, INtS)
                FnAssignToDS3(dsxml, "InsGrpSlNo", CStr(1), 1, INtS)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, INtS)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CStr(0), 1, INtS)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, INtS)
            End With
            Return True
        Catch ex As Exception
            ' Because the row was added before the assignments, a failure part-way leaves a partly
            ' filled row in DetailLdgr when False is returned.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
