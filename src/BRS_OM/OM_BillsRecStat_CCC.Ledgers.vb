' Builds the approval ledger datasets for one bills instrument: either a header row with detail
' rows for its settlement amounts, or a header-and-detail pair for the commission charge. The
' three functions read shared class state rather than parameters. Row j of dsnew is the current
' instrument-account link, row IntHdrCnt of ds is the instrument's status record, and the
' transaction IDs, dates and user ID are held in fields, so the caller must set these before any
' call. Each function fills the ByRef dsxml in place and returns a Boolean. Every False return is
' preceded by ProcFailedInstrNo(InstrNo), so failures are recorded and never thrown to the caller.
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

    ''' <summary>
    ''' Adds a HeaderLdgr table with exactly one row and fills it through FnAssignToDS2, using the
    ''' current dsnew row j and the class-level transaction fields. DataTableCollection.Add throws
    ''' on a duplicate name, so calling this on a dsxml that already holds HeaderLdgr (for example
    ''' one filled by FnFormCommLdgr) ends in the catch and returns False.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        'To Form the Header Ldgr Schema for Approve 
        Try
            Dim dcPTHdrInd As DataColumnCollection
            Dim drPTHdrInd As DataRow

            ' The table starts with no columns, and the row is added before any value is assigned.
            dsxml.Tables.Add("HeaderLdgr")
            drPTHdrInd = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(drPTHdrInd)
            dcPTHdrInd = dsxml.Tables("HeaderLdgr").Columns

            With dcPTHdrInd

                ' BrID and OprBrID both come from BRID_BRS_tInstrAcctLink, so the operating branch
                ' always equals the account branch here.
                Call FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                Call FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j)("PrdID"), 0)
                Call FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j)("AcctID"), 0)
                Call FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                Call FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both receive strInsGrpID.
                Call FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                Call FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                Call FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                Call FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                ' The constants GrdRecStatus "I", Approve "Y", Reject "N" and SendToEdit "N" are
                ' fixed for every header built here. FnFormCommLdgr writes Approve as "0" instead.
                Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsxml, "Approve", "Y", 0)
                Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' HdrUnqID is 1 for the header, and the detail rows built by FnFormDetailLdgr
                ' carry 2.
                Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                Call FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                ' The Ldgr column takes the product type, not a ledger ID.
                Call FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 0)
                Call FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
            End With
            FnFormHeaderLdgr = True
        Catch ex As Exception
            ' Any exception, including a missing column in dsnew or a duplicate table name, is
            ' recorded against the instrument here.
            Call ProcFailedInstrNo(InstrNo)
            FnFormHeaderLdgr = False

        End Try
    End Function
    ''' <summary>
    ''' Adds a DetailLdgr table with one row for each positive settlement amount. If StrApprXML is
    ''' empty, the amounts are fetched through FnGetODAmt; otherwise they are parsed from
    ''' StrApprXML. Returns True only if at least one row was written.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        'To Form the Detail Ldgr Schema for Approve 
        Try

            Dim dsSetlmntID, dsOdAmt As New DataSet
            Dim dcPTDetlInd As DataColumnCollection
            Dim drPTDetlInd As DataRow
            Dim productID As String
            Dim i As Integer
            Dim intTotCr As Integer
            Dim GLHeadIDCD As String
            Dim strODTxn As String
            Dim tmpString As String()
            Dim GLHeadID, GLHeadName As String
            Dim dblInterest, dblOptnAmt As Double
            Dim OptnTypeID, OptnType As String
            ReDim tmpString(2)

            ' The class-level InsGrpSlNo is incremented before anything can fail, so it advances
            ' even when this call returns False. All rows written in one call share the new value.
            InsGrpSlNo = InsGrpSlNo + 1
            ' The interest passed to FnGetODAmt is the realised amount minus the pre-close amount.
            ' For example, 10500 - 10000 gives 500, and a negative result is passed on unchanged.
            dblInterest = dblAcctRealzAmt - dblPreClose
            ' The ReDim above is discarded, because this assignment replaces tmpString with the
            ' array returned by FnGetGLHeadDetl.
            tmpString = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j)("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j)("PrdID"))
            ' Only a first element of "-1" lets the method continue, with element 1 holding the
            ' settlement XML. Any other value goes to the failure branch at the end.
            If tmpString(0) = "-1" Then
                dsSetlmntID = objthedll.FnXMLToDS(tmpString(1), "")
                ' SetlmntID and SetlmntOptnName are class fields, so this call overwrites them for
                ' later code. Only row 0 of the settlement result is used.
                SetlmntID = dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnID")
                SetlmntOptnName = dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnName")
                ' DetailLdgr is created before any amount is checked, so dsxml keeps an empty
                ' DetailLdgr table even when no row qualifies.
                dsxml.Tables.Add("DetailLdgr")
                If StrApprXML = "" Then
                    strODTxn = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dblInterest, dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                    dsOdAmt = objthedll.FnXMLToDS(strODTxn, "")
                Else
                    ' A non-empty StrApprXML skips FnGetODAmt entirely, and dblInterest then has
                    ' no effect on the amounts.
                    dsOdAmt = objthedll.FnXMLToDS(StrApprXML, "")
                End If

                ' Rows are read from last to first, so the sequence numbers follow reverse source
                ' order. For source amounts 100, 0, 250, the 250 row gets TxnIDSubSlNo 1, the 0
                ' row is skipped, and the 100 row gets 2.
                For i = dsOdAmt.Tables(0).Rows.Count - 1 To 0 Step -1
                    dblOptnAmt = dsOdAmt.Tables(0).Rows(i)("OptnAmt")
                    ' Zero and negative amounts write no row. A null OptnAmt throws on conversion
                    ' and ends in the catch.
                    If dblOptnAmt > 0 Then
                        OptnTypeID = dsOdAmt.Tables(0).Rows(i)("OptnTypeID")
                        OptnType = dsOdAmt.Tables(0).Rows(i)("OptnType")
                        GLHeadName = dsOdAmt.Tables(0).Rows(i)("GLHeadName")
                        GLHeadID = dsOdAmt.Tables(0).Rows(i)("GLHeadID")
                        GLHeadIDCD = dsOdAmt.Tables(0).Rows(i)("GLHeadIDCD")
                        productID = dsnew.Tables(0).Rows(j)("OprtnId")
                        drPTDetlInd = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(drPTDetlInd)
                        dcPTDetlInd = dsxml.Tables("DetailLdgr").Columns
                        With dcPTDetlInd
                            ' TxnIDSubSlNo is read after the new row is added, so it counts from
                            ' 1. intTotCr is the count of rows already written, starting at 0 for
                            ' the first.
                            Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "OptnType", OptnType, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "OptnTypeID", OptnTypeID, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "OptnName", GLHeadName, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "OptnID", GLHeadID, 1, intTotCr)
                            ' The settlement ID and name come again from row 0 of dsSetlmntID, so
                            ' every detail row carries the same settlement option.
                            Call FnAssignToDS3(dsxml, "SetlmntID", dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnID"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "SetlmntOptnName", dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnName"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "Amount", dblOptnAmt, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, intTotCr)
                            ' TxnChqDt, ValueDt and RealisedDt all take the instrument's
                            ' InstrStatDt, while AvailDt takes strInputDate.
                            Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "Narration", " ", 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, intTotCr)
                            ' This is the value incremented once at the top of the method, shared
                            ' by every row in this call.
                            Call FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intTotCr)
                            Call FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 1, intTotCr)

                            ' TxnType is filled from GLHeadIDCD of the amount row.
                            Call FnAssignToDS3(dsxml, "TxnType", GLHeadIDCD, 1, intTotCr)

                        End With
                        ' intTotCr is incremented only after a row is fully written, so it matches
                        ' the DetailLdgr row count and decides the result below.
                        intTotCr = intTotCr + 1
                    End If
                Next
                ' If every amount was zero or negative, the call is treated as a failure even
                ' though DetailLdgr exists.
                If intTotCr > 0 Then
                    FnFormDetailLdgr = True
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    FnFormDetailLdgr = False
                End If
            Else
                ' This branch is reached when FnGetGLHeadDetl did not return "-1".
                Call ProcFailedInstrNo(InstrNo)
                FnFormDetailLdgr = False
            End If
        Catch ex As Exception
            Call ProcFailedInstrNo(InstrNo)
            FnFormDetailLdgr = False
        End Try
    End Function
    ''' <summary>
    ''' Builds a HeaderLdgr with one row and a DetailLdgr with one row for the commission charge
    ''' dblCommChrg. Most values are copied from the dataset that FnFrameBRSComm returns, and the
    ''' instrument details come from ds row IntHdrCnt.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dcPTHdrInd As DataColumnCollection
        Dim drPTHdrInd As DataRow
        Dim BrID As String
        Dim PrdID As String
        Dim strBRSComm As String
        Dim myArray(2) As String

        Try
            'To Form the Header Ldgr Schema for Approve
            dsxml.Tables.Add("HeaderLdgr")
            ' The header row is added before FnFrameBRSComm is called, so on its failure paths
            ' dsxml keeps a HeaderLdgr row with no values.
            drPTHdrInd = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(drPTHdrInd)
            dcPTHdrInd = dsxml.Tables("HeaderLdgr").Columns

            ' The branch comes from row j of dsnew, the current instrument, and the product from
            ' strTxnPrdID.
            BrID = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
            PrdID = strTxnPrdID
            strBRSComm = "BRSComm"
            ' strxml and dsComm are class fields, so the framed commission XML and its dataset
            ' stay available after this call returns.
            strxml = objdal1.FnFrameBRSComm(strunqid, BrID, PrdID, dblCommChrg, strBusnDt, strUsrID, strBRSComm, strInsGrpID)
            dsComm = objthedll.FnXMLToDS(strxml, "")
            ' An XML that converts to no tables is recorded as a failure, with no exception
            ' raised.
            If dsComm.Tables.Count > 0 Then
                ' Row 0 is this side and row 1 the opposite side, which FnFormOppCommLdgr reads, so
                ' at least two rows are needed. The detail also needs a second table, and its
                ' absence throws into the catch.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    Dim drAdjuDtl As DataRow

                    ' The header takes its IDs, operation fields and ledger values from row 0 of
                    ' table 0, while the dates and user always come from the class fields.
                    drAdjuDtl = dsComm.Tables(0).Rows(0)

                    With dcPTHdrInd
                        Call FnAssignToDS2(dsxml, "BrID", drAdjuDtl("BrID"), 0)
                        Call FnAssignToDS2(dsxml, "PrdID", drAdjuDtl("PrdID"), 0)
                        Call FnAssignToDS2(dsxml, "AcctID", drAdjuDtl("AcctID"), 0)
                        Call FnAssignToDS2(dsxml, "OprBrID", drAdjuDtl("OprBrID"), 0)
                        Call FnAssignToDS2(dsxml, "TxnID", drAdjuDtl("TxnID"), 0)
                        Call FnAssignToDS2(dsxml, "FASTxnID", drAdjuDtl("FASTxnID"), 0)
                        Call FnAssignToDS2(dsxml, "InsGrpID", drAdjuDtl("InsGrpID"), 0)
                        Call FnAssignToDS2(dsxml, "OprType", drAdjuDtl("OprType"), 0)
                        Call FnAssignToDS2(dsxml, "OprID", drAdjuDtl("OprID"), 0)
                        Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' Approve is "0" here, unlike the "Y" written by FnFormHeaderLdgr.
                        Call FnAssignToDS2(dsxml, "Approve", "0", 0)
                        Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                        Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        ' The main-ledger group values are copied from the commission data, where
                        ' FnFormHeaderLdgr writes 0.
                        Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drAdjuDtl("MnLdgrInsGrpID"), 0)
                        Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drAdjuDtl("MnLdgrInsGrpSlNo"), 0)
                        Call FnAssignToDS2(dsxml, "FrmIDH", drAdjuDtl("FrmIDH"), 0)
                        Call FnAssignToDS2(dsxml, "Ldgr", drAdjuDtl("Ldgr"), 0)
                        Call FnAssignToDS2(dsxml, "TxnSrc", drAdjuDtl("TxnSrc"), 0)
                        Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With
                    ' DetailLdgr is created only after the header is complete and both row checks
                    ' have passed.
                    dsxml.Tables.Add("DetailLdgr")
                    drPTHdrInd = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(drPTHdrInd)
                    dcPTHdrInd = dsxml.Tables("DetailLdgr").Columns
                    ' drAdjuDtl is reused to point at row 0 of table 1. Only that single row feeds
                    ' the detail, whatever else table 1 holds.
                    drAdjuDtl = dsComm.Tables(1).Rows(0)
                    With dcPTHdrInd
                        ' The sub-serial is fixed at 1 and the last argument at 0, because exactly
                        ' one detail row is written.
                        Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnType", drAdjuDtl("OptnType"), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnTypeID", drAdjuDtl("OptnTypeID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnID", drAdjuDtl("GLHeadID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "SetlmntID", drAdjuDtl("SetlmntID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "SetlmntOptnName", drAdjuDtl("SetlmntOptnName"), 1, 0)
                        ' The amount is the class field dblCommChrg, the same value sent to
                        ' FnFrameBRSComm, and not a column of the returned row.
                        Call FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnID", drAdjuDtl("TxnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "FASTxnID", drAdjuDtl("FASTxnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "ContraOprtnID", drAdjuDtl("ContraOprtnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnBrID", drAdjuDtl("TxnBrID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnPrdID", drAdjuDtl("TxnPrdID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnACNo", drAdjuDtl("TxnACNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Here ValueDt is strInputDate, whereas FnFormDetailLdgr uses InstrStatDt
                        ' for it.
                        Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        Call FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                        Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        Call FnAssignToDS3(dsxml, "HdrUnqID", drAdjuDtl("HdrUnqID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "InsGrpSlNo", drAdjuDtl("InsGrpSlNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drAdjuDtl("MnLdgrInsGrpID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drAdjuDtl("MnLdgrInsGrpSlNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "Ldgr", drAdjuDtl("Ldgr"), 1, 0)
                        ' BRDID is written only in the commission detail, taken from the
                        ' instrument's status row.
                        Call FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnType", drAdjuDtl("TxnType"), 1, 0)
                    End With
                    ' True is returned only after both tables are filled. There is no check on the
                    ' commission amount, so a zero dblCommChrg still succeeds.
                    FnFormCommLdgr = True
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    FnFormCommLdgr = False
                End If
            Else
                ' This branch is reached when the commission XML converted to a dataset with no
                ' tables.
                Call ProcFailedInstrNo(InstrNo)
                FnFormCommLdgr = False

            End If
        Catch ex As Exception
            ' A missing table 1, a missing column or a duplicate table name in dsxml all end here.
            Call ProcFailedInstrNo(InstrNo)
            FnFormCommLdgr = False

        End Try
    End Function
End Class
End Namespace
