' Builds the ledger datasets for a bank commission charge on one instrument, with its own side and
' an opposite side. FnFormOBChrgLdgr frames the commission through objdal1.FnFrameBRSComm and
' converts the returned XML. It then copies the first rows of that result into a one-row
' HeaderLdgr and a one-row DetailLdgr in dsxml. FnFormOppHeaderLdgr and then FnFormOppDetailLedger
' build the matching tables in dsOppxml, mostly from shared class state (ds, dsnew, row j,
' IntHdrCnt, strTxnPrdID, strInsGrpID, InsGrpSlNo). The order matters because each step reads the
' table the previous one wrote. Every failure path reports InstrNo through ProcFailedInstrNo and
' returns False.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports WELNONO.DAL_BRS
Imports TTDataAccess.TTDataAccess
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports DAL_LOANS
Imports WELNONO.OM_Reports
Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

#Region "function to form ledger dataset from REALISEMENT XML"
    ''' <summary>
    ''' Fills dsxml with the charge side and returns True only when the framed result has a first
    ''' table with at least two rows. Because DataSet.Tables.Add throws DuplicateNameException when
    ''' the name already exists, calling this twice on the same dataset lands in the Catch and
    ''' returns False.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Try

            Dim dtr As DataRow
            Dim dtc As DataColumnCollection

            'Form Header Ledger
            dsxml.Tables.Add("HeaderLdgr")
            ' A single blank row is added first so that the assignment calls, which pass 0 here
            ' and 1 for the detail table, have row 0 to write into.
            dtr = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(dtr)
            dtc = dsxml.Tables("HeaderLdgr").Columns

            Dim strBrnID As String
            Dim strPrdID As String
            Dim strSubID As String
            ' The branch is taken from row j of dsnew, as the opposite ledger reads.
            strBrnID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strSubID = "BRSOthBnkCom"


            ' The framed request carries dblCommChrg, while the detail Amount written below comes
            ' from dblOBChrg, so both fields must be set before this runs.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrnID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strSubID, strInsGrpID)
            ' The converted result is kept in the class field dsOBChrg, replacing whatever the
            ' previous instrument left there.
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")


            If dsOBChrg.Tables.Count > 0 Then

                ' Row 0 is this side and row 1 the opposite side, which FnFormOppOBChrgLdgr reads;
                ' fewer rows, like no table at all, count as a failure.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then

                    'Form Header Ledger
                    dtr = dsOBChrg.Tables(0).Rows(0)

                    With dtc
                        FnAssignToDS2(dsxml, "BrID", dsOBChrg.Tables(0).Rows(0).Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", dsOBChrg.Tables(0).Rows(0).Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", dsOBChrg.Tables(0).Rows(0).Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", dsOBChrg.Tables(0).Rows(0).Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", dsOBChrg.Tables(0).Rows(0).Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", dsOBChrg.Tables(0).Rows(0).Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", dsOBChrg.Tables(0).Rows(0).Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", dsOBChrg.Tables(0).Rows(0).Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", dsOBChrg.Tables(0).Rows(0).Item("OprID"), 0)
                        ' Business date, status "I" and the fixed currency "INR" come from class
                        ' state and literals, not from the framed result.
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)

                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' This side's header is written with Approve "0", while the opposite
                        ' header uses "Y".
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        ' HdrUnqID 1 marks this header; the opposite header uses 2.
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", dsOBChrg.Tables(0).Rows(0).Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", dsOBChrg.Tables(0).Rows(0).Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", dsOBChrg.Tables(0).Rows(0).Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", dsOBChrg.Tables(0).Rows(0).Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", dsOBChrg.Tables(0).Rows(0).Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)

                        ' The reversal and version fields are written empty for a new posting.
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)

                    End With

                    'Form Detail Ledger
                    dsxml.Tables.Add("DetailLdgr")
                    dtr = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(dtr)
                    dtc = dsxml.Tables("DetailLdgr").Columns

                    dtr = dsOBChrg.Tables(1).Rows(0)
                    With dtc

                        ' There is only one detail row, so its sub serial number is always 1.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", dsOBChrg.Tables(1).Rows(0).Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", dsOBChrg.Tables(1).Rows(0).Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        ' OptnID takes the GLHeadID of the framed detail row.
                        FnAssignToDS3(dsxml, "OptnID", dsOBChrg.Tables(1).Rows(0).Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", dsOBChrg.Tables(1).Rows(0).Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", dsOBChrg.Tables(1).Rows(0).Item("SetlmntOptnName"), 1, 0)
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", dsOBChrg.Tables(1).Rows(0).Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", dsOBChrg.Tables(1).Rows(0).Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", dsOBChrg.Tables(1).Rows(0).Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", dsOBChrg.Tables(1).Rows(0).Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", dsOBChrg.Tables(1).Rows(0).Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", dsOBChrg.Tables(1).Rows(0).Item("TxnACNo"), 1, 0)
                        ' Instrument number, dates and drawee details come from ds row IntHdrCnt,
                        ' so IntHdrCnt must index the same instrument as j.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Value date and available date are both the input date here; the opposite
                        ' detail instead takes its value date from the instrument status date.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        ' Realised carries the instrument's status code as it stands in ds.
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", dsOBChrg.Tables(1).Rows(0).Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", dsOBChrg.Tables(1).Rows(0).Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dsOBChrg.Tables(1).Rows(0).Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dsOBChrg.Tables(1).Rows(0).Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", dsOBChrg.Tables(1).Rows(0).Item("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", dsOBChrg.Tables(1).Rows(0).Item("TxnType"), 1, 0)

                    End With

                    Return True

                Else

                    ' The framed result had a table with fewer than two rows.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If

            Else

                ' The framed XML produced no tables.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If


        Catch ex As Exception
            ' Any exception, including a missing column or an out-of-range row, is reported the
            ' same way as an empty result.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
#End Region

#Region "function to Opposite header Ledger"
    ''' <summary>
    ''' Writes the opposite header into dsOppxml from class state. It must run after
    ''' FnFormOBChrgLdgr, because the branch is read from dsxml's DetailLdgr row 0; without that
    ''' table the lookup throws and the method returns False.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim dtc As DataColumnCollection
            Dim dtr As DataRow


            'Form Header Ledger
            dsOppxml.Tables.Add("HeaderLdgr")
            dtr = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dtr)
            dtc = dsOppxml.Tables("HeaderLdgr").Columns

            With dtc
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                ' Operating branch, type and operation ID come from dsnew row j, the same row the
                ' charge side used for its branch.
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID, InsGrpID and MnLdgrInsGrpID all carry strInsGrpID, tying this header
                ' to the charge side's instruction group.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", (strInsGrpID), 0)
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)

                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' HdrUnqID 2 sets this header apart from the charge header's 1.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", (strInsGrpID), 0)
                ' Serial 0, FrmIDH "N", ledger "BRS" and source "M" are fixed literals, unlike the
                ' charge header, which copies these from the framed result.
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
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

            ' No check is made on the values. Only an exception makes this return False.
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
#End Region

#Region "function to form Opposite ledger dataset "
    ''' <summary>
    ''' Adds the opposite DetailLdgr to dsOppxml from a GL head lookup. It needs FnFormOppHeaderLdgr
    ''' to have run first, because it reads OprID from that header's row 0, and it needs dsxml's
    ''' DetailLdgr for the sub serial number.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        ' Starts False and becomes True only when the lookup returns at least one row, so an empty
        ' lookup falls through to the failure branch.
        Dim blnFormed As Boolean
        ' Never assigned, so it stays 0 and every field below reads the first GL head row.
        Dim intRow As Integer
        Try


            Dim dsOpp As New DataSet

            Dim dtc As DataColumnCollection
            Dim dtr As DataRow

            'Form Detail Ledger
            dsOppxml.Tables.Add("DetailLdgr")
            dtr = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(dtr)
            dtc = dsOppxml.Tables("DetailLdgr").Columns
            ' Looks up GL head details for the header's operation with the code "BCHK" and the
            ' transaction product. StrRet(0) equal to "-1" is treated as success, with the XML in
            ' StrRet(1).
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK", strTxnPrdID)

            If StrRet(0) = "-1" Then
                dsOpp = objthedll.FnXMLToDS(StrRet(1), "")


                ' If the lookup table is empty, blnFormed stays False and nothing is written to
                ' the detail row.
                If dsOpp.Tables(0).Rows.Count > 0 Then

                    ' InsGrpSlNo is a class counter that is raised once for each successful
                    ' detail. For example, a value of 4 on entry makes this row's InsGrpSlNo 5.
                    InsGrpSlNo = InsGrpSlNo + 1

                    With dtc

                        ' The sub serial number is the row count of dsxml's DetailLdgr. After
                        ' FnFormOBChrgLdgr that table holds one row, so this gives 1.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        FnAssignToDS2(dsOppxml, "OptnType", dsOpp.Tables(0).Rows(intRow).Item("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsOpp.Tables(0).Rows(intRow).Item("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsOpp.Tables(0).Rows(intRow).Item("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsOpp.Tables(0).Rows(intRow).Item("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsOpp.Tables(0).Rows(intRow).Item("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsOpp.Tables(0).Rows(intRow).Item("SetlmntOptnName"), 1)
                        ' The amount is dblAcctRealzAmt, not the charge amount used on the charge
                        ' side.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                        ' Instrument fields here are read from ds row j, while the charge detail
                        ' reads ds row IntHdrCnt.
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(j).Item("BRDID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(j).Item("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(j).Item("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(j).Item("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        ' The value date is the instrument status date, while the available date
                        ' is the input date.
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(j).Item("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        ' The detail points at HdrUnqID 1, with InsGrpSlNo taking the counter
                        ' raised above.
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", (strInsGrpID), 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' The debit or credit type comes from the lookup's GlHeadIdCD column.
                        FnAssignToDS2(dsOppxml, "TxnType", dsOpp.Tables(0).Rows(intRow).Item("GlHeadIdCD"), 1)


                    End With

                    blnFormed = True
                End If
                If blnFormed Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False

                End If

            Else
                ' The GL head lookup did not return "-1", so no detail is formed.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If


        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
