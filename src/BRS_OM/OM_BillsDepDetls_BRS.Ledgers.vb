' Builds ledger data sets for one instrument by filling a DataSet with a one-row HeaderLdgr table
' and a DetailLdgr table. Values come from link row j of dsnew, instrument row IntHdrCnt of ds,
' and class-level fields such as strTxnID, strInsGrpID, strBusnDt and strUsrID, so the caller must
' set these before calling. FnFormHeaderLdgr and FnFormDetailLdgr together give a header plus one
' detail row per positive option amount. FnFormCommLdgr adds both tables itself for a commission
' charge, so it needs a data set that has neither table yet. Every function reports failure by
' calling ProcFailedInstrNo(InstrNo) and returning False, and lets no exception escape.
#Region "Imports"
Imports WELNONO.DAL_BRS
#End Region

#Region "Unposting"

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

    ''' <summary>
    ''' Writes a single header row through FnAssignToDS2. DataTableCollection.Add throws
    ''' DuplicateNameException if dsxml already has a HeaderLdgr table, and the Catch turns that
    ''' into a failed instrument.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dc As DataColumnCollection
        Dim dr As DataRow
        Try
            ' Exactly one row is created, so each call yields a single header record.
            dsxml.Tables.Add("HeaderLdgr")
            dr = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)
            dc = dsxml.Tables("HeaderLdgr").Columns

            ' BrID and OprBrID both come from the same branch column of link row j. Operation and
            ' product values also come from that row.
            FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
            FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
            FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
            FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
            FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
            ' FASTxnID and InsGrpID both receive strInsGrpID, while TxnID takes strTxnID.
            FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
            FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
            FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
            FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
            FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
            ' The status, currency and approval flags are fixed here. Approve is "Y", whereas
            ' FnFormCommLdgr writes "0".
            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
            FnAssignToDS2(dsxml, "CyFK", "INR", 0)
            FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
            FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
            FnAssignToDS2(dsxml, "Approve", "Y", 0)
            FnAssignToDS2(dsxml, "Reject", "N", 0)
            FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
            ' The header uses HdrUnqID 1, and the detail rows from FnFormDetailLdgr use 2.
            FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
            FnAssignToDS2(dsxml, "FrmIDH", "N", 0)

            FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 0)


            FnAssignToDS2(dsxml, "TxnSrc", "M", 0)

            FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
            FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
            ' The version and reversal fields start out blank.
            FnAssignToDS2(dsxml, "RVersion", "", 0)
            FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
            FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
            FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
            FnAssignToDS2(dsxml, "SunReversed", "", 0)
            dc = Nothing
            Return True
        Catch ex As Exception
            ' Any exception, including a missing column in dsnew, marks the instrument as failed
            ' instead of propagating.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True only if it writes at least one DetailLdgr row. Any other outcome marks the
    ''' instrument failed.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        Dim dc1 As DataColumnCollection
        Dim dr1 As DataRow
        Dim dsOptnType, dsApproute As DataSet
        Dim strGLHeadID, strGLHeadName, strOptnType As String
        Dim dblAmt As Double
        Dim dblNetRealzAmt As Double
        Dim strODAmtXml As String

        Dim strTxnTypeID As String
        Dim strOPrtnID As String
        Dim strGLParams() As String
        Dim TxnCD As Integer = 0
        Dim strTxnCD As String
        Dim chk As Integer
        Try
            dsOptnType = New DataSet()
            dsApproute = New DataSet()
            strGLParams = New String(2) {}
            ' The counter rises once per call before any check, so a failed call still uses up a
            ' number. Every detail row written by this call shares the new value.
            InsGrpSlNo = InsGrpSlNo + 1
            ' For example, a realised amount of 1000 with 200 pre-closed gives 800. That value is
            ' used only when FnGetODAmt is called.
            dblNetRealzAmt = dblAcctRealzAmt - dblPreClose
            strGLParams = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
            ' Only "-1" in slot 0 is treated as success. Slot 1 then holds XML that is parsed for
            ' the settlement option.
            If strGLParams(0) = "-1" Then
                dsOptnType = objthedll.FnXMLToDS(strGLParams(1), "")
                ' Reading row 0 also stores the settlement option in class fields. If the parsed
                ' table is empty, this throws and ends in the Catch.
                SetlmntID = dsOptnType.Tables(0).Rows(0).Item("SetlmntOptnID")
                SetlmntOptnName = dsOptnType.Tables(0).Rows(0).Item("SetlmntOptnName")
                ' DetailLdgr is created only on the success path. If the table already exists, Add
                ' throws.
                dsxml.Tables.Add("DetailLdgr")
                ' An empty StrApprXML means the option amounts are fetched through FnGetODAmt
                ' using dblNetRealzAmt. Otherwise the caller's XML is parsed as is, and the net
                ' amount is ignored.
                If StrApprXML = "" Then
                    strODAmtXml = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblNetRealzAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                    dsApproute = objthedll.FnXMLToDS(strODAmtXml, "")
                Else
                    dsApproute = objthedll.FnXMLToDS(StrApprXML, "")
                End If
                For chk = 0 To dsApproute.Tables(0).Rows.Count - 1
                    dblAmt = dsApproute.Tables(0).Rows(chk).Item("OptnAmt")
                    ' Rows with zero or negative amounts are skipped without advancing TxnCD. For
                    ' example, amounts 500, 0 and 300 give two rows, with TxnCD 0 and 1 and
                    ' TxnIDSubSlNo 1 and 2.
                    If dblAmt > 0 Then
                        strOptnType = dsApproute.Tables(0).Rows(chk).Item("OptnTypeID")
                        strTxnTypeID = dsApproute.Tables(0).Rows(chk).Item("OptnType")
                        strGLHeadName = dsApproute.Tables(0).Rows(chk).Item("GLHeadName")
                        strGLHeadID = dsApproute.Tables(0).Rows(chk).Item("GLHeadID")
                        strTxnCD = dsApproute.Tables(0).Rows(chk).Item("GLHeadIDCD")

                        strOPrtnID = dsnew.Tables(0).Rows(j).Item("OprtnId")
                        ' TxnCD counts the rows already written in this call. In the freshly added
                        ' table it therefore equals the position of the row just added.
                        dr1 = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(dr1)
                        dc1 = dsxml.Tables("DetailLdgr").Columns
                        ' The count is read after the row is added, so numbering starts at 1.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, TxnCD)

                        FnAssignToDS3(dsxml, "OptnType", strTxnTypeID, 1, TxnCD)
                        FnAssignToDS3(dsxml, "OptnTypeID", strOptnType, 1, TxnCD)
                        FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, TxnCD)
                        FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, TxnCD)
                        FnAssignToDS3(dsxml, "SetlmntID", dsOptnType.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, TxnCD)

                        FnAssignToDS3(dsxml, "SetlmntOptnName", dsOptnType.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, TxnCD)

                        FnAssignToDS3(dsxml, "Amount", dblAmt, 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, TxnCD)
                        FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, TxnCD)
                        ' The contra operation is the operation of link row j, which is the same
                        ' one used to look up the GL head.
                        FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, TxnCD)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, TxnCD)
                        ' The value date is the instrument's status date and the available date is
                        ' strInputDate. The commission detail uses strInputDate for both.
                        FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, TxnCD)


                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, TxnCD)

                        FnAssignToDS3(dsxml, "Narration", " ", 1, TxnCD)

                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, TxnCD)

                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, TxnCD)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, TxnCD)

                        FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, TxnCD)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, TxnCD)

                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, TxnCD)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, TxnCD)

                        FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, TxnCD)

                        ' The transaction type is taken from the option row's GLHeadIDCD.
                        FnAssignToDS3(dsxml, "TxnType", strTxnCD, 1, TxnCD)

                        dc1 = Nothing
                        TxnCD = TxnCD + 1
                    End If

                Next
                ' TxnCD stays 0 when the option table is empty or every amount is non-positive.
                ' That case counts as a failure.
                If TxnCD > 0 Then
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


    ''' <summary>
    ''' Builds a complete commission entry from the XML returned by FnFrameBRSComm. The header comes
    ''' from row 0 of table 0 and the single detail row from table 1. The amount is dblCommChrg.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dc1 As DataColumnCollection
        Dim dr1, dr As DataRow

        Dim strPrdId, strGLParams() As String
        Dim strBrID, strLdgr As String
        Try

            strGLParams = New String(2) {}
            ' The header table and its row exist before FnFrameBRSComm is called. On the failure
            ' branches, dsxml keeps that unfilled row.
            dsxml.Tables.Add("HeaderLdgr")
            dr = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)
            dc1 = dsxml.Tables("HeaderLdgr").Columns

            ' The branch is read from link row j, the current one.
            strBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")


            ' The product comes from strTxnPrdID and the ledger name is fixed as "BRSComm".
            strPrdId = strTxnPrdID
            strLdgr = "BRSComm"

            ' strxml and dsComm are class fields, so after this call they hold this commission's
            ' result.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrID, strPrdId, dblCommChrg, strBusnDt, strUsrID, strLdgr, strInsGrpID)
            dsComm = objthedll.FnXMLToDS(strxml, "")
            ' A response with no tables fails the instrument.
            If dsComm.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppCommLdgr reads.
                ' Only table 0 is checked here, so a missing table 1 throws below and ends in the
                ' Catch.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    dr1 = dsComm.Tables(0).Rows(0)
                    dc1 = dsxml.Tables("HeaderLdgr").Columns
                    FnAssignToDS2(dsxml, "BrID", dr1.Item("BrID"), 0)
                    FnAssignToDS2(dsxml, "PrdID", dr1.Item("PrdID"), 0)
                    FnAssignToDS2(dsxml, "AcctID", dr1.Item("AcctID"), 0)
                    FnAssignToDS2(dsxml, "OprBrID", dr1.Item("OprBrID"), 0)
                    FnAssignToDS2(dsxml, "TxnID", dr1.Item("TxnID"), 0)
                    FnAssignToDS2(dsxml, "FASTxnID", dr1.Item("FASTxnID"), 0)
                    FnAssignToDS2(dsxml, "InsGrpID", dr1.Item("InsGrpID"), 0)
                    FnAssignToDS2(dsxml, "OprType", dr1.Item("OprType"), 0)
                    FnAssignToDS2(dsxml, "OprID", dr1.Item("OprID"), 0)
                    ' The business date, user and created date come from class fields, not from
                    ' the response row.
                    FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                    ' Approve is "0" here, unlike the "Y" written by FnFormHeaderLdgr.
                    FnAssignToDS2(dsxml, "Approve", "0", 0)
                    FnAssignToDS2(dsxml, "Reject", "N", 0)
                    FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpID", dr1.Item("MnLdgrInsGrpID"), 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", dr1.Item("MnLdgrInsGrpSlNo"), 0)
                    FnAssignToDS2(dsxml, "FrmIDH", dr1.Item("FrmIDH"), 0)

                    FnAssignToDS2(dsxml, "Ldgr", dr1.Item("Ldgr"), 0)


                    FnAssignToDS2(dsxml, "TxnSrc", dr1.Item("TxnSrc"), 0)

                    FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "RVersion", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    dc1 = Nothing
                    ' The detail table gets a single row, addressed with TxnIDSubSlNo 1 and a
                    ' trailing 0 throughout.
                    dsxml.Tables.Add("DetailLdgr")
                    dr = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(dr)
                    dc1 = dsxml.Tables("DetailLdgr").Columns

                    ' dr1 is switched to the first row of table 1, so all the detail fields after
                    ' this line come from that table.
                    dr1 = dsComm.Tables(1).Rows(0)
                    dc1 = dsxml.Tables("DetailLdgr").Columns

                    FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)

                    FnAssignToDS3(dsxml, "OptnType", dr1.Item("OptnType"), 1, 0)
                    FnAssignToDS3(dsxml, "OptnTypeID", dr1.Item("OptnTypeID"), 1, 0)
                    FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                    FnAssignToDS3(dsxml, "OptnID", dr1.Item("GLHeadID"), 1, 0)
                    FnAssignToDS3(dsxml, "SetlmntID", dr1.Item("SetlmntID"), 1, 0)
                    FnAssignToDS3(dsxml, "SetlmntOptnName", dr1.Item("SetlmntOptnName"), 1, 0)
                    ' The amount is the same dblCommChrg passed to FnFrameBRSComm, not a value
                    ' read from the response.
                    FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                    FnAssignToDS3(dsxml, "TxnID", dr1.Item("TxnID"), 1, 0)
                    FnAssignToDS3(dsxml, "FASTxnID", dr1.Item("FASTxnID"), 1, 0)

                    FnAssignToDS3(dsxml, "ContraOprtnID", dr1.Item("ContraOprtnID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnBrID", dr1.Item("TxnBrID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnPrdID", dr1.Item("TxnPrdID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnACNo", dr1.Item("TxnACNo"), 1, 0)
                    ' Cheque number, dates and drawee come from instrument row IntHdrCnt of ds.
                    FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                    ' Both the value date and the available date use strInputDate here.
                    FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)

                    FnAssignToDS3(dsxml, "Narration", " ", 1, 0)

                    FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)

                    FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)

                    FnAssignToDS3(dsxml, "HdrUnqID", dr1.Item("HdrUnqID"), 1, 0)
                    FnAssignToDS3(dsxml, "InsGrpSlNo", dr1.Item("InsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dr1.Item("MnLdgrInsGrpID"), 1, 0)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dr1.Item("MnLdgrInsGrpSlNo"), 1, 0)


                    FnAssignToDS3(dsxml, "Ldgr", dr1.Item("Ldgr"), 1, 0)


                    ' BRDID is written only in this detail row. FnFormDetailLdgr does not set it.
                    FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnType", dr1.Item("TxnType"), 1, 0)

                    dc1 = Nothing
                    Return True
                Else
                    ' If table 0 has fewer than two rows, the instrument is marked failed.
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
#End Region
