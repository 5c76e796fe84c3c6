' Builds two ledger DataSets, each with a HeaderLdgr and a DetailLdgr table holding one row
' apiece. FnFormOBChrgLdgr asks the data layer to frame the entry, turns the returned XML into
' dsOBChrg, and copies its rows into the caller's set. FnFormOppHeaderLdgr and
' FnFormOppDetailLedger build the matching pair in a second set from class state and a GL-head
' lookup. All three share row j of dsnew and ds, the transaction ids, dates and user fields, and
' the InsGrpSlNo counter. The opposite header reads the class-level dsxml detail row, and the
' opposite detail reads the opposite header's OprID, so the calls must come in that order.
Imports WELNONOFRW.FRW
Imports WELNONOFRW
Imports BL_BRS
Imports System.Xml.XPath
Imports DAL_LOANS

Namespace BRS_OM
    Partial Public Class OM_BillsRecStat

        ''' <summary>
        ''' Returns True only after both tables are filled. Because Tables.Add throws
        ''' DuplicateNameException when the name already exists, calling this twice on the same
        ''' DataSet lands in the Catch block and reports failure.
        ''' </summary>
        Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                'insert Header
                dsxml.Tables.Add("HeaderLdgr")
                ' HeaderLdgr is the first table added, so the index argument 0 passed to
                ' FnAssignToDS2 below matches its position. DetailLdgr, added later, sits at
                ' position 1.
                Dim dr As DataRow = dsxml.Tables("HeaderLdgr").NewRow()
                dsxml.Tables("HeaderLdgr").Rows.Add(dr)
                Dim colhdr As DataColumnCollection = dsxml.Tables("HeaderLdgr").Columns
                ' The branch comes from row j of dsnew, as the opposite entries use.
                Dim IndBrnID As String = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                Dim IndPrd As String = Me.strTxnPrdID
                Dim ydsBrnPrd(2) As String
                Dim Strprodcd As String

                ' The amount sent to the data layer is dblCommChrg. The Amount written into the
                ' detail row further down comes from dblOBChrg, a separate field.
                strxml = objdal1.FnFrameBRSComm(strunqid, IndBrnID, IndPrd, dblCommChrg, strBusnDt, strUsrID, "BRSOthBnkCom", strInsGrpID)
                ' dsOBChrg is a class field, so the framed result stays readable after this method
                ' returns.
                dsOBChrg = objthedll.FnXMLToDS(strxml, "")

                If dsOBChrg.Tables.Count > 0 Then
                    ' Row 0 is this side and row 1 the opposite side, which FnFormOppOBChrgLdgr reads;
                    ' fewer rows, like no table at all, count as a failure.
                    If dsOBChrg.Tables(0).Rows.Count > 1 Then
                        With dsOBChrg.Tables(0).Rows(0)

                            ' Ledger identifiers come from row 0 of the framed result, while the
                            ' business date and creating user come from class fields.
                            FnAssignToDS2(dsxml, "BrID", .Item("BrID"), 0)
                            FnAssignToDS2(dsxml, "PrdID", .Item("PrdID"), 0)
                            FnAssignToDS2(dsxml, "AcctID", .Item("AcctID"), 0)
                            FnAssignToDS2(dsxml, "OprBrID", .Item("OprBrID"), 0)
                            FnAssignToDS2(dsxml, "TxnID", .Item("TxnID"), 0)
                            FnAssignToDS2(dsxml, "FASTxnID", .Item("FASTxnID"), 0)
                            FnAssignToDS2(dsxml, "InsGrpID", .Item("InsGrpID"), 0)
                            FnAssignToDS2(dsxml, "OprType", .Item("OprType"), 0)
                            FnAssignToDS2(dsxml, "OprID", .Item("OprID"), 0)
                            ' These status, currency and approval values are fixed here. The
                            ' opposite header sets Approve to "Y" instead of "0".
                            FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                            FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                            FnAssignToDS2(dsxml, "Approve", "0", 0)
                            FnAssignToDS2(dsxml, "Reject", "N", 0)
                            FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                            ' This header is numbered 1. The opposite header built in
                            ' FnFormOppHeaderLdgr is numbered 2.
                            FnAssignToDS2(dsxml, "HdrUnqID", (1), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", .Item("MnLdgrInsGrpID"), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", .Item("MnLdgrInsGrpSlNo"), 0)
                            FnAssignToDS2(dsxml, "FrmIDH", .Item("FrmIDH"), 0)
                            FnAssignToDS2(dsxml, "Ldgr", .Item("Ldgr"), 0)
                            FnAssignToDS2(dsxml, "TxnSrc", .Item("TxnSrc"), 0)
                            FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                            FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)

                            ' The revision and reversal fields are written as empty strings, not
                            ' left unset.
                            FnAssignToDS2(dsxml, "RVersion", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                            FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                            FnAssignToDS2(dsxml, "SunReversed", "", 0)
                        End With
                        '...........insert detailldgr

                        dsxml.Tables.Add("DetailLdgr")
                        dr = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(dr)
                        Dim coldtldgr As DataColumnCollection = dsxml.Tables("DetailLdgr").Columns
                        ' Reads the framed result's second table. If the XML produced only one
                        ' table, the IndexOutOfRangeException is caught below and the instrument
                        ' is recorded as failed.
                        With dsOBChrg.Tables(1).Rows(0)
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", "1", 1, 0)
                            FnAssignToDS3(dsxml, "OptnType", .Item("OptnType"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnTypeID", .Item("OptnTypeID"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            ' OptnID is filled from the GLHeadID column, and OptnName is left
                            ' blank.
                            FnAssignToDS3(dsxml, "OptnID", .Item("GLHeadID"), 1, 0)

                            FnAssignToDS3(dsxml, "SetlmntID", .Item("SetlmntID"), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", .Item("SetlmntOptnName"), 1, 0)

                            FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                            FnAssignToDS3(dsxml, "TxnID", .Item("TxnID"), 1, 0)

                            FnAssignToDS3(dsxml, "FASTxnID", .Item("FASTxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "ContraOprtnID", .Item("ContraOprtnID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnBrID", .Item("TxnBrID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnPrdID", .Item("TxnPrdID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnACNo", .Item("TxnACNo"), 1, 0)
                            ' Instrument details come from row IntHdrCnt of ds. The opposite
                            ' detail instead reads row j of the same table.
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            ' ValueDt and AvailDt both take strInputDate. The opposite detail uses
                            ' the instrument status date for ValueDt.
                            FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            FnAssignToDS3(dsxml, "HdrUnqID", .Item("HdrUnqID"), 1, 0)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", .Item("InsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", .Item("MnLdgrInsGrpID"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", .Item("MnLdgrInsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "Ldgr", .Item("Ldgr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnType", .Item("TxnType"), 1, 0)
                        End With
                        Return True
                    Else
                        ' A result with a single row in its first table is treated the same as an
                        ' empty result.
                        ProcFailedInstrNo(Me.InstrNo)
                        Return False
                    End If
                Else
                    ProcFailedInstrNo(Me.InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ' Any exception, including a duplicate table name or a missing column or row, ends
                ' here. Tables already added to dsxml are not removed.
                ProcFailedInstrNo(Me.InstrNo)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Fills HeaderLdgr in dsOppxml from class state, with no data-layer call. It must run
        ''' before FnFormOppDetailLedger, which reads this header's OprID.
        ''' </summary>
        Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
            Try
                dsOppxml.Tables.Add("HeaderLdgr")
                Dim dr As DataRow = dsOppxml.Tables("HeaderLdgr").NewRow()
                dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)
                Dim colhdr As DataColumnCollection = dsOppxml.Tables("HeaderLdgr").Columns
                ' Reads the TxnBrID written into row 0 of the class-level dsxml DetailLdgr. If
                ' that table or row does not exist yet, the exception path reports failure.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                ' The operating branch, operation type and operation id all come from row j of
                ' dsnew, the same row whose branch FnFormOBChrgLdgr passes to the data layer.
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' strInsGrpID fills FASTxnID, InsGrpID and MnLdgrInsGrpID alike.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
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
                ' Numbered 2 so this header is distinct from the HdrUnqID of 1 in
                ' FnFormOBChrgLdgr.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                ' Unlike FnFormOBChrgLdgr, these fields are constants rather than values copied
                ' from a data-layer result.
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
                Return True
            Catch ex As Exception
                ProcFailedInstrNo(Me.InstrNo)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Adds DetailLdgr to dsOppxml, looks up the GL head for the header's OprID, and copies the
        ''' first result row with instrument data from row j. It returns True only when the lookup
        ''' succeeds and yields at least one row.
        ''' </summary>
        Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
            Dim blnStrm As Boolean
            ' intSrlNo is never assigned, so it stays 0 and every read below takes the first row
            ' of the lookup result.
            Dim intSrlNo As Integer
            Dim dsTmp As New DataSet
            Try
                dsOppxml.Tables.Add("DetailLdgr")
                Dim dr As DataRow = dsOppxml.Tables("DetailLdgr").NewRow()
                dsOppxml.Tables("DetailLdgr").Rows.Add(dr)
                Dim coldtldgr As DataColumnCollection = dsOppxml.Tables("DetailLdgr").Columns
                ' Uses the OprID already written to this set's HeaderLdgr, so FnFormOppHeaderLdgr
                ' must have run on the same dsOppxml.
                StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK", strTxnPrdID)
                ' A first element of "-1" is the success case, with the result XML in the second
                ' element. Any other value is a failure.
                If StrRet(0) = "-1" Then
                    dsTmp = objthedll.FnXMLToDS(StrRet(1), "")
                    ' With zero rows blnStrm stays False, and the check below reports failure. If
                    ' the XML yields no table at all, the exception path reports it instead.
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        ' InsGrpSlNo is shared class state, bumped once per successful lookup
                        ' before the row is filled. For example, 3 becomes 4, and 4 is written as
                        ' this row's InsGrpSlNo.
                        InsGrpSlNo = InsGrpSlNo + 1
                        With coldtldgr
                            ' The sub-serial number is the row count of the class-level dsxml
                            ' DetailLdgr. After FnFormOBChrgLdgr adds its single row, this is 1.
                            FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                            FnAssignToDS2(dsOppxml, "OptnType", dsTmp.Tables(0).Rows(intSrlNo).Item("OptnType"), 1)
                            FnAssignToDS2(dsOppxml, "OptnTypeID", dsTmp.Tables(0).Rows(intSrlNo).Item("OptnTypeID"), 1)
                            FnAssignToDS2(dsOppxml, "OptnName", dsTmp.Tables(0).Rows(intSrlNo).Item("GlHeadName"), 1)
                            FnAssignToDS2(dsOppxml, "OptnID", dsTmp.Tables(0).Rows(intSrlNo).Item("GLHeadId"), 1)
                            FnAssignToDS2(dsOppxml, "SetlmntID", dsTmp.Tables(0).Rows(intSrlNo).Item("SetlmntOptnID"), 1)
                            FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsTmp.Tables(0).Rows(intSrlNo).Item("SetlmntOptnName"), 1)

                            ' The opposite amount is dblAcctRealzAmt, not the dblOBChrg used on
                            ' the other side.
                            FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                            FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)

                            FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                            FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                            ' BRDID and the instrument fields come from row j of ds, so ds and
                            ' dsnew must have at least j+1 rows.
                            FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(j).Item("BRDID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                            FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(j).Item("InstrNo"), 1)
                            FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(j).Item("DrawnBnk"), 1)
                            FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(j).Item("DrawnBr"), 1)
                            FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                            ' ValueDt takes the instrument status date, while AvailDt below takes
                            ' strInputDate.
                            FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)

                            FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                            FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(j).Item("InstrStat"), 1)
                            FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                            ' The detail row carries HdrUnqID 1, even though this set's header was
                            ' given 2.
                            FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                            FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                            FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                            FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                            FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                            ' TxnType comes from the lookup's GlHeadIdCD column, not from a fixed
                            ' value.
                            FnAssignToDS2(dsOppxml, "TxnType", dsTmp.Tables(0).Rows(intSrlNo).Item("GlHeadIdCD"), 1)
                        End With
                        blnStrm = True
                    End If
                    If blnStrm = True Then
                        Return True
                    Else
                        ProcFailedInstrNo(Me.InstrNo)
                        Return False
                    End If
                Else
                    ProcFailedInstrNo(Me.InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ' As in the other builders, the table added to dsOppxml stays in place, and the
                ' instrument is recorded as failed.
                ProcFailedInstrNo(Me.InstrNo)
                Return False
            End Try
        End Function


    End Class

End Namespace
