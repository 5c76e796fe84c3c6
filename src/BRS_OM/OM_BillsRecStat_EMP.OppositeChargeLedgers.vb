' Builds ledger posting data inside DataSets for the bills module. FnFormOppCommLdgr and
' FnFormOppOBChrgLdgr each add a one-row HeaderLdgr table and a one-row DetailLdgr table for an
' opposite-side entry. The first copies template rows from dsComm and posts dblCommChrg; the
' second copies from dsOBChrg and posts dblOBChrg. FnFormPreCloseChrgDet instead appends a detail
' row to a DetailLdgr table that must already exist. All three read instrument details from
' ds.Tables(0) and other shared class fields, and on any exception they record InstrNo through
' ProcFailedInstrNo and return False.
Imports System.Data.SqlClient
Imports TTSQLFn
Imports System.Math
Imports System.Exception
Imports WELNONOFRW
Imports WELNONO.OperativeEnv
Imports WELNONO.BRS_OM
Imports BL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP

    'Charges Form Function for Opp Part
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim DataColumnCollection As DataColumnCollection
        Dim drnew As DataRow
        Dim drnewO As DataRow
        Dim valueArr(2) As String
        Dim FieldName, ValueStr, ConStr As String
        Dim datatype As Type
        ' The header and detail rows are built from the second row (index 1) of dsComm.Tables(0)
        ' and dsComm.Tables(1). If either table has fewer than two rows, the exception goes to the
        ' Catch. True comes back only when every assignment completes.
        Try
            'Forming Opp Ledger Hdr Data
            dsOppxml.Tables.Add("HeaderLdgr")
            ' The single empty row is added before any values are assigned, so every call below
            ' passes 0 as its last argument, the position of that row.
            drnew = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drnew)

            DataColumnCollection = dsOppxml.Tables("HeaderLdgr").Columns
            ' Rows(1) is the second row of the template table, not the first.
            drnewO = dsComm.Tables(0).Rows(1)

            With DataColumnCollection
                FnAssignToDS2(dsOppxml, "BrID", drnewO("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drnewO("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drnewO("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drnewO("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drnewO("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drnewO("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drnewO("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drnewO("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drnewO("OprID"), 0)
                ' Business date, user ID and creation date come from class fields rather than the
                ' template row, so they must be set before this function runs.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                ' Fixed values for every header built here: status "I", currency "INR", Approve
                ' "0", Reject and SendToEdit "N". HdrUnqID is 1 because this dataset holds a
                ' single header row.
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drnewO("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drnewO("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drnewO("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drnewO("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drnewO("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                ' RVersion and the four reversal fields start as empty strings, not copied from
                ' the template.
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ''Adding and Forming Opp Ledger
            dsOppxml.Tables.Add("DetailLdgr")
            drnew = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drnew)

            DataColumnCollection = dsOppxml.Tables("DetailLdgr").Columns
            ' Detail values come from the second row of dsComm.Tables(1). Its GLHeadName and
            ' GLHeadID columns feed OptnName and OptnID.
            drnewO = dsComm.Tables(1).Rows(1)
            With DataColumnCollection
                ' TxnIDSubSlNo is fixed at 1 because this is the only detail row in the table.
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)

                FnAssignToDS3(dsOppxml, "OptnType", drnewO("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drnewO("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drnewO("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drnewO("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drnewO("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drnewO("SetlmntOptnName"), 1, 0)
                ' The amount is the class field dblCommChrg, not a template column, so the caller
                ' must compute it before calling.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drnewO("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drnewO("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drnewO("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drnewO("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drnewO("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drnewO("TxnACNo"), 1, 0)
                ' Cheque number, dates, drawee bank and branch, realisation status and BRDID are
                ' read from the row of ds.Tables(0) at IntHdrCnt. IntHdrCnt must therefore point
                ' at the instrument currently being processed. InstrStatDt fills both TxnChqDt and
                ' RealisedDt.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                ' Value date and availability date both take strInputDate.
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drnewO("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drnewO("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drnewO("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drnewO("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drnewO("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drnewO("TxnType"), 1, 0)
            End With

            Return True
        Catch ex As Exception
            ' Any failure, whether a missing template row or a duplicate table name, records
            ' InstrNo and returns False. Tables and rows already added stay in dsOppxml, so a
            ' second call with the same dataset then fails at Tables.Add.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as FnFormOppCommLdgr, but takes its templates from dsOBChrg and its
    ''' amount from dblOBChrg. Its detail row sets no BRDID value.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim DataColumnCollection As DataColumnCollection
        Dim drnew As DataRow
        Dim drnewO As DataRow
        Dim valueArr(2) As String
        Dim FieldName, ValueStr, ConStr As String
        Dim datatype As Type
        Try
            'Forming Opp Ledger Hdr Data
            dsOppxml.Tables.Add("HeaderLdgr")
            drnew = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drnew)

            DataColumnCollection = dsOppxml.Tables("HeaderLdgr").Columns
            ' The header template is the second row of dsOBChrg.Tables(0); with fewer than two
            ' rows the Catch runs.
            drnewO = dsOBChrg.Tables(0).Rows(1)

            With DataColumnCollection
                FnAssignToDS2(dsOppxml, "BrID", drnewO("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drnewO("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drnewO("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drnewO("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drnewO("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drnewO("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drnewO("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drnewO("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drnewO("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                ' The header gets the same fixed status, currency and approval values as the
                ' commission ledger, with HdrUnqID 1.
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drnewO("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drnewO("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drnewO("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drnewO("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drnewO("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ''Adding and Forming Opp Ledger
            dsOppxml.Tables.Add("DetailLdgr")
            drnew = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drnew)

            DataColumnCollection = dsOppxml.Tables("DetailLdgr").Columns
            ' The detail template is the second row of dsOBChrg.Tables(1).
            drnewO = dsOBChrg.Tables(1).Rows(1)
            With DataColumnCollection
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)

                FnAssignToDS3(dsOppxml, "OptnType", drnewO("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drnewO("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drnewO("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drnewO("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drnewO("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drnewO("SetlmntOptnName"), 1, 0)
                ' The amount comes from dblOBChrg, which must hold the computed charge before this
                ' call.
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drnewO("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drnewO("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drnewO("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drnewO("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drnewO("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drnewO("TxnACNo"), 1, 0)
                ' Instrument fields again come from ds.Tables(0) at IntHdrCnt.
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
                FnAssignToDS3(dsOppxml, "HdrUnqID", drnewO("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drnewO("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drnewO("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drnewO("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drnewO("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drnewO("TxnType"), 1, 0)
            End With

            Return True
        Catch ex As Exception
            ' Failure behaves as in the commission ledger: InstrNo is recorded, False is returned,
            ' and any tables already added remain.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends one detail row for the charge row drPC to the DetailLdgr table already in dsxml, and
    ''' creates no tables itself. If dsxml has no DetailLdgr table, the lookup returns Nothing and
    ''' the resulting exception goes to the Catch.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Dim datacolumncollection As DataColumnCollection
        Dim drNew As DataRow
        Dim dsLocal As DataSet
        Dim RowSelected As Integer
        Try
            ' The count taken before the add equals the index of the new row. For example, with
            ' two rows present RowSelected is 2, the row added next sits at index 2, and every
            ' assignment below passes 2.
            RowSelected = dsxml.Tables("DetailLdgr").Rows.Count
            drNew = dsxml.Tables("DetailLdgr").NewRow()
            dsxml.Tables("DetailLdgr").Rows.Add(drNew)
            datacolumncollection = dsxml.Tables("DetailLdgr").Columns
            With datacolumncollection
                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, RowSelected)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, RowSelected)
                ' The column names are read as GlHeadName and GLHeadId here. DataRow lookups by
                ' name ignore case, so they match the same columns as the spellings used above.
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, RowSelected)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, RowSelected)
                ' TxnType comes from GLHeadIDCD and Amount from OverDueAmt of drPC, so drPC must
                ' carry both columns.
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, RowSelected)
                ' TxnIDSubSlNo is left as an empty string, unlike the fixed 1 in the opposite
                ' ledgers.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, RowSelected)
                ' Settlement ID and name, TxnID and strInsGrpID come from class fields set
                ' elsewhere. strInsGrpID fills both FASTxnID and MnLdgrInsGrpID.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, RowSelected)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, RowSelected)
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, RowSelected)
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, RowSelected)
                ' Operation, branch, product and account come from dsnew.Tables(0), and instrument
                ' fields come from ds.Tables(0), both at row J. The two tables must therefore line
                ' up row for row at J. This function uses J where the other two use IntHdrCnt.
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(J)("OprtnId"), 1, RowSelected)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(J)("BRID_BRS_tInstrAcctLink"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(J)("PrdID"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(J)("AcctID"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(J)("InstrNo"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(J)("InstrStatDt"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(J)("DrawnBnk"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(J)("DrawnBr"), 1, RowSelected)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, RowSelected)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, RowSelected)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, RowSelected)
                FnAssignToDS3(dsxml, "Narration", " ", 1, RowSelected)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(J)("InstrStat"), 1, RowSelected)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(J)("InstrStatDt"), 1, RowSelected)
                ' HdrUnqID and InsGrpSlNo are fixed at 1, MnLdgrInsGrpSlNo at 0, and the ledger
                ' code at "LON".
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, RowSelected)
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, RowSelected)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, RowSelected)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, RowSelected)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, RowSelected)
            End With
            Return True
        Catch ex As Exception
            ' Failure records InstrNo and returns False. The row added above stays in DetailLdgr,
            ' possibly only partly filled.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
