' Builds the ledger posting tables for one bills instrument. Each function adds a HeaderLdgr
' table, a DetailLdgr table or both to the caller's dataset, and fills them field by field through
' FnAssignToDS2 or FnAssignToDS3. Values come from class state set elsewhere: row j of dsnew (the
' account link), row IntHdrCnt of ds (the instrument), and fields such as strTxnID, strInsGrpID,
' strBusnDt and strUsrID, so these must be set before any function here runs. FnFormHeaderLdgr and
' FnFormDetailLdgr build the main posting from objdal1 lookups, and FnFormCommLdgr builds a
' commission posting from FnFrameBRSComm's result, which it keeps in dsComm. Each function reports
' failure by calling ProcFailedInstrNo(InstrNo) and returning False rather than throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports DAL_BRS
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat

#Region "Variables"
#End Region

#Region "Forms datatables"
    ''' <summary>
    ''' Builds the single header row of the main posting, mostly from row j of dsnew with a few
    ''' fixed flags. It returns True once every field is written.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Dim Hdr1 As DataColumnCollection
        Dim HdrRowDetl As DataRow
        Try
            ' DataTableCollection.Add throws if a HeaderLdgr table already exists, and the Catch
            ' turns that into False, so call this at most once per dataset.
            dsxml.Tables.Add("HeaderLdgr")
            HdrRowDetl = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(HdrRowDetl)
            Hdr1 = dsxml.Tables("HeaderLdgr").Columns
            With Hdr1
                ' The last argument 0 is the index of the single row added above. BrID and OprBrID
                ' are both taken from the same BRID_BRS_tInstrAcctLink column.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both receive strInsGrpID, so the two header fields always
                ' match here.
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                ' GrdRecStatus "I", currency "INR", Approve "Y" and TxnSrc "M" are fixed for every
                ' header this function builds.
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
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
            ' Any exception while filling the header marks the current instrument as failed before
            ' returning False.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one DetailLdgr row per positive amount in the approval XML. That XML is either passed
    ''' in or fetched with FnGetODAmt, and each row carries the settlement option from the GL head
    ''' lookup and instrument data from ds row IntHdrCnt.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        Dim Dtl1 As DataColumnCollection
        Dim dtlRowDetl As DataRow
        Try
            Dim dsTemp, ApprDs As DataSet
            Dim GlHeadIDCD, GLHeadName, OptnTypeID, OptnType, OprCode As String
            Dim GlHeadID As String
            Dim RES As String()
            Dim OptnAmt As Double
            Dim ApprStrXml As String
            Dim RcCount As Integer
            dsTemp = New DataSet
            ApprDs = New DataSet
            RES = New String(2) {}
            ' The class counter InsGrpSlNo goes up once per call, before any check. A call that
            ' fails still uses up a number, and all detail rows from one call share the same
            ' value.
            InsGrpSlNo = InsGrpSlNo + 1
            Dim OPrAmt As Double
            ' Operation amount is the realised amount less the pre-close amount; for example 10000
            ' realised with 2500 pre-closed gives 7500, which is passed to FnGetODAmt.
            OPrAmt = (dblAcctRealzAmt - dblPreClose)
            RES = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
            ' Only RES(0) = "-1" leads to building detail rows. Any other result fails the
            ' instrument, and in that case no DetailLdgr table is added to dsxml.
            If RES(0) = "-1" Then
                dsTemp = objthedll.FnXMLToDS(RES(1), "")
                ' The first row of the GL head result sets the class fields SetlmntID and
                ' SetlmntOptnName. Every detail row below reads its settlement values from that
                ' same row 0.
                SetlmntID = dsTemp.Tables(0).Rows(0)("SetlmntOptnID")
                SetlmntOptnName = dsTemp.Tables(0).Rows(0)("SetlmntOptnName")
                dsxml.Tables.Add("DetailLdgr")
                ' When the caller supplies no approval XML, the amounts are fetched using the
                ' account, product, branch, operation amount, operation and instrument status
                ' date.
                If StrApprXML = "" Then
                    ApprStrXml = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), OPrAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                    ApprDs = objthedll.FnXMLToDS(ApprStrXml, "")
                Else
                    ApprDs = objthedll.FnXMLToDS(StrApprXML, "")
                End If
                ' The rows are walked from last to first. For example, amounts 500, 0 and 1200 at
                ' indexes 0 to 2 give detail rows for 1200 then 500, and the zero is skipped.
                For i As Integer = ApprDs.Tables(0).Rows.Count - 1 To 0 Step -1
                    OptnAmt = ApprDs.Tables(0).Rows(i).Item("OptnAmt")
                    ' Rows with zero or negative amounts add no detail row and do not count toward
                    ' RcCount.
                    If OptnAmt > 0 Then
                        OptnTypeID = ApprDs.Tables(0).Rows(i).Item("OptnTypeID")
                        OptnType = ApprDs.Tables(0).Rows(i).Item("OptnType")
                        GLHeadName = ApprDs.Tables(0).Rows(i).Item("GLHeadName")
                        GlHeadID = ApprDs.Tables(0).Rows(i).Item("GLHeadID")
                        GlHeadIDCD = ApprDs.Tables(0).Rows(i).Item("GLHeadIDCD")
                        OprCode = dsnew.Tables(0).Rows(j).Item("OprtnId")

                        dtlRowDetl = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(dtlRowDetl)
                        Dtl1 = dsxml.Tables("DetailLdgr").Columns
                        With Dtl1
                            ' TxnIDSubSlNo is the row count after the add, giving 1, 2, 3 and so
                            ' on. RcCount starts at 0 and rises once per added row, so it is
                            ' always the index of the row just added, which is the row
                            ' FnAssignToDS3 fills.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, RcCount)
                            FnAssignToDS3(dsxml, "OptnType", OptnType, 1, RcCount)
                            FnAssignToDS3(dsxml, "OptnTypeID", OptnTypeID, 1, RcCount)
                            FnAssignToDS3(dsxml, "OptnName", GLHeadName, 1, RcCount)
                            FnAssignToDS3(dsxml, "OptnID", GlHeadID, 1, RcCount)
                            FnAssignToDS3(dsxml, "SetlmntID", dsTemp.Tables(0).Rows(0)("SetlmntOptnID"), 1, RcCount)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", dsTemp.Tables(0).Rows(0)("SetlmntOptnName"), 1, RcCount)
                            FnAssignToDS3(dsxml, "Amount", OptnAmt, 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, RcCount)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, RcCount)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, RcCount)
                            ' Cheque number, dates and drawee bank come from the instrument row
                            ' IntHdrCnt of ds, not from the account link row.
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, RcCount)
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, RcCount)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, RcCount)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, RcCount)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, RcCount)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, RcCount)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, RcCount)
                            ' Detail rows carry HdrUnqID 2, while the header built by
                            ' FnFormHeaderLdgr carries 1.
                            FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, RcCount)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, RcCount)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, RcCount)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, RcCount)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, RcCount)
                            FnAssignToDS3(dsxml, "TxnType", GlHeadIDCD, 1, RcCount)
                        End With
                        RcCount = RcCount + 1
                    End If
                Next
                ' If no row had a positive amount, the call fails, but the now empty DetailLdgr
                ' table stays in dsxml.
                If RcCount > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' Reached when the GL head lookup does not return "-1".
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row header and a one-row detail for the commission posting of amount
    ''' dblCommChrg. Most values are copied from the rows that FnFrameBRSComm returns, with the
    ''' instrument data still read from ds row IntHdrCnt.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Dim HdrCols As DataColumnCollection
        Dim HdrRowDetl, dr As DataRow
        Dim lOprID As String
        Dim RES As String() = New String(2) {}
        Dim strPrdID, strPrdCode As String
        Try
            dsxml.Tables.Add("HeaderLdgr")
            HdrRowDetl = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(HdrRowDetl)
            HdrCols = dsxml.Tables("HeaderLdgr").Columns
            ' This reads row j of dsnew, the current instrument.
            lOprID = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strPrdCode = "BRSComm"
            ' The framed XML is parsed into the class field dsComm. Row 0 of its first table feeds
            ' the header, and row 0 of its second table feeds the detail.
            strxml = objdal1.FnFrameBRSComm(strunqid, lOprID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strPrdCode, strInsGrpID)
            dsComm = objthedll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppCommLdgr reads;
                ' fewer rows, like no table at all, count as a failure.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    dr = dsComm.Tables(0).Rows(0)

                    With HdrCols
                        ' Unlike FnFormHeaderLdgr, the keys, operation, ledger and group fields
                        ' come from the returned row rather than from dsnew. Only the date, user
                        ' and status fields come from class state.
                        FnAssignToDS2(dsxml, "BrID", dr("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", dr("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", dr("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", dr("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", dr("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", dr("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", dr("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", dr("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", dr("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' The commission header sets Approve to "0", where the main header sets
                        ' "Y".
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", dr("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", dr("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", dr("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", dr("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", dr("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)

                    End With
                    ' Both tables go into the same dsxml, so this dataset must not already hold
                    ' HeaderLdgr or DetailLdgr, or the Add throws and the call fails.
                    dsxml.Tables.Add("DetailLdgr")
                    HdrRowDetl = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(HdrRowDetl)
                    Dim Dtl1 As DataColumnCollection
                    Dtl1 = dsxml.Tables("DetailLdgr").Columns
                    ' Only Tables.Count > 0 is checked above. A result without a second table
                    ' throws here and ends in the Catch as a failure.
                    dr = dsComm.Tables(1).Rows(0)
                    With Dtl1
                        ' Only one detail row exists, so the sub serial number is fixed at 1 and
                        ' the row index at 0.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", dr("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", dr("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", dr("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", dr("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", dr("SetlmntOptnName"), 1, 0)
                        ' The amount is the class field dblCommChrg passed to FnFrameBRSComm, not
                        ' a value read from the returned row.
                        FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", dr("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", dr("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", dr("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", dr("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", dr("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", dr("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' ValueDt uses strInputDate here, while FnFormDetailLdgr uses the
                        ' instrument status date for it.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", dr("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", dr("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dr("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dr("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", dr("Ldgr"), 1, 0)
                        ' BRDID from the instrument row is written only in the commission detail,
                        ' not in the main detail rows.
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", dr("TxnType"), 1, 0)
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
            ' Any exception, including a missing column in the returned rows, marks the instrument
            ' as failed and returns False.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

#End Region

#Region "Global Variables"

#End Region   '#Region "Global Variables"
End Class
End Namespace
