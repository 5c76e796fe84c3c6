' Builds ledger posting data for one instrument into a caller-supplied DataSet as named tables
' "HeaderLdgr" and "DetailLdgr", reading the current instrument from class state: row j of dsnew,
' row IntHdrCnt of ds, and shared strings such as strTxnID, strInsGrpID, strBusnDt and strUsrID.
' The caller must position j and IntHdrCnt and fill those fields before calling. FnFormHeaderLdgr
' and FnFormDetailLdgr each add one of the two tables, so together they fill one DataSet.
' FnFormCommLdgr adds both tables itself, so it needs a DataSet holding neither. Each function
' returns True on success; on failure it calls ProcFailedInstrNo(InstrNo) and returns False.
Imports System.Data.SqlClient
Imports WELNONO.DAL_BRS
Imports WELNONO.COMMONBS
Imports WELNONOFRW.FRW


Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_EMP

#Region "Declartion of Variables "
#End Region

#Region "Function Forms the data for Header Ledger"


        ''' <summary>
        ''' Writes one header ledger row for the current instrument. Account, product, branch,
        ''' operation and ledger type come from dsnew row j; transaction, group, date and user
        ''' values come from class fields. Any exception, including a missing column or a DBNull
        ''' that cannot convert to String, is caught and reported as a failed instrument.
        ''' </summary>
        Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                ' DataTableCollection.Add throws DuplicateNameException if dsxml already has a
                ' "HeaderLdgr" table, for example after FnFormCommLdgr ran on the same DataSet.
                ' The catch then turns that into a False return.
                dsxml.Tables.Add("HeaderLdgr")
                Dim HeaderLdgrNewRow As DataRow
                Dim HeaderLdgrCols As System.Data.DataColumnCollection
                ' The table gets exactly one blank row before any value is assigned, and every
                ' FnAssignToDS2 call below passes 0 as its last argument.
                HeaderLdgrNewRow = dsxml.Tables("HeaderLdgr").NewRow()
                dsxml.Tables("HeaderLdgr").Rows.Add(HeaderLdgrNewRow)
                HeaderLdgrCols = dsxml.Tables("HeaderLdgr").Columns
                With HeaderLdgrCols

                    FnAssignToDS2(dsxml, "BrID", CType(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), String), 0)
                    FnAssignToDS2(dsxml, "PrdID", CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), 0)
                    FnAssignToDS2(dsxml, "AcctID", CType(dsnew.Tables(0).Rows(j).Item("AcctID"), String), 0)
                    ' OprBrID is read from the same link-branch column as BrID, so both always
                    ' hold the same branch.
                    FnAssignToDS2(dsxml, "OprBrID", CType(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), String), 0)
                    FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                    ' FASTxnID and InsGrpID both receive strInsGrpID; the detail rows written by
                    ' FnFormDetailLdgr use the same value for FASTxnID.
                    FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                    FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                    FnAssignToDS2(dsxml, "OprType", CType(dsnew.Tables(0).Rows(j).Item("OprType"), String), 0)
                    FnAssignToDS2(dsxml, "OprID", CType(dsnew.Tables(0).Rows(j).Item("OprtnId"), String), 0)
                    FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                    ' The values from here are fixed literals: record status "I", currency "INR",
                    ' approval flags Y/N/N, header unique ID 1 (detail rows use 2), main ledger
                    ' group ID and serial 0, and transaction source "M".
                    FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "Approve", "Y", 0)
                    FnAssignToDS2(dsxml, "Reject", "N", 0)
                    FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(0, String), 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 0)
                    FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                    FnAssignToDS2(dsxml, "Ldgr", CType(dsnew.Tables(0).Rows(j).Item("PrdType"), String), 0)
                    FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                    FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                    ' The reversal and version fields are written as empty strings.
                    FnAssignToDS2(dsxml, "RVersion", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsxml, "SunReversed", "", 0)
                End With
                Return True
            Catch ex As Exception
                ' Failure is reported through ProcFailedInstrNo before returning False. The
                ' HeaderLdgr table may already have been added to dsxml at this point.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
