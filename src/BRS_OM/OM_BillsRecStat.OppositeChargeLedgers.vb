' Builds the ledger header and detail rows for an opposite-side entry inside a DataSet, using
' class-level state of OM_BillsRecStat. FnFormOppCommLdgr and FnFormOppOBChrgLdgr follow the same
' path. Each adds a HeaderLdgr table and fills its single row from the second row of a source
' set's first table plus class fields such as strBusnDt and strUsrID. Each then adds a DetailLdgr
' table and fills its row from the source's second table, a charge amount and the instrument row
' at IntHdrCnt. FnFormPreCloseChrgDet instead appends one more detail row to a DetailLdgr table
' that must already exist. Each returns True on success, and any exception is reported through
' ProcFailedInstrNo with the current InstrNo and becomes False.
Imports BL_BRS.CommonBLFunctions
Imports DAL_BRS.CommonDBFunctions
Imports WELNONO.BRS_OM

Namespace BRS_OM
Partial Public Class OM_BillsRecStat

    ''' <summary>
    ''' Takes header values from dsComm.Tables(0) and detail values from dsComm.Tables(1), both at
    ''' index 1, and uses dblCommChrg as the amount. dsOppxml must not already hold HeaderLdgr or
    ''' DetailLdgr, because DataTableCollection.Add throws on a duplicate name, which lands in the
    ''' Catch and returns False.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim ColumnsOp As DataColumnCollection
        Dim drOp As DataRow
        Dim strForm(2) As String
        Dim strTmp As String
        Dim x, y As String
        Dim z As Type
        Try


            ' The new table starts with no columns. The row is added straight away so that
            ' position 0, the last argument of every FnAssignToDS2 call below, refers to an
            ' existing row.
            dsOppxml.Tables.Add("HeaderLdgr")
            drOp = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drOp)
            ColumnsOp = dsOppxml.Tables("HeaderLdgr").Columns
            ' Index 1 is the second row, so dsComm.Tables(0) needs at least two rows. With fewer,
            ' the indexer throws and the function returns False.
            drOp = dsComm.Tables(0).Rows(1)
            With ColumnsOp
                FnAssignToDS2(dsOppxml, "BrID", drOp("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drOp("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drOp("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drOp("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drOp("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drOp("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drOp("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drOp("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drOp("OprID"), 0)
                ' From here on, most fields come from class state or fixed values rather than the
                ' source row. Created-by and last-approved-by share strUsrID, and both dates share
                ' strCrtdDt.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' The header's HdrUnqID is always 1, the same value FnFormPreCloseChrgDet writes
                ' into the detail rows it appends.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drOp("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drOp("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drOp("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drOp("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drOp("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)


            End With
            ' Same pattern as the header: an empty table with one row at position 0. FnAssignToDS3
            ' takes an extra argument, 1 in every call here, ahead of the row position.
            dsOppxml.Tables.Add("DetailLdgr")
            drOp = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drOp)
            ColumnsOp = dsOppxml.Tables("DetailLdgr").Columns
            ' Detail values come from the second row of dsComm.Tables(1), so that table also needs
            ' at least two rows.
            drOp = dsComm.Tables(1).Rows(1)

            With ColumnsOp
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drOp("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drOp("OptnTypeID"), 1, 0)
                ' The ledger's OptnName and OptnID are taken from the source's GLHeadName and
                ' GLHeadID columns.
                FnAssignToDS3(dsOppxml, "OptnName", drOp("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drOp("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drOp("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drOp("SetlmntOptnName"), 1, 0)
                ' Amount is the class field dblCommChrg, not a value from the source row.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drOp("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drOp("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drOp("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drOp("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drOp("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drOp("TxnACNo"), 1, 0)
                ' Instrument details come from row IntHdrCnt of ds.Tables(0), so IntHdrCnt must be
                ' a valid row index there. The same InstrStatDt feeds both TxnChqDt and
                ' RealisedDt.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                ' ValueDt and AvailDt both take strInputDate.
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                ' Unlike the header, the detail's HdrUnqID is copied from the source row.
                FnAssignToDS3(dsOppxml, "HdrUnqID", drOp("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drOp("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drOp("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drOp("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drOp("Ldgr"), 1, 0)
                ' BRDID is set only by this builder. The detail row from FnFormOppOBChrgLdgr does
                ' not include it.
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drOp("TxnType"), 1, 0)

            End With
            Return True
        Catch ex As Exception
            ' The exception is swallowed. InstrNo is passed to ProcFailedInstrNo and the caller
            ' sees only False, while any tables already added stay in dsOppxml, so a retry with
            ' the same dataset would fail at Tables.Add.
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try


    End Function
    ''' <summary>
    ''' Follows the same steps as FnFormOppCommLdgr, but with dsOBChrg as the source, dblOBChrg as
    ''' the amount and no BRDID in the detail row. The same preconditions hold: no HeaderLdgr or
    ''' DetailLdgr already in dsOppxml, and at least two rows in each source table.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim ColumnsOp As DataColumnCollection
        Dim drOp As DataRow
        Dim drOPBDet As DataRow
        Dim strForm(2) As String
        Dim strTmp As String
        Dim x, y As String
        Dim z As Type
        Try


            dsOppxml.Tables.Add("HeaderLdgr")
            drOp = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drOp)
            ColumnsOp = dsOppxml.Tables("HeaderLdgr").Columns
            ' drOPBDet holds the source row, the second row of dsOBChrg.Tables(0), while drOp
            ' holds the newly added target row.
            drOPBDet = dsOBChrg.Tables(0).Rows(1)
            With ColumnsOp
                FnAssignToDS2(dsOppxml, "BrID", drOPBDet("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drOPBDet("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drOPBDet("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drOPBDet("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drOPBDet("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drOPBDet("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drOPBDet("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drOPBDet("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drOPBDet("OprID"), 0)

                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drOPBDet("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drOPBDet("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drOPBDet("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drOPBDet("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drOPBDet("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)


            End With

            dsOppxml.Tables.Add("DetailLdgr")
            drOp = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drOp)
            ColumnsOp = dsOppxml.Tables("DetailLdgr").Columns
            ' drOPBDet is reassigned to the second row of dsOBChrg.Tables(1) for the detail
            ' fields.
            drOPBDet = dsOBChrg.Tables(1).Rows(1)

            With ColumnsOp
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)


                FnAssignToDS3(dsOppxml, "OptnType", drOPBDet("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drOPBDet("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drOPBDet("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drOPBDet("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drOPBDet("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drOPBDet("SetlmntOptnName"), 1, 0)
                ' Amount is the class field dblOBChrg.
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drOPBDet("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drOPBDet("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drOPBDet("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drOPBDet("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drOPBDet("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drOPBDet("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drOPBDet("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drOPBDet("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drOPBDet("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drOPBDet("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drOPBDet("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drOPBDet("TxnType"), 1, 0)

            End With
            Return True
        Catch ex As Exception
            ' The error is reported through ProcFailedInstrNo and becomes False, and any tables
            ' already added remain in dsOppxml.
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try


    End Function
    ''' <summary>
    ''' Appends one charge row to an existing DetailLdgr table in dsxml. It uses drPC for the charge
    ''' head and amount, and class fields for settlement, transaction and instrument data. If dsxml
    ''' has no DetailLdgr table, the lookup returns Nothing, the next access throws and the function
    ''' returns False.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        'To handle charges given from UI 
        Dim ColumnsOp As DataColumnCollection
        Dim drOp As DataRow
        Dim dsOpTemp As DataSet
        Dim DetailRowCount As Integer

        Try
            ' The count is taken before the add, so it equals the new row's index. For example,
            ' with one existing row at index 0, DetailRowCount is 1 and the appended row sits at
            ' index 1, which every FnAssignToDS3 call below targets.
            DetailRowCount = dsxml.Tables("DetailLdgr").Rows.Count

            drOp = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(drOp)
            ColumnsOp = dsxml.Tables("DetailLdgr").Columns
            With ColumnsOp


                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, DetailRowCount)
                ' Column lookups by name on a DataRow ignore case when the name is unambiguous, so
                ' GlHeadName and GLHeadId match columns named GLHeadName and GLHeadID.
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, DetailRowCount)
                ' TxnType takes the source's GLHeadIDCD column, and Amount below takes OverDueAmt.
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, DetailRowCount)
                ' TxnIDSubSlNo is an empty string here, where the two builders write 1.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, DetailRowCount)
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, DetailRowCount)
                ' strInsGrpID fills both FASTxnID and MnLdgrInsGrpID.
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, DetailRowCount)
                ' Account link fields come from row j of dsnew.Tables(0), and instrument fields
                ' come from row j of ds.Tables(0). The same index j is used for both, so the two
                ' tables must line up row for row.
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1, DetailRowCount)

                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(j)("InstrNo"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(j)("DrawnBnk"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(j)("DrawnBr"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, DetailRowCount)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "Narration", " ", 1, DetailRowCount)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(j)("InstrStat"), 1, DetailRowCount)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1, DetailRowCount)
                ' Fixed linkage values are set here: HdrUnqID 1 matches the header row the two
                ' builders create, InsGrpSlNo is 1, MnLdgrInsGrpSlNo is 0 and the ledger code is
                ' LON.
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, DetailRowCount)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, DetailRowCount)
            End With
            Return True
        Catch ex As Exception
            ' As in the builders, the error goes to ProcFailedInstrNo and becomes False. The
            ' appended row stays in DetailLdgr even if only some of its fields were set.
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try


    End Function

End Class
End Namespace
