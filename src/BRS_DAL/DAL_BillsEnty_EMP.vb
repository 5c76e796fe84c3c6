Imports System.Collections.Generic

Namespace BRS_DAL
    ''' <summary>
    ''' Bills status of employees' bills: the family's data access (DAL_BillsEnty) plus the
    ''' company filter (CMPID) and the posting with a separate value date.
    ''' </summary>
    Public Class DAL_BillsEnty_EMP
        Inherits DAL_BillsEnty

        ''' <summary>FnBRS_sRecStatDetls limited to the bills of one company (CMPID).</summary>
        Public Function FnBRS_sRecStatDetls_EMP(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDate As String, ByVal strCmpID As String, ByVal strMnuID As String) As DataSet
            Dim lstCond As New List(Of String)
            Dim lstArgs As New List(Of Object)
            FnAddCond(lstCond, lstArgs, "BrID = @p{0}", strBrID)
            FnAddCond(lstCond, lstArgs, "CMPID = @p{0}", strCmpID)
            Return FnRecStatSel(strUnqID, strPrdID, strAcctID, strUptoDate, strMnuID, lstCond, lstArgs)
        End Function

        ''' <summary>
        ''' BRS_schkpostaccount for employees' bills: besides the principal account, every bill of the
        ''' grid must belong to a company (CMPID). "0" when one does not.
        ''' </summary>
        Public Function BRS_schkpostaccount_EMP(ByVal strUnqID As String, ByVal strGridXML As String) As String()
            Try
                Dim strRet() As String = BRS_schkpostaccount(strUnqID, strGridXML)
                If strRet(0) <> "-1" Then Return strRet
                Return FnChkEachBill(strUnqID, strGridXML, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BRDID = @p0 AND IFNULL(CMPID, '') <> ''")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>FnBRS_sPosting1 where the status date is the bill's own value date.</summary>
        Public Overloads Function FnBRS_sPosting1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strUptoDate As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strValueDate As String, ByVal strGridXML As String) As String()
            Return FnBRS_sPosting1(strUnqID, strBrID, strBusnDt, strUsrID, strValueDate, strMnuID, strPrdID, strAcctID, strGridXML)
        End Function
    End Class
End Namespace