#End Region

#Region "Function Forms the data for Detail Ledger "


        ''' <summary>
        ''' Writes one detail ledger row for each appropriation line with a positive amount. When
        ''' StrApprXML is empty, the lines are fetched through objdal1.FnGetODAmt; otherwise they
        ''' are parsed from StrApprXML. The settlement option comes from a GL head lookup keyed by
        ''' the instrument's operation and product. The call succeeds only if the lookup succeeds
        ''' and at least one row is written.
        ''' </summary>
        Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
            ' TxnIDSubSlNo starts at 0 and counts the rows written so far. It is passed as the
            ' last argument of every FnAssignToDS3 call and decides the final result.
            Dim TxnIDSubSlNo As Integer
            Try
                Dim dsGLHeadDetl As DataSet = New DataSet
                Dim dsInstrApprDetl As DataSet = New DataSet
                Dim strGLHeadID As String
                Dim strGLHeadName As String
                Dim strMessage As String
                Dim dblODAmt As Double
                Dim strChrgTypeID As String
                Dim strChrgType As String
                Dim arlParam(2) As String
                Dim strIsStockInvstmt As String
                Dim DetailLdgr As DataRow
                Dim DetailLdgrCol As System.Data.DataColumnCollection
                Dim intRowCnt As Integer
                ' InsGrpSlNo is a class field bumped before any check, so it also advances when
                ' this call later fails. Every detail row written by this call carries the same
                ' new value.
                InsGrpSlNo = InsGrpSlNo + 1
                'Call function to find the oustanding amount of the instrument
                dblODAmt = dblAcctRealzAmt - dblPreClose
                ' The GL head lookup uses the fixed code "BCHK". Only a first element equal to
                ' "-1" lets processing continue; any other value goes to the failure branch at the
                ' end.
                arlParam = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
                If arlParam(0) = "-1" Then
                    dsGLHeadDetl = objthedll.FnXMLToDS(arlParam(1), "")
                    ' The settlement option ID and name from the first lookup row are kept in
                    ' class fields. They are read again for every detail row. An empty lookup
                    ' result throws here and lands in the catch.
                    SetlmntID = dsGLHeadDetl.Tables(0).Rows(0).Item("SetlmntOptnID")
                    SetlmntOptnName = dsGLHeadDetl.Tables(0).Rows(0).Item("SetlmntOptnName")
                    ' The DetailLdgr table is added before any appropriation data is read, so it
                    ' stays in dsxml even if a later step fails. A second call on the same DataSet
                    ' throws on this Add.
                    dsxml.Tables.Add("DetailLdgr")
                    ' With no supplied XML, the outstanding amount computed above is passed to
                    ' FnGetODAmt. For example, a realised amount of 10000 minus a pre-close of
                    ' 2500 sends 7500. That value is not used after this call, because the loop
                    ' reuses dblODAmt for each line's amount.
                    If StrApprXML = "" Then
                        'Call function to get the Instrument Approp details 
                        strMessage = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), _
                                                        dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblODAmt, _
                                                        dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), _
                                                        dsnew.Tables(0).Rows(j).Item("OprType"))
                        dsInstrApprDetl = objthedll.FnXMLToDS(strMessage, "")
                    Else
                        dsInstrApprDetl = objthedll.FnXMLToDS(StrApprXML, "")
                    End If

                    ' The lines are visited last to first. For example, with OptnAmt values 100, 0
                    ' and 50 in rows 0 to 2: row 2 is written first with sub-serial "1", row 1 is
                    ' skipped, and row 0 is written second with sub-serial "2".
                    For intRowCnt = dsInstrApprDetl.Tables(0).Rows.Count - 1 To 0 Step -1
                        dblODAmt = CType(dsInstrApprDetl.Tables(0).Rows(intRowCnt).Item("OptnAmt"), Double)
                        ' Lines with a zero or negative OptnAmt produce no detail row and do not
                        ' advance TxnIDSubSlNo.
                        If dblODAmt > 0.0 Then
                            strChrgTypeID = dsInstrApprDetl.Tables(0).Rows(intRowCnt).Item("OptnTypeID")
                            strChrgType = dsInstrApprDetl.Tables(0).Rows(intRowCnt).Item("OptnType")
                            strGLHeadName = dsInstrApprDetl.Tables(0).Rows(intRowCnt).Item("GLHeadName")
                            strGLHeadID = dsInstrApprDetl.Tables(0).Rows(intRowCnt).Item("GLHeadID")
                            strIsStockInvstmt = dsInstrApprDetl.Tables(0).Rows(intRowCnt).Item("GLHeadIDCD")
                            ' The contra operation ID is the operation of the current dsnew row,
                            ' the same value used in the GL head lookup.
                            Dim strContraOprtn As String = dsnew.Tables(0).Rows(j).Item("OprtnId")

                            'Added Contra OperatorID to distinguish the trancaction related to 

                            'Creating new Row in the Detial Ledger
                            DetailLdgr = dsxml.Tables("DetailLdgr").NewRow()
                            ' The row is appended before its values are assigned, so the table's
                            ' row count already includes it when the sub-serial is computed below.
                            dsxml.Tables("DetailLdgr").Rows.Add(DetailLdgr)
                            DetailLdgrCol = dsxml.Tables("DetailLdgr").Columns

                            With DetailLdgrCol

                                ' The TxnIDSubSlNo column stores the table row count, which is
                                ' 1-based. The TxnIDSubSlNo variable passed as the last argument
                                ' is 0-based, so the first row stores "1" with index 0.
                                FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(dsxml.Tables("DetailLdgr").Rows.Count, String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "OptnType", strChrgType, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "OptnTypeID", strChrgTypeID, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, TxnIDSubSlNo)
                                ' The settlement ID and name repeat the first GL head lookup row
                                ' on every detail row.
                                FnAssignToDS3(dsxml, "SetlmntID", CType(dsGLHeadDetl.Tables(0).Rows(0).Item("SetlmntOptnID"), String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "SetlmntOptnName", CType(dsGLHeadDetl.Tables(0).Rows(0).Item("SetlmntOptnName"), String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "Amount", CType(dblODAmt, String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "ContraOprtnID", strContraOprtn, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, TxnIDSubSlNo)
                                ' The cheque number, date, drawee bank and branch come from header
                                ' row IntHdrCnt of ds. Its InstrStatDt also supplies the value
                                ' date and the realised date below.
                                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, TxnIDSubSlNo)
                                ' AvailDt uses strInputDate, unlike ValueDt, which uses the
                                ' instrument's status date.
                                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "Narration", " ", 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, TxnIDSubSlNo)
                                ' Detail rows carry header unique ID 2, where the header row from
                                ' FnFormHeaderLdgr carries 1.
                                FnAssignToDS3(dsxml, "HdrUnqID", CType(2, String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "InsGrpSlNo", CType(InsGrpSlNo, String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(0, String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, TxnIDSubSlNo)
                                FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, TxnIDSubSlNo)
                                ' TxnType is taken from the GLHeadIDCD column of the appropriation
                                ' line.
                                FnAssignToDS3(dsxml, "TxnType", strIsStockInvstmt, 1, TxnIDSubSlNo)
                            End With
                            ' The counter advances only after a row has been fully assigned, so it
                            ' equals the number of rows written.
                            TxnIDSubSlNo = TxnIDSubSlNo + 1

                        End If

                    Next

                    ' If every appropriation line was zero or negative, or there were none, no row
                    ' was written and the call is reported as a failed instrument.
                    If TxnIDSubSlNo > 0 Then
                        Return True
                    Else
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If

                Else
                    ' This branch is reached when the GL head lookup does not return "-1".
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
#End Region

#Region "Function Forms data for the Commission chanrges "

        ''' <summary>
        ''' Builds both the header and the single detail commission row from XML returned by
        ''' objdal1.FnFrameBRSComm. That result is stored in the class field dsComm, which
        ''' FnFormOppCommLdgr reads for the opposite side. Fixed fields such as dates, user and
        ''' record status come from class fields, as in the other functions.
        ''' </summary>
        Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
            Dim HeaderLdgrCols As System.Data.DataColumnCollection
            Dim HeaderLdgrNewRow As DataRow
            Dim DetailLdgr As DataRow
            Dim DetailLdgrCol As System.Data.DataColumnCollection
            Dim arlParam() As String = New String(2) {}
            Dim strBrID As String
            Dim strPrdID As String
            Dim strTxnType As String
            Try
                ' Adding "HeaderLdgr" throws if FnFormHeaderLdgr already built it in this DataSet;
                ' the catch then returns False.
                dsxml.Tables.Add("HeaderLdgr")
                HeaderLdgrNewRow = dsxml.Tables("HeaderLdgr").NewRow()
                dsxml.Tables("HeaderLdgr").Rows.Add(HeaderLdgrNewRow)
                HeaderLdgrCols = dsxml.Tables("HeaderLdgr").Columns
                ' The branch is taken from dsnew row j, the current instrument.
                strBrID = CType(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), String)
                ' The product comes from strTxnPrdID, not from the dsnew row, while the branch
                ' comes from the current dsnew row.
                strPrdID = strTxnPrdID
                strTxnType = "BRSComm"
                ' The commission amount dblCommChrg, the fixed transaction type "BRSComm" and
                ' strInsGrpID are sent to FnFrameBRSComm. The returned XML replaces dsComm,
                ' overwriting whatever the previous instrument left there.
                strxml = objdal1.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strTxnType, strInsGrpID)
                dsComm = objthedll.FnXMLToDS(strxml, "")
                If dsComm.Tables.Count > 0 Then
                    ' Row 0 is this side and row 1 the opposite side, which FnFormOppCommLdgr reads;
                    ' fewer rows, like no table at all, count as a failure.
                    If dsComm.Tables(0).Rows.Count > 1 Then
                        ' The variable is reused to point at the first commission row. The blank
                        ' row already added to HeaderLdgr stays in place, and the values below
                        ' come from the commission row.
                        HeaderLdgrNewRow = dsComm.Tables(0).Rows(0)
                        With HeaderLdgrCols

                            FnAssignToDS2(dsxml, "BrID", CType(HeaderLdgrNewRow.Item("BrID"), String), 0)
                            FnAssignToDS2(dsxml, "PrdID", CType(HeaderLdgrNewRow.Item("PrdID"), String), 0)
                            FnAssignToDS2(dsxml, "AcctID", CType(HeaderLdgrNewRow.Item("AcctID"), String), 0)
                            FnAssignToDS2(dsxml, "OprBrID", CType(HeaderLdgrNewRow.Item("OprBrID"), String), 0)
                            FnAssignToDS2(dsxml, "TxnID", CType(HeaderLdgrNewRow.Item("TxnID"), String), 0)
                            FnAssignToDS2(dsxml, "FASTxnID", CType(HeaderLdgrNewRow.Item("FASTxnID"), String), 0)
                            FnAssignToDS2(dsxml, "InsGrpID", CType(HeaderLdgrNewRow.Item("InsGrpID"), String), 0)
                            FnAssignToDS2(dsxml, "OprType", CType(HeaderLdgrNewRow.Item("OprType"), String), 0)
                            FnAssignToDS2(dsxml, "OprID", CType(HeaderLdgrNewRow.Item("OprID"), String), 0)
                            FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                            FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                            ' Approve is set to "0" here, whereas FnFormHeaderLdgr writes "Y".
                            FnAssignToDS2(dsxml, "Approve", "0", 0)
                            FnAssignToDS2(dsxml, "Reject", "N", 0)
                            FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                            FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(HeaderLdgrNewRow.Item("MnLdgrInsGrpID"), String), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(HeaderLdgrNewRow.Item("MnLdgrInsGrpSlNo"), String), 0)
                            FnAssignToDS2(dsxml, "FrmIDH", CType(HeaderLdgrNewRow.Item("FrmIDH"), String), 0)
                            FnAssignToDS2(dsxml, "Ldgr", CType(HeaderLdgrNewRow.Item("Ldgr"), String), 0)
                            FnAssignToDS2(dsxml, "TxnSrc", CType(HeaderLdgrNewRow.Item("TxnSrc"), String), 0)
                            FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                            FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                            FnAssignToDS2(dsxml, "RVersion", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                            FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                            FnAssignToDS2(dsxml, "SunReversed", "", 0)
                        End With

                        ' The detail table gets a single blank row, which receives every value
                        ' assigned below.
                        dsxml.Tables.Add("DetailLdgr")
                        DetailLdgr = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(DetailLdgr)
                        DetailLdgrCol = dsxml.Tables("DetailLdgr").Columns

                        ' Detail values come from the first row of the second result table. Only
                        ' the table count was checked above, so a result with just one table
                        ' throws here and the catch returns False.
                        DetailLdgr = dsComm.Tables(1).Rows(0)
                        With DetailLdgrCol
                            ' Exactly one detail row is written, with sub-serial "1" and a last
                            ' argument of 0 on every call.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                            FnAssignToDS3(dsxml, "OptnType", CType(DetailLdgr.Item("OptnType"), String), 1, 0)
                            FnAssignToDS3(dsxml, "OptnTypeID", CType(DetailLdgr.Item("OptnTypeID"), String), 1, 0)
                            ' OptnName is left empty, and OptnID is taken from the commission
                            ' row's GLHeadID.
                            FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            FnAssignToDS3(dsxml, "OptnID", CType(DetailLdgr.Item("GLHeadID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntID", CType(DetailLdgr.Item("SetlmntID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", CType(DetailLdgr.Item("SetlmntOptnName"), String), 1, 0)
                            ' The amount is dblCommChrg itself, the same value sent to
                            ' FnFrameBRSComm, not a column of the returned row.
                            FnAssignToDS3(dsxml, "Amount", CType(dblCommChrg, String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnID", CType(DetailLdgr.Item("TxnID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "FASTxnID", CType(DetailLdgr.Item("FASTxnID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "ContraOprtnID", CType(DetailLdgr.Item("ContraOprtnID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnBrID", CType(DetailLdgr.Item("TxnBrID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnPrdID", CType(DetailLdgr.Item("TxnPrdID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnACNo", CType(DetailLdgr.Item("TxnACNo"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            ' ValueDt uses strInputDate here, while FnFormDetailLdgr uses the
                            ' instrument's status date.
                            FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), String), 1, 0)
                            FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), String), 1, 0)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            FnAssignToDS3(dsxml, "HdrUnqID", CType(DetailLdgr.Item("HdrUnqID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", CType(DetailLdgr.Item("InsGrpSlNo"), String), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(DetailLdgr.Item("MnLdgrInsGrpID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(DetailLdgr.Item("MnLdgrInsGrpSlNo"), String), 1, 0)
                            FnAssignToDS3(dsxml, "Ldgr", CType(DetailLdgr.Item("Ldgr"), String), 1, 0)
                            ' BRDID from the instrument header row is written only in the
                            ' commission detail row.
                            FnAssignToDS3(dsxml, "BRDID", CType(ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), String), 1, 0)
                            FnAssignToDS3(dsxml, "TxnType", CType(DetailLdgr.Item("TxnType"), String), 1, 0)
                        End With

                        Return True
                    Else
                        ' A first table with fewer than two rows is treated as a failure, because
                        ' the opposite side needs row 1.
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ' Any exception, such as a missing column or a missing second result table, ends
                ' here. Tables already added to dsxml remain there.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
#End Region

    End Class


End Namespace
