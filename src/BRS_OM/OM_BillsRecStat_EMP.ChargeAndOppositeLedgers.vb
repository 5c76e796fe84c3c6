' Builds two sets of ledger tables for an instrument: a commission entry and its opposite entry.
' FnFormOBChrgLdgr gets commission XML from objdal1.FnFrameBRSComm, converts it with
' objthedll.FnXMLToDS and copies it into HeaderLdgr and DetailLdgr tables. FnFormOppHeaderLdgr and
' then FnFormOppDetailLedger build the same two tables in a second set, mostly from class fields.
' All three share class state such as dsnew, ds, j, IntHdrCnt, strInsGrpID and InsGrpSlNo, and
' both opposite methods read the DetailLdgr of the class-level dsxml, so that table must be built
' first. Every failure path calls ProcFailedInstrNo(InstrNo) and returns False instead of
' throwing.
Imports TTDataAccess.TTDataAccess
Imports BL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP

    ''' <summary>
    ''' Fills the DataSet passed in with a one-row HeaderLdgr and a one-row DetailLdgr and returns
    ''' True. Header values come from table 0 row 0 of dsOBChrg and detail values from table 1 row
    ''' 0, while cheque number, dates, drawee and status come from row IntHdrCnt of ds. Both tables
    ''' are added by name, so a set that already has either table makes Add throw, and the method
    ''' then fails.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Dim result As Boolean
        Try
            Dim cols As DataColumnCollection
            Dim row, LdgrRows As DataRow
            ' The new table has no columns yet; the empty row is added now, and every value is
            ' later written by column name through FnAssignToDS2.
            dsxml.Tables.Add("HeaderLdgr")
            row = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(row)
            cols = dsxml.Tables("HeaderLdgr").Columns
            ' The branch passed to FnFrameBRSComm comes from row j of dsnew, the current
            ' instrument.
            Dim strBrID As String = CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"))
            Dim strPrdID As String = strTxnPrdID
            Dim strTxnCode As String = "BRSOthBnkCom"
            ' FnFrameBRSComm receives the commission amount dblCommChrg, the business date, the
            ' user, the fixed transaction code and the group strInsGrpID, and its XML result is
            ' kept in the class field strxml.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strTxnCode, strInsGrpID)

            ' dsOBChrg is a class field; a result with no tables takes the outer Else failure
            ' branch rather than throwing.
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")
            If dsOBChrg.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppOBChrgLdgr reads;
                ' fewer rows, like no table at all, count as a failure.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    LdgrRows = dsOBChrg.Tables(0).Rows(0)
                    ' IDs come from the framed row, while business date, user and created date
                    ' come from class fields; status I, currency INR, Approve 0 and HdrUnqID 1 are
                    ' fixed for this side.
                    With cols
                        FnAssignToDS2(dsxml, "BrID", CStr(LdgrRows("BrID")), 0)
                        FnAssignToDS2(dsxml, "PrdID", CStr(LdgrRows("PrdID")), 0)
                        FnAssignToDS2(dsxml, "AcctID", CStr(LdgrRows("AcctID")), 0)
                        FnAssignToDS2(dsxml, "OprBrID", CStr(LdgrRows("OprBrID")), 0)
                        FnAssignToDS2(dsxml, "TxnID", CStr(LdgrRows("TxnID")), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", CStr(LdgrRows("FASTxnID")), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", CStr(LdgrRows("InsGrpID")), 0)
                        FnAssignToDS2(dsxml, "OprType", CStr(LdgrRows("OprType")), 0)
                        FnAssignToDS2(dsxml, "OprID", CStr(LdgrRows("OprID")), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", CStr(1), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CStr(LdgrRows("MnLdgrInsGrpID")), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CStr(LdgrRows("MnLdgrInsGrpSlNo")), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", CStr(LdgrRows("FrmIDH")), 0)
                        FnAssignToDS2(dsxml, "Ldgr", CStr(LdgrRows("Ldgr")), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", CStr(LdgrRows("TxnSrc")), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        ' RVersion and the four reversal fields are written as empty strings.
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With
                    ' Detail is built only after the header; its values are read from dsOBChrg
                    ' table 1, so a framed result with a single table throws here and ends in the
                    ' Catch failure path.
                    dsxml.Tables.Add("DetailLdgr")
                    row = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(row)
                    cols = dsxml.Tables("DetailLdgr").Columns
                    LdgrRows = dsOBChrg.Tables(1).Rows(0)
                    With cols
                        ' Detail values go through FnAssignToDS3 with the extra arguments 1 and 0,
                        ' unlike the header's FnAssignToDS2 with 0; TxnIDSubSlNo is fixed at 1.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", CStr(LdgrRows("OptnType")), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", CStr(LdgrRows("OptnTypeID")), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", CStr(LdgrRows("GLHeadID")), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", CStr(LdgrRows("SetlmntID")), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", CStr(LdgrRows("SetlmntOptnName")), 1, 0)
                        ' Amount is dblOBChrg, not the dblCommChrg that was passed to
                        ' FnFrameBRSComm.
                        FnAssignToDS3(dsxml, "Amount", CStr(dblOBChrg), 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", CStr(LdgrRows("TxnID")), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", CStr(LdgrRows("FASTxnID")), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", CStr(LdgrRows("ContraOprtnID")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", CStr(LdgrRows("TxnBrID")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", CStr(LdgrRows("TxnPrdID")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", CStr(LdgrRows("TxnACNo")), 1, 0)
                        ' Cheque fields use row IntHdrCnt of ds, while the branch at the top used
                        ' row j of dsnew; neither index is changed in this method.
                        FnAssignToDS3(dsxml, "TxnChqNo", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Value and available dates both take strInputDate, while the realised
                        ' date reuses the instrument status date.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat")), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", CStr(LdgrRows("HdrUnqID")), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", CStr(LdgrRows("InsGrpSlNo")), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CStr(LdgrRows("MnLdgrInsGrpID")), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CStr(LdgrRows("MnLdgrInsGrpSlNo")), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", CStr(LdgrRows("Ldgr")), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", CStr(LdgrRows("TxnType")), 1, 0)
                    End With
                    result = True
                Else
                    ' Fewer than two rows in table 0 land here: the instrument number goes to
                    ' ProcFailedInstrNo and False is returned.
                    ProcFailedInstrNo(InstrNo)
                    result = False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                result = False
            End If
            Return result
        Catch ex As Exception
            ' Any exception, such as a missing table or column, or a DBNull that CStr cannot
            ' convert, is reported the same way as a data failure.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the opposite header in dsOppxml and returns True, or returns False after
    ''' ProcFailedInstrNo on any exception. BrID is read from row 0 of the class-level dsxml
    ''' DetailLdgr, so that set must already hold a detail row. Operating branch, type and ID come
    ''' from row j of dsnew, and account, product, transaction and group IDs come from class fields.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim Cols As DataColumnCollection
            Dim Solrow As DataRow

            dsOppxml.Tables.Add("HeaderLdgr")
            Solrow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(Solrow)
            Cols = dsOppxml.Tables("HeaderLdgr").Columns

            With Cols
                ' For example, if the commission detail row has TxnBrID 101, this header's BrID is
                ' 101, while OprBrID is the instrument's own branch from dsnew.
                FnAssignToDS2(dsOppxml, "BrID", CStr(dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID")), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID, InsGrpID and MnLdgrInsGrpID all carry strInsGrpID, the same group that
                ' was passed to FnFrameBRSComm.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "OprType", CStr(dsnew.Tables(0).Rows(j).Item("OprType")), 0)
                FnAssignToDS2(dsOppxml, "OprID", CStr(dsnew.Tables(0).Rows(j).Item("OprtnId")), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                ' Unlike the commission header, Approve is Y and HdrUnqID is 2; FrmIDH, Ldgr and
                ' TxnSrc are fixed to N, BRS and M instead of being read from framed data.
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(2), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(0), 0)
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
    ''' Adds a one-row DetailLdgr to dsOppxml from GL head details and returns True, or returns
    ''' False after ProcFailedInstrNo. It reads OprID from row 0 of dsOppxml's HeaderLdgr, so
    ''' FnFormOppHeaderLdgr must already have run on the same set; without that header the lookup
    ''' throws and the Catch returns False.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Dim success As Boolean
        ' rowcount is never assigned, so every GL read below uses row 0.
        Dim rowcount As Integer
        Try
            Dim cols As DataColumnCollection
            Dim Solrow As DataRow
            Dim dsGLDetl As DataSet = New DataSet
            dsOppxml.Tables.Add("DetailLdgr")
            Solrow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(Solrow)
            cols = dsOppxml.Tables("DetailLdgr").Columns

            ' FnGetGLHeadDetl fills the class field StrRet with an array; element 0 equal to -1 is
            ' taken as success, and element 1 then holds the XML to parse.
            StrRet = FnGetGLHeadDetl(strunqid, CStr(dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID")), "BCHK", strTxnPrdID)
            If StrRet(0) = "-1" Then
                dsGLDetl = objthedll.FnXMLToDS(StrRet(1), "")
                ' An empty first table leaves success False and leads to the failure branch; a
                ' result with no tables throws here and is caught.
                If dsGLDetl.Tables(0).Rows.Count > 0 Then
                    ' InsGrpSlNo is a class counter raised before use, so a counter of 3 on entry
                    ' writes InsGrpSlNo 4. The increment stays even if a later step throws.
                    InsGrpSlNo = InsGrpSlNo + 1
                    With cols
                        ' TxnIDSubSlNo is the row count of the class-level dsxml DetailLdgr, which
                        ' is 1 when that table holds only the row FnFormOBChrgLdgr adds.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", CStr(dsxml.Tables("DetailLdgr").Rows.Count), 1)
                        FnAssignToDS2(dsOppxml, "OptnType", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("OptnType")), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("OptnTypeID")), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("GlHeadName")), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("GLHeadId")), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("SetlmntOptnID")), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("SetlmntOptnName")), 1)
                        ' Amount comes from dblAcctRealzAmt, not from either commission amount
                        ' used earlier.
                        FnAssignToDS2(dsOppxml, "Amount", CStr(dblAcctRealzAmt), 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", CStr(dsnew.Tables(0).Rows(j).Item("OprtnId")), 1)
                        ' Unlike FnFormOBChrgLdgr, instrument fields here read row j of ds, the
                        ' same index used for dsnew, and a BRDID column is also written.
                        FnAssignToDS2(dsOppxml, "BRDID", CStr(ds.Tables(0).Rows(j).Item("BRDID")), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", CStr(dsnew.Tables(0).Rows(j).Item("PrdID")), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", CStr(dsnew.Tables(0).Rows(j).Item("AcctID")), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", CStr(ds.Tables(0).Rows(j).Item("InstrNo")), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", CStr(ds.Tables(0).Rows(j).Item("InstrStatDt")), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(j).Item("DrawnBnk")), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(j).Item("DrawnBr")), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        ' ValueDt here is the instrument status date, while AvailDt stays
                        ' strInputDate.
                        FnAssignToDS2(dsOppxml, "ValueDt", CStr(ds.Tables(0).Rows(j).Item("InstrStatDt")), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", CStr(ds.Tables(0).Rows(j).Item("InstrStat")), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", CStr(ds.Tables(0).Rows(j).Item("InstrStatDt")), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(1), 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", CStr(InsGrpSlNo), 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(0), 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' TxnType takes the GlHeadIdCD column of the GL head row.
                        FnAssignToDS2(dsOppxml, "TxnType", CStr(dsGLDetl.Tables(0).Rows(rowcount).Item("GlHeadIdCD")), 1)
                    End With
                    success = True
                End If
                If success Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' A StrRet(0) other than -1 means the GL lookup failed, so no XML is parsed.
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
