' Builds the ledger DataSets for the opposite legs of a bill's commission and other-bank charge
' postings, and appends a pre-closure charge line to an existing detail table. Each of the two
' opposite-leg builders creates a "HeaderLdgr" and a "DetailLdgr" table, each with one row. They
' copy most values from the second row of a source DataSet's two tables and take the instrument
' details from the current instrument row of ds. Values go in through FnAssignToDS2 (header) and
' FnAssignToDS3 (detail), addressed by column name and row position. The builders read class-level
' state (dsComm, dsOBChrg, the charge amounts, dates, user and instrument indexes), so the caller
' must fill that state before calling. On any exception a method reports InstrNo through
' ProcFailedInstrNo and returns False instead of throwing.
Imports BL_BRS.BRS_OM
Imports DAL_BRS.BRS_OM
Imports System.Web
Imports OM_Exceptions
Imports System.Web.HttpContext
Imports System.DBNull
Imports System.Linq
Imports WELNONO.BS_DO.QuameLix_BS
Imports System.Math


Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

#Region "DataType - Instance Declaration"

    'Imp Note: While Changing Field Names, Make Changes To These Instances As Well

#End Region


#Region "Form Opposite Legs"

    ''' <summary>
    ''' Fills an empty dsOppxml with the commission opposite leg: one header row from
    ''' dsComm.Tables(0) and one detail row from dsComm.Tables(1), with the amount taken from
    ''' dblCommChrg.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            ' DataTableCollection.Add throws DuplicateNameException if a "HeaderLdgr" table
            ' already exists, so passing a DataSet that already holds these tables ends in the
            ' catch block and returns False.
            dsOppxml.Tables.Add("HeaderLdgr")

            Dim drForm As DataRow
            ' The blank row is added before any value is assigned, so that the FnAssignToDS2 calls
            ' below can address it as row 0.
            drForm = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drForm)

            Dim dcCols As DataColumnCollection
            Dim drIntr As DataRow

            Dim strarray(2) As String
            Dim strranPassInsGrp, strrandomInsGrp As String
            Dim dtype As System.Type

            dcCols = dsOppxml.Tables("HeaderLdgr").Columns
            ' Index 1 is the second row of the source table, so dsComm.Tables(0) needs at least
            ' two rows; with fewer, the indexer throws and the method returns False.
            drIntr = dsComm.Tables(0).Rows(1)

            With dcCols
                ' The trailing 0 is the header row's position, the only row in the table.
                FnAssignToDS2(dsOppxml, "BrID", drIntr.Item("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drIntr.Item("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drIntr.Item("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drIntr.Item("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drIntr.Item("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drIntr.Item("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drIntr.Item("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drIntr.Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drIntr.Item("OprID"), 0)
                ' Business date, currency "INR", record status "I" and the approval flags are
                ' fixed values, not copied from the source row.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' The header's HdrUnqID is fixed at 1, while the detail row copies its HdrUnqID
                ' from the source detail row.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drIntr.Item("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drIntr.Item("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drIntr.Item("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drIntr.Item("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drIntr.Item("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                ' The reversal and version columns are set to empty strings on a new entry.
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ' Added second, so DetailLdgr sits at table index 1 when dsOppxml started empty, which
            ' matches the 1 passed to FnAssignToDS3.
            dsOppxml.Tables.Add("DetailLdgr")
            drForm = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drForm)

            dcCols = dsOppxml.Tables("DetailLdgr").Columns
            ' The detail values come from the second row of dsComm.Tables(1), so that table also
            ' needs at least two rows.
            drIntr = dsComm.Tables(1).Rows(1)

            With dcCols
                ' Arguments 1 and 0 address table 1 and the single detail row; the sub-serial
                ' number is fixed at 1.
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drIntr.Item("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drIntr.Item("OptnTypeID"), 1, 0)
                ' The option name and ID come from the source's GL head columns, not from columns
                ' named OptnName and OptnID.
                FnAssignToDS3(dsOppxml, "OptnName", drIntr.Item("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drIntr.Item("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drIntr.Item("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drIntr.Item("SetlmntOptnName"), 1, 0)
                ' The amount is the computed commission in dblCommChrg, not a value from the
                ' source row.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drIntr.Item("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drIntr.Item("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drIntr.Item("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drIntr.Item("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drIntr.Item("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drIntr.Item("TxnACNo"), 1, 0)
                ' The cheque number, dates, drawee bank and branch, and realisation status all
                ' come from row IntHdrCnt of ds.Tables(0), so IntHdrCnt must point at the
                ' instrument being processed.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                ' ValueDt and AvailDt both take strInputDate.
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drIntr.Item("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drIntr.Item("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drIntr.Item("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drIntr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drIntr.Item("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drIntr.Item("TxnType"), 1, 0)
            End With

            Return True
        Catch ex As Exception
            ' The failed instrument is recorded through ProcFailedInstrNo, and the False result
            ' lets the caller skip this instrument.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same layout as the commission leg, but the source is dsOBChrg, the amount is dblOBChrg and
    ''' no BRDID is written to the detail row; the same empty-DataSet and two-row preconditions
    ''' hold.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            dsOppxml.Tables.Add("HeaderLdgr")

            Dim drForm As DataRow
            drForm = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drForm)

            Dim dcCols As DataColumnCollection
            Dim drIntr As DataRow

            Dim strarray(2) As String
            Dim strranPassInsGrp, strrandomInsGrp As String
            Dim dtype As System.Type

            dcCols = dsOppxml.Tables("HeaderLdgr").Columns
            ' Row 1 is the second row, so dsOBChrg.Tables(0) must hold at least two rows.
            drIntr = dsOBChrg.Tables(0).Rows(1)

            With dcCols
                FnAssignToDS2(dsOppxml, "BrID", drIntr.Item("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drIntr.Item("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drIntr.Item("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drIntr.Item("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drIntr.Item("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drIntr.Item("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drIntr.Item("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drIntr.Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drIntr.Item("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drIntr.Item("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drIntr.Item("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drIntr.Item("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drIntr.Item("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drIntr.Item("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")
            drForm = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drForm)

            dcCols = dsOppxml.Tables("DetailLdgr").Columns
            ' As in the commission leg, detail values come from the second row of the charge
            ' source's second table.
            drIntr = dsOBChrg.Tables(1).Rows(1)

            With dcCols
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drIntr.Item("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drIntr.Item("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drIntr.Item("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drIntr.Item("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drIntr.Item("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drIntr.Item("SetlmntOptnName"), 1, 0)
                ' The amount is the computed charge in dblOBChrg rather than a source column.
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drIntr.Item("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drIntr.Item("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drIntr.Item("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drIntr.Item("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drIntr.Item("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drIntr.Item("TxnACNo"), 1, 0)
                ' Instrument details again come from ds.Tables(0) row IntHdrCnt.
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
                FnAssignToDS3(dsOppxml, "HdrUnqID", drIntr.Item("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drIntr.Item("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drIntr.Item("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drIntr.Item("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drIntr.Item("Ldgr"), 1, 0)
                ' The detail row ends here, so BRDID is left unassigned, unlike in
                ' FnFormOppCommLdgr.
                FnAssignToDS3(dsOppxml, "TxnType", drIntr.Item("TxnType"), 1, 0)
            End With

            Return True
        Catch ex As Exception
            ' The failed instrument is recorded, and False is returned as in the commission leg.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Appends one pre-closure charge line to the DetailLdgr table already present in dsxml, taking
    ''' the GL head and overdue amount from drPC and the account and instrument data from row j of
    ''' dsnew and ds.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Try
            Dim dcCols As DataColumnCollection
            Dim drPrnt As DataRow


            Dim dsTest As DataSet
            ' The row count before the add is the index of the new row: with 2 existing rows,
            ' RwCnt is 2 and the new row lands at index 2. Every assignment below passes RwCnt to
            ' target it.
            Dim RwCnt As Integer = dsxml.Tables("DetailLdgr").Rows.Count
            drPrnt = dsxml.Tables("DetailLdgr").NewRow()
            ' If dsxml has no DetailLdgr table, the name lookup returns Nothing and this line
            ' throws, which leads to a False return.
            dsxml.Tables("DetailLdgr").Rows.Add(drPrnt)

            dcCols = dsxml.Tables("DetailLdgr").Columns

            With dcCols
                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, RwCnt)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, RwCnt)
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, RwCnt)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, RwCnt)

                ' TxnType comes from the GLHeadIDCD column of drPC.
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, RwCnt)
                ' The settlement ID and name come from class-level values, not from drPC.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, RwCnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, RwCnt)

                ' The amount is the overdue amount from drPC.
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, RwCnt)
                ' FASTxnID and MnLdgrInsGrpID both take strInsGrpID.
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, RwCnt)
                ' The same index j selects both the dsnew account row and the ds instrument row,
                ' so the two tables must be aligned row for row.
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, RwCnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(j)("InstrNo"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(j)("DrawnBnk"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(j)("DrawnBr"), 1, RwCnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, RwCnt)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, RwCnt)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, RwCnt)
                FnAssignToDS3(dsxml, "Narration", " ", 1, RwCnt)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(j)("InstrStat"), 1, RwCnt)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1, RwCnt)
                ' The header ID and group serial are fixed at 1 and the main ledger serial at 0,
                ' unlike the opposite legs, which copy them from a source row.
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, RwCnt)
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, RwCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, RwCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, RwCnt)
                ' The ledger code is fixed as "LON" for every pre-closure line.
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, RwCnt)

            End With

            Return True

        Catch ex As Exception

            ' On failure the new row may already be in DetailLdgr with only some values set,
            ' because the row is added before the assignments run.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
End Class
End Namespace
