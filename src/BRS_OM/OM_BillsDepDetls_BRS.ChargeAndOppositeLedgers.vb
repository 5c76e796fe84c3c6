' Builds the in-memory ledger datasets for one bank-reconciliation instrument. The first is a
' charge ledger, whose header and detail rows come from a commission frame returned by the data
' layer. The second is the opposite-side header and detail. Each method adds a named table holding
' one blank row, then fills its columns one at a time through FnAssignToDS2 or FnAssignToDS3,
' using shared class state such as dsnew row j, ds row i or IntHdrCnt, and the transaction, user
' and date fields. The calls must run in order: charge ledger first, then the opposite header,
' because it reads the member dsxml's DetailLdgr, then the opposite detail, because it reads the
' opposite header's OprID. Every failure path calls ProcFailedInstrNo with InstrNo and returns
' False, and any tables already added stay in the dataset.
Imports System.Data.SqlClient
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTDeveloper
Imports ADV_DAL.LOANS
Imports WELNONO.DAL_LOANS

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS
#Region "Variables Declaration"

#End Region
    ''' <summary>
    ''' Fills dsxml with a HeaderLdgr table and a DetailLdgr table, each holding one row, built from
    ''' the commission frame for dblCommChrg. It returns True only when the frame has data and both
    ''' tables are filled.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dr As DataRow
        Dim drInv As DataRow
        Dim dsColl As DataColumnCollection


        Try


            ' HeaderLdgr is added before the frame is checked, so it stays in dsxml, with one
            ' empty row, even when the method fails. Because Tables.Add with a name that already
            ' exists throws, the caller must pass a dataset that does not yet have a HeaderLdgr
            ' table.
            dsxml.Tables.Add("HeaderLdgr")
            dr = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)

            dsColl = dsxml.Tables("HeaderLdgr").Columns

            Dim strBrId As String
            Dim strPrdId As String
            Dim strOprType As String
            ' Takes the branch from row j of dsnew, the current link row.
            strBrId = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
            strPrdId = strTxnPrdID
            strOprType = "BRSOthBnkCom"

            ' The operation type is fixed to "BRSOthBnkCom", and the branch, product, amount,
            ' date, user and group are passed as they stand. The result is an XML string that is
            ' turned into the dsOBChrg dataset on the next line.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrId, strPrdId, dblCommChrg, strBusnDt, strUsrID, strOprType, strInsGrpID)
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")
            ' If the converted XML has no tables, the method fails here and nothing is written
            ' into the header row.
            If dsOBChrg.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppOBChrgLdgr reads;
                ' fewer rows, like no table at all, count as a failure.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    drInv = dsOBChrg.Tables(0).Rows(0)

                    With dsColl
                        ' These header columns are copied straight from row 0 of the frame's first
                        ' table. The columns after them are filled from the session fields or from
                        ' fixed values.
                        FnAssignToDS2(dsxml, "BrID", drInv("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drInv("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drInv("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drInv("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drInv("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drInv("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drInv("InsGrpID"), 0)

                        FnAssignToDS2(dsxml, "OprType", drInv("OprType"), 0)

                        FnAssignToDS2(dsxml, "OprID", drInv("OprID"), 0)


                        ' These are fixed values for a new charge header: status "I", currency
                        ' "INR", Approve "0", and Reject and SendToEdit both "N".
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        ' The charge header is always numbered 1. The opposite header built in
                        ' FnFormOppHeaderLdgr uses 2.
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drInv("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drInv("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drInv("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drInv("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drInv("TxnSrc"), 0)

                        'Scroll Code Begin
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)


                    End With

                    ' DetailLdgr is added only after the header has been filled. On the earlier
                    ' failure paths, dsxml therefore holds a header table but no detail table.
                    dsxml.Tables.Add("DetailLdgr")
                    dr = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(dr)

                    dsColl = dsxml.Tables("DetailLdgr").Columns

                    ' The detail values come from the frame's second table, not from its first. If
                    ' that table is missing, this line throws and the catch reports the failure.
                    drInv = dsOBChrg.Tables(1).Rows(0)

                    With dsColl

                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drInv("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drInv("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", drInv("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drInv("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drInv("SetlmntOptnName"), 1, 0)
                        ' Amount is taken from dblOBChrg, not from the dblCommChrg that was passed
                        ' to FnFrameBRSComm.
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drInv("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drInv("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drInv("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drInv("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drInv("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drInv("TxnACNo"), 1, 0)
                        ' The cheque number, dates, drawee bank and branch, and realisation status
                        ' all come from the instrument in ds row IntHdrCnt.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drInv("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drInv("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drInv("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drInv("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drInv("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drInv("TxnType"), 1, 0)

                    End With
                    ' The method succeeds only after both tables have been filled from the frame.
                    Return True
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ' Any exception, such as a missing column or an out-of-range row index, is reported
            ' the same way as an empty frame: the instrument is marked failed and False is
            ' returned.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the opposite-side header in dsOppxml. It uses the member dsxml, the link row dsnew
    ''' row j, and the transaction, group, user and date fields. The only way it can fail is by
    ''' throwing, in which case the instrument is marked failed.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean

        Dim dr As DataRow
        Dim dsColl As DataColumnCollection


        Try
            ' As with the charge header, dsOppxml must not already contain a HeaderLdgr table, or
            ' Add throws and the method returns False.
            dsOppxml.Tables.Add("HeaderLdgr")
            dr = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)

            dsColl = dsOppxml.Tables("HeaderLdgr").Columns

            With dsColl
                ' The branch is read from the member dsxml's DetailLdgr row 0, so the charge
                ' detail must already exist there. If it does not, the lookup throws.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                ' The operating branch, operation type and operation id come from the current link
                ' row j. FnFormOppDetailLedger later reads this OprID back to look up the GL head.
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID, InsGrpID and MnLdgrInsGrpID all take the same strInsGrpID value.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)

                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)

                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)


                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                ' Unlike the charge header, which sets Approve to "0", this header is written with
                ' Approve "Y". HdrUnqID 2 sets it apart from the charge header's 1.
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
                ' These fixed values mark the row as ledger "BRS" with source "M", and set FrmIDH
                ' to "N" and MnLdgrInsGrpSlNo to 0.
                FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", "M", 0)

                'Scroll Code Begin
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
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds the opposite-side detail row to dsOppxml. It depends on FnFormOppHeaderLdgr having
    ''' already filled HeaderLdgr, because it reads the header's OprID. It returns True only when
    ''' the GL head lookup succeeds and returns at least one row.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Dim blnRet As Boolean
        Dim dr As DataRow
        Dim dsColl As DataColumnCollection
        Dim dsGLHeadChk As DataSet = New DataSet
        ' GlHeadCheckIndx is never assigned, so it keeps its Int32 default of 0, and every column
        ' below reads the first row of the GL head result.
        Dim GlHeadCheckIndx As Int32

        Try
            dsOppxml.Tables.Add("DetailLdgr")
            dr = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)

            dsColl = dsOppxml.Tables("DetailLdgr").Columns

            ' The lookup uses the opposite header's OprID with the fixed code "BCHK" and the
            ' transaction product. StrRet(0) holds a status and StrRet(1) holds the XML payload.
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), "BCHK", strTxnPrdID)

            ' Here "-1" in the first slot is the success status. Any other value goes straight to
            ' the failure branch without parsing StrRet(1).
            If StrRet(0) = "-1" Then
                dsGLHeadChk = objthedll.FnXMLToDS(StrRet(1), "")
                ' If the parsed XML has no table, this line throws and the catch handles it. An
                ' empty table leaves blnRet at its default of False, and the method fails below.
                If dsGLHeadChk.Tables(0).Rows.Count > 0 Then
                    ' InsGrpSlNo is a shared counter. It is advanced before the columns are
                    ' filled, so it stays advanced even if a later assignment throws.
                    InsGrpSlNo = InsGrpSlNo + 1
                    With dsColl

                        'Tot Amount Begin
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        FnAssignToDS2(dsOppxml, "OptnType", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("SetlmntOptnName"), 1)
                        ' The opposite side carries dblAcctRealzAmt, while the charge detail uses
                        ' dblOBChrg.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1)

                        ' The instrument fields here come from ds row i, whereas FnFormOBChrgLdgr
                        ' read ds row IntHdrCnt.
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i)("BRDID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        ' ValueDt takes the instrument's status date, while AvailDt takes
                        ' strInputDate. In the charge detail, both were set from strInputDate.
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                        ' This records the InsGrpSlNo value just incremented above. For example, a
                        ' counter at 3 before the call is written here as 4.
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' The transaction type comes from the GL head's GlHeadIdCD column, not
                        ' from the charge frame's TxnType.
                        FnAssignToDS2(dsOppxml, "TxnType", dsGLHeadChk.Tables(0).Rows(GlHeadCheckIndx)("GlHeadIdCD"), 1)
                    End With
                    blnRet = True
                End If
                ' blnRet is True only when the lookup returned rows and every column was assigned
                ' without an exception.
                If blnRet = True Then
                    Return True
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' A non-success status from FnGetGLHeadDetl is reported here. The DetailLdgr table
                ' that was already added stays in dsOppxml with its blank row.
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ' Exceptions from parsing, column lookups or row indexes are reported in the same way
            ' as a failed lookup.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

End Class
End Namespace
