' Plain stand-in for the bank's posting lookups: GL heads, dues appropriation, commission
' vouchers, product category and the closure check are read from the tables of the
' "LEDGER POSTING" section of Schema.sql. The loan-servicing engine is not rebuilt.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO

Namespace DAL_BRS
    Partial Public Class DAL_BRSPosting

        ''' <summary>
        ''' GL heads of an operation for a settlement option (and product, when given), from
        ''' SAM_tOprGLHead. Element 0 is "-1" with the rows as XML in element 1, or "0" when none.
        ''' </summary>
        Public Shared Function FnGetGLHeadDetl(ByVal strUnqID As String, ByVal strOprtnID As String, ByVal strSetlmntOptnID As String, Optional ByVal strPrdID As String = "") As String()
            Dim StrRet(2) As String
            Try
                Dim ds As DataSet = DAComCon.FnGetDS(strUnqID,
                    "SELECT SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD " &
                    "FROM SAM_tOprGLHead WHERE OprtnID = @p0 AND SetlmntOptnID = @p1 AND (@p2 = '' OR PrdID = @p2) ORDER BY SlNo",
                    strOprtnID, strSetlmntOptnID, If(strPrdID, ""))
                If ds.Tables(0).Rows.Count > 0 Then
                    StrRet(0) = "-1"
                    StrRet(1) = New StrManip().FnDSToXML(ds)
                Else
                    StrRet(0) = "0"
                    StrRet(1) = ""
                End If
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Appropriates an amount over the account's dues (LON_tAcctDues, in SlNo order). Each row
        ''' gets OptnAmt = the part of the amount it takes, OverDueAmt = the due, CDAmt = OptnAmt and
        ''' PendAmt = what stays due; what is left after the last due goes to the last row. An
        ''' account without dues gets one row on the operation's first GL head for the product,
        ''' holding the whole amount. Returned as Apprptn/ApprRec in attribute format.
        ''' </summary>
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, Optional ByVal dblAmt As Double = 0, Optional ByVal strOprtnID As String = "", Optional ByVal strBusnDt As String = "", Optional ByVal strInstrDt As String = "", Optional ByVal strOprType As String = "") As String
            Try
                Dim dsDues As DataSet = DAComCon.FnGetDS(strUnqID,
                    "SELECT OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, DueAmt FROM LON_tAcctDues " &
                    "WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 ORDER BY SlNo", strBrID, strPrdID, strAcctID)
                Dim dsAppr As New DataSet("Apprptn")
                Dim dt As DataTable = FnNewTable(dsAppr, "ApprRec", "AcctID,BrID,PrdID,OptnTypeID,OptnType,GLHeadID,GLHeadName,GLHeadIDCD,OptnAmt,OverDueAmt,CDAmt,PendAmt")
                Dim dblLeft As Double = dblAmt
                If dsDues.Tables(0).Rows.Count > 0 Then
                    For Each drDue As DataRow In dsDues.Tables(0).Rows
                        Dim dblDue As Double = CDbl(drDue("DueAmt"))
                        Dim dblTake As Double = Math.Min(dblLeft, dblDue)
                        If dblTake < 0 Then dblTake = 0
                        dblLeft = dblLeft - dblTake
                        FnAddApprRow(dt, strAcctID, strBrID, strPrdID, drDue, dblTake, dblDue)
                    Next
                Else
                    Dim dsHead As DataSet = DAComCon.FnGetDS(strUnqID,
                        "SELECT OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD FROM SAM_tOprGLHead " &
                        "WHERE OprtnID = @p0 AND PrdID = @p1 ORDER BY SlNo LIMIT 1", strOprtnID, strPrdID)
                    If dsHead.Tables(0).Rows.Count > 0 Then
                        FnAddApprRow(dt, strAcctID, strBrID, strPrdID, dsHead.Tables(0).Rows(0), dblLeft, 0)
                        dblLeft = 0
                    End If
                End If
                If dblLeft > 0 And dt.Rows.Count > 0 Then
                    Dim drLast As DataRow = dt.Rows(dt.Rows.Count - 1)
                    drLast("OptnAmt") = CStr(CDbl(drLast("OptnAmt")) + dblLeft)
                    drLast("CDAmt") = drLast("OptnAmt")
                End If
                Return New StrManip().FnXMLInAttrFrmt(dsAppr)
            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Shared Sub FnAddApprRow(ByVal dt As DataTable, ByVal strAcctID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal drSrc As DataRow, ByVal dblTake As Double, ByVal dblDue As Double)
            Dim dr As DataRow = dt.NewRow()
            dr("AcctID") = strAcctID
            dr("BrID") = strBrID
            dr("PrdID") = strPrdID
            For Each col As String In New String() {"OptnTypeID", "OptnType", "GLHeadID", "GLHeadName", "GLHeadIDCD"}
                dr(col) = If(IsDBNull(drSrc(col)), "", CStr(drSrc(col)))
            Next
            dr("OptnAmt") = CStr(dblTake)
            dr("OverDueAmt") = CStr(dblDue)
            dr("CDAmt") = CStr(dblTake)
            dr("PendAmt") = CStr(dblDue - dblTake)
            dt.Rows.Add(dr)
        End Sub

        ''' <summary>
        ''' Frames the two sides of a commission (or other-bank charge) posting from BRS_tCommDef
        ''' for the product and code: table 0 the ledger headers, table 1 the ledger details, table 2
        ''' the FAS lines, row 0 the customer side and row 1 the opposite side. The amount itself is
        ''' the caller's; the voucher has no JV number yet, so TxnJVNo, like VchNo, is "". Returns ""
        ''' when the code has fewer than two sides defined.
        ''' </summary>
        Public Function FnFrameBRSComm(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal dblCommAmt As Double, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strCommCode As String, ByVal strInsGrpID As String) As String
            Try
                Dim dsDef As DataSet = DAComCon.FnGetDS(strUnqID,
                    "SELECT SideNo, LdgrPrdID, LdgrAcctID, OprType, OprID, OptnTypeID, OptnType, GLHeadID, GLHeadName, " &
                    "SetlmntID, SetlmntOptnName, TxnType, Ldgr FROM BRS_tCommDef WHERE PrdID = @p0 AND CommCode = @p1 ORDER BY SideNo",
                    strPrdID, strCommCode)
                If dsDef.Tables(0).Rows.Count < 2 Then Return ""

                Dim dsOut As New DataSet("NewDataSet")
                Dim dtHdr As DataTable = FnNewTable(dsOut, "Table", "BrID,PrdID,AcctID,OprBrID,TxnID,FASTxnID,InsGrpID,OprType,OprID,MnLdgrInsGrpID,MnLdgrInsGrpSlNo,FrmIDH,Ldgr,TxnSrc")
                Dim dtDet As DataTable = FnNewTable(dsOut, "Table1", "OptnType,OptnTypeID,GLHeadID,GLHeadName,SetlmntID,SetlmntOptnName,TxnID,FASTxnID,ContraOprtnID,TxnBrID,TxnPrdID,TxnACNo,TxnJVNo,HdrUnqID,InsGrpSlNo,MnLdgrInsGrpID,MnLdgrInsGrpSlNo,Ldgr,TxnType")
                Dim dtFas As DataTable = FnNewTable(dsOut, "Table2", "BrID,VchType,VchNo,PrdID,GLHeadID,AcctID,AcctBrID,TxnType,CyID,Narration,InitFrom")
                Dim objBnkSys As New clsWELNONO()

                For intSide As Integer = 0 To 1
                    Dim drDef As DataRow = dsDef.Tables(0).Rows(intSide)
                    Dim drOther As DataRow = dsDef.Tables(0).Rows(1 - intSide)
                    Dim strLdgr As String = CStr(drDef("Ldgr"))
                    Dim strTxnID As String = objBnkSys.FuncSetTxnID(strUnqID, strLdgr & "TXN", strBrID, objBnkSys.FuncGetTxnID(strUnqID, strLdgr & "TXN", strBrID, strBusnDt)(1), strBusnDt)(1)

                    dtHdr.Rows.Add(strBrID, drDef("LdgrPrdID"), drDef("LdgrAcctID"), strBrID, strTxnID, strInsGrpID, strInsGrpID,
                                   drDef("OprType"), drDef("OprID"), strInsGrpID, "0", "N", strLdgr, "M")
                    dtDet.Rows.Add(drDef("OptnType"), drDef("OptnTypeID"), drDef("GLHeadID"), drDef("GLHeadName"), drDef("SetlmntID"),
                                   drDef("SetlmntOptnName"), strTxnID, strInsGrpID, drOther("OprID"), strBrID, drOther("LdgrPrdID"),
                                   drOther("LdgrAcctID"), "", CStr(intSide + 1), CStr(intSide + 1), strInsGrpID, "0", strLdgr, drDef("TxnType"))
                    dtFas.Rows.Add(strBrID, "JV", "", drDef("LdgrPrdID"), drDef("GLHeadID"), drDef("LdgrAcctID"), strBrID,
                                   drDef("TxnType"), "INR", strCommCode & " " & CStr(dblCommAmt) & " " & strUsrID, strLdgr)
                Next
                Return New StrManip().FnXMLInAttrFrmt(dsOut)
            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Shared Function FnNewTable(ByVal ds As DataSet, ByVal strName As String, ByVal strCols As String) As DataTable
            Dim dt As DataTable = ds.Tables.Add(strName)
            For Each col As String In strCols.Split(","c)
                dt.Columns.Add(col, GetType(String))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Product category of a product from SAM_tPrdCatgy: element 0 "-1" when found ("0" when
        ''' not), element 1 the row as XML, element 2 the product type (LON, SB, BRS ...).
        ''' </summary>
        Public Function FnSAM_sGetPrdCatgy(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Dim StrRet(2) As String
            Try
                Dim ds As DataSet = DAComCon.FnGetDS(strUnqID,
                    "SELECT PrdID, PrdName, PrdCatgy, PrdType FROM SAM_tPrdCatgy WHERE PrdID = @p0", strPrdID)
                If ds.Tables(0).Rows.Count > 0 Then
                    StrRet(0) = "-1"
                    StrRet(1) = New StrManip().FnDSToXML(ds)
                    StrRet(2) = CStr(ds.Tables(0).Rows(0)("PrdType"))
                Else
                    StrRet(0) = "0"
                    StrRet(1) = ""
                    StrRet(2) = ""
                End If
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Closure check: for a "Closure" operation the amount must cover everything the account
        ''' owes (the sum of its LON_tAcctDues). Element 0 "-1" when it does (or for any other
        ''' operation type), "0" when it falls short; element 1 the amount needed to close.
        ''' </summary>
        Public Function FnBRS_sBillsStat_Chk_Closure(ByVal strUnqID As String, ByVal strOprtnID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strFrmDt As String, ByVal strToDt As String, ByVal strOprType As String, ByVal dblAmt As Double, ByVal strMnuID As String) As String()
            Dim StrRet(2) As String
            Try
                Dim objTot As Object = DAComCon.FnScalar(strUnqID,
                    "SELECT COALESCE(SUM(CAST(DueAmt AS REAL)), 0) FROM LON_tAcctDues WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2",
                    strBrID, strPrdID, strAcctID)
                Dim dblClose As Double = If(objTot Is Nothing OrElse IsDBNull(objTot), 0, CDbl(objTot))
                StrRet(1) = CStr(dblClose)
                If strOprType = "Closure" And dblAmt < dblClose Then
                    StrRet(0) = "0"
                Else
                    StrRet(0) = "-1"
                End If
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Marks a posted instrument: InstrStat of the BRS_tBillsReceivDet row of the branch and
        ''' BRDID becomes "Posted". Element 0 "-1" when a row was updated, "0" otherwise.
        ''' </summary>
        Public Function FnBRS_sUpdInstrStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String()
            Dim StrRet(2) As String
            Try
                Dim intRows As Integer = DAComCon.FnExecute(strUnqID,
                    "UPDATE BRS_tBillsReceivDet SET InstrStat = 'Posted' WHERE BrID = @p0 AND BRDID = @p1", strBrID, strBRDID)
                StrRet(0) = If(intRows > 0, "-1", "0")
                StrRet(1) = CStr(intRows)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
